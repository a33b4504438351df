// Stand-in for the Atalasoft imaging SDK's image commands (Atalasoft.Imaging.ImageProcessing and its
// .Document namespace), written from FileClient's calls; the work is done with System.Drawing.
using System.Drawing;
using System.Drawing.Drawing2D;

namespace Atalasoft.Imaging.ImageProcessing
{
    public class ImageResults
    {
        internal ImageResults(AtalaImage image) { Image = image; }
        public AtalaImage Image { get; }
    }

    /// <summary>Scales an image to a new pixel size; a 1-bit image stays 1-bit.</summary>
    public class ResampleCommand
    {
        readonly Size size;
        public ResampleCommand(Size size) { this.size = size; }

        public ImageResults Apply(AtalaImage image)
        {
            var bmp = new Bitmap(size.Width, size.Height, System.Drawing.Imaging.PixelFormat.Format24bppRgb);
            using (Graphics g = Graphics.FromImage(bmp))
            {
                g.InterpolationMode = InterpolationMode.HighQualityBicubic;
                g.DrawImage(image.Bitmap, 0, 0, size.Width, size.Height);
            }
            if (image.PixelFormat == PixelFormat.Pixel1bppIndexed)
                bmp = Raster.Binarize(bmp);
            return new ImageResults(new AtalaImage(bmp, image.Resolution.X, image.Resolution.Y));
        }
    }
}

namespace Atalasoft.Imaging.ImageProcessing.Document
{
    /// <summary>Black and white at a fixed luminance threshold of 128.</summary>
    public class BinarizeCommand
    {
        public bool ApplyToAnyPixelFormat { get; set; }

        public ImageResults Apply(AtalaImage image)
        {
            return new ImageResults(new AtalaImage(Raster.Binarize(image.Bitmap), image.Resolution.X, image.Resolution.Y));
        }
    }
}
