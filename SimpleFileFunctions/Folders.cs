using System;
using System.IO;

namespace Simple.FileFunctions
{
    public static class Folders
    {
        /// <summary>
        /// The per-user application data folder of the named product, made if missing.
        /// </summary>
        public static string GetWritableAppDataPath(string Product)
        {
            string path = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), Product ?? String.Empty);
            Directory.CreateDirectory(path);
            return path;
        }
    }
}
