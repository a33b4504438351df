using System.IO;

namespace Simple.FileFunctions
{
    public static class TextFiles
    {
        /// <summary>
        /// Appends the bytes of SourceFile to the end of DestFile, creating DestFile if missing.
        /// </summary>
        public static void AppendTextFiles(string DestFile, string SourceFile)
        {
            using (FileStream dest = new FileStream(DestFile, FileMode.Append, FileAccess.Write))
            using (FileStream src = File.OpenRead(SourceFile))
            {
                src.CopyTo(dest);
            }
        }
    }
}
