/*
 * Exposes the export component to COM clients as a dispatch-only interface: methods that create,
 * run, read, save and validate a job, convert images to and from Base64 and resolve folders, plus
 * properties that hold the job's paths, field lists and option flags.
 */
using System.Data;
using System.Runtime.InteropServices;

namespace Simple.Export
{
    /// <summary>
    /// The IDispatch interface that COM clients late-bind to SimpleExport through.
    /// </summary>
    [ComVisible(true)]
    [Guid("0C6B7B0E-5E44-4C53-9E0B-2D8E6A1F4C21")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface iSimpleExport
    {
        void New();
        void RunJob();
        void ReplacePath();
        /// <summary>
        /// COM has no overloading, so type library export gives this second ReplacePath a decorated
        /// name such as ReplacePath_2.
        /// </summary>
        string ReplacePath(string InputValue);
        bool ValidateIndexFile(string IndexFilePath);
        bool ValidateFileds();
        bool JobFileRead(string JobFile);
        bool JobFileSave(string JobFile, string sTemplateType);
        void ImageFromBase64(string imageIn, string imageOut);
        string ImageToBase64(string imagePath);
        string GetDefaultFolder(SimpleExport.DefaultFolders Folder);
        string GetSpecialFolder(SimpleExport.SpecialFolders Folder);
        DataTable TableVariables { get; set; }
        string ErrorMessage { get; }
        string Delimiter { get; set; }
        string OutputFile { get; set; }
        string IndexFile { get; set; }
        string XsltFile { get; set; }
        string ImageFolder { get; set; }
        string FieldNames { get; set; }
        string FieldTypes { get; set; }
        string JobFile { get; set; }
        string TemplateType { get; set; }
        bool IsJobFileParsed { get; }
        bool EnableErrorMessageBox { get; set; }
        bool mAppendAutomatically { get; set; }
        bool mBackupSourceFile { get; set; }
        bool mRemoveProcessedIndexFiles { get; set; }
        bool mSourceFilesCopy { get; set; }
        /// <summary>
        /// Each option is its own boolean property; choosing among alternatives, such as copy, move
        /// or leave for source files, or overwrite, save both or prompt for duplicates, is left to
        /// the implementation.
        /// </summary>
        bool mSourceFilesMove { get; set; }
        bool mSourceFilesLeave { get; set; }
        bool mSourceFilesToBase64 { get; set; }
        bool mDuplicatesOverwrite { get; set; }
        bool mDuplicatesSaveBoth { get; set; }
        bool mDuplicatesPrompt { get; set; }
        bool mSkipHeaderRow { get; set; }
        bool mEnableProcessingLog { get; set; }
        bool mSilentMode { get; set; }
        bool mSeparateOutput { get; set; }
    }
}
