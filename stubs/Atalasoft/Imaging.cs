// Stand-in for the Atalasoft imaging SDK (namespace Atalasoft.Imaging), written from FileClient's calls.
// An AtalaImage holds a System.Drawing bitmap and its resolution; decoding goes through RegisteredDecoders.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using Atalasoft.Imaging.Codec;

namespace Atalasoft.Imaging
{
    public enum PixelFormat { Pixel1bppIndexed, Pixel24bppBgr }

    public enum ResolutionUnit { DotsPerInch }

    public struct Dpi
    {
        public Dpi(double x, double y, ResolutionUnit units) { X = x; Y = y; Units = units; }
        public double X { get; set; }
        public double Y { get; set; }
        public ResolutionUnit Units { get; set; }
    }

    public delegate void ProgressEventHandler(object sender, EventArgs e);

    public class AtalaImage : IDisposable
    {
        internal Bitmap Bitmap;

        internal AtalaImage(Bitmap bitmap, double dpiX, double dpiY)
        {
            Bitmap = bitmap;
            Resolution = new Dpi(dpiX > 0 ? dpiX : 96, dpiY > 0 ? dpiY : 96, ResolutionUnit.DotsPerInch);
        }

        public AtalaImage(Stream stream) : this(stream, 0) { }

        public AtalaImage(Stream stream, int frame)
        {
            ImageDecoder decoder = RegisteredDecoders.GetDecoder(stream);
            if (decoder == null)
                throw new NotSupportedException("No registered decoder reads this image.");
            AtalaImage img = decoder is MultiFramedImageDecoder mf ? mf.Read(stream, frame, null)
                : frame == 0 ? decoder.Read(stream, null) : throw new ArgumentOutOfRangeException(nameof(frame));
            Bitmap = img.Bitmap;
            Resolution = img.Resolution;
        }

        public PixelFormat PixelFormat
        {
            // Every format other than 1-bit indexed is reported as Pixel24bppBgr in this stub,
            // even for 8-bit or 32-bit bitmaps, whereas Atalasoft's PixelFormat has a separate
            // member for each format.
            get { return Bitmap.PixelFormat == System.Drawing.Imaging.PixelFormat.Format1bppIndexed ? PixelFormat.Pixel1bppIndexed : PixelFormat.Pixel24bppBgr; }
        }

        public int ColorDepth { get { return System.Drawing.Image.GetPixelFormatSize(Bitmap.PixelFormat); } }
        public int Width { get { return Bitmap.Width; } }
        public int Height { get { return Bitmap.Height; } }
        public Dpi Resolution { get; set; }

        public void Save(string fileName, ImageEncoder encoder)
        {
            using (var fs = new FileStream(fileName, FileMode.Create, FileAccess.Write))
                encoder.Save(fs, this);
        }

        public void Dispose() { Bitmap.Dispose(); }
    }

    public class ImageCollection : List<AtalaImage>
    {
        public ImageCollection() { }

        /// <summary>Reads every frame of the stream.</summary>
        public ImageCollection(Stream stream)
        {
            ImageDecoder decoder = RegisteredDecoders.GetDecoder(stream);
            if (decoder == null)
                throw new NotSupportedException("No registered decoder reads this image.");
            var mf = decoder as MultiFramedImageDecoder;
            int count = mf != null ? mf.GetFrameCount(stream) : 1;
            for (int i = 0; i < count; i++)
                Add(mf != null ? mf.Read(stream, i, null) : decoder.Read(stream, null));
        }
    }

    public class AtalaFileStream : FileStream
    {
        public AtalaFileStream(string path, FileMode mode, FileAccess access) : base(path, mode, access) { }
    }

    public class ImageSourceNode
    {
        public ImageSourceNode(AtalaImage image) { Image = image; }
        public AtalaImage Image { get; }
    }

    /// <summary>Hands out the frames of a list of files, in order.</summary>
    public class FileSystemImageSource
    {
        readonly List<KeyValuePair<string, int>> frames = new List<KeyValuePair<string, int>>();
        int acquired;

        public FileSystemImageSource(string[] fileNames, bool doAllFrames)
        {
            foreach (string f in fileNames)
            {
                int n = doAllFrames ? RegisteredDecoders.GetImageInfo(f).FrameCount : 1;
                for (int i = 0; i < n; i++)
                    frames.Add(new KeyValuePair<string, int>(f, i));
            }
        }

        public bool ImmediateUnload { get; set; }

        public void Reset() { LowLevelReset(); }

        public void Flush() { }

        protected virtual void LowLevelReset() { acquired = 0; }

        protected virtual ImageSourceNode LowLevelAcquire(int index)
        {
            acquired++;
            using (var fs = new FileStream(frames[index].Key, FileMode.Open, FileAccess.Read))
                return new ImageSourceNode(new AtalaImage(fs, frames[index].Value));
        }

        protected virtual bool LowLevelHasMoreImages() { return acquired < frames.Count; }
    }
}
