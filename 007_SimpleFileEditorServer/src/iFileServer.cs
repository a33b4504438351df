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
        bool ConvertTiffFile(string SourceFile, string DestFile);
        bool SaveTiffPage(string SourceFile, string DestFile, int PageNumber, int NewDPIX = 0, int NewDPIY = 0, bool ConvertPages = false);
        bool SaveImageAs(string SourceFile, string DestFile, int PageNumber);
        int GetPageCount(string SourceFile);
        void SetJpegQuality(int NewValue, int BWCompType, int ColorCompType);
        void SetPDFResolution(int xres, int yres);
        void SetColorConvertOption(int ColorConvertSetting);
        string MatchRegEx(string Expression, string TextToSearch);
        string GetMD5HashFromFile(string filePath);
    }
}
