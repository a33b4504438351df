// Stand-in for the Atalasoft imaging SDK (namespace Atalasoft.Imaging.Codec.Pdf), written from FileClient's calls.
// PDF writing and page counts go through PDFsharp; rasterising a page through Debian's pdftoppm and
// taking out a page's images through pdfimages (both poppler-utils).
using System;
using System.Collections.Generic;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using PdfSharp.Drawing;
using PdfSharp.Pdf.Content;
using PdfSharp.Pdf.Content.Objects;
using PdfSharp.Pdf.IO;
using PS = PdfSharp.Pdf;

namespace Atalasoft.Imaging.Codec.Pdf
{
    public enum PdfCompressionType { Default, Jpeg2000, Flate, RunLength, Jbig2 }

    public class PdfCodecCompression : CodecCompression
    {
        public PdfCodecCompression(PdfCompressionType compression) { Compression = compression; }
        public PdfCompressionType Compression { get; }
    }

    /// <summary>Writes each image as one page sized by its resolution.</summary>
    public class PdfEncoder : MultiFramedImageEncoder
    {
        public int JpegQuality { get; set; } = 80;
        public event EncoderCompressionEventHandler SetEncoderCompression;

        public override void Save(Stream stream, AtalaImage image) { Save(stream, new ImageCollection { image }); }

        public override void Save(Stream stream, ImageCollection images)
        {
            var doc = new PS.PdfDocument();
            foreach (AtalaImage img in images)
            {
                var args = new EncoderCompressionEventArgs(img, new PdfCodecCompression(PdfCompressionType.Default));
                SetEncoderCompression?.Invoke(this, args);
                // Jbig2 and RunLength both take the lossless PNG path below in this stub, so no
                // JBIG2 or run-length stream is written, as Atalasoft would write one.
                PdfCompressionType c = (args.Compression as PdfCodecCompression)?.Compression ?? PdfCompressionType.Default;
                // Colour pages go in as JPEG for Default (and for Jpeg2000, which PDFsharp cannot write);
                // 1-bit pages and Flate/RunLength go in losslessly.
                bool jpeg = img.PixelFormat != PixelFormat.Pixel1bppIndexed
                    && (c == PdfCompressionType.Default || c == PdfCompressionType.Jpeg2000);
                var ms = new MemoryStream();
                if (jpeg)
                    new JpegEncoder { Quality = JpegQuality }.Save(ms, img);
                else
                    img.Bitmap.Save(ms, ImageFormat.Png);
                ms.Position = 0;
                PS.PdfPage page = doc.AddPage();
                page.Width = XUnit.FromPoint(img.Width * 72.0 / img.Resolution.X);
                page.Height = XUnit.FromPoint(img.Height * 72.0 / img.Resolution.Y);
                using (XImage xi = XImage.FromStream(ms))
                using (XGraphics g = XGraphics.FromPdfPage(page))
                    g.DrawImage(xi, 0, 0, page.Width.Point, page.Height.Point);
            }
            doc.Save(stream, false);
        }
    }

    /// <summary>Rasterises pages at Resolution dpi through pdftoppm; 0 is "not set", pdftoppm's own default of 150 dpi.</summary>
    public class PdfDecoder : MultiFramedImageDecoder
    {
        public int Resolution { get; set; } = 96;

        public override bool IsValidFormat(Stream stream) { return StartsWith(stream, new byte[] { (byte)'%', (byte)'P', (byte)'D', (byte)'F' }); }

        public override int GetFrameCount(Stream stream)
        {
            return PdfReader.Open(new MemoryStream(AllBytes(stream)), PS.IO.PdfDocumentOpenMode.Import).PageCount;
        }

        /// <summary>
        /// Only FrameCount is filled in this stub, while Atalasoft's ImageInfo also carries the
        /// image's size, colour depth and resolution.
        /// </summary>
        public override ImageInfo GetImageInfo(Stream stream) { return new ImageInfo { FrameCount = GetFrameCount(stream) }; }

        /// <summary>
        /// frameIndex is ignored in this stub, so every page gets the same info: the document's
        /// page count.
        /// </summary>
        public override ImageInfo GetImageInfo(Stream stream, int frameIndex) { return GetImageInfo(stream); }

        public override AtalaImage Read(Stream stream, ProgressEventHandler progress) { return Read(stream, 0, progress); }

        /// <summary>
        /// The progress handler is never raised in this stub, unlike Atalasoft, which reports
        /// decoding progress through it.
        /// </summary>
        public override AtalaImage Read(Stream stream, int frameIndex, ProgressEventHandler progress)
        {
            int dpi = Resolution == 0 ? 150 : Resolution;
            if (dpi <= 0)
                throw new InvalidOperationException("The PDF decoder's Resolution must be positive to rasterise a page.");
            return new AtalaImage(Poppler.Rasterize(AllBytes(stream), frameIndex + 1, dpi), dpi, dpi);
        }
    }

    public class Document : IDisposable
    {
        internal readonly byte[] Bytes;

        public Document(Stream stream)
        {
            Bytes = ImageDecoder.AllBytes(stream);
            PS.PdfDocument doc = PdfReader.Open(new MemoryStream(Bytes), PS.IO.PdfDocumentOpenMode.Import);
            for (int i = 0; i < doc.PageCount; i++)
                Pages.Add(new Page(this, doc.Pages[i], i + 1));
        }

        public List<Page> Pages { get; } = new List<Page>();

        public void Dispose() { }
    }

    public class Page
    {
        readonly Document owner;
        readonly PS.PdfPage page;
        readonly int number;

        internal Page(Document owner, PS.PdfPage page, int number) { this.owner = owner; this.page = page; this.number = number; }

        public double Width { get { return page.Width.Point; } }
        public double Height { get { return page.Height.Point; } }

        // Operators that put marks on the page besides an image: painting, text, shading, inline images, forms.
        static readonly HashSet<string> Marks = new HashSet<string>
        {
            "S", "s", "f", "F", "f*", "B", "B*", "b", "b*", "sh", "Tj", "TJ", "'", "\"", "BI", "Do"
        };

        /// <summary>True when the page's content marks the page with one image and nothing else.</summary>
        public bool SingleImageOnly
        {
            get
            {
                int images = 0;
                bool other = false;
                Walk(ContentReader.ReadContent(page), ref images, ref other);
                return images == 1 && !other;
            }
        }

        void Walk(CSequence seq, ref int images, ref bool other)
        {
            foreach (CObject o in seq)
            {
                if (o is CSequence inner)
                    Walk(inner, ref images, ref other);
                else if (o is COperator op)
                {
                    string name = op.OpCode.Name;
                    if (name == "Do" && op.Operands.Count == 1 && op.Operands[0] is CName n
                        && page.Resources.Elements.GetDictionary("/XObject")?.Elements.GetDictionary(n.Name)?.Elements.GetName("/Subtype") == "/Image")
                        images++;
                    else if (Marks.Contains(name))
                        other = true;
                }
            }
        }

        public ExtractedImageInfo[] ExtractImages()
        {
            return Poppler.Images(owner.Bytes, number).Select(i => new ExtractedImageInfo(i)).ToArray();
        }
    }

    public class ExtractedImageInfo
    {
        internal ExtractedImageInfo(AtalaImage image) { Image = image; }
        public AtalaImage Image { get; }
    }
}
