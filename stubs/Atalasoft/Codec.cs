// Stand-in for the Atalasoft imaging SDK (namespace Atalasoft.Imaging.Codec), written from FileClient's calls.
// JPEG, PNG, GIF and BMP are read and written through System.Drawing.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using Atalasoft.Imaging.Codec.Tiff;

namespace Atalasoft.Imaging.Codec
{
    /// <summary>
    /// In this stub, ImageInfo carries only the frame count, whereas Atalasoft's ImageInfo also
    /// reports the image size, colour depth, pixel format and resolution.
    /// </summary>
    public class ImageInfo
    {
        public int FrameCount { get; set; }
    }

    public abstract class ImageDecoder
    {
        public abstract bool IsValidFormat(Stream stream);
        public abstract ImageInfo GetImageInfo(Stream stream);
        public abstract AtalaImage Read(Stream stream, ProgressEventHandler progress);
        public AtalaImage Read(Stream stream) { return Read(stream, null); }

        /// <summary>The whole stream from its start, leaving the caller's stream open.</summary>
        internal static byte[] AllBytes(Stream stream)
        {
            stream.Position = 0;
            var ms = new MemoryStream();
            stream.CopyTo(ms);
            stream.Position = 0;
            return ms.ToArray();
        }

        internal static bool StartsWith(Stream stream, params byte[][] magics)
        {
            long pos = stream.Position;
            try
            {
                stream.Position = 0;
                var head = new byte[8];
                int n = stream.Read(head, 0, head.Length);
                return magics.Any(m => n >= m.Length && m.SequenceEqual(head.Take(m.Length)));
            }
            finally { stream.Position = pos; }
        }
    }

    public abstract class MultiFramedImageDecoder : ImageDecoder
    {
        public abstract AtalaImage Read(Stream stream, int frameIndex, ProgressEventHandler progress);
        public abstract int GetFrameCount(Stream stream);
        public abstract ImageInfo GetImageInfo(Stream stream, int frameIndex);
        public AtalaImage Read(Stream stream, int frameIndex) { return Read(stream, frameIndex, null); }
    }

    public abstract class ImageEncoder
    {
        public abstract void Save(Stream stream, AtalaImage image);
    }

    public abstract class MultiFramedImageEncoder : ImageEncoder
    {
        public abstract void Save(Stream stream, ImageCollection images);
    }

    /// <summary>Base of the per-codec compression choices handed to SetEncoderCompression.</summary>
    public abstract class CodecCompression { }

    public class EncoderCompressionEventArgs : EventArgs
    {
        public EncoderCompressionEventArgs(AtalaImage image, CodecCompression compression) { Image = image; Compression = compression; }
        public AtalaImage Image { get; }
        public CodecCompression Compression { get; set; }
    }

    public delegate void EncoderCompressionEventHandler(object sender, EncoderCompressionEventArgs e);

    /// <summary>The process-wide decoder list; the first decoder that accepts a stream reads it.</summary>
    public static class RegisteredDecoders
    {
        public static readonly List<ImageDecoder> Decoders = new List<ImageDecoder>
        {
            new TiffDecoder(), new JpegDecoder(), new PngDecoder(), new GifDecoder(), new BmpDecoder()
        };

        public static ImageDecoder GetDecoder(Stream stream)
        {
            foreach (ImageDecoder d in Decoders)
                if (d.IsValidFormat(stream))
                    return d;
            return null;
        }

        public static ImageInfo GetImageInfo(string fileName)
        {
            using (var fs = new FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                ImageDecoder d = GetDecoder(fs);
                if (d == null)
                    throw new NotSupportedException("No registered decoder reads " + fileName);
                return d.GetImageInfo(fs);
            }
        }
    }

    /// <summary>Single-frame decoder through System.Drawing.</summary>
    public abstract class GdiDecoder : ImageDecoder
    {
        readonly byte[][] magics;
        protected GdiDecoder(params byte[][] magics) { this.magics = magics; }

        public override bool IsValidFormat(Stream stream) { return StartsWith(stream, magics); }

        public override ImageInfo GetImageInfo(Stream stream) { return new ImageInfo { FrameCount = 1 }; }

        /// <summary>
        /// The progress handler is ignored here, whereas Atalasoft's decoders report reading
        /// progress through it.
        /// </summary>
        public override AtalaImage Read(Stream stream, ProgressEventHandler progress)
        {
            var bmp = new Bitmap(new MemoryStream(AllBytes(stream)));
            return new AtalaImage(bmp, bmp.HorizontalResolution, bmp.VerticalResolution);
        }
    }

    public class JpegDecoder : GdiDecoder { public JpegDecoder() : base(new byte[] { 0xFF, 0xD8 }) { } }
    public class PngDecoder : GdiDecoder { public PngDecoder() : base(new byte[] { 0x89, (byte)'P', (byte)'N', (byte)'G' }) { } }
    public class GifDecoder : GdiDecoder { public GifDecoder() : base(new byte[] { (byte)'G', (byte)'I', (byte)'F', (byte)'8' }) { } }
    public class BmpDecoder : GdiDecoder { public BmpDecoder() : base(new byte[] { (byte)'B', (byte)'M' }) { } }

    /// <summary>Single-frame encoder through System.Drawing.</summary>
    public abstract class GdiEncoder : ImageEncoder
    {
        readonly ImageFormat format;
        protected GdiEncoder(ImageFormat format) { this.format = format; }

        protected virtual EncoderParameters Parameters { get { return null; } }

        public override void Save(Stream stream, AtalaImage image)
        {
            ImageCodecInfo codec = ImageCodecInfo.GetImageEncoders().First(c => c.FormatID == format.Guid);
            image.Bitmap.SetResolution((float)image.Resolution.X, (float)image.Resolution.Y);
            image.Bitmap.Save(stream, codec, Parameters);
        }
    }

    public class JpegEncoder : GdiEncoder
    {
        public JpegEncoder() : base(ImageFormat.Jpeg) { }
        public int Quality { get; set; } = 80;

        protected override EncoderParameters Parameters
        {
            get
            {
                var p = new EncoderParameters(1);
                p.Param[0] = new EncoderParameter(System.Drawing.Imaging.Encoder.Quality, (long)Quality);
                return p;
            }
        }

        public override void Save(Stream stream, AtalaImage image)
        {
            // JPEG holds no 1-bit pages: those are widened to 24 bits first.
            if (image.PixelFormat == PixelFormat.Pixel1bppIndexed)
                image = new AtalaImage(Raster.To24(image.Bitmap), image.Resolution.X, image.Resolution.Y);
            base.Save(stream, image);
        }
    }

    public class PngEncoder : GdiEncoder { public PngEncoder() : base(ImageFormat.Png) { } }
    public class GifEncoder : GdiEncoder { public GifEncoder() : base(ImageFormat.Gif) { } }
    public class BmpEncoder : GdiEncoder { public BmpEncoder() : base(ImageFormat.Bmp) { } }
}
