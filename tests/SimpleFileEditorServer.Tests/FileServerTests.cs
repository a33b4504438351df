/*
 * Exercises FileServer on real files. Each test gets a fresh TestImages folder and a FileServer on
 * which New has already been called, writes its inputs with LibTiff or System.Drawing, runs one
 * server operation, and reopens the output with TestImages.Read. It then compares compression, bit
 * depth and decoded pixels. Success is asserted on the boolean result, with StatusMessage shown as
 * the failure text; failures are checked through StatusMessage itself. Quality tests are relative:
 * they save the same input at two JPEG qualities and only require the lower one to be worse or
 * smaller.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Text;
using BitMiracle.LibTiff.Classic;
using Simple.FileEditor;
using Simple.FileEditor.Server;
using Xunit;

public class FileServerTests : IDisposable
{
    readonly TestImages img = new TestImages();
    /// <summary>
    /// xUnit builds a new class instance per test, so each test has its own server and folder.
    /// </summary>
    readonly FileServer fs = new FileServer();

    public FileServerTests() { fs.New(); }
    public void Dispose() { img.Dispose(); }

    [Fact]
    public void GetPageCount_CountsTiffDirectories_AndRefusesAFileItCannotOpen()
    {
        // The pages are bitonal, RGB and bitonal, so three directories give 3. A missing file
        // raises a plain Exception whose message holds the exact path.
        Assert.Equal(3, fs.GetPageCount(img.Tiff("three.tif", true, false, true)));
        Assert.Equal("Cannot open source file: " + img.P("missing.tif"),
            Assert.Throws<Exception>(() => fs.GetPageCount(img.P("missing.tif"))).Message);
    }

    /// <summary>
    /// SetJpegQuality always gets (80, 1, colorComp) here. The cases show that value 3 turns a
    /// converted colour page into JPEG.
    /// </summary>
    [Theory]
    // page, ConvertPages, colour compression type for SetJpegQuality, expected compression, largest colour error
    [InlineData(2, false, 3, Compression.LZW, 0)]            // as it is
    [InlineData(1, true, 3, Compression.CCITTFAX4, 0)]       // black and white to G4
    [InlineData(2, true, 3, Compression.JPEG, 40)]           // colour per ColorCompression (JPEG)
    public void SaveTiffPage_WritesThatPageAlone(int page, bool convert, int colorComp, Compression expected, int tolerance)
    {
        // Page 1 is bitonal and page 2 is RGB LZW. SaveTiffPage takes one-based pages, so page - 1
        // indexes Read's array.
        string src = img.Tiff("three.tif", true, false, true);
        string dest = img.P("page.tif");
        fs.SetJpegQuality(80, 1, colorComp);

        Assert.True(fs.SaveTiffPage(src, dest, page, 0, 0, convert), fs.StatusMessage);

        var outPages = TestImages.Read(dest);
        Assert.Single(outPages);
        Assert.Equal(expected, outPages[0].comp);
        // A tolerance of 0 demands identical pixels. The JPEG case allows any channel to be off by
        // up to 40 because JPEG is lossy.
        Assert.InRange(TestImages.MaxDiff(TestImages.Read(src)[page - 1].rgba, outPages[0].rgba), 0, tolerance);
    }

    [Fact]
    public void SaveTiffPage_ToJpegPages_UsesJpegQuality()
    {
        string src = img.Tiff("three.tif", true, false, true);
        // The same colour page is saved twice with only the quality changed. The worst channel
        // error at 30 must be strictly larger than at 95.
        fs.SetJpegQuality(95, 1, 3);
        Assert.True(fs.SaveTiffPage(src, img.P("hi.tif"), 2, 0, 0, true), fs.StatusMessage);
        fs.SetJpegQuality(30, 1, 3);
        Assert.True(fs.SaveTiffPage(src, img.P("lo.tif"), 2, 0, 0, true), fs.StatusMessage);

        int[] page = TestImages.Read(src)[1].rgba;
        int hi = TestImages.MaxDiff(page, TestImages.Read(img.P("hi.tif"))[0].rgba), lo = TestImages.MaxDiff(page, TestImages.Read(img.P("lo.tif"))[0].rgba);
        Assert.True(lo > hi, $"largest colour error: {lo} at quality 30, {hi} at quality 95");
    }

    [Fact]
    public void ConvertTiffFile_RecompressesEveryPage()
    {
        string src = img.Tiff("three.tif", true, false, true);
        string dest = img.P("conv.tif");

        // With no page argument the whole file is converted. The expected compressions show
        // bitonal pages going to G4 and the colour page staying LZW, each pixel-identical to its
        // source.
        Assert.True(fs.ConvertTiffFile(src, dest), fs.StatusMessage);

        var inPages = TestImages.Read(src);
        var outPages = TestImages.Read(dest);
        Assert.Equal(new[] { Compression.CCITTFAX4, Compression.LZW, Compression.CCITTFAX4 }, outPages.Select(p => p.comp).ToArray());
        for (int i = 0; i < 3; i++) Assert.Equal(0, TestImages.MaxDiff(inPages[i].rgba, outPages[i].rgba));
    }

    [Fact]
    public void SaveImageAs_TiffPageToTiff()
    {
        string src = img.Tiff("three.tif", true, false, true);
        string dest = img.P("p2.tif");

        Assert.True(fs.SaveImageAs(src, dest, 2), fs.StatusMessage);

        // Page 2 is the RGB page, at index 1 in Read's array.
        Assert.Equal(0, TestImages.MaxDiff(TestImages.Read(src)[1].rgba, TestImages.Read(dest).Single().rgba));
    }

    [Fact]
    public void SaveImageAs_TiffPageToJpeg_WritesThatPage()
    {
        string src = img.Tiff("three.tif", true, false, true);
        string dest = img.P("p2.jpg");

        Assert.True(fs.SaveImageAs(src, dest, 2), fs.StatusMessage);

        using (var jpg = new Bitmap(dest))
            Assert.InRange(jpg.GetPixel(20, 15).B, 100, 156); // page 2's blue is 128; page 1 is black there
    }

    [Fact]
    public void SaveImageAs_GifToTiff_KeepsThePixels()
    {
        string gif = img.P("a.gif"), dest = img.P("a.tif");
        // The GIF is made from the PNG by System.Drawing, which maps it to a palette. The test
        // therefore compares against the GIF's own pixels, not the PNG's.
        using (var png = new Bitmap(img.Png("a.png"))) png.Save(gif, ImageFormat.Gif);

        // Page 0 is passed for a single-image source.
        Assert.True(fs.SaveImageAs(gif, dest, 0), fs.StatusMessage);

        int[] rgba = TestImages.Read(dest).Single().rgba;
        using (var g = new Bitmap(gif))
            for (int i = 0; i < rgba.Length; i++)
                Assert.Equal(g.GetPixel(i % TestImages.W, i / TestImages.W).ToArgb(), Color.FromArgb(Tiff.GetR(rgba[i]), Tiff.GetG(rgba[i]), Tiff.GetB(rgba[i])).ToArgb());
    }

    [Fact]
    public void SaveImageAs_PngToTiff_IsRgbLzwWithTheSamePixels()
    {
        string png = img.Png("a.png");
        string dest = img.P("a.tif");
        img.Tiff("ref.tif", false); // the same gradient, written by LibTiff

        Assert.True(fs.SaveImageAs(png, dest, 0), fs.StatusMessage);

        var page = TestImages.Read(dest).Single();
        Assert.Equal(Compression.LZW, page.comp);
        Assert.Equal(8, page.bps);
        // The saved page must match exactly a LibTiff-written RGB page of the same gradient.
        Assert.Equal(0, TestImages.MaxDiff(TestImages.Read(img.P("ref.tif"))[0].rgba, page.rgba));
    }

    [Fact]
    public void SaveImageAs_ToJpeg_UsesJpegQuality()
    {
        string png = img.Png("a.png");
        fs.SetJpegQuality(95, 1, 3);
        Assert.True(fs.SaveImageAs(png, img.P("hi.jpg"), 0), fs.StatusMessage);
        fs.SetJpegQuality(5, 1, 3);
        Assert.True(fs.SaveImageAs(png, img.P("lo.jpg"), 0), fs.StatusMessage);

        byte[] hi = File.ReadAllBytes(img.P("hi.jpg")), lo = File.ReadAllBytes(img.P("lo.jpg"));
        // 0xFF 0xD8 is the JPEG start-of-image marker, so the .jpg name really produced JPEG.
        Assert.Equal(new byte[] { 0xFF, 0xD8 }, hi.Take(2));
        Assert.True(lo.Length < hi.Length, $"quality 5 gave {lo.Length} bytes, quality 95 gave {hi.Length}");
    }

    [Fact]
    public void GetMD5HashFromFile_GivesLowerCaseHex()
    {
        string f = img.P("abc.txt");
        File.WriteAllBytes(f, Encoding.ASCII.GetBytes("abc"));
        // This is the standard MD5 value of "abc". The assertion also fixes lower-case hex with no
        // separators.
        Assert.Equal("900150983cd24fb0d6963f7d28e17f72", fs.GetMD5HashFromFile(f));
    }

    [Theory]
    [InlineData(@"\d{4}", "Invoice 2024-17", "2024")]
    [InlineData("(unclosed", "anything", "")]
    public void MatchRegEx_GivesFirstMatchOrEmpty(string re, string text, string expected)
    {
        // The second case is an invalid pattern, for which MatchRegEx must give an empty string
        // rather than throw.
        Assert.Equal(expected, fs.MatchRegEx(re, text));
    }

    [Fact]
    public void SelectMatchingFrames_ListsTheBitonalPages()
    {
        string src = img.Tiff("three.tif", true, false, true);
        // The predicate gets the file name and returns one flag per page. Pages 1 and 3 are 1-bit
        // here, giving zero-based frames 0 and 2.
        Func<string, bool[]> bitonal = f => TestImages.Read(f).Select(p => p.bps == 1).ToArray();

        FileFramePair[] pairs = fs.SelectMatchingFrames(bitonal, src);

        Assert.Equal(new[] { 0, 2 }, pairs.Select(p => p.Frame));
        Assert.All(pairs, p => Assert.Equal(src, p.FileName));
    }

    [Theory]
    [InlineData("missing.tif", 1, false, "File not found")]
    [InlineData("three.tif", 4, false, "Page 4")]
    [InlineData("three.tif", 4, true, "Page 4")]   // SaveImageAs passes the page job's result on
    public void PageJobs_BadSourceOrPage_AreFalseWithStatus(string source, int page, bool saveImageAs, string status)
    {
        // Writes the real three-page file, so the page-4 cases fail on the page number and not on
        // a missing file.
        img.Tiff("three.tif", true, false, true);

        bool ok = saveImageAs ? fs.SaveImageAs(img.P(source), img.P("out.tif"), page)
                              : fs.SaveTiffPage(img.P(source), img.P("out.tif"), page);
        Assert.False(ok);
        // Contains, not Equal, so only the key phrase of the message is fixed.
        Assert.Contains(status, fs.StatusMessage);
    }
}
