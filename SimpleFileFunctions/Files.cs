using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Threading;

namespace Simple.FileFunctions
{
    public static class Files
    {
        /// <summary>
        /// A unique path with the given extension in the temp folder's Company subfolder, which is
        /// made if missing. The file itself is not created.
        /// </summary>
        public static string TempFileExt(string Extension, string Company)
        {
            string folder = Path.Combine(Path.GetTempPath(), Company ?? String.Empty);
            Directory.CreateDirectory(folder);
            string ext = (Extension ?? String.Empty).TrimStart('.');
            string path;
            do
            {
                path = Path.Combine(folder, Guid.NewGuid().ToString("N") + (ext.Length > 0 ? "." + ext : String.Empty));
            } while (File.Exists(path));
            return path;
        }

        /// <summary>
        /// The first free name of the form name + Separator + number + extension, the number
        /// zero-padded to Digits and counted from 1, e.g. "out-0001.jpg". Without AlwaysNumber the
        /// file name itself is returned when it is free.
        /// </summary>
        public static string UniqueFile(string FileName, int Digits, string Separator, bool AlwaysNumber)
        {
            if (!AlwaysNumber && !File.Exists(FileName)) { return FileName; }
            string folder = Path.GetDirectoryName(FileName) ?? String.Empty;
            string name = Path.GetFileNameWithoutExtension(FileName);
            string ext = Path.GetExtension(FileName);
            for (int i = 1; ; i++)
            {
                string candidate = Path.Combine(folder, name + Separator + i.ToString().PadLeft(Digits, '0') + ext);
                if (!File.Exists(candidate)) { return candidate; }
            }
        }

        /// <summary>
        /// Moves SourceFile to DestFile, replacing it when Overwrite is set (otherwise an existing
        /// DestFile throws) and making DestFile's folder first when CreateFolder is set.
        /// </summary>
        public static void Move(string SourceFile, string DestFile, bool Overwrite, bool CreateFolder)
        {
            string folder = Path.GetDirectoryName(Path.GetFullPath(DestFile));
            if (CreateFolder && !Directory.Exists(folder)) { Directory.CreateDirectory(folder); }
            if (Overwrite && File.Exists(DestFile)) { File.Delete(DestFile); }
            File.Move(SourceFile, DestFile);
        }

        /// <summary>
        /// Polls every Interval ms, up to Timeout ms, until the file can be opened exclusively.
        /// True when it can (or does not exist), false when it is still in use.
        /// </summary>
        public static bool WaitForFileInUse(string FileName, int Timeout, int Interval)
        {
            DateTime end = DateTime.Now.AddMilliseconds(Timeout);
            while (true)
            {
                try
                {
                    if (!File.Exists(FileName)) { return true; }
                    using (new FileStream(FileName, FileMode.Open, FileAccess.ReadWrite, FileShare.None)) { }
                    return true;
                }
                catch (IOException)
                {
                    if (DateTime.Now >= end) { return false; }
                    Thread.Sleep(Math.Max(Interval, 1));
                }
            }
        }

        /// <summary>
        /// The MD5 of the file's bytes as 32 lower-case hex digits.
        /// </summary>
        public static string GetMD5HashFromFile(string FileName)
        {
            using (MD5 md5 = MD5.Create())
            using (FileStream fs = File.OpenRead(FileName))
            {
                StringBuilder sb = new StringBuilder();
                foreach (byte b in md5.ComputeHash(fs)) { sb.Append(b.ToString("x2")); }
                return sb.ToString();
            }
        }
    }
}
