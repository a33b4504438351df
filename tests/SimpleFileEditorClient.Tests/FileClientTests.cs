/*
 * Exercises FileClient page operations on TIFF, PDF and single-page image files built by
 * TestFiles, which a test instance creates and Dispose removes again. The client comes from
 * TestFiles.NewClient because the parameterless constructor throws LicenseException. Pages are
 * told apart by width: page n of a built file is expected to be TestFiles.PageWidth(n) pixels, or
 * TestFiles.PdfWidth(n) points in a PDF, so order checks compare widths. Most operations return a
 * bool, and StatusMessage is passed as the assertion message.
 */
using System;
using System.IO;
using System.Linq;
using Atalasoft.Licensing;
using Simple.FileEditor.Client;
using Xunit;

namespace SimpleFileEditorClient.Tests
{
    public class FileClientTests : System.IDisposable
    {
        /// <summary>
        /// xUnit makes a new instance per test, so each test has its own files and client.
        /// </summary>
        readonly TestFiles f = new TestFiles();
        readonly FileClient fc = TestFiles.NewClient();

        public void Dispose() { f.Dispose(); }

        [Fact]
        public void NewFileClient_IsRefusedByTheImagingLicence()
        {
            Assert.Throws<LicenseException>(() => new FileClient());
        }

        [Theory]
        [InlineData("tif", "tif", 5)]
        [InlineData("pdf", "pdf", 3)]
        [InlineData("jpg", "tif", 3)]
        public void AppendFiles_AddsTheSourcePagesAfterTheDestination(string src, string dst, int pages)
        {
            // Page counts add up: 3 TIFF + 2 = 5, 1 PDF + 2 = 3, and one JPEG appended to a 2-page
            // TIFF gives 3.
            string source = src == "tif" ? f.Tiff("s.tif", 3) : src == "pdf" ? f.Pdf("s.pdf", 1) : f.Image("s.jpg");
            string dest = dst == "tif" ? f.Tiff("d.tif", 2) : f.Pdf("d.pdf", 2);

            Assert.True(fc.AppendFiles(source, dest), fc.StatusMessage);

            Assert.Equal(pages, fc.GetPageCount(dest));
        }

        [Fact]
        public void AppendFiles_OfTwoSinglePageImages_KeepsTheDestination()
        {
            string dest = f.Image("d.jpg");
            byte[] before = File.ReadAllBytes(dest);

            // With two single-page images there is nothing to append to, so the call fails and the
            // destination bytes stay the same.
            Assert.False(fc.AppendFiles(f.Image("s.jpg"), dest));

            Assert.Equal(before, File.ReadAllBytes(dest));
        }

        [Fact]
        public void ExportSelectedFiles_PutsEveryPageIntoAMultiPageDestination()
        {
            string dest = f.P("out.pdf");

            // The 2 TIFF pages plus the single PNG give 3 PDF pages.
            Assert.True(fc.ExportSelectedFiles(new[] { f.Tiff("a.tif", 2), f.Image("b.png") }, dest, true, false), fc.StatusMessage);

            Assert.Equal(3, TestFiles.PdfPages(dest));
        }

        [Fact]
        public void ExportFile_ToASinglePageType_WritesNumberedPages()
        {
            // A single-page type gets one file per page with a four-digit number after a hyphen.
            Assert.True(fc.ExportFile(f.Tiff("a.tif", 2), f.P("out.png"), true, false), fc.StatusMessage);

            Assert.Equal(TestFiles.PageWidth(1), TestFiles.Width(f.P("out-0001.png")));
            Assert.Equal(TestFiles.PageWidth(2), TestFiles.Width(f.P("out-0002.png")));
        }

        [Fact]
        public void ConvertFiles_TiffToPdfAndBack_KeepsThePages()
        {
            string tif = f.Tiff("a.tif", 2);

            // Conversion replaces the source with a file of the same base name and the new
            // extension.
            Assert.True(fc.ConvertFiles(new[] { tif }, "pdf"), fc.StatusMessage);
            Assert.False(File.Exists(tif));
            Assert.Equal(2, TestFiles.PdfPages(f.P("a.pdf")));

            Assert.True(fc.ConvertFiles(new[] { f.P("a.pdf") }, "tif"), fc.StatusMessage);
            Assert.False(File.Exists(f.P("a.pdf")));
            // Converting back recreates a.tif at its old path, with both original page widths.
            Assert.Equal(new[] { TestFiles.PageWidth(1), TestFiles.PageWidth(2) }, TestFiles.TiffPages(tif).Select(p => p.Width));
        }

        [Fact]
        public void ConvertFiles_VectorPdfWithNoResolutionSet_RendersAtPdftoppmsDefault()
        {
            string pdf = f.Pdf("a.pdf", 1);

            Assert.True(fc.ConvertFiles(new[] { pdf }, "tif"), fc.StatusMessage);

            // With no resolution set, a vector page renders at 150 dpi, so its width in points
            // times 150/72 is rounded up; a 72-point page would be 150 pixels.
            Assert.Equal(new[] { (int)System.Math.Ceiling(TestFiles.PdfWidth(1) * 150 / 72) }, TestFiles.TiffPages(f.P("a.tif")).Select(p => p.Width));
        }

        [Fact]
        public void PdfDecoder_AResolutionChosenForOnePage_LeavesTheSetOneForTheNext()
        {
            var pdfd = new AdvancedPdfDecoder { Resolution = 100 };
            // Only the page whose width matches page 1 asks for 50 dpi; the next read must fall
            // back to the decoder's own 100.
            pdfd.PreRaster += (s, e) => { if (e.PdfWidth == TestFiles.PdfWidth(1)) e.Resolution = 50; };

            using (var stream = File.OpenRead(f.Pdf("a.pdf", 2)))
            {
                Assert.Equal(50, pdfd.Read(stream, 0, null).Resolution.X);
                Assert.Equal(100, pdfd.Read(stream, 1, null).Resolution.X);
            }
        }

        [Fact]
        public void ConvertFiles_ToASinglePageType_WritesTheImageBesideTheOriginal()
        {
            string png = f.Image("a.png");

            Assert.True(fc.ConvertFiles(new[] { png }, "jpg"), fc.StatusMessage);

            // The source is 120 pixels wide, and even a single page gets the -0001 suffix.
            Assert.Equal(120, TestFiles.Width(f.P("a-0001.jpg")));
            Assert.False(File.Exists(png));
        }

        [Fact]
        public void ConvertTiffFile_ReencodesEveryPageOverALongerFile()
        {
            string dest = f.P("out.tif");
            // A 1 MiB file of zeros already sits at the destination, so the later length check
            // proves it was overwritten rather than written into.
            File.WriteAllBytes(dest, new byte[1 << 20]);

            Assert.True(fc.ConvertTiffFile(f.Tiff("a.tif", 2), dest), fc.StatusMessage);

            Assert.True(new FileInfo(dest).Length < 1 << 20);
            // TIFF compression 4 is CCITT G4 (the 1-bit page), 5 is LZW (the colour page).
            Assert.Equal(new[] { 4, 5 }, TestFiles.TiffPages(dest).Select(p => (int)p.Compression));
        }

        [Theory]
        [InlineData("tif")]
        [InlineData("pdf")]
        public void SplitFile_WritesNumberedFilesOfFileSizePages(string type)
        {
            string src = type == "tif" ? f.Tiff("a.tif", 3) : f.Pdf("a.pdf", 3);

            // With 2 pages per part, 3 pages split into parts of 2 and 1, numbered with the "_"
            // separator and four digits.
            string[] parts = fc.SplitFile(src, f.P("part." + type), "_", 4, 2);

            Assert.Equal(new[] { f.P("part_0001." + type), f.P("part_0002." + type) }, parts);
            Assert.Equal(new[] { 2, 1 }, parts.Select(p => fc.GetPageCount(p)));
        }

        [Theory]
        [InlineData("tif")]
        [InlineData("pdf")]
        [InlineData("txt")]
        public void MergeFile_CombinesTheSourcesAndRemovesThem(string type)
        {
            string[] src;
            if (type == "txt")
            {
                File.WriteAllText(f.P("a.txt"), "one\n");
                File.WriteAllText(f.P("b.txt"), "two\n");
                src = new[] { f.P("a.txt"), f.P("b.txt") };
            }
            else
                src = type == "tif" ? new[] { f.Tiff("a.tif", 2), f.Tiff("b.tif", 1) } : new[] { f.Pdf("a.pdf", 2), f.Pdf("b.pdf", 1) };
            string dest = f.P("out." + type);

            Assert.True(fc.MergeFile(src, dest), fc.StatusMessage);

            if (type == "txt")
                Assert.Equal("one\ntwo\n", File.ReadAllText(dest));
            else
                Assert.Equal(3, fc.GetPageCount(dest));
            // Merging deletes every source.
            Assert.DoesNotContain(src, File.Exists);
        }

        [Theory]
        [InlineData("tif")]
        [InlineData("pdf")]
        public void InsertPages_PutsTheSourceBeforeThePage(string type)
        {
            string dest = type == "tif" ? f.Tiff("d.tif", 3) : f.Pdf("d.pdf", 3);
            string src = type == "tif" ? f.Tiff("s.tif", 2) : f.Pdf("s.pdf", 2);

            Assert.True(fc.InsertPages(src, dest, 2), fc.StatusMessage);

            if (type == "tif")
                Assert.Equal(new[] { 1, 1, 2, 2, 3 }.Select(TestFiles.PageWidth), TestFiles.TiffPages(dest).Select(p => p.Width));
            else
                Assert.Equal(new[] { 1, 1, 2, 2, 3 }.Select(TestFiles.PdfWidth), Enumerable.Range(0, 5).Select(i => TestFiles.PdfPageWidth(dest, i)));
        }

        [Fact]
        public void ReplacePDFPage_SwapsOnePage()
        {
            string dest = f.Pdf("d.pdf", 3);

            // Source page 4 replaces destination page 2, both counted from 1.
            Assert.True(fc.ReplacePDFPage(f.Pdf("s.pdf", 4), dest, 4, 2), fc.StatusMessage);

            Assert.Equal(new[] { 1, 4, 3 }.Select(TestFiles.PdfWidth), Enumerable.Range(0, 3).Select(i => TestFiles.PdfPageWidth(dest, i)));
        }

        [Theory]
        [InlineData(false, 0, 8)]
        [InlineData(true, 200, 1)]
        public void SaveTiffPage_WritesOnePageOverALongerFile(bool convert, int dpi, int bits)
        {
            string dest = f.P("out.tif");
            File.WriteAllBytes(dest, new byte[1 << 20]);
            // The option is set before the save; in the converting case the page comes out 1-bit.
            fc.SetColorConvertOption(1);

            Assert.True(fc.SaveTiffPage(f.Tiff("a.tif", 2), dest, 2, dpi, dpi, convert), fc.StatusMessage);

            Assert.True(new FileInfo(dest).Length < 1 << 20);
            // Converting at 200 dpi from the 100 dpi source doubles the width; without conversion
            // page 2 keeps its 8 bits and size.
            Assert.Equal(new[] { (TestFiles.PageWidth(2) * (convert ? 2 : 1), bits) }, TestFiles.TiffPages(dest).Select(p => (p.Width, p.Bits)));
        }

        [Fact]
        public void SavePDFPage_WritesOnePage()
        {
            string dest = f.P("out.pdf");

            // Page numbers here count from 1, so 3 is the last page.
            Assert.True(fc.SavePDFPage(f.Pdf("a.pdf", 3), dest, 3), fc.StatusMessage);

            Assert.Equal(1, TestFiles.PdfPages(dest));
            Assert.Equal(TestFiles.PdfWidth(3), TestFiles.PdfPageWidth(dest, 0));
        }

        [Fact]
        public void SaveImageAs_ConvertsOnePageToTheDestinationType()
        {
            string dest = f.P("out.png");

            Assert.True(fc.SaveImageAs(f.Tiff("a.tif", 2), dest, 2), fc.StatusMessage);

            Assert.Equal(TestFiles.PageWidth(2), TestFiles.Width(dest));
        }

        [Theory]
        [InlineData("tif", "tif")]
        [InlineData("pdf", "pdf")]
        [InlineData("tif", "pdf")]
        public void SavePagesAs_KeepsTheChosenPagesInOrder(string type, string destType)
        {
            string src = type == "tif" ? f.Tiff("a.tif", 3) : f.Pdf("a.pdf", 3);
            string dest = f.P("out." + destType);

            // These indices count from 0, so { 2, 0 } means pages 3 and 1, kept in that order.
            Assert.True(fc.SavePagesAs(src, dest, new[] { 2, 0 }), fc.StatusMessage);

            if (destType == "tif")
                Assert.Equal(new[] { 3, 1 }.Select(TestFiles.PageWidth), TestFiles.TiffPages(dest).Select(p => p.Width));
            else if (type == "tif")  // each 100 dpi page becomes a PDF page of its width in points
                Assert.Equal(new[] { 3, 1 }.Select(n => Math.Round(TestFiles.PageWidth(n) * 0.72, 2)), new[] { 0, 1 }.Select(i => Math.Round(TestFiles.PdfPageWidth(dest, i), 2)));
            else
                Assert.Equal(new[] { 3, 1 }.Select(TestFiles.PdfWidth), new[] { 0, 1 }.Select(i => TestFiles.PdfPageWidth(dest, i)));
        }

        [Theory]
        [InlineData("a.tif", 3)]
        [InlineData("a.pdf", 2)]
        [InlineData("a.jpg", 1)]
        public void GetPageCount_CountsThePages(string name, int pages)
        {
            string path = name.EndsWith("tif") ? f.Tiff(name, 3) : name.EndsWith("pdf") ? f.Pdf(name, 2) : f.Image(name);

            Assert.Equal(pages, fc.GetPageCount(path));
        }

        [Theory]
        [InlineData(false, true)]
        [InlineData(true, false)]
        public void IsNativePDFPage_IsFalseForAPageOfOneImage(bool imageOnly, bool native)
        {
            // Page 2 of the PDF is native only when it was built from content rather than a single
            // image.
            Assert.Equal(native, fc.IsNativePDFPage(f.Pdf("a.pdf", 2, imageOnly), 2));
        }
    }
}
