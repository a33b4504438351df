// Stand-in helper for the Atalasoft imaging SDK's PDF rasteriser, written from FileClient's calls: runs Debian's
// poppler-utils (pdftoppm to rasterise a page, pdfimages to take out a page's images).
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using Atalasoft.Imaging.Codec.Tiff;

namespace Atalasoft.Imaging
{
    internal static class Poppler
    {
        public static Bitmap Rasterize(byte[] pdf, int page, int dpi)
        {
            return InTemp(pdf, dir =>
            {
                Run("pdftoppm", $"-r {dpi} -f {page} -l {page} -singlefile -png in.pdf out", dir);
                return new Bitmap(new MemoryStream(File.ReadAllBytes(Path.Combine(dir, "out.png"))));
            });
        }

        /// <summary>The page's images in content order; 96 dpi, as no resolution is known for them.</summary>
        public static List<AtalaImage> Images(byte[] pdf, int page)
        {
            return InTemp(pdf, dir =>
            {
                Run("pdfimages", $"-f {page} -l {page} -tiff in.pdf img", dir);
                var dec = new TiffDecoder();
                return Directory.GetFiles(dir, "img-*.tif").OrderBy(f => f, StringComparer.Ordinal).Select(f =>
                {
                    using (var fs = File.OpenRead(f))
                    {
                        AtalaImage img = dec.Read(fs, 0, null);
                        img.Resolution = new Dpi(96, 96, ResolutionUnit.DotsPerInch);
                        return img;
                    }
                }).ToList();
            });
        }

        static T InTemp<T>(byte[] pdf, Func<string, T> job)
        {
            string dir = Path.Combine(Path.GetTempPath(), "atalasoft-stand-in-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            try
            {
                File.WriteAllBytes(Path.Combine(dir, "in.pdf"), pdf);
                return job(dir);
            }
            finally { Directory.Delete(dir, true); }
        }

        static void Run(string tool, string args, string dir)
        {
            var psi = new ProcessStartInfo(tool, args)
            {
                WorkingDirectory = dir, UseShellExecute = false, RedirectStandardError = true, CreateNoWindow = true
            };
            using (Process p = Process.Start(psi))
            {
                string err = p.StandardError.ReadToEnd();
                p.WaitForExit();
                if (p.ExitCode != 0)
                    throw new InvalidOperationException(tool + " failed: " + err.Trim());
            }
        }
    }
}
