using System;
using System.Runtime.InteropServices;

namespace Simple.FileEditor.Server
{
    /// <summary>
    /// Interface to expose the FileServer object via COM
    /// </summary>
    //
    // A fixed GUID keeps the interface the same across builds, so registered clients keep
    // working. IDispatch lets late-bound clients (scripts, VB6) call it by name.
    //
    [Guid("5C3E8F0B-7A2D-4E61-9B84-2F6D1C0A9E37")]
    [InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)]
    [System.Runtime.InteropServices.ComVisibleAttribute(true)]
    public interface iFileServer
    {
        void New();
        bool AppendFiles(string SourceFile, string DestFile);
        bool ExportSelectedFiles(string[] SourceFiles, string DestFile, bool Overwrite, bool RemoveOriginals);
        bool ConvertFiles(string[] SourceFiles, string FileType);
        bool ConvertTiffFile(string SourceFile, string DestFile);
        string[] SplitFile(string SourceFile, string DestFile, string Separator = "_", int PageNumberLength = 4, int FileSize = 1);
        bool MergeFile(string[] SourceFiles, string DestFile, bool RemoveSource = true);
        bool InsertPages(string SourceFile, string DestFile, int InsertBeforePage);
        bool ReplacePDFPage(string SourceFile, string DestFile, int InPageNumber, int OutPageNumber);
        bool SaveTiffPage(string SourceFile, string DestFile, int PageNumber, int NewDPIX = 0, int NewDPIY = 0, bool ConvertPages = false);
        bool SavePDFPage(string SourceFile, string DestFile, int PageNumber);
        bool SaveImageAs(string SourceFile, string DestFile, int PageNumber);
        int GetPageCount(string SourceFile);
        void SetJpegQuality(int NewValue, int BWCompType, int ColorCompType);
        void SetPDFResolution(int xres, int yres);
        bool IsNativePDFPage(string fileName, int PageNum);
        void SetColorConvertOption(int ColorConvertSetting);
        string MatchRegEx(string Expression, string TextToSearch);
        string GetMD5HashFromFile(string filePath);
    }
}
