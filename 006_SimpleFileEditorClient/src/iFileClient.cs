using System;
using System.Runtime.InteropServices;

namespace Simple.FileEditor.Client
{
    /// <summary>
    /// Interface to expose the FileClient object via COM
    /// </summary>
    //
    // By providing a GUID, a .NET developer can override the standard .NET guid
    // generation and use his own value.  This is useful if you want to maintain a COM
    // library that doesn't change guids when you recompile the project.
    //
    [Guid("0A1E4555-0559-4936-9C42-BE9951874854")]
    //
    // This attribute specifies the way that clients can use the interface.  Specifically
    // passing InterfaceIsDual or InterfaceIsIDispatch to this attribute indicate
    // that the client can bind to the interface at runtime by calling IDispatch methods.
    // This has the advantage that the client can use interfaces defined in the library
    // that have not yet been released, and the client doesn't even have a type library
    // at the time the client is written.  Binding at runtime has the disadvantage of being
    // marginally slower than the alternative method of early binding.  Early binding
    // is used when you have a reference to a type library.
    //
    // Passing InterfaceIsIUnknown to the InterfaceTypeAttribute means that the client can
    // talk to the interface ONLY through vtable bindings. This prevents the client from
    // accessing toolkits that are defined after the project is finished and the client itself
    // doesn't have a type library at the time it is written.
    //
    [InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)]
    [System.Runtime.InteropServices.ComVisibleAttribute(true)]
    public interface iFileClient
    {
        void New();
        bool AppendFiles(string SourceFile, string DestFile);
        /// <summary>
        /// Each file in SourceFiles goes into the single DestFile; Overwrite and RemoveOriginals
        /// act as in ExportFile.
        /// </summary>
        bool ExportSelectedFiles(string[] SourceFiles, string DestFile, bool Overwrite, bool RemoveOriginals);
        bool ExportFile(string SourceFile, string DestFile, bool Overwrite, bool RemoveOriginals);
        bool ConvertFiles(string[] SourceFiles, string FileType);
        bool ConvertTiffFile(string SourceFile, string DestFile);
        /// <summary>
        /// The defaults are compile-time constants written into the signature; late-bound IDispatch
        /// callers that omit these arguments receive them only if the type library carries them, so
        /// changing a default never reaches already-built callers.
        /// </summary>
        string[] SplitFile(string SourceFile, string DestFile, string Separator = "_", int PageNumberLength = 4, int FileSize = 1);
        /// <summary>
        /// RemoveSource defaults to true, so a caller that omits it deletes its inputs after the
        /// merge.
        /// </summary>
        bool MergeFile(string[] SourceFiles, string DestFile, bool RemoveSource = true);
        bool InsertPages(string SourceFile, string DestFile, int InsertBeforePage);
        bool ReplacePDFPage(string SourceFile, string DestFile, int InPageNumber, int OutPageNumber);
        /// <summary>
        /// With the interface dispatch-only, callers bind by name and DISPID, so renaming or
        /// reordering members or parameters breaks existing clients even though the GUID stays
        /// fixed.
        /// </summary>
        bool SaveTiffPage(string SourceFile, string DestFile, int PageNumber, int NewDPIX = 0, int NewDPIY = 0, bool ConvertPages = false);
        bool SavePDFPage(string SourceFile, string DestFile, int PageNumber);
        bool SaveImageAs(string SourceFile, string DestFile, int PageNumber);
        int GetPageCount(string SourceFile);
        void SetJpegQuality(int NewValue, int BWCompType, int ColorCompType);
        void SetPDFResolution(int xres, int yres);
        /// <summary>
        /// PageNum uses the same numbering as the other page arguments, so a change of base has to
        /// be made on every member together.
        /// </summary>
        bool IsNativePDFPage(string fileName, int PageNum);
        void SetColorConvertOption(int ColorConvertSetting);
        string MatchRegEx(string Expression, string TextToSearch);
    }
}
