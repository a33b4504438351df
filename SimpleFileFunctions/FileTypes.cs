using System;
using System.IO;

namespace Simple.FileFunctions
{
    /// <summary>
    /// File types told by extension alone (no dot, any case; tiff counts as tif, jpeg as jpg).
    /// </summary>
    public static class FileTypes
    {
        public enum DocFileTypes
        {
            unknown = 0,
            jpg,
            tif,
            pdf,
            pdfa,
            gif,
            png,
            bmp
        }

        private static string Normalize(string ext)
        {
            ext = (ext ?? String.Empty).Trim().TrimStart('.').ToLowerInvariant();
            if (ext == "tiff") { return "tif"; }
            if (ext == "jpeg") { return "jpg"; }
            return ext;
        }

        /// <summary>
        /// The extension of the path without its dot, e.g. "tif" for "a\b.tif"; empty when none.
        /// </summary>
        public static string GetFileExtension(string FilePath)
        {
            return Path.GetExtension(FilePath ?? String.Empty).TrimStart('.');
        }

        /// <summary>
        /// True when the file's extension is one of the comma-separated types, e.g. "jpg,png".
        /// </summary>
        public static bool IsInType(string FilePath, string Types)
        {
            string ext = Normalize(GetFileExtension(FilePath));
            if (ext.Length == 0 || Types == null) { return false; }
            foreach (string t in Types.Split(','))
            {
                if (Normalize(t) == ext) { return true; }
            }
            return false;
        }

        public static DocFileTypes GetFileType(string FilePath)
        {
            DocFileTypes type;
            string ext = Normalize(GetFileExtension(FilePath));
            if (ext.Length > 0 && Char.IsLetter(ext[0]) && Enum.TryParse(ext, out type)) { return type; }
            return DocFileTypes.unknown;
        }

        public static bool IsMultiPage(DocFileTypes FileType)
        {
            return FileType == DocFileTypes.tif || FileType == DocFileTypes.pdf || FileType == DocFileTypes.pdfa;
        }

        public static bool IsMultiPage(string FilePath)
        {
            return IsMultiPage(GetFileType(FilePath));
        }

        /// <summary>
        /// The path with its extension replaced by NewType (with or without a dot).
        /// </summary>
        public static string SetType(string FilePath, string NewType)
        {
            return Path.ChangeExtension(FilePath, (NewType ?? String.Empty).TrimStart('.'));
        }
    }
}
