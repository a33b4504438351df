// Stand-in helper for the Atalasoft imaging SDK, written from FileClient's calls: pixel copies between
// System.Drawing bitmaps and the row buffers that LibTiff.NET reads and writes.
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;

namespace Atalasoft.Imaging
{
    internal static class Raster
    {
        public static Bitmap To24(Bitmap src)
        {
            var dst = new Bitmap(src.Width, src.Height, System.Drawing.Imaging.PixelFormat.Format24bppRgb);
            using (Graphics g = Graphics.FromImage(dst))
                g.DrawImage(src, 0, 0, src.Width, src.Height);
            return dst;
        }

        /// <summary>Rows of packed bits with 1 = black (TIFF MinIsWhite).</summary>
        public static byte[][] BlackBits(Bitmap src)
        {
            int w = src.Width, h = src.Height, stride = (w + 7) / 8;
            var rows = new byte[h][];
            if (src.PixelFormat == System.Drawing.Imaging.PixelFormat.Format1bppIndexed)
            {
                // Palette entry 1 light means a set bit is white, so the bits are turned over.
                Color one = src.Palette.Entries.Length > 1 ? src.Palette.Entries[1] : Color.White;
                bool invert = one.R + one.G + one.B > 382;
                BitmapData d = src.LockBits(new Rectangle(0, 0, w, h), ImageLockMode.ReadOnly, src.PixelFormat);
                for (int y = 0; y < h; y++)
                {
                    rows[y] = new byte[stride];
                    Marshal.Copy(d.Scan0 + y * d.Stride, rows[y], 0, stride);
                    if (invert)
                        for (int i = 0; i < stride; i++) rows[y][i] = (byte)~rows[y][i];
                }
                src.UnlockBits(d);
                return rows;
            }
            byte[][] rgb = Rgb24Rows(src);
            for (int y = 0; y < h; y++)
            {
                rows[y] = new byte[stride];
                for (int x = 0; x < w; x++)
                {
                    int lum = (rgb[y][3 * x] * 299 + rgb[y][3 * x + 1] * 587 + rgb[y][3 * x + 2] * 114) / 1000;
                    if (lum < 128) rows[y][x >> 3] |= (byte)(0x80 >> (x & 7));
                }
            }
            return rows;
        }

        /// <summary>A 1-bit bitmap (palette 0 black, 1 white) from rows with 1 = black.</summary>
        public static Bitmap FromBlackBits(int w, int h, byte[][] rows)
        {
            var bmp = new Bitmap(w, h, System.Drawing.Imaging.PixelFormat.Format1bppIndexed);
            ColorPalette pal = bmp.Palette;
            pal.Entries[0] = Color.Black;
            pal.Entries[1] = Color.White;
            bmp.Palette = pal;
            BitmapData d = bmp.LockBits(new Rectangle(0, 0, w, h), ImageLockMode.WriteOnly, bmp.PixelFormat);
            var line = new byte[(w + 7) / 8];
            for (int y = 0; y < h; y++)
            {
                for (int i = 0; i < line.Length; i++) line[i] = (byte)~rows[y][i];
                Marshal.Copy(line, 0, d.Scan0 + y * d.Stride, line.Length);
            }
            bmp.UnlockBits(d);
            return bmp;
        }

        public static Bitmap Binarize(Bitmap src)
        {
            return FromBlackBits(src.Width, src.Height, BlackBits(src));
        }

        /// <summary>Rows of R, G, B bytes.</summary>
        public static byte[][] Rgb24Rows(Bitmap src)
        {
            int w = src.Width, h = src.Height;
            Bitmap b = src.PixelFormat == System.Drawing.Imaging.PixelFormat.Format24bppRgb ? src : To24(src);
            BitmapData d = b.LockBits(new Rectangle(0, 0, w, h), ImageLockMode.ReadOnly, System.Drawing.Imaging.PixelFormat.Format24bppRgb);
            var rows = new byte[h][];
            for (int y = 0; y < h; y++)
            {
                rows[y] = new byte[3 * w];
                Marshal.Copy(d.Scan0 + y * d.Stride, rows[y], 0, 3 * w);
                for (int x = 0; x < w; x++)
                {
                    byte t = rows[y][3 * x]; rows[y][3 * x] = rows[y][3 * x + 2]; rows[y][3 * x + 2] = t;
                }
            }
            b.UnlockBits(d);
            if (b != src) b.Dispose();
            return rows;
        }

        /// <summary>A 24-bit bitmap from a LibTiff RGBA raster (ABGR ints, top row first).</summary>
        public static Bitmap FromRgba(int w, int h, int[] raster)
        {
            var bmp = new Bitmap(w, h, System.Drawing.Imaging.PixelFormat.Format24bppRgb);
            BitmapData d = bmp.LockBits(new Rectangle(0, 0, w, h), ImageLockMode.WriteOnly, bmp.PixelFormat);
            var line = new byte[3 * w];
            for (int y = 0; y < h; y++)
            {
                for (int x = 0; x < w; x++)
                {
                    int v = raster[y * w + x];
                    line[3 * x] = (byte)(v >> 16);
                    line[3 * x + 1] = (byte)(v >> 8);
                    line[3 * x + 2] = (byte)v;
                }
                Marshal.Copy(line, 0, d.Scan0 + y * d.Stride, line.Length);
            }
            bmp.UnlockBits(d);
            return bmp;
        }
    }
}
