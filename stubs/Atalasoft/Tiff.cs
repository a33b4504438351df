// Stand-in for the Atalasoft imaging SDK (namespace Atalasoft.Imaging.Codec.Tiff), written from FileClient's calls.
// TIFF pages are read, encoded and combined through BitMiracle LibTiff.NET.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using BitMiracle.LibTiff.Classic;
using LT = BitMiracle.LibTiff.Classic;

namespace Atalasoft.Imaging.Codec.Tiff
{
    public enum TiffCompression { Default, Ccitt4, Adobe, Lzw, Flate }

    public class TiffCodecCompression : CodecCompression
    {
        public TiffCodecCompression(TiffCompression compression) { Compression = compression; }
        public TiffCompression Compression { get; }
    }

    public class TiffDecoder : MultiFramedImageDecoder
    {
        static LT.Tiff Open(Stream stream)
        {
            LT.Tiff t = LT.Tiff.ClientOpen("in", "r", new MemoryStream(AllBytes(stream)), new TiffStream());
            if (t == null)
                throw new InvalidDataException("Not a readable TIFF.");
            return t;
        }

        public override bool IsValidFormat(Stream stream)
        {
            return StartsWith(stream, new byte[] { (byte)'I', (byte)'I', 42, 0 }, new byte[] { (byte)'M', (byte)'M', 0, 42 });
        }

        public override int GetFrameCount(Stream stream)
        {
            using (LT.Tiff t = Open(stream))
                return t.NumberOfDirectories();
        }

        /// <summary>
        /// Only FrameCount is filled in this stub, while Atalasoft's ImageInfo also gives the
        /// image's size, colour depth and resolution.
        /// </summary>
        public override ImageInfo GetImageInfo(Stream stream) { return new ImageInfo { FrameCount = GetFrameCount(stream) }; }

        /// <summary>
        /// frameIndex is ignored in this stub, so every page gets the same info: the file's page
        /// count.
        /// </summary>
        public override ImageInfo GetImageInfo(Stream stream, int frameIndex) { return GetImageInfo(stream); }

        public override AtalaImage Read(Stream stream, ProgressEventHandler progress) { return Read(stream, 0, progress); }

        /// <summary>
        /// The progress handler is never raised in this stub, unlike Atalasoft, which reports
        /// decoding progress through it.
        /// </summary>
        public override AtalaImage Read(Stream stream, int frameIndex, ProgressEventHandler progress)
        {
            using (LT.Tiff t = Open(stream))
            {
                if (frameIndex < 0 || !t.SetDirectory((short)frameIndex))
                    throw new ArgumentOutOfRangeException(nameof(frameIndex));
                int w = t.GetField(TiffTag.IMAGEWIDTH)[0].ToInt();
                int h = t.GetField(TiffTag.IMAGELENGTH)[0].ToInt();
                int bps = t.GetField(TiffTag.BITSPERSAMPLE)?[0].ToInt() ?? 1;
                int spp = t.GetField(TiffTag.SAMPLESPERPIXEL)?[0].ToInt() ?? 1;
                double xr = t.GetField(TiffTag.XRESOLUTION)?[0].ToDouble() ?? 0;
                double yr = t.GetField(TiffTag.YRESOLUTION)?[0].ToDouble() ?? 0;
                Bitmap bmp;
                if (bps == 1 && spp == 1)
                {
                    bool minIsBlack = t.GetField(TiffTag.PHOTOMETRIC)?[0].ToInt() == (int)Photometric.MINISBLACK;
                    var rows = new byte[h][];
                    for (int y = 0; y < h; y++)
                    {
                        rows[y] = new byte[t.ScanlineSize()];
                        t.ReadScanline(rows[y], y);
                        if (minIsBlack)
                            for (int i = 0; i < rows[y].Length; i++) rows[y][i] = (byte)~rows[y][i];
                    }
                    bmp = Raster.FromBlackBits(w, h, rows);
                }
                else
                {
                    // Any page that is not 1-bit, grayscale and palette pages included, comes back
                    // as 24-bit RGB with alpha dropped in this stub, where Atalasoft keeps the
                    // TIFF's own pixel format.
                    var raster = new int[w * h];
                    t.ReadRGBAImageOriented(w, h, raster, Orientation.TOPLEFT);
                    bmp = Raster.FromRgba(w, h, raster);
                }
                return new AtalaImage(bmp, xr, yr);
            }
        }
    }

    public class TiffEncoder : MultiFramedImageEncoder
    {
        public int JpegQuality { get; set; } = 80;
        public TiffCompression Compression { get; set; } = TiffCompression.Default;
        public event EncoderCompressionEventHandler SetEncoderCompression;

        public override void Save(Stream stream, AtalaImage image) { Save(stream, new ImageCollection { image }); }

        public override void Save(Stream stream, ImageCollection images)
        {
            var ms = new MemoryStream();
            using (LT.Tiff t = LT.Tiff.ClientOpen("out", "w", ms, new TiffStream()))
            {
                for (int i = 0; i < images.Count; i++)
                    WritePage(t, images[i], i, images.Count);
            }
            byte[] bytes = ms.ToArray();
            stream.Write(bytes, 0, bytes.Length);
        }

        void WritePage(LT.Tiff t, AtalaImage img, int page, int pages)
        {
            var args = new EncoderCompressionEventArgs(img, new TiffCodecCompression(Compression));
            SetEncoderCompression?.Invoke(this, args);
            TiffCompression c = (args.Compression as TiffCodecCompression)?.Compression ?? Compression;
            bool bw = img.PixelFormat == PixelFormat.Pixel1bppIndexed;
            // Default and Ccitt4 give CCITT G4 for 1-bit pages; colour has no G4, so LZW.
            LT.Compression lc = c == TiffCompression.Lzw ? LT.Compression.LZW
                : c == TiffCompression.Adobe ? LT.Compression.ADOBE_DEFLATE
                : c == TiffCompression.Flate ? LT.Compression.DEFLATE
                : bw ? LT.Compression.CCITTFAX4 : LT.Compression.LZW;

            t.SetField(TiffTag.SUBFILETYPE, FileType.PAGE);
            t.SetField(TiffTag.IMAGEWIDTH, img.Width);
            t.SetField(TiffTag.IMAGELENGTH, img.Height);
            t.SetField(TiffTag.XRESOLUTION, img.Resolution.X);
            t.SetField(TiffTag.YRESOLUTION, img.Resolution.Y);
            t.SetField(TiffTag.RESOLUTIONUNIT, ResUnit.INCH);
            t.SetField(TiffTag.PLANARCONFIG, PlanarConfig.CONTIG);
            t.SetField(TiffTag.PAGENUMBER, page, pages);
            t.SetField(TiffTag.COMPRESSION, lc);
            t.SetField(TiffTag.ROWSPERSTRIP, img.Height);
            byte[][] rows;
            if (bw)
            {
                t.SetField(TiffTag.BITSPERSAMPLE, 1);
                t.SetField(TiffTag.SAMPLESPERPIXEL, 1);
                t.SetField(TiffTag.PHOTOMETRIC, Photometric.MINISWHITE);
                rows = Raster.BlackBits(img.Bitmap);
            }
            else
            {
                t.SetField(TiffTag.BITSPERSAMPLE, 8);
                t.SetField(TiffTag.SAMPLESPERPIXEL, 3);
                t.SetField(TiffTag.PHOTOMETRIC, Photometric.RGB);
                rows = Raster.Rgb24Rows(img.Bitmap);
            }
            for (int y = 0; y < rows.Length; y++)
                t.WriteScanline(rows[y], y);
            t.WriteDirectory();
        }
    }

    public class TiffPage
    {
        internal TiffPage(AtalaImage image) { Image = image; }
        internal AtalaImage Image { get; }
    }

    /// <summary>A TIFF's pages held decoded; saving encodes them again with the default compression.</summary>
    public class TiffDocument
    {
        public TiffDocument() { }

        /// <summary>
        /// Every page is decoded in full when the document is opened, whereas Atalasoft's
        /// TiffDocument keeps pages in their stored, compressed form.
        /// </summary>
        public TiffDocument(Stream stream)
        {
            var d = new TiffDecoder();
            int n = d.GetFrameCount(stream);
            for (int i = 0; i < n; i++)
                Pages.Add(new TiffPage(d.Read(stream, i)));
        }

        public List<TiffPage> Pages { get; } = new List<TiffPage>();

        public void Save(string fileName)
        {
            using (var fs = new FileStream(fileName, FileMode.Create, FileAccess.Write))
                Save(fs);
        }

        public void Save(Stream stream)
        {
            var images = new ImageCollection();
            foreach (TiffPage p in Pages)
                images.Add(p.Image);
            new TiffEncoder().Save(stream, images);
        }

        public static void Combine(string outputFile, string[] inputFiles)
        {
            var doc = new TiffDocument();
            foreach (string f in inputFiles)
                using (var fs = new FileStream(f, FileMode.Open, FileAccess.Read))
                    doc.Pages.AddRange(new TiffDocument(fs).Pages);
            doc.Save(outputFile);
        }
    }
}
