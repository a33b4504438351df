/*
 * Writes small 40 by 30 test images into a per-instance temp folder and reads TIFFs back as
 * decoded pixels. Tiff writes one directory per flag, either a 1-bit checkerboard or an RGB
 * gradient. Png writes the same gradient as Tiff's RGB pages. Read decodes every page to RGBA with
 * its compression and bit depth, and MaxDiff reduces two rasters to one worst-channel number.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using BitMiracle.LibTiff.Classic;

/// <summary>
/// Makes the test files in a fresh temp folder: TIFF pages with LibTiff.NET, PNGs with System.Drawing.
/// </summary>
public sealed class TestImages : IDisposable
{
    public const int W = 40, H = 30;
    /// <summary>
    /// The GUID keeps folders of concurrent instances apart.
    /// </summary>
    public readonly string Dir = Path.Combine(Path.GetTempPath(), "fes-" + Guid.NewGuid().ToString("N"));

    public TestImages() { Directory.CreateDirectory(Dir); }
    /// <summary>
    /// Errors while deleting are swallowed, so the folder may remain.
    /// </summary>
    public void Dispose() { try { Directory.Delete(Dir, true); } catch { } }
    public string P(string name) => Path.Combine(Dir, name);

    /// <summary>A TIFF whose pages are 1-bit uncompressed (true) or 8-bit RGB LZW (false).</summary>
    public string Tiff(string name, params bool[] bitonal)
    {
        string path = P(name);
        using (Tiff t = BitMiracle.LibTiff.Classic.Tiff.Open(path, "w"))
        {
            foreach (bool bw in bitonal)
            {
                t.SetField(TiffTag.IMAGEWIDTH, W);
                t.SetField(TiffTag.IMAGELENGTH, H);
                t.SetField(TiffTag.BITSPERSAMPLE, bw ? 1 : 8);
                t.SetField(TiffTag.SAMPLESPERPIXEL, bw ? 1 : 3);
                // With MINISBLACK a set bit is white, so the checkerboard's set squares are white.
                t.SetField(TiffTag.PHOTOMETRIC, bw ? Photometric.MINISBLACK : Photometric.RGB);
                t.SetField(TiffTag.COMPRESSION, bw ? Compression.NONE : Compression.LZW);
                t.SetField(TiffTag.PLANARCONFIG, PlanarConfig.CONTIG);
                t.SetField(TiffTag.ROWSPERSTRIP, H);
                t.SetField(TiffTag.XRESOLUTION, 200.0);
                t.SetField(TiffTag.YRESOLUTION, 200.0);
                t.SetField(TiffTag.RESOLUTIONUNIT, ResUnit.INCH);
                // The buffer is reused for every line of a page, so each bit is explicitly set or
                // cleared. 40 pixels pack into 5 bytes.
                byte[] row = new byte[bw ? (W + 7) / 8 : W * 3];
                for (int y = 0; y < H; y++)
                {
                    for (int x = 0; x < W; x++)
                    {
                        // Squares are 5 pixels wide. Pixel (7, 2) gives 7/5 + 2/5 = 1, which is
                        // odd, so its bit is cleared. An RGB pixel is (6x, 8y, 128), up to (234,
                        // 232, 128) at x = 39, y = 29.
                        if (bw) { if ((x / 5 + y / 5) % 2 == 0) row[x / 8] |= (byte)(0x80 >> (x % 8)); else row[x / 8] &= (byte)~(0x80 >> (x % 8)); }
                        else { row[x * 3] = (byte)(x * 6); row[x * 3 + 1] = (byte)(y * 8); row[x * 3 + 2] = 128; }
                    }
                    t.WriteScanline(row, y);
                }
                t.WriteDirectory();
            }
        }
        return path;
    }

    /// <summary>A 24-bit PNG with a smooth gradient.</summary>
    public string Png(string name)
    {
        string path = P(name);
        using (var bmp = new Bitmap(W, H, PixelFormat.Format24bppRgb))
        {
            for (int y = 0; y < H; y++)
                for (int x = 0; x < W; x++)
                    bmp.SetPixel(x, y, Color.FromArgb(x * 6, y * 8, 128));
            bmp.Save(path, ImageFormat.Png);
        }
        return path;
    }

    /// <summary>Page count, and per page: compression, bits per sample and the RGBA pixels.</summary>
    public static (Compression comp, int bps, int[] rgba)[] Read(string path)
    {
        using (Tiff t = BitMiracle.LibTiff.Classic.Tiff.Open(path, "r"))
        {
            var pages = new (Compression, int, int[])[t.NumberOfDirectories()];
            for (short i = 0; i < pages.Length; i++)
            {
                t.SetDirectory(i);
                int w = t.GetField(TiffTag.IMAGEWIDTH)[0].ToInt(), h = t.GetField(TiffTag.IMAGELENGTH)[0].ToInt();
                int[] rgba = new int[w * h];
                // The page is decoded to packed RGBA with top-left row order, so index = y * w +
                // x. A false return becomes an exception naming the zero-based page.
                if (!t.ReadRGBAImageOriented(w, h, rgba, Orientation.TOPLEFT)) throw new Exception("unreadable page " + i);
                pages[i] = ((Compression)t.GetField(TiffTag.COMPRESSION)[0].ToInt(),
                            t.GetField(TiffTag.BITSPERSAMPLE)[0].ToInt(), rgba);
            }
            return pages;
        }
    }

    /// <summary>Largest difference of any colour channel between two RGBA rasters.</summary>
    public static int MaxDiff(int[] a, int[] b)
    {
        // Rasters of different sizes count as the largest possible difference, so any range or
        // equality check on the result fails.
        if (a.Length != b.Length) return int.MaxValue;
        int d = 0;
        for (int i = 0; i < a.Length; i++)
        {
            // Alpha is ignored. For example, (10, 20, 30) against (12, 15, 30) gives 5.
            d = Math.Max(d, Math.Abs(BitMiracle.LibTiff.Classic.Tiff.GetR(a[i]) - BitMiracle.LibTiff.Classic.Tiff.GetR(b[i])));
            d = Math.Max(d, Math.Abs(BitMiracle.LibTiff.Classic.Tiff.GetG(a[i]) - BitMiracle.LibTiff.Classic.Tiff.GetG(b[i])));
            d = Math.Max(d, Math.Abs(BitMiracle.LibTiff.Classic.Tiff.GetB(a[i]) - BitMiracle.LibTiff.Classic.Tiff.GetB(b[i])));
        }
        return d;
    }
}
