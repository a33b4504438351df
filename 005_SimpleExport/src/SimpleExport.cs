/*
 * Exports a delimited, quoted index file by loading the index lines, field definitions, job
 * variables and settings into one DataSet and running an XSLT stylesheet over that DataSet's XML.
 * Job configuration travels as an XML job file: assigning JobFile parses it into TableVariables,
 * the path properties and the m* flags, and JobFileSave writes the same layout back. RunJob drives
 * a fixed pipeline: path expansion, validation, optional append rollover, table loading, optional
 * image copy or move, and the transform. Each stage that fails sets errorMessage and returns
 * early. The stages share state through private fields (expanded paths, field and skip lists,
 * image column position, rollover flag), so ValidateFileds must run before FindSkipFields, and
 * LoadFields and LoadIndex must run before LoadImages.
 */
using System;
using System.Text;
using System.IO;
using System.Data;
using System.Xml;
using System.Xml.Xsl;
using System.Xml.XPath;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Linq;

namespace Simple.Export
{
    /// <summary>
    /// The COM attributes give the class a fixed identity and expose it to COM clients only through
    /// iSimpleExport, since ClassInterfaceType.None suppresses the automatically generated class
    /// interface.
    /// </summary>
    [Guid("350095E6-684D-4838-AD69-B9495A6184A3")]
    [ComDefaultInterface(typeof(iSimpleExport))]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class SimpleExport : iSimpleExport
    {
        #region Member Variables
        //
        // member variables
        //
        private string _tempFile = Path.GetTempFileName();
        /// <summary>
        /// Marker used to drop SKIP columns. Each skipped position is first overwritten with this
        /// value, then List.Remove deletes one marker per skipped position, so earlier removals
        /// never shift indexes still to be marked. Example: names A|SKIP|B|SKIP give skip positions
        /// 1 and 3, the list becomes [A, marker, B, marker], and two removals leave [A, B].
        /// </summary>
        private string _guid = System.Guid.NewGuid().ToString();
        /// <summary>
        /// Container handed to the stylesheet through GetXml, so its name is the root element and
        /// its tables appear in the order they were added: Variables, Settings, Fields, then Index
        /// and Images. Each loader removes its previous table by name first, so a second RunJob on
        /// the same instance rebuilds the tables rather than duplicating them.
        /// </summary>
        private DataSet _dataSet = new DataSet("myDataSet");
        /// <summary>
        /// Output form of the job variables: one column per variable name, built by LoadVariables,
        /// unlike TableVariables, which holds one Name/Value row per variable.
        /// </summary>
        private DataTable _tableVariables = new DataTable("Variables");
        private DataTable _tableSettings = new DataTable("Settings");
        private DataTable _tableFields = new DataTable("Fields");
        private DataTable _tableIndex = new DataTable("Index");
        private DataTable _tableImages = new DataTable("Images");
        /// <summary>
        /// Expanded copies of the public path properties, refreshed by ReplacePath(). _outputFile
        /// is further rewritten by ParseOutputPath, the OutputRename variable, the numbering of
        /// existing files and the rollover, while the public OutputFile keeps the unexpanded
        /// template.
        /// </summary>
        private string _xsltFile = string.Empty;
        private string _imageFolder = string.Empty;
        private string _indexFile = string.Empty;
        private string _outputFile = string.Empty;
        /// <summary>
        /// Parts of _outputFile split off by ProcessOutputFile; for C:\Out\Batch7.xml they hold
        /// Batch7, .xml and C:\Out. The numbering loops rebuild names from them, such as
        /// C:\Out\Batch7-0001.xml.
        /// </summary>
        private string _outputFileName = string.Empty;
        private string _outputFileExt = string.Empty;
        private string _outputDirectory = string.Empty;
        /// <summary>
        /// Set by AppendAutomatically when the existing output plus the new index lines reach the
        /// file limit. It makes ProcessOutputFile rebuild the path from OutputFile with the
        /// incremented Number, clears AppendTo in Settings, and makes FileTransform move an
        /// existing target aside instead of deleting it.
        /// </summary>
        private bool _isGroupIncreased = false;
        /// <summary>
        /// Number of data lines in the index file as counted by ValidateIndexFile, header excluded;
        /// LoadSettings publishes it as the IndexLines setting.
        /// </summary>
        private int _indexLines = 0;
        /// <summary>
        /// Row of _tableIndex being filled by LoadImages; it advances once per accepted index line,
        /// so skipped lines leave no gap.
        /// </summary>
        private int _indexLine = 0;
        /// <summary>
        /// Position of the IMAGEPATH column in the index lines after SKIP columns are removed; set
        /// by LoadFields and read by LoadImages.
        /// </summary>
        private int _imageSource = 0;
        /// <summary>
        /// Next row of _tableImages; it advances only when the image column is written, which keeps
        /// Images row n paired with Index row n.
        /// </summary>
        private int _imageRow = 0;

        /// <summary>
        /// Reader shared by LoadIndex, LoadImages and ValidateIndexFile; each opens its own stream
        /// on the index file and closes it before the next one opens.
        /// </summary>
        private StreamReader _streamReader;
        /// <summary>
        /// Field names and types split from FieldNames and FieldTypes on '|' and kept parallel by
        /// position; FindSkipFields removes the SKIP positions from both.
        /// </summary>
        private List<string> _arrayFieldNames;
        private List<string> _arrayFieldTypes;
        /// <summary>
        /// Positions of SKIP fields in the original field list, applied to every index line before
        /// its values are used.
        /// </summary>
        private List<int> _arraySkipFields;
        private List<string> _arrayIndexFileLine;
        private List<string> _arrayIndexFileColumns;

        /// <summary>
        /// Job variables as Name, Value and Type rows, replaced wholesale by JobFileRead.
        /// AppendAutomatically writes the incremented Number back into it, and JobFileSave persists
        /// it.
        /// </summary>
        private DataTable tableVariables = new DataTable();
        /// <summary>
        /// Last failure text for COM callers. RunJob sets it when a stage fails, and
        /// WriteProcessingLog also rewrites it on every log entry.
        /// </summary>
        private string errorMessage = string.Empty;
        private string jobFile = string.Empty;

        public DataTable TableVariables
        {
            get { return tableVariables; }
            set { tableVariables = value; }
        }

        public string ErrorMessage
        {
            get { return errorMessage; }
        }

        /// <summary>
        /// Split separator for index lines. ProcessDelimiter turns the word Tab into a tab
        /// character and wraps the result in double quotes, so fields are expected to be quoted.
        /// With a comma, the separator is quote-comma-quote, and a line of two quoted fields splits
        /// into two pieces that each still carry one outer quote, which LoadImages strips.
        /// </summary>
        public string Delimiter { get; set; } = ",";
        public string OutputFile { get; set; } = String.Empty;
        public string IndexFile { get; set; } = String.Empty;
        public string XsltFile { get; set; } = String.Empty;
        public string ImageFolder { get; set; } = String.Empty;
        /// <summary>
        /// Pipe-separated column names in index-file order. A name SKIP (trimmed, any case) drops
        /// that column, and IMAGEPATH marks the column holding the relative image path. FieldTypes
        /// must have the same number of pipe-separated entries.
        /// </summary>
        public string FieldNames { get; set; } = String.Empty;
        public string FieldTypes { get; set; } = String.Empty;

        /// <summary>
        /// Setting JobFile parses the file at once, so the properties it fills are overwritten at
        /// assignment time; IsJobFileParsed reports false when the file is missing or unreadable.
        /// </summary>
        public string JobFile
        {
            get { return jobFile; }
            set
            {
                jobFile = value;
                IsJobFileParsed = JobFileRead(JobFile);
            }
        }

        /// <summary>
        /// Root element name of the job file. JobFileRead takes it from the DataSet name and
        /// JobFileSave writes it back as the root element, so it must be a valid XML name before
        /// saving.
        /// </summary>
        public string TemplateType { get; set; } = String.Empty;
        private string[] _splitSeparators;
        /// <summary>
        /// Decides what LoadImages does when an index line's image file is missing: true skips that
        /// line, false abandons the whole load.
        /// </summary>
        public bool UserMissingSourceImage = false;
        /// <summary>
        /// Used only together with mDuplicatesPrompt: true gives a duplicate target image a
        /// numbered name, false keeps the original name.
        /// </summary>
        public bool UserSaveBoth = false;
        /// <summary>
        /// When true, ShowErrorMessage opens no message box, whatever EnableErrorMessageBox says.
        /// </summary>
        public bool RunningAsService = false;
        public bool IsJobFileParsed { get; private set; } = false;
        public bool EnableErrorMessageBox { get; set; } = false;

        /// <summary>
        /// Job options read from Settings entries of the job file by SettingsRead and written back
        /// under the same names by JobFileSave.
        /// </summary>
        public bool mAppendAutomatically { get; set; } = false;
        public bool mBackupSourceFile { get; set; } = false;
        public bool mRemoveProcessedIndexFiles { get; set; } = false;
        public bool mSourceFilesCopy { get; set; } = false;
        public bool mSourceFilesMove { get; set; } = false;
        public bool mSourceFilesLeave { get; set; } = false;
        public bool mSourceFilesToBase64 { get; set; } = false;
        public bool mDuplicatesOverwrite { get; set; } = false;
        public bool mDuplicatesSaveBoth { get; set; } = false;
        public bool mDuplicatesPrompt { get; set; } = false;
        public bool mSkipHeaderRow { get; set; } = false;
        public bool mEnableProcessingLog { get; set; } = false;
        public bool mSilentMode { get; set; } = false;
        public bool mSeparateOutput { get; set; } = false;

        #endregion
        #region Public Methods and Properties

        /// <summary>
        /// Folders resolved by GetDefaultFolder. Every value except ConfigFileFolder is read from a
        /// registry value of the same name; ConfigFileFolder is the folder containing JobFile.
        /// </summary>
        public enum DefaultFolders
        {
            Backup,
            Config,
            Input,
            Install,
            Log,
            Output,
            Temp,
            ConfigFileFolder
        }

        /// <summary>
        /// Folders resolved by GetSpecialFolder from environment variables, the .NET special-folder
        /// list or, for CommonDocuments, the shell-folders registry key.
        /// </summary>
        public enum SpecialFolders
        {
            AppData,
            CommonAppData,
            Windows,
            System,
            MyDocuments,
            MyPictures,
            CommonDocuments,
            MyDesktop,
            UserTemp,
            ProgramFiles
        }

        /// <summary>
        /// Has no body; calling it changes nothing.
        /// </summary>
        public void New()
        {
        }

        /// <summary>
        /// Runs one export, and the order of stages matters. ValidateFileds builds the field and
        /// skip lists and counts the index lines that later loaders rely on. AppendAutomatically
        /// may bump Number, so the output path has to be rebuilt before the directory is created.
        /// LoadSettings needs the final output directory and line count. FindSkipFields must
        /// precede LoadFields and LoadIndex. LoadImages fills the Index columns LoadIndex created,
        /// using the image position LoadFields found.
        /// </summary>
        public void RunJob()
        {
            // Cleared so a rollover from a previous run on the same instance does not carry into
            // this one.
            _isGroupIncreased = false;
            // Expanded paths and the split separator must exist before ProcessOutputFile and
            // ValidateFileds read _outputFile and _splitSeparators.
            ReplacePath();
            ProcessDelimiter();

            if (!ProcessOutputFile())
            {
                errorMessage = "Error reading Output File";
                return;
            }

            // Besides checking, this reruns path expansion, creates the field and skip lists, sets
            // _indexLines, and may rename _outputFile from the OutputRename variable.
            if (!ValidateFileds())
            {
                errorMessage = "One of the fields has an error, check processing log file for more details";
                return;
            }

            WriteProcessingLogHeader();

            // Only an existing output file can be appended to; AppendAutomatically decides whether
            // this batch still fits in it or a new numbered group starts.
            if (File.Exists(_outputFile) && mAppendAutomatically)
            {
                AppendAutomatically();
            }

            // reprocess output file according predefined conditions
            if (_isGroupIncreased)
            {
                // The rollover changed Number in TableVariables, so the output path is rebuilt
                // from the OutputFile template; its return value is not checked here.
                ProcessOutputFile();
            }

            if (!CreateOutputDirectory())
            {
                errorMessage = "Error creating Output Directory";
                return;
            }

            // LoadVariables and LoadSettings add their tables first, which places them ahead of
            // Fields, Index and Images in the XML given to the stylesheet.
            if (!LoadVariables())
            {
                errorMessage = "Error loading Variables";
                return;
            }

            if (!LoadSettings())
            {
                errorMessage = "Error loading Settings";
                return;
            }

            // Must run before LoadFields and LoadIndex, which both work on the field list and line
            // layout after SKIP columns are removed.
            if (!FindSkipFields())
            {
                errorMessage = "Error removing SKIP fields";
                return;
            }

            if (!LoadFields())
            {
                errorMessage = "Error loading FIELDS";
                return;
            }

            // Only the first data line is read here, to create one Col_n column per remaining
            // field; LoadImages then adds the rows.
            if (!LoadIndex())
            {
                errorMessage = "Error loading INDEX";
                return;
            }

            // Needs the columns from LoadIndex and the image position from LoadFields; it also
            // drops lines whose image is outside its folders.
            if (!LoadImages())
            {
                errorMessage = "Error loading IMAGES";
                return;
            }

            // check if lines in the Index file are greater than zero
            if (_tableIndex.Rows.Count == 0)
            {
                // Reached when every line was blank, skipped for a missing image, or rejected by
                // the folder check, so no output is written.
                WriteProcessingLog("Image Folders Are Empty. Job Cancelled.", "");
                return;
            }

            try
            {
                WriteProcessingLog("Creating INDEX Data Table", "");
                // Index and Images are added only after the empty check; a failure here is logged
                // and the run still continues to the transform.
                _dataSet.Tables.Add(_tableIndex);
            }
            catch (Exception ex)
            {
                WriteProcessingLog("Failed Creating INDEX Data Table", ex.Message);
            }

            try
            {
                WriteProcessingLog("Creating IMAGES Data Table", "");
                _dataSet.Tables.Add(_tableImages);
            }
            catch (Exception ex)
            {
                WriteProcessingLog("Creating IMAGES Data Table", ex.Message);
            }

            if (mEnableProcessingLog)
            {
                // Writes the assembled DataSet to a fixed file for inspection; its result does not
                // affect the run.
                _ = DatasetTakeSnapshot();
            }

            WriteProcessingLog("Loading Data Tables Into A DATASET", "");

            // Runs after Settings and Images are in the DataSet, because FilesCopyMove reads the
            // image folder and the Source/Target pairs from there.
            if (mSourceFilesCopy || mSourceFilesMove)
            {
                FilesCopyMove();
            }

            // Without appending, the loop moves _outputFile to the first numbered name that does
            // not exist yet, so an earlier output is kept.
            if (!mAppendAutomatically)
            {
                WriteProcessingLog("Output File Exists: " + _outputFile, "");

                int i = 0;
                while (System.IO.File.Exists(_outputFile))
                {
                    i++;
                    // Example: C:\Out\Batch7.xml exists, so i=1 gives C:\Out\Batch7-0001.xml; if
                    // that exists too, Batch7-0002.xml is tried, and so on.
                    _outputFile = _outputDirectory + "\\" + _outputFileName + "-" + String.Format("{0:0000}", i) + _outputFileExt;
                }
                if (!Transform(_dataSet, _outputFile))
                {
                    errorMessage = "Error transforming Output File";
                    return;
                }
            }
            else
            {
                // The backup is taken before Transform replaces the file at the same path.
                if (mBackupSourceFile)
                {
                    FileBackup(_outputFile);
                }

                WriteProcessingLog("Appending To Existing Output File: " + _outputFile, "");
                // The same path is written again. FileTransform deletes the old file only after
                // the new result exists in the temp file, unless a rollover moves it aside.
                if (!Transform(_dataSet, _outputFile))
                {
                    errorMessage = "Error transforming Output File";
                    return;
                }
            }

            WriteProcessingLog("Job Completed", "");

            // The job file is rewritten here only when a job file is set and IndexFile contains an
            // asterisk.
            if (!string.IsNullOrEmpty(JobFile))
            {
                if (IndexFile.Contains('*'))
                {
                    if (!JobFileSave(JobFile, TemplateType))
                    {
                        WriteProcessingLog("Failed Saving Job File: " + JobFile, "");
                    }
                }
            }

            // Reached only after the job completed; earlier returns keep the index file.
            if (mRemoveProcessedIndexFiles)
            {
                RemoveProcessedIndexFiles();
            }
        }

        /// <summary>
        /// Example: Delimiter Tab becomes a separator of quote, tab, quote; Delimiter | becomes
        /// quote, pipe, quote. The word Tab is replaced wherever it appears in the string.
        /// </summary>
        private void ProcessDelimiter()
        {
            string indexDelimiter = Delimiter.ToString().Replace("Tab", "\t");
            _splitSeparators = new string[] { "\"" + indexDelimiter + "\"" };
        }

        /// <summary>
        /// Parameterless overload: refreshes the four expanded path fields from their public
        /// properties using ReplacePath(string).
        /// </summary>
        public void ReplacePath()
        {
            _indexFile = ReplacePath(IndexFile);
            _outputFile = ReplacePath(OutputFile);
            _imageFolder = ReplacePath(ImageFolder);
            _xsltFile = ReplacePath(XsltFile);
        }

        /// <summary>
        /// Overwrites the same snapshot file under the common application data folder on each call;
        /// returns false and logs when writing fails, for example when that folder does not exist.
        /// </summary>
        private bool DatasetTakeSnapshot()
        {
            try
            {
                WriteProcessingLog("Taking DATASET snapshot: " + System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\\Contoso Imaging\\SimpleExport\\SimpleExportDataSet.xml", "");
                _dataSet.WriteXml(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\\Contoso Imaging\\SimpleExport\\SimpleExportDataSet.xml");

                return true;
            }
            catch (Exception ex)
            {
                WriteProcessingLog("Failed Taking DATASET snapshot: " + System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\\SimpleIndex\\SimpleExport\\SimpleExportDataSetDataSet.xml", ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Reads every index line into _tableIndex and each image column into _tableImages. For
        /// each line it splits, drops SKIP columns, checks that the image exists and stays inside
        /// both the image folder and the output directory, then copies values. For the image column
        /// it chooses a target name, renamed when duplicates are kept, and the value stored in the
        /// index: target path, source path or Base64 content. Returns true once any line has been
        /// split. A missing image with UserMissingSourceImage false disposes the DataSet and
        /// returns false.
        /// </summary>
        private bool LoadImages()
        {
            bool bResult = false;
            // Local copy, so only the first line is skipped in this call and mSkipHeaderRow itself
            // stays set.
            bool skipHeaderRow = this.mSkipHeaderRow;
            _indexLine = 0;
            _imageRow = 0;

            // overwrite existing IMAGES table
            if (_dataSet.Tables.Contains(_tableImages.TableName))
            {
                // A DataTable can belong to only one DataSet, so the old one is detached before it
                // is disposed and replaced by a new empty table.
                _dataSet.Tables.Remove(_tableImages.TableName);
                _tableImages.Dispose();
                _tableImages = new DataTable("Images");
            }

            // Opened outside the try; the finally block closes it on every exit, including the
            // early return for a missing image.
            _streamReader = new StreamReader(_indexFile);
            _tableImages.Columns.Add("Source");
            _tableImages.Columns.Add("Target");

            _arrayIndexFileLine = new List<string>();

            try
            {
                while (!_streamReader.EndOfStream)
                {
                    string strIndexline = String.Empty;

                    if (skipHeaderRow)
                    {
                        skipHeaderRow = false;
                        _streamReader.ReadLine();
                        continue;
                    }

                    try
                    {
                        strIndexline = _streamReader.ReadLine();

                        // Blank lines are skipped without adding an Index row.
                        if (string.IsNullOrEmpty(strIndexline))
                        {
                            continue;
                        }

                        // Splitting on quote-delimiter-quote leaves an opening quote on the first
                        // piece and a closing quote on the last; those quotes are removed further
                        // down.
                        _arrayIndexFileLine = new List<string>(strIndexline.Split(_splitSeparators, StringSplitOptions.None));

                        // Skip positions refer to the original column order and use the same
                        // mark-then-remove technique as FindSkipFields.
                        foreach (int p in _arraySkipFields)
                        {
                            _arrayIndexFileLine[p] = _guid;
                        }

                        foreach (int p in _arraySkipFields)
                        {
                            _arrayIndexFileLine.Remove(_guid);
                        }

                        bResult = true;
                    }
                    catch (Exception ex)
                    {
                        ShowErrorMessage("Reading Index File. " + ex.Message);
                        WriteProcessingLog("Error Reading Index File", ex.Message);
                    }

                    // This only reports the problem; it does not skip the line.
                    if (_imageSource > _arrayIndexFileLine.Count)
                    {
                        ShowErrorMessage("Check IMAGEPATH field in Index File");
                        WriteProcessingLog("Please check IMAGEPATH field in Index File", "");
                    }

                    try
                    {
                        // The image path is joined to the image folder by plain concatenation, so
                        // one of them must carry the separator, as in C:\Images plus \a\1.tif.
                        if (!File.Exists(_imageFolder + _arrayIndexFileLine[_imageSource].ToString().Replace("\"", "")))
                        {
                            if (UserMissingSourceImage)
                            {
                                ShowErrorMessage("Source File Is Missing. " + ImageFolder + _arrayIndexFileLine[_imageSource]);
                                WriteProcessingLog("User Skip. Source File Is Missing: " + ImageFolder + _arrayIndexFileLine[_imageSource], "");
                                continue;
                            }
                            else
                            {
                                ShowErrorMessage("Source File Is Missing: " + ImageFolder + _arrayIndexFileLine[_imageSource]);
                                WriteProcessingLog("User Exit. Source File Is Missing: " + ImageFolder + _arrayIndexFileLine[_imageSource], "");
                                // Disposing the DataSet ends this run; the finally block still
                                // closes the reader.
                                _dataSet.Dispose();
                                return false;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        ShowErrorMessage(ex.Message);
                    }

                    if (_imageSource < _arrayIndexFileLine.Count)
                    {
                        string imagePath = _arrayIndexFileLine[_imageSource].Replace("\"", string.Empty);
                        // Both checks resolve the joined path, so a value such as ..\..\x.tif that
                        // leaves the image folder or the output directory causes the line to be
                        // skipped. An empty folder counts as no restriction.
                        if (!IsInsideFolder(_imageFolder, _imageFolder + imagePath) || !IsInsideFolder(_outputDirectory, _outputDirectory + imagePath))
                        {
                            ShowErrorMessage("Image Path Is Outside Of Its Folder: " + imagePath);
                            WriteProcessingLog("Skipped. Image Path Is Outside Of Its Folder: " + imagePath, "");
                            continue;
                        }
                    }

                    // A blank row is added and then filled by position through _indexLine, which
                    // equals the new row's index because every accepted line adds exactly one row.
                    _tableIndex.Rows.Add();

                    // The number of values per line must match the Col_n columns LoadIndex created
                    // from the first data line; ValidateIndexFile has already checked that every
                    // line has the same count.
                    for (int i = 0; i <= _arrayIndexFileLine.Count - 1; i++)
                    {
                        if (_arrayIndexFileLine[i].Contains("\""))
                        {
                            _arrayIndexFileLine[i] = _arrayIndexFileLine[i].ToString().Replace("\"", string.Empty);
                        }

                        // The image column also produces one Images row holding the relative
                        // source path and the relative target path.
                        if (i == _imageSource)
                        {
                            _tableImages.Rows.Add();
                            _tableImages.Rows[_imageRow]["Source"] = _arrayIndexFileLine[i];

                            // Existing targets in the output directory are only looked for when
                            // duplicates are to be kept or prompted for.
                            if (mDuplicatesSaveBoth || mDuplicatesPrompt)
                            {
                                if (File.Exists(_outputDirectory + _arrayIndexFileLine[i]))
                                {
                                    if (mDuplicatesPrompt)
                                    {
                                        if (UserSaveBoth)
                                        {
                                            // rename both files in target and in output directory
                                            string targetImageDir = Path.GetDirectoryName(_outputDirectory + _arrayIndexFileLine[i]);
                                            string targetImageName = Path.GetFileNameWithoutExtension(_outputDirectory + _arrayIndexFileLine[i]);
                                            string targetImageExt = Path.GetExtension(_outputDirectory + _arrayIndexFileLine[i]);

                                            string tempStr = targetImageName;

                                            // Numbering example: \a\1.tif already exists in
                                            // C:\Out\a, so 1-0001.tif is tried, then 1-0002.tif,
                                            // until a free name is found. The target is stored
                                            // relative to the output directory as \a\1-0001.tif.
                                            int j = 0;
                                            while (File.Exists(targetImageDir + "\\" + targetImageName + targetImageExt))
                                            {
                                                j++;
                                                targetImageName = tempStr + "-" + String.Format("{0:0000}", j);
                                            }

                                            _tableImages.Rows[_imageRow]["Target"] = targetImageDir.ToString().Replace(_outputDirectory, string.Empty) + "\\" + targetImageName + targetImageExt;

                                            if (this.mSourceFilesToBase64)
                                            {
                                                // Base64 content is read from the source image in
                                                // the image folder, not from the renamed target.
                                                _tableIndex.Rows[_indexLine][i] = ImageToBase64(_imageFolder + _arrayIndexFileLine[i]);
                                            }
                                            else
                                            {
                                                _tableIndex.Rows[_indexLine][i] = targetImageDir.ToString().Replace(_outputDirectory, string.Empty) + "\\" + targetImageName + targetImageExt;
                                            }
                                        }
                                        else
                                        {
                                            // Without UserSaveBoth, the duplicate keeps its
                                            // original name and relative path.
                                            _tableImages.Rows[_imageRow]["Target"] = _arrayIndexFileLine[i];

                                            if (mSourceFilesToBase64)
                                            {
                                                _tableIndex.Rows[_indexLine][i] = ImageToBase64(_imageFolder + _arrayIndexFileLine[i]);
                                            }
                                            else
                                            {
                                                _tableIndex.Rows[_indexLine][i] = _arrayIndexFileLine[i];
                                            }
                                        }
                                    }

                                    // When both duplicate options are set, this block runs after
                                    // the prompt block, and its values are the ones kept.
                                    if (mDuplicatesSaveBoth)
                                    {
                                        // rename both files in target and in output directory

                                        string targetImageDir = Path.GetDirectoryName(_outputDirectory + _arrayIndexFileLine[i]);
                                        string targetImageName = Path.GetFileNameWithoutExtension(_outputDirectory + _arrayIndexFileLine[i]);
                                        string targetImageExt = Path.GetExtension(_outputDirectory + _arrayIndexFileLine[i]);

                                        string tempStr = targetImageName;

                                        int j = 0;
                                        while (File.Exists(targetImageDir + "\\\\" + targetImageName + targetImageExt))
                                        {
                                            j++;
                                            targetImageName = tempStr + "-" + String.Format("{0:0000}", j);
                                        }

                                        _tableImages.Rows[_imageRow]["Target"] = targetImageDir.ToString().Replace(_outputDirectory, string.Empty) + "\\\\" + targetImageName + targetImageExt;

                                        if (mSourceFilesToBase64)
                                        {
                                            _tableIndex.Rows[_indexLine][i] = ImageToBase64(_imageFolder + _arrayIndexFileLine[i]);
                                        }
                                        else
                                        {
                                            _tableIndex.Rows[_indexLine][i] = targetImageDir.ToString().Replace(_outputDirectory, string.Empty) + "\\\\" + targetImageName + targetImageExt;
                                        }
                                    }
                                }
                                else
                                {
                                    // No file exists at that path in the output directory, so the
                                    // target keeps the source's relative path.
                                    _tableImages.Rows[_imageRow]["Target"] = _arrayIndexFileLine[i];
                                    if (mSourceFilesToBase64)
                                    {
                                        _tableIndex.Rows[_indexLine][i] = ImageToBase64(_imageFolder + _arrayIndexFileLine[i]);
                                    }
                                    else
                                    {
                                        _tableIndex.Rows[_indexLine][i] = _arrayIndexFileLine[i];
                                    }
                                }
                            }
                            else
                            {
                                // Without duplicate handling, the target is the relative source
                                // path. Base64 takes precedence; with mSourceFilesLeave, the index
                                // stores the full path in the image folder instead of the relative
                                // path.
                                _tableImages.Rows[_imageRow]["Target"] = _arrayIndexFileLine[i];
                                if (mSourceFilesToBase64)
                                {
                                    _tableIndex.Rows[_indexLine][i] = ImageToBase64(_imageFolder + _arrayIndexFileLine[i]);
                                }
                                else if (mSourceFilesLeave)
                                {
                                    _tableIndex.Rows[_indexLine][i] = _imageFolder + _arrayIndexFileLine[i];
                                }
                                else
                                {
                                    _tableIndex.Rows[_indexLine][i] = _arrayIndexFileLine[i];
                                }
                            }

                            // Advances only on the image column, so each accepted line adds at
                            // most one Images row.
                            _imageRow++;
                        }
                        else
                        {
                            // Non-image columns are copied with their quotes already stripped.
                            _tableIndex.Rows[_indexLine][i] = _arrayIndexFileLine[i];
                        }
                    }

                    _indexLine++;
                }
            }
            catch (Exception ex)
            {
                // An error outside the per-line handlers ends the loop; the method still returns
                // bResult, which is true if an earlier line was split.
                ShowErrorMessage(ex.Message);
            }
            finally
            {
                _streamReader.Close();
                _streamReader.Dispose();
            }
            return bResult;
        }

        /// <summary>
        /// Creates the Index table's columns, Col_1 to Col_n, from the first data line after the
        /// optional header, with SKIP positions removed. Example: five values with one SKIP give
        /// Col_1 to Col_4. Rows are added later by LoadImages.
        /// </summary>
        private bool LoadIndex()
        {
            bool bResult = false;
            try
            {
                _indexLine = 0;

                // overwrite existing INDEX table
                if (_dataSet.Tables.Contains(_tableIndex.TableName))
                {
                    _dataSet.Tables.Remove(_tableIndex.TableName);
                    _tableIndex.Dispose();
                    _tableIndex = new DataTable("Index");
                }

                _streamReader = new StreamReader(_indexFile);

                if (this.mSkipHeaderRow)
                {
                    _streamReader.ReadLine();
                }

                // When the file has no data line, ReadLine returns null, Split throws, and the
                // catch reports the failure as false.
                _arrayIndexFileColumns = new List<string>(_streamReader.ReadLine().Split(_splitSeparators, StringSplitOptions.None));

                if (_arrayIndexFileColumns.Count == 0)
                {
                    ShowErrorMessage("Check Delimiter. " + Delimiter);
                    WriteProcessingLog("Please Check Delimiter: " + Delimiter, "");
                    return false;
                }

                // A skip position beyond the line's length throws here and also ends in the catch.
                foreach (int p in _arraySkipFields)
                {
                    _arrayIndexFileColumns[p] = _guid;
                }

                foreach (int p in _arraySkipFields)
                {
                    _arrayIndexFileColumns.Remove(_guid);
                }

                for (int i = 0; i <= _arrayIndexFileColumns.Count - 1; i++)
                {
                    _tableIndex.Columns.Add("Col_" + (i + 1));
                }

                bResult = true;
            }
            catch (Exception ex)
            {
                WriteProcessingLog("Error loading Index File into data table", ex.Message);
                return false;
            }
            finally
            {
                _streamReader.Close();
                _streamReader.Dispose();
            }
            return bResult;
        }

        /// <summary>
        /// Builds the Fields table of Name/Type rows from the lists FindSkipFields has already
        /// reduced, so positions match the Index columns. It also sets _imageSource to the position
        /// of a field named IMAGEPATH, ignoring case. With several such names the last one wins;
        /// with none, the earlier value stays, which is 0 on a new instance.
        /// </summary>
        private bool LoadFields()
        {
            bool bResult = false;

            try
            {
                WriteProcessingLog("Creating FIELDS Data Table", "");

                // overwrite existing FIELDS table
                if (_dataSet.Tables.Contains(_tableFields.TableName))
                {
                    _dataSet.Tables.Remove(_tableFields.TableName);
                    _tableFields.Dispose();
                    _tableFields = new DataTable("Fields");
                }

                _tableFields.Columns.Add("Name");
                _tableFields.Columns.Add("Type");

                for (int i = 0; i <= _arrayFieldNames.Count - 1; i++)
                {
                    _tableFields.Rows.Add();
                    _tableFields.Rows[i]["Name"] = _arrayFieldNames[i];
                    if (_arrayFieldNames[i].ToString().ToUpper() == "IMAGEPATH")
                        _imageSource = i;
                    // Types are written as text, with an empty or null entry stored as an empty
                    // string.
                    if (string.IsNullOrEmpty(_arrayFieldTypes[i]))
                    {
                        _tableFields.Rows[i]["Type"] = "";
                    }
                    else
                    {
                        _tableFields.Rows[i]["Type"] = _arrayFieldTypes[i];
                    }
                }

                _dataSet.Tables.Add(_tableFields);
                bResult = true;
            }
            catch (Exception ex)
            {
                ShowErrorMessage("Creating FIELDS Data Table. " + ex.Message);
                WriteProcessingLog("Failed Creating FIELDS Data Table", ex.Message);
                return false;
            }
            return bResult;
        }

        /// <summary>
        /// Collects the positions of fields named SKIP (trimmed, any case) and removes those
        /// positions from both the name and type lists. _arraySkipFields is created by
        /// ValidateFileds, so that method has to run first. Example: names A|SKIP|C with types
        /// T1|T2|T3 leave A|C and T1|T3, and the skip list holds 1.
        /// </summary>
        private bool FindSkipFields()
        {
            bool bResult = false;
            try
            {
                for (int i = 0; i <= _arrayFieldNames.Count - 1; i++)
                {
                    if (_arrayFieldNames[i].ToString().Trim().ToUpper() == "SKIP")
                    {
                        _arraySkipFields.Add(i);
                    }
                }
                bResult = true;
            }
            catch (Exception ex)
            {
                ShowErrorMessage("Failed Finding \"SKIP\" Fields. " + ex.Message);
                WriteProcessingLog("Failed Finding \"SKIP\" Fields", ex.Message);
                return false;
            }

            try
            {
                foreach (int p in _arraySkipFields)
                {
                    _arrayFieldNames[p] = _guid;
                    _arrayFieldTypes[p] = _guid;
                }
                foreach (int p in _arraySkipFields)
                {
                    _arrayFieldNames.Remove(_guid);
                    _arrayFieldTypes.Remove(_guid);
                }
            }
            catch (Exception ex)
            {
                ShowErrorMessage("Failed Removing \"SKIP\" Fields. " + ex.Message);
                WriteProcessingLog("Failed Removing \"SKIP\" Fields", ex.Message);
                return false;
            }
            return bResult;
        }

        /// <summary>
        /// Derives _outputFile and its directory, name and extension. After a rollover, the path is
        /// rebuilt from the OutputFile template so the new Number is substituted. Example:
        /// OutputFile C:\Out\Batch%Number%.xml with Number 7 gives C:\Out\Batch7.xml, and with 8
        /// after a rollover, C:\Out\Batch8.xml. Returns false only for an empty path or a path that
        /// Path cannot split.
        /// </summary>
        private bool ProcessOutputFile()
        {
            bool bResult = false;

            if (_isGroupIncreased)
            {
                _outputFile = ReplacePath(OutputFile);
            }

            if (string.IsNullOrEmpty(_outputFile))
            {
                ShowErrorMessage("Output file is missing.");
                return false;
            }

            // %Name% tokens are replaced by job variable values; tokens with no matching variable
            // stay in the path and are rejected by ValidateFileds.
            _outputFile = ParseOutputPath(_outputFile);

            try
            {
                _outputDirectory = Path.GetDirectoryName(_outputFile);
                _outputFileName = Path.GetFileNameWithoutExtension(_outputFile);
                _outputFileExt = Path.GetExtension(_outputFile);
                bResult = true;
            }
            catch (Exception ex)
            {
                ShowErrorMessage(ex.Message);
                return false;
            }
            return bResult;
        }

        /// <summary>
        /// Builds a one-row Settings table for the stylesheet: image folder, output folder, the
        /// name of the file being appended to, and the index line count. AppendTo is set only when
        /// appending into an existing file without a rollover; otherwise it is empty. On failure
        /// the whole DataSet is disposed.
        /// </summary>
        private bool LoadSettings()
        {
            bool bResult = false;

            try
            {
                WriteProcessingLog("Creating SETTINGS Data Table", "");
                // overwrite existing SETTINGS table
                if (_dataSet.Tables.Contains(_tableSettings.TableName))
                {
                    _dataSet.Tables.Remove(_tableSettings.TableName);
                    _tableSettings.Dispose();
                    _tableSettings = new DataTable("Settings");
                }

                _tableSettings.Columns.Add("ImageFolder");
                _tableSettings.Columns.Add("OutputFolder");
                _tableSettings.Columns.Add("AppendTo");
                _tableSettings.Columns.Add("IndexLines");

                _tableSettings.Rows.Add();
                _tableSettings.Rows[0]["ImageFolder"] = _imageFolder;

                // Evaluated after any rollover, so File.Exists checks the rebuilt path.
                if (mAppendAutomatically && File.Exists(_outputFile))
                {
                    _tableSettings.Rows[0]["OutputFolder"] = _outputDirectory;

                    if (_isGroupIncreased)
                    {
                        _tableSettings.Rows[0]["AppendTo"] = string.Empty;
                    }
                    else
                    {
                        _tableSettings.Rows[0]["AppendTo"] = _outputFileName + _outputFileExt;
                    }
                }
                else
                {
                    _tableSettings.Rows[0]["OutputFolder"] = _outputDirectory;
                    _tableSettings.Rows[0]["AppendTo"] = string.Empty;
                }
                // Text of _indexLines, which ValidateIndexFile set during ValidateFileds.
                _tableSettings.Rows[0]["IndexLines"] = _indexLines.ToString();

                _dataSet.Tables.Add(_tableSettings);
                bResult = true;
            }
            catch (Exception ex)
            {
                ShowErrorMessage("Failed Creating SETTINGS Data Table. " + ex.Message);
                WriteProcessingLog("Failed Creating SETTINGS Data Table", ex.Message);
                _dataSet.Dispose();
                return false;
            }
            return bResult;
        }
        /// <summary>
        /// Turns the Name/Value rows into a table with one column per variable name. Row i holds
        /// variable i's value in column i only, and the other cells stay empty. Example: Number=7
        /// and MaxFiles=100 give columns Number and MaxFiles, with 7 under Number in row 0 and 100
        /// under MaxFiles in row 1. Two variables with the same name make the column rename throw,
        /// and the method returns false.
        /// </summary>
        private bool LoadVariables()
        {
            bool bResult = false;

            try
            {
                WriteProcessingLog("Creating VARIABLES Data Table", "");
                // overwrite existing VARIABLES table
                if (_dataSet.Tables.Contains(_tableVariables.TableName))
                {
                    _dataSet.Tables.Remove(_tableVariables.TableName);
                    _tableVariables.Dispose();
                    _tableVariables = new DataTable("Variables");
                }

                for (int i = 0; i <= TableVariables.Rows.Count - 1; i++)
                {
                    _tableVariables.Columns.Add();
                    _tableVariables.Columns[i].ColumnName = TableVariables.Rows[i]["Name"].ToString();
                }

                for (int i = 0; i <= TableVariables.Rows.Count - 1; i++)
                {
                    _tableVariables.Rows.Add();
                    _tableVariables.Rows[i][i] = TableVariables.Rows[i]["Value"].ToString();
                }

                _dataSet.Tables.Add(_tableVariables);
                bResult = true;
            }
            catch (Exception ex)
            {
                ShowErrorMessage("Failed Creating VARIABLES Data Table. " + ex.Message);
                WriteProcessingLog("Failed Creating VARIABLES Data Table", ex.Message);
                return false;
            }
            return bResult;
        }

        /// <summary>
        /// Logs both the unexpanded OutputFile and the resolved _outputFile, so the log shows what
        /// token expansion and OutputRename produced.
        /// </summary>
        private void WriteProcessingLogHeader()
        {
            WriteProcessingLog("", "");
            WriteProcessingLog("Job Start", "");
            WriteProcessingLog("Index File: " + IndexFile, "");
            WriteProcessingLog("Output File: " + OutputFile, "");
            WriteProcessingLog("Image Folder: " + ImageFolder, "");
            WriteProcessingLog("Field Types: " + FieldTypes, "");
            WriteProcessingLog("Field Names: " + FieldNames, "");
            WriteProcessingLog("Delimiter: " + Delimiter, "");
            WriteProcessingLog("Output File: " + _outputFile, "");
        }

        /// <summary>
        /// Only the directory of _outputFile is created here; subfolders for images and separate
        /// outputs are made later by FilesCopyMove and Transform.
        /// </summary>
        private bool CreateOutputDirectory()
        {
            bool bResult = false;

            if (!Directory.Exists(Path.GetDirectoryName(_outputFile)))
            {
                try
                {
                    WriteProcessingLog("Creating Output Directory: " + Path.GetDirectoryName(_outputFile).ToString(), "");
                    Directory.CreateDirectory(Path.GetDirectoryName(_outputFile));
                    bResult = true;
                }
                catch (Exception ex)
                {
                    ShowErrorMessage("Failed Creating Output Directory. " + Path.GetDirectoryName(_outputFile).ToString() + " " + ex.Message);
                    WriteProcessingLog("Failed Creating Output Directory: " + Path.GetDirectoryName(_outputFile).ToString(), ex.Message);
                    return false;
                }
            }
            else
            {
                WriteProcessingLog("Output Directory Exists: " + Path.GetDirectoryName(_outputFile).ToString(), "");
                bResult = true;
            }
            return bResult;
        }

        /// <summary>
        /// Decides whether the new batch still fits in the existing output file. It reads that file
        /// as a DataSet, counts the rows of its Document table, takes Number and MaxFiles or
        /// MaxFields from TableVariables, and counts the index lines. When the sum reaches the
        /// limit, it increments Number, sets _isGroupIncreased and saves the job file so the new
        /// Number persists. Example: 90 Document rows, 15 index lines and MaxFiles 100 give 105, so
        /// Number 7 becomes 8.
        /// </summary>
        private void AppendAutomatically()
        {
            DataSet tempDataSet = new DataSet();
            int documentRows = 0;
            string strMaxFiles = string.Empty;
            string strMaxFields = string.Empty;
            int numberRowIndex = 0;
            int intIndexLines = 0;

            try
            {
                tempDataSet.ReadXml(_outputFile);
            }
            catch (Exception ex)
            {
                ShowErrorMessage("Failed Reading Output File: " + _outputFile + " " + ex.Message);
                WriteProcessingLog("Failed Reading Output File: " + _outputFile, ex.Message);
                return;
            }

            int i = 0;
            int parsedValue = 0;
            bool bResult = false;

            // Only a table named Document, in any case, triggers the check; an output without one
            // never rolls over.
            for (int p = 0; p <= tempDataSet.Tables.Count - 1; p++)
            {
                switch (tempDataSet.Tables[p].TableName.ToUpper())
                {
                    case "DOCUMENT":
                        documentRows = tempDataSet.Tables["Document"].Rows.Count;

                        foreach (DataRow row in TableVariables.Rows)
                        {
                            switch (row["Name"].ToString())
                            {
                                case "Number":
                                    strMaxFiles = row["Value"].ToString();
                                    // Row position of the Number variable, used below to write the
                                    // incremented value back.
                                    numberRowIndex = i;
                                    bResult = int.TryParse(strMaxFiles, out parsedValue);
                                    
                                    if (!bResult)
                                    {
                                        WriteProcessingLog("Value of Variable \"Number\" is not Numeric: " + strMaxFiles, "");
                                        return;
                                    }
                                    break;

                                case "MaxFiles":
                                case "MaxFields":
                                    // MaxFiles and MaxFields are treated alike; when both exist,
                                    // the later row in TableVariables wins.
                                    strMaxFields = row["Value"].ToString();
                                    bResult = int.TryParse(strMaxFields, out parsedValue);
                                    
                                    if (!bResult)
                                    {
                                        WriteProcessingLog("Value of Variable \"MaxFields\" or \"MaxFiles\" is not Numeric: " + strMaxFields, "");
                                        return;
                                    }
                                    break;
                            }
                            i++;
                        }

                        try
                        {
                            // Counts every line of the index file, blank ones included, less one
                            // for a header.
                            intIndexLines = File.ReadAllLines(_indexFile).Length;

                            if (mSkipHeaderRow)
                            {
                                intIndexLines--;
                            }
                        }
                        catch (Exception ex)
                        {
                            ShowErrorMessage("Failed Reading Index File: " + IndexFile + " " + ex.Message);
                            WriteProcessingLog("Failed Reading Index File: " + IndexFile + " " + ex.Message, "");
                            return;
                        }

                        // Fails here when there is no MaxFiles or MaxFields variable, since the
                        // value is still empty.
                        bResult = int.TryParse(strMaxFields, out parsedValue);
                        if (!bResult)
                        {
                            WriteProcessingLog("Value of Variable \"MaxFields\" or \"MaxFiles\" is not Numeric: " + strMaxFields, "");
                            tempDataSet.Dispose();
                            return;
                        }
                        // Uses >=, so a batch that exactly fills the limit also starts a new
                        // group.
                        if ((intIndexLines + documentRows) >= Convert.ToInt32(strMaxFields))
                        {
                            try
                            {
                                TableVariables.Rows[numberRowIndex]["Value"] = Convert.ToInt32(strMaxFiles) + 1;
                                _isGroupIncreased = true;
                            }
                            catch (Exception ex)
                            {
                                ShowErrorMessage("Failed Updating Variable \"Number\" With Value: " + (Convert.ToInt32(strMaxFiles) + 1).ToString() + " " + ex.Message);
                                WriteProcessingLog("Failed Updating Variable \"Number\" With Value: " + (Convert.ToInt32(strMaxFiles) + 1).ToString() + " " + ex.Message, "");
                                return;
                            }
                            // The job file is saved straight away, so the next run starts from the
                            // new Number even if this run fails later.
                            if (!JobFileSave(JobFile, TemplateType))
                            {
                                ShowErrorMessage("Failed Saving Job File: " + JobFile);
                                WriteProcessingLog("Failed Saving Job File: " + JobFile, "");
                                return;
                            }
                        }
                        break;
                }
            }
        }

        /// <summary>
        /// Deletes the expanded index file; a missing file or a failed delete is only reported.
        /// </summary>
        private void RemoveProcessedIndexFiles()
        {
            if (File.Exists(_indexFile))
            {
                try
                {
                    WriteProcessingLog("Deleting Existing Index File: " + _indexFile, "");
                    File.Delete(_indexFile);
                }
                catch (Exception ex)
                {
                    ShowErrorMessage("Failed Deleting Existing Index File: " + _indexFile + " " + ex.Message);
                    WriteProcessingLog("Failed Deleting Existing Index File: " + _indexFile + " " + ex.Message, "");
                }
            }
            else
            {
                ShowErrorMessage("Index File is Missing: " + _indexFile);
                WriteProcessingLog("Index File is Missing: " + _indexFile, "");
            }
        }

        /// <summary>
        /// Copies or moves each image listed in the Images table from the image folder to the
        /// output directory, together with a companion text file. Paths in the table are relative:
        /// the source is joined to the ImageFolder setting and the target to _outputDirectory. The
        /// companion source has the image extension replaced by .txt, and the target by
        /// .PVFULLTEXT; source \a\1.tif with target \a\1-0001.tif gives \a\1.txt and
        /// \a\1-0001.PVFULLTEXT. Failures are reported per file and the loop goes on.
        /// </summary>
        private void FilesCopyMove()
        {
            string imagesDIR = _dataSet.Tables["Settings"].Rows[0]["ImageFolder"].ToString();
            string imgSource = string.Empty;
            string imgDest = string.Empty;
            string destDIR = string.Empty;
            string imageExt = string.Empty;
            string sourceTxtFile = string.Empty;
            string destTxtFile = string.Empty;

            try
            {
                // An empty Images table skips the whole pass, including the start and finish log
                // entries.
                if (_dataSet.Tables["Images"].Rows.Count > 0)
                {
                    WriteProcessingLog("Start Processing Input Files", "");

                    for (int i = 0; i <= _dataSet.Tables["Images"].Rows.Count - 1; i++)
                    {
                        imgSource = _dataSet.Tables["Images"].Rows[i]["Source"].ToString();
                        imgDest = _dataSet.Tables["Images"].Rows[i]["Target"].ToString();
                        destDIR = Path.GetDirectoryName(_outputDirectory + imgDest);
                        imageExt = Path.GetExtension(imgSource);
                        sourceTxtFile = imgSource.Replace(imageExt, ".txt");
                        destTxtFile = imgDest.Replace(imageExt, ".PVFULLTEXT");

                        // All four paths must resolve inside their folders; if any one falls
                        // outside, that image is skipped without copying.
                        if (!IsInsideFolder(imagesDIR, imagesDIR + imgSource) || !IsInsideFolder(imagesDIR, imagesDIR + sourceTxtFile) ||
                            !IsInsideFolder(_outputDirectory, _outputDirectory + imgDest) || !IsInsideFolder(_outputDirectory, _outputDirectory + destTxtFile))
                        {
                            ShowErrorMessage("Image Path Is Outside Of Its Folder: " + imgSource);
                            WriteProcessingLog("Skipped. Image Path Is Outside Of Its Folder: " + imgSource, "");
                            continue;
                        }

                        // Target subfolders such as C:\Out\a are created per image, and a failure
                        // is reported.
                        if (!Directory.Exists(destDIR))
                        {
                            try
                            {
                                WriteProcessingLog("Creating Directory: " + destDIR, "");
                                Directory.CreateDirectory(destDIR);
                            }
                            catch (Exception ex)
                            {
                                ShowErrorMessage("Failed Creating Directory: " + destDIR + " " + ex.Message);
                                WriteProcessingLog("Failed Creating Directory: " + destDIR, ex.Message);
                            }
                        }

                        if (mSourceFilesCopy)
                        {
                            // Nothing is deleted or copied when the target folder equals the image
                            // folder, compared without case.
                            if (String.Compare(imagesDIR, destDIR, true) != 0)
                            {
                                // The existing target and its companion are deleted first, because
                                // File.Copy without the overwrite flag throws when the destination
                                // exists.
                                if (File.Exists(_outputDirectory + imgDest))
                                {
                                    try
                                    {
                                        WriteProcessingLog("Deleting Existing Output File: " + _outputDirectory + imgDest, "");
                                        File.Delete(_outputDirectory + imgDest);
                                    }
                                    catch (Exception ex)
                                    {
                                        ShowErrorMessage("Failed Deleting Existing Output File: " + _outputDirectory + imgDest + " " + ex.Message);
                                        WriteProcessingLog("Failed Deleting Existing Output File: " + _outputDirectory + imgDest, ex.Message);
                                    }

                                    try
                                    {
                                        if (File.Exists(_outputDirectory + destTxtFile))
                                        {
                                            File.Delete(_outputDirectory + destTxtFile);
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        ShowErrorMessage(ex.Message);
                                        WriteProcessingLog("Error: " + ex.Message, "");
                                    }
                                }
                            }

                            // The copy branch reports a missing source in a message box as well as
                            // in the log.
                            if (File.Exists(imagesDIR + imgSource))
                            {
                                if (String.Compare(imagesDIR, destDIR, true) != 0)
                                {
                                    try
                                    {
                                        WriteProcessingLog("Copying Source File: " + imagesDIR + imgSource + " To: " + _outputDirectory + imgDest, "");
                                        File.Copy(imagesDIR + imgSource, _outputDirectory + imgDest);
                                    }
                                    catch (Exception ex)
                                    {
                                        ShowErrorMessage("Failed Copying Source File: " + imagesDIR + imgSource + " To: " + _outputDirectory + imgDest + " " + ex.Message);
                                        WriteProcessingLog("Failed Copying Source File: " + imagesDIR + imgSource + " To: " + _outputDirectory + imgDest + " " + ex.Message, "");
                                    }

                                    try
                                    {
                                        if (File.Exists(imagesDIR + sourceTxtFile))
                                        {
                                            File.Copy(imagesDIR + sourceTxtFile, _outputDirectory + destTxtFile);
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        ShowErrorMessage(ex.Message);
                                        WriteProcessingLog("Error: " + ex.Message, "");
                                    }
                                }
                            }
                            else
                            {
                                ShowErrorMessage("Source File is Missing: " + imagesDIR + imgSource);
                                WriteProcessingLog("Source File is Missing: " + imagesDIR + imgSource, "");
                            }
                        }
                        else if (mSourceFilesMove)
                        {
                            // Same pre-delete as the copy branch, since File.Move also fails when
                            // the destination exists.
                            if (String.Compare(imagesDIR, destDIR, true) != 0)
                            {
                                if (File.Exists(_outputDirectory + imgDest))
                                {
                                    try
                                    {
                                        WriteProcessingLog("Deleting Existing Output File: " + _outputDirectory + imgDest, "");
                                        File.Delete(_outputDirectory + imgDest);
                                    }
                                    catch (Exception ex)
                                    {
                                        ShowErrorMessage("Failed Deleting Existing Output File: " + _outputDirectory + imgDest + " " + ex.Message);
                                        WriteProcessingLog("Failed Deleting Existing Output File: " + _outputDirectory + imgDest, ex.Message);
                                    }

                                    try
                                    {
                                        if (File.Exists(_outputDirectory + destTxtFile))
                                        {
                                            File.Delete(_outputDirectory + destTxtFile);
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        ShowErrorMessage(ex.Message);
                                        WriteProcessingLog("Error: " + ex.Message, "");
                                    }
                                }
                            }

                            if (File.Exists(imagesDIR + imgSource))
                            {
                                if (String.Compare(imagesDIR, destDIR, true) != 0)
                                {
                                    try
                                    {
                                        File.Move(imagesDIR + imgSource, _outputDirectory + imgDest);
                                    }
                                    catch (Exception ex)
                                    {
                                        ShowErrorMessage("Failed Moving Source File: " + imagesDIR + imgSource + " To: " + _outputDirectory + imgDest + " " + ex.Message);
                                        WriteProcessingLog("Failed Moving Source File: " + imagesDIR + imgSource + " To: " + _outputDirectory + imgDest, ex.Message);
                                    }

                                    try
                                    {
                                        if (File.Exists(imagesDIR + sourceTxtFile))
                                        {
                                            File.Move(imagesDIR + sourceTxtFile, _outputDirectory + destTxtFile);
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        ShowErrorMessage(ex.Message);
                                        WriteProcessingLog("Error:  " + ex.Message, "");
                                    }
                                }
                            }
                            else
                            {
                                // In move mode a missing source is only logged, with no message
                                // box.
                                WriteProcessingLog("Source File is Missing: " + imagesDIR + imgSource, "");
                            }
                        }
                    }
                    WriteProcessingLog("Finished Processing Input Files", "");
                }
            }
            catch (Exception ex)
            {
                ShowErrorMessage(ex.Message);
            }
        }

        /// <summary>
        /// Checks that every line splits into the same number of values as the first data line, and
        /// sets _indexLines. The first pass reads only that line; the second pass rereads from the
        /// start, header included, so a header must have the same count. An empty line splits into
        /// one value and fails unless there is a single column. Example: a header and 20 data lines
        /// give t = 21 and _indexLines = 20.
        /// </summary>
        public bool ValidateIndexFile(string IndexFilePath)
        {
            bool bResult = false;
            // Called here too, because this public method can be used on its own before RunJob has
            // built the separator.
            ProcessDelimiter();
            if (File.Exists(IndexFilePath))
            {
                try
                {
                    _streamReader = new StreamReader(IndexFilePath);

                    if (this.mSkipHeaderRow)
                    {
                        _streamReader.ReadLine();
                    }

                    List<string> lsColumns = new List<string>(_streamReader.ReadLine().Split(_splitSeparators, StringSplitOptions.None));
                    _streamReader.Close();
                    _streamReader.Dispose();

                    _streamReader = new StreamReader(IndexFilePath);
                    int headerCount = 0;
                    headerCount = lsColumns.Count;
                    int t = 0;
                    int tmpCount = 0;

                    while (_streamReader.Peek() != -1)
                    {
                        t++;
                        List<string> tempArray = new List<string>(_streamReader.ReadLine().Split(_splitSeparators, StringSplitOptions.None));

                        tmpCount = tempArray.Count;

                        if (headerCount != tmpCount)
                        {
                            ShowErrorMessage("Index File Line " + t.ToString() + " " + IndexFilePath);
                            WriteProcessingLog("Error in Index File Line " + t.ToString() + " " + IndexFilePath, "");
                            return false;
                        }
                    }
                    _streamReader.Close();
                    _streamReader.Dispose();

                    if (this.mSkipHeaderRow)
                    {
                        _indexLines = t - 1;
                    }
                    else
                    {
                        _indexLines = t;
                    }
                    bResult = true;
                }
                catch (Exception ex)
                {
                    ShowErrorMessage(ex.Message);
                    return false;
                }
            }
            else
            {
                ShowErrorMessage("Index file is missing. " + IndexFilePath);
                return false;
            }
            return bResult;
        }

        /// <summary>
        /// Runs the stylesheet over the DataSet's XML and places the result at outputFile. The
        /// result goes first to the temp file created at construction, so a failed transform leaves
        /// any existing output untouched. An existing target is deleted, or during a rollover moved
        /// aside to the first free numbered name, before the temp file is moved into place. When
        /// the output name is datagrp in any case, an empty DATAGRP.SUBMIT file is created next to
        /// it.
        /// </summary>
        private bool FileTransform(DataSet DataSetIn, string outputFile)
        {
            try
            {
                WriteProcessingLog("Transforming File", "");
                XslCompiledTransform xsl = new XslCompiledTransform();
                XPathDocument doc = new XPathDocument(new System.IO.StringReader(DataSetIn.GetXml()));
                // Enables document() and embedded script in the stylesheet; XmlUrlResolver lets it
                // load the files it refers to.
                XsltSettings xsltSettings = new XsltSettings(true, true);

                xsl.Load(_xsltFile, xsltSettings, new XmlUrlResolver());
                // Writer settings come from the stylesheet's xsl:output element, so encoding and
                // indentation follow the stylesheet.
                XmlWriter writer = XmlWriter.Create(_tempFile, xsl.OutputSettings);
                xsl.Transform(doc, null, writer);
                writer.Flush();
                writer.Close();

                if (File.Exists(outputFile))
                {
                    if (_isGroupIncreased)
                    {
                        // Example: Batch8.xml exists, so it is moved to Batch8-0001.xml, or the
                        // next free number, and the new result takes Batch8.xml; _outputFile is
                        // restored afterwards.
                        int i = 0;
                        while (File.Exists(_outputFile))
                        {
                            i++;
                            _outputFile = _outputDirectory + "\\" + _outputFileName + "-" + String.Format("{0:0000}", i) + _outputFileExt;
                        }
                        File.Move(outputFile, _outputFile);
                        _outputFile = outputFile;
                    }
                    else
                    {
                        File.Delete(outputFile);
                    }
                }
                // File.Move takes the temp file away, so XmlWriter.Create makes a new one at the
                // same path on the next call.
                File.Move(_tempFile, outputFile);

                if (_outputFileName.ToLower() == "datagrp")
                {
                    try
                    {
                        WriteProcessingLog("Creating Datagroup \"SUBMIT\" File: " + Path.GetDirectoryName(outputFile) + "\\DATAGRP.SUBMIT", "");
                        FileStream fs = File.Create(Path.GetDirectoryName(outputFile) + "\\DATAGRP.SUBMIT");
                        fs.Close();
                    }
                    catch (Exception ex)
                    {
                        ShowErrorMessage("Creating Datagroup File: " + Path.GetDirectoryName(outputFile) + "\\DATAGRP.SUBMIT " + ex.Message);
                        WriteProcessingLog("Creating Datagroup File: " + Path.GetDirectoryName(outputFile) + "\\DATAGRP.SUBMIT", ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                WriteProcessingLog("Failed Transforming File", ex.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Keeps one backup, named SourceFile plus .bak. An older backup is deleted first, because
        /// File.Copy without overwrite would throw. A missing source does nothing.
        /// </summary>
        private void FileBackup(string SourceFile)
        {
            if (!File.Exists(SourceFile))
            {
                return;
            }

            if (File.Exists(SourceFile + ".bak"))
            {
                try
                {
                    WriteProcessingLog("Deleting Existing Backup File: " + SourceFile + ".bak", "");
                    File.Delete(SourceFile + ".bak");
                }
                catch (Exception ex)
                {
                    ShowErrorMessage("Failed Deleting Existing Backup File: " + SourceFile + ".bak " + ex.Message);
                    WriteProcessingLog("Failed Deleting Existing Backup File: " + SourceFile + ".bak", ex.Message);
                }

                try
                {
                    WriteProcessingLog("Creating Backup File: " + SourceFile + ".bak", "");
                    File.Copy(SourceFile, SourceFile + ".bak");
                }
                catch (Exception ex)
                {
                    ShowErrorMessage("Failed Creating Backup File: " + SourceFile + ".bak " + ex.Message);
                    WriteProcessingLog("Failed Creating Backup File: " + SourceFile + ".bak", ex.Message);
                }
            }
            else
            {
                try
                {
                    WriteProcessingLog("Creating Backup File: " + SourceFile + ".bak", "");
                    File.Copy(SourceFile, SourceFile + ".bak");
                }
                catch (Exception ex)
                {
                    ShowErrorMessage("Creating Backup File: " + SourceFile + ".bak " + ex.Message);
                    WriteProcessingLog("Creating Backup File: " + SourceFile + ".bak", ex.Message);
                }
            }
        }

        /// <summary>
        /// Shows a modal box only when boxes are enabled and the code is not running as a service;
        /// otherwise the text is dropped, and callers log it separately.
        /// </summary>
        private void ShowErrorMessage(string Error)
        {
            if (EnableErrorMessageBox && !RunningAsService)
            {
                MessageBox.Show("Error: " + Error, "SimpleExport", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Records EntryMessage in errorMessage and, when mEnableProcessingLog is set, appends a
        /// timestamped line to a per-day file under the common application data folder, plus an
        /// Error line when ErrorMessage is non-empty. The file name uses the short date with
        /// slashes replaced by dashes. Failures while writing the log, such as a missing log
        /// folder, are ignored.
        /// </summary>
        private void WriteProcessingLog(string EntryMessage, string ErrorMessage = "")
        {
            // When errorMessage already has text, the entry replaces it; when it is empty, the
            // entry is followed by the separator and the old, empty value.
            if (errorMessage.Length > 0)
            {
                errorMessage = EntryMessage;
            }
            else
            {
                errorMessage = EntryMessage + "\n\r" + errorMessage;
            }

            try
            {
                if (mEnableProcessingLog)
                {
                    string strProcessingLog = "SE_Log_" + System.DateTime.Now.ToString("d").Replace("/", "-") + ".txt";
                    StreamWriter writer = new StreamWriter(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\\Contoso Imaging\\SimpleExport\\" + strProcessingLog, true);
                    if (string.IsNullOrEmpty(ErrorMessage))
                    {
                        writer.WriteLine(System.DateTime.Now.ToString() + " -- " + EntryMessage);
                    }
                    else
                    {
                        writer.WriteLine(System.DateTime.Now.ToString() + " -- " + EntryMessage + "\r\nError: " + ErrorMessage);
                    }
                    writer.Flush();
                    writer.Dispose();
                }
            }
            catch
            {
                // nothing to do
            }
        }

        /// <summary>
        /// Parses a job file in the layout JobFileSave writes. The code expects each child of the
        /// root to appear as a DataSet table with Type and Value columns, and dispatches the first
        /// row of each by Type to TableVariables, SettingsRead or FieldsRead. The root name becomes
        /// TemplateType. Returns false without any message when the file does not exist, and after
        /// reporting the error when parsing fails.
        /// </summary>
        public bool JobFileRead(string JobFile)
        {
            bool bResult = false;

            if (File.Exists(JobFile))
            {
                try
                {
                    XmlDataDocument xmldoc = new XmlDataDocument();
                    xmldoc.DataSet.ReadXmlSchema(JobFile);
                    xmldoc.Load(JobFile);

                    if (xmldoc != null)
                    {
                        TemplateType = xmldoc.DataSet.DataSetName;
                    }

                    if (tableVariables != null)
                    {
                        tableVariables = null;
                    }

                    // TableVariables is rebuilt from scratch, so variables not in the file are
                    // dropped; the Type column is created but left empty.
                    tableVariables = new DataTable();
                    tableVariables.Columns.Add("Name");
                    tableVariables.Columns.Add("Value");
                    tableVariables.Columns.Add("Type");

                    string strColumnType = string.Empty;
                    string strColumnValue = string.Empty;
                    string strColumnName = string.Empty;

                    for (int i = 0; i <= xmldoc.DataSet.Tables.Count - 1; i++)
                    {
                        // Reads only the first row of each table; a table without rows or without
                        // Type and Value columns throws, and the whole read fails.
                        strColumnType = xmldoc.DataSet.Tables[i].Rows[0]["Type"].ToString();
                        strColumnValue = xmldoc.DataSet.Tables[i].Rows[0]["Value"].ToString();
                        strColumnName = xmldoc.DataSet.Tables[i].TableName.ToString();

                        if (strColumnType == "Variable" || strColumnType == "Variables")
                        {
                            tableVariables.Rows.Add();
                            tableVariables.Rows[tableVariables.Rows.Count - 1]["Name"] = strColumnName;
                            tableVariables.Rows[tableVariables.Rows.Count - 1]["Value"] = strColumnValue;
                        }
                        if (strColumnType == "Settings" || strColumnType == "Setting")
                        {
                            SettingsRead(strColumnName, strColumnValue);
                        }
                        if (strColumnType == "Fields" || strColumnType == "Field")
                        {
                            FieldsRead(strColumnName, strColumnValue);
                        }
                    }
                    bResult = true;
                }
                catch (Exception ex)
                {
                    ShowErrorMessage("Failed Reading Job File: " + JobFile + " " + ex.Message);
                    WriteProcessingLog("Error:","Failed Reading Job File: " + JobFile + " " + ex.Message);
                    return bResult;
                }
            }
            return bResult;
        }

        /// <summary>
        /// Path entries are expanded through ReplacePath as they are read, so a later JobFileSave
        /// writes expanded folders while variable tokens such as %Number% remain. The FiledNames
        /// and FiledTypes keys match the names JobFileSave writes, and the two must change
        /// together.
        /// </summary>
        private void FieldsRead(string Name, string Value)
        {
            switch (Name)
            {
                case "IndexFile":
                    IndexFile = ReplacePath(Value);
                    break;

                case "OutputFile":
                    OutputFile = ReplacePath(Value);
                    break;

                case "ImageFolder":
                    ImageFolder = ReplacePath(Value);
                    break;

                case "XsltFile":
                    XsltFile = ReplacePath(Value);
                    break;

                case "FiledNames":
                    FieldNames = Value;
                    break;

                case "FiledTypes":
                    FieldTypes = Value;
                    break;

                case "Delimiter":
                    Delimiter = Value;
                    break;
            }
        }

        /// <summary>
        /// Accepts only the exact strings True and False, as produced by Convert.ToString(bool) in
        /// JobFileSave; any other value leaves the flag unchanged. The mBakupSourceFile key must
        /// match the one JobFileSave writes.
        /// </summary>
        private void SettingsRead(string Name, string Value)
        {
            switch (Name)
            {
                case "mAppendAutomatically":
                    if (Value == "True" || Value == "False")
                    {
                        mAppendAutomatically = Convert.ToBoolean(Value);
                    }
                    break;
                case "mBakupSourceFile":
                    if (Value == "True" || Value == "False")
                    {
                        mBackupSourceFile = Convert.ToBoolean(Value);
                    }
                    break;
                case "mRemoveProcessedIndexFiles":
                    if (Value == "True" || Value == "False")
                    {
                        mRemoveProcessedIndexFiles = Convert.ToBoolean(Value);
                    }
                    break;
                case "mSourceFilesCopy":
                    if (Value == "True" || Value == "False")
                    {
                        mSourceFilesCopy = Convert.ToBoolean(Value);
                    }
                    break;
                case "mSourceFilesMove":
                    if (Value == "True" || Value == "False")
                    {
                        mSourceFilesMove = Convert.ToBoolean(Value);
                    }
                    break;
                case "mSourceFilesLeave":
                    if (Value == "True" || Value == "False")
                    {
                        mSourceFilesLeave = Convert.ToBoolean(Value);
                    }
                    break;
                case "mSourceFilesToBase64":
                    if (Value == "True" || Value == "False")
                    {
                        mSourceFilesToBase64 = Convert.ToBoolean(Value);
                    }
                    break;
                case "mDuplicatesOverwrite":
                    if (Value == "True" || Value == "False")
                    {
                        mDuplicatesOverwrite = Convert.ToBoolean(Value);
                    }
                    break;
                case "mDuplicatesSaveBoth":
                    if (Value == "True" || Value == "False")
                    {
                        mDuplicatesSaveBoth = Convert.ToBoolean(Value);
                    }
                    break;
                case "mDuplicatesPrompt":
                    if (Value == "True" || Value == "False")
                    {
                        mDuplicatesPrompt = Convert.ToBoolean(Value);
                    }
                    break;
                case "mSkipHeaderRow":
                    if (Value == "True" || Value == "False")
                    {
                        mSkipHeaderRow = Convert.ToBoolean(Value);
                    }
                    break;
                case "mEnableProcessingLog":
                    if (Value == "True" || Value == "False")
                    {
                        mEnableProcessingLog = Convert.ToBoolean(Value);
                    }
                    break;
                case "mSilentMode":
                    if (Value == "True" || Value == "False")
                    {
                        mSilentMode = Convert.ToBoolean(Value);
                    }
                    break;
                case "mSeparateOutput":
                    if (Value == "True" || Value == "False")
                    {
                        mSeparateOutput = Convert.ToBoolean(Value);
                    }
                    break;
            }
        }

        /// <summary>
        /// Rewrites the job file from scratch in the layout JobFileRead parses, under a root named
        /// sTemplateType. Variables become Variable entries, each flag a Settings entry, and the
        /// path, field and delimiter values Fields entries. Returns false when the XML cannot be
        /// written, for example when the root or a variable name is not a valid XML name.
        /// </summary>
        public bool JobFileSave(string JobFile, string sTemplateType)
        {
            if (File.Exists(JobFile))
            {
                try
                {
                    WriteProcessingLog("Deleting Existing Job File: " + JobFile, "");
                    File.Delete(JobFile);
                }
                catch (Exception ex)
                {
                    ShowErrorMessage("Failed Deleting Existing Job File: " + JobFile + " " + ex.Message);
                    WriteProcessingLog("Failed Deleting Existing Job File: " + JobFile, ex.Message);
                }
            }

            XmlWriterSettings settings = new XmlWriterSettings();
            settings.Indent = true;
            settings.CheckCharacters = true;

            try
            {
                using (XmlWriter writer = XmlWriter.Create(JobFile, settings))
                {
                    WriteProcessingLog("Creating New Job File: " + JobFile, "");
                    // Writes an XML declaration with standalone="yes".
                    writer.WriteStartDocument(true);
                    writer.WriteStartElement(sTemplateType);

                    for (int i = 0; i <= TableVariables.Rows.Count - 1; i++)
                    {
                        InsertElement(writer, TableVariables.Rows[i]["Name"].ToString(), "Variable", TableVariables.Rows[i]["Value"].ToString());
                    }

                    InsertElement(writer, "mAppendAutomatically", "Settings", Convert.ToString(mAppendAutomatically));
                    InsertElement(writer, "mBakupSourceFile", "Settings", Convert.ToString(mBackupSourceFile));
                    InsertElement(writer, "mRemoveProcessedIndexFiles", "Settings", Convert.ToString(mRemoveProcessedIndexFiles));
                    InsertElement(writer, "mSourceFilesCopy", "Settings", Convert.ToString(mSourceFilesCopy));
                    InsertElement(writer, "mSourceFilesMove", "Settings", Convert.ToString(mSourceFilesMove));
                    InsertElement(writer, "mSourceFilesLeave", "Settings", Convert.ToString(mSourceFilesLeave));
                    InsertElement(writer, "mSourceFilesToBase64", "Settings", Convert.ToString(mSourceFilesToBase64));
                    InsertElement(writer, "mDuplicatesOverwrite", "Settings", Convert.ToString(mDuplicatesOverwrite));
                    InsertElement(writer, "mDuplicatesSaveBoth", "Settings", Convert.ToString(mDuplicatesSaveBoth));
                    InsertElement(writer, "mDuplicatesPrompt", "Settings", Convert.ToString(mDuplicatesPrompt));
                    InsertElement(writer, "mSkipHeaderRow", "Settings", Convert.ToString(mSkipHeaderRow));
                    InsertElement(writer, "mEnableProcessingLog", "Settings", Convert.ToString(mEnableProcessingLog));
                    InsertElement(writer, "mSilentMode", "Settings", Convert.ToString(mSilentMode));
                    InsertElement(writer, "mSeparateOutput", "Settings", Convert.ToString(mSeparateOutput));
                    InsertElement(writer, "IndexFile", "Fields", IndexFile);
                    InsertElement(writer, "OutputFile", "Fields", OutputFile);
                    InsertElement(writer, "ImageFolder", "Fields", ImageFolder);
                    InsertElement(writer, "XsltFile", "Fields", XsltFile);
                    InsertElement(writer, "FiledNames", "Fields", FieldNames);
                    InsertElement(writer, "FiledTypes", "Fields", FieldTypes);
                    InsertElement(writer, "Delimiter", "Fields", Delimiter);

                    writer.WriteEndElement();

                    WriteProcessingLog("Creating New Job File: " + JobFile, "");

                    writer.Flush();
                    writer.Close();
                    return true;
                }
            }
            catch (Exception ex)
            {
                ShowErrorMessage("Failed Creating New Job File: " + JobFile + " " + ex.Message);
                WriteProcessingLog("Failed Creating New Job File: " + JobFile, ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Decodes a file holding Base64 text and writes the bytes to imageOut; failures are
        /// reported, not thrown.
        /// </summary>
        public void ImageFromBase64(string imageIn, string imageOut)
        {
            try
            {
                WriteProcessingLog("Converting From Base64 String", "");
                byte[] fileData = Convert.FromBase64String(File.ReadAllText(imageIn));
                File.WriteAllBytes(imageOut, fileData);
            }
            catch (Exception ex)
            {
                ShowErrorMessage("Failed Converting From Base64 String. " + ex.Message);
                WriteProcessingLog("Failed Converting From Base64 String", ex.Message);
            }
        }

        /// <summary>
        /// Returns the whole file as Base64, or an empty string when it cannot be read, in which
        /// case the index cell ends up empty.
        /// </summary>
        public string ImageToBase64(string imagePath)
        {
            string tmp = string.Empty;
            try
            {
                WriteProcessingLog("Converting Image to base64 String: " + imagePath, "");
                tmp = Convert.ToBase64String(File.ReadAllBytes(imagePath));
            }
            catch (Exception ex)
            {
                ShowErrorMessage("Failed Converting Image to Base64 String: " + imagePath + " " + ex.Message);
                WriteProcessingLog("Failed Converting Image to Base64 String: " + imagePath, ex.Message);
            }
            return tmp;
        }

        /// <summary>
        /// Writes one combined output, or with mSeparateOutput one output per Index row. In
        /// separate mode the live Index and Images tables are cut down to row p before each
        /// transform, so the stylesheet sees one document at a time; after the loop they hold only
        /// the last row. Each file is named after its row's image target with the output extension,
        /// under the original output folder. Example: C:\Out\Batch.xml and target \a\1.tif give
        /// C:\Out\a\1.xml. Returns false if any file fails, but keeps going.
        /// </summary>
        private bool Transform(DataSet myDataSet, string outputFile)
        {
            string strOutputFile = outputFile;
            bool bResult = true;

            if (mSeparateOutput)
            {
                try
                {
                    DataTable tableIndex = myDataSet.Tables["Index"].Copy();
                    DataTable tableImages = myDataSet.Tables["Images"].Copy();

                    for (int p = 0; p <= tableIndex.Rows.Count - 1; p++)
                    {
                        myDataSet.Tables["Index"].Rows.Clear();
                        myDataSet.Tables["Index"].AcceptChanges();
                        myDataSet.Tables["Index"].ImportRow(tableIndex.Rows[p]);
                        myDataSet.Tables["Index"].AcceptChanges();

                        myDataSet.Tables["Images"].Rows.Clear();
                        myDataSet.Tables["Images"].AcceptChanges();
                        myDataSet.Tables["Images"].ImportRow(tableImages.Rows[p]);
                        myDataSet.Tables["Images"].AcceptChanges();

                        string strExt = Path.GetExtension(outputFile);
                        // Column 1 of Images is Target, so row p of Images has to belong to row p
                        // of Index, a pairing LoadImages maintains.
                        string strTarget = Path.ChangeExtension(tableImages.Rows[p][1].ToString(), strExt);

                        outputFile = Path.GetDirectoryName(strOutputFile) + strTarget;
                        Directory.CreateDirectory(Path.GetDirectoryName(outputFile));
                        if (!FileTransform(myDataSet, outputFile))
                            bResult = false;
                    }
                }
                catch (Exception ex)
                {
                    ShowErrorMessage("Failed Transforming Separate Output. " + ex.Message);
                    WriteProcessingLog("Failed Transforming Separate Output", ex.Message);
                    bResult = false;
                }
            }
            else
            {
                bResult = FileTransform(myDataSet, outputFile);
            }
            return bResult;
        }

        /// <summary>
        /// Returns true when fullPath resolves inside baseFolder, ignoring case. GetFullPath
        /// resolves .. segments first, and the trailing separator keeps C:\Out2\x from matching
        /// C:\Out. An empty base means no restriction and returns true; a path GetFullPath rejects
        /// returns false.
        /// </summary>
        private static bool IsInsideFolder(string baseFolder, string fullPath)
        {
            if (string.IsNullOrEmpty(baseFolder))
            {
                return true;
            }

            try
            {
                string root = Path.GetFullPath(baseFolder).TrimEnd('\\', '/') + Path.DirectorySeparatorChar;
                string target = Path.GetFullPath(fullPath);
                return target.StartsWith(root, StringComparison.OrdinalIgnoreCase);
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Writes one job-file entry as an element named ElementName with Type and Value children,
        /// the shape JobFileRead expects.
        /// </summary>
        private void InsertElement(XmlWriter Writer, string ElementName, string ElementType, string ElementValue)
        {
            try
            {
                Writer.WriteStartElement(ElementName);
                Writer.WriteStartElement("Type");
                Writer.WriteValue(ElementType);
                Writer.WriteEndElement();
                Writer.WriteStartElement("Value");
                Writer.WriteValue(ElementValue);
                Writer.WriteEndElement();
                Writer.WriteEndElement();
            }
            catch (Exception ex)
            {
                ShowErrorMessage(ex.Message);
            }
        }

        /// <summary>
        /// Replaces each %Name% token with the trimmed Value of the variable called Name, using
        /// columns 0 and 1 of TableVariables. Example: C:\Out\Batch%Number%.xml with Number 7
        /// becomes C:\Out\Batch7.xml. Paths without a percent sign are returned unchanged.
        /// </summary>
        private string ParseOutputPath(string Path)
        {
            string strTargetDir = Path;

            if (strTargetDir.Contains('%'))
            {
                try
                {
                    WriteProcessingLog("Parsing Path to Output File: " + strTargetDir, "");

                    for (int i = 0; i <= TableVariables.Rows.Count - 1; i++)
                    {
                        strTargetDir = strTargetDir.Replace("%" + TableVariables.Rows[i][0].ToString().Trim() + "%", TableVariables.Rows[i][1].ToString().Trim());
                    }
                }
                catch (Exception ex)
                {
                    ShowErrorMessage("Failed Parsing Path to Output File " + strTargetDir + " " + ex.Message);
                    WriteProcessingLog("Failed Parsing Path to Output File " + strTargetDir, ex.Message);
                }
            }
            return strTargetDir;
        }

        /// <summary>
        /// Returns an empty string when the registry value is missing or, for ConfigFileFolder,
        /// when no job file is set.
        /// </summary>
        public string GetDefaultFolder(DefaultFolders Folder)
        {
            string sResult = string.Empty;
            switch (Folder)
            {
                case DefaultFolders.Backup:
                    sResult = GetPathReg("Backup");
                    break;
                case DefaultFolders.Input:
                    sResult = GetPathReg("Input");
                    break;
                case DefaultFolders.Log:
                    sResult = GetPathReg("Log");
                    break;
                case DefaultFolders.Output:
                    sResult = GetPathReg("Output");
                    break;
                case DefaultFolders.Config:
                    sResult = GetPathReg("Config");
                    break;
                case DefaultFolders.Install:
                    sResult = GetPathReg("Install");
                    break;
                case DefaultFolders.Temp:
                    sResult = GetPathReg("Temp");
                    break;
                case DefaultFolders.ConfigFileFolder:
                    if (!string.IsNullOrEmpty(JobFile))
                    {
                        sResult = Path.GetDirectoryName(JobFile);
                    }
                    break;
            }
            return sResult;
        }

        /// <summary>
        /// Reads a named value from a fixed key under HKEY_LOCAL_MACHINE. Registry.GetValue returns
        /// null when the key is missing and the empty default when the value is missing, so both
        /// cases end as an empty string.
        /// </summary>
        private string GetPathReg(string Value)
        {
            string sReturn = string.Empty;
            try
            {
                if (Microsoft.Win32.Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\SimpleIndex\DefaultFolders", Value, string.Empty) != null)
                {
                    sReturn = Microsoft.Win32.Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\SimpleIndex\DefaultFolders", Value, string.Empty).ToString();
                }
            }
            catch (Exception ex)
            {
                ShowErrorMessage("Getting value from the registry: " + Value + " " + ex.Message);
                return string.Empty;
            }
            return sReturn;
        }

        public string GetSpecialFolder(SpecialFolders Folder)
        {
            string sResult = string.Empty;
            switch (Folder)
            {
                case SpecialFolders.AppData:
                    sResult = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
                    break;
                case SpecialFolders.CommonAppData:
                    sResult = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
                    break;
                case SpecialFolders.Windows:
                    sResult = Environment.GetEnvironmentVariable("SystemRoot");
                    break;
                case SpecialFolders.System:
                    sResult = Environment.GetFolderPath(Environment.SpecialFolder.System);
                    break;
                case SpecialFolders.MyDocuments:
                    sResult = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                    break;
                case SpecialFolders.MyPictures:
                    sResult = Environment.GetFolderPath(Environment.SpecialFolder.MyPictures);
                    break;
                case SpecialFolders.MyDesktop:
                    sResult = Environment.GetFolderPath(Environment.SpecialFolder.Desktop);
                    break;
                case SpecialFolders.ProgramFiles:
                    // Prefers the 32-bit Program Files folder from PROGRAMFILES(X86) and falls
                    // back to the special folder when that variable is not set.
                    sResult = Environment.GetEnvironmentVariable("PROGRAMFILES(X86)") ?? Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles);
                    break;
                case SpecialFolders.CommonDocuments:
                    if (Microsoft.Win32.Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders", "Common Documents", string.Empty) != null)
                    {
                        sResult = Microsoft.Win32.Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders", "Common Documents", string.Empty).ToString();
                    }
                    break;
                case SpecialFolders.UserTemp:
                    sResult = System.IO.Path.GetTempPath();
                    break;
            }
            return sResult;
        }

        /// <summary>
        /// Expands a fixed set of folder tokens, matched case-sensitively, with every occurrence of
        /// each replaced. Unknown tokens, including job variables such as %Number%, pass through
        /// for ParseOutputPath. Example: %DEFAULTINPUT%\batch.txt with an Input folder of D:\In
        /// gives D:\In\batch.txt. Null or empty input is returned as is.
        /// </summary>
        public string ReplacePath(string InputValue)
        {
            if (string.IsNullOrEmpty(InputValue))
            {
                return InputValue;
            }

            string strTemp = InputValue;

            if (strTemp.Contains("%CONFIGFILEFOLDER%"))
                strTemp = strTemp.Replace("%CONFIGFILEFOLDER%", GetDefaultFolder(DefaultFolders.ConfigFileFolder));

            if (strTemp.Contains("%DEFAULTINPUT%"))
                strTemp = strTemp = strTemp.Replace("%DEFAULTINPUT%", GetDefaultFolder(DefaultFolders.Input));

            if (strTemp.Contains("%DEFAULTOUTPUT%"))
                strTemp = strTemp.Replace("%DEFAULTOUTPUT%", GetDefaultFolder(DefaultFolders.Output));

            if (strTemp.Contains("%DEFAULTLOG%"))
                strTemp = strTemp.Replace("%DEFAULTLOG%", GetDefaultFolder(DefaultFolders.Log));

            if (strTemp.Contains("%DEFAULTCONFIG%"))
                strTemp = strTemp.Replace("%DEFAULTCONFIG%", GetDefaultFolder(DefaultFolders.Config));

            if (strTemp.Contains("%DEFAULTBACKUP%"))
                strTemp = strTemp.Replace("%DEFAULTBACKUP%", GetDefaultFolder(DefaultFolders.Backup));

            if (strTemp.Contains("%INSTALLDIR%"))
                strTemp = strTemp.Replace("%INSTALLDIR%", GetDefaultFolder(DefaultFolders.Install));

            if (strTemp.Contains("%PROGRAMFILES%"))
                strTemp = strTemp.Replace("%PROGRAMFILES%", GetSpecialFolder(SpecialFolders.ProgramFiles));

            if (strTemp.Contains("%APPDATA%"))
                strTemp = strTemp.Replace("%APPDATA%", GetSpecialFolder(SpecialFolders.AppData));

            if (strTemp.Contains("%COMMONAPPDATA%"))
                strTemp = strTemp.Replace("%COMMONAPPDATA%", GetSpecialFolder(SpecialFolders.CommonAppData));

            if (strTemp.Contains("%WINDOWS%"))
                strTemp = strTemp.Replace("%WINDOWS%", GetSpecialFolder(SpecialFolders.Windows));

            if (strTemp.Contains("%SYSTEM%"))
                strTemp = strTemp.Replace("%SYSTEM%", GetSpecialFolder(SpecialFolders.System));

            if (strTemp.Contains("%MYDOCUMENTS%"))
                strTemp = strTemp.Replace("%MYDOCUMENTS%", GetSpecialFolder(SpecialFolders.MyDocuments));

            if (strTemp.Contains("%COMMONDOCUMENTS%"))
                strTemp = strTemp.Replace("%COMMONDOCUMENTS%", GetSpecialFolder(SpecialFolders.CommonDocuments));

            if (strTemp.Contains("%MYDESKTOP%"))
                strTemp = strTemp.Replace("%MYDESKTOP%", GetSpecialFolder(SpecialFolders.MyDesktop));

            if (strTemp.Contains("%USERTEMP%"))
                strTemp = strTemp.Replace("%USERTEMP%", GetSpecialFolder(SpecialFolders.UserTemp));

            return strTemp;
        }

        /// <summary>
        /// Prepares and checks the job before any table is built. It reruns path expansion and
        /// output splitting and creates the field and skip lists. It then rejects unresolved output
        /// tokens, a missing extension or stylesheet, unequal field and type counts, an
        /// inconsistent index file, an empty variable list, and a non-numeric Number, MaxFiles or
        /// MaxFields. For an output named datagrp.xml, both names and types must include IMAGEPATH.
        /// A numeric OutputRename variable renames the output file from the first line of the index
        /// file.
        /// </summary>
        public bool ValidateFileds()
        {
            bool bResult = true;
            ReplacePath();
            ProcessOutputFile();

            _arrayFieldNames = new List<string>(FieldNames.Split('|'));
            _arrayFieldTypes = new List<string>(FieldTypes.Split('|'));
            _arraySkipFields = new List<int>();

            // ParseOutputPath leaves unknown %Name% tokens in place, so a percent sign here means
            // a token that no variable matched.
            if (_outputFile.Contains('%'))
            {
                ShowErrorMessage("Failed Parsing Path to Output File" + "\r\n" + _outputFile);
                WriteProcessingLog("Failed Parsing Path to Output File: " + _outputFile, "");
                return false;
            }

            if (string.IsNullOrEmpty(_outputFileExt))
            {
                ShowErrorMessage("Check Output File" + "\r\n" + _outputFile);
                WriteProcessingLog("Please Check Output File: " + _outputFile, "");
                return false;
            }

            if (string.IsNullOrEmpty(_xsltFile) | !File.Exists(_xsltFile))
            {
                ShowErrorMessage("Check Xslt File" + "\r\n" + XsltFile);
                WriteProcessingLog("Check Xslt File: " + XsltFile, "");
                return false;
            }

            if (_arrayFieldNames.Count != _arrayFieldTypes.Count)
            {
                ShowErrorMessage("Field Names and Field Types Mismatch" + "\r\n" + FieldNames + "\r\n" + FieldTypes);
                WriteProcessingLog("Field Names and Field Types Mismatch", "");
                return false;
            }

            if (_arrayFieldNames.Count == 0 || _arrayFieldTypes.Count == 0)
            {
                ShowErrorMessage("Field Names and Field Types Mismatch" + "\r\n" + FieldNames + "\r\n" + FieldTypes);
                WriteProcessingLog("Field Names and Field Types Mismatch", "");
                return false;
            }

            // Also sets _indexLines, which LoadSettings later writes into the Settings table.
            if (!ValidateIndexFile(_indexFile))
            {
                ShowErrorMessage("Index file corrupted" + "\r\n" + IndexFile);
                WriteProcessingLog("Index file corrupted.", "");
                return false;
            }

            // Compared case-sensitively against the full file name, while FileTransform matches
            // the name datagrp in any case.
            if (Path.GetFileName(_outputFile).ToString() == "datagrp.xml")
            {
                int m = 0;
                int m2 = 0;

                foreach (string s in _arrayFieldNames)
                {
                    if (s.ToUpper() == "IMAGEPATH")
                    {
                        m = 1;
                    }
                }

                foreach (string s in _arrayFieldTypes)
                {
                    if (s.ToUpper() == "IMAGEPATH")
                    {
                        m2 = 1;
                    }
                }

                if (m == 0 || m2 == 0)
                {
                    ShowErrorMessage("Check " + @"""IMAGEPATH""" + " Field" + "\r\n" + FieldNames);
                    WriteProcessingLog("Please Check " + @"""IMAGEPATH""" + " Field", "");
                    return false;
                }
            }
            
            // At least one variable is required, since LoadVariables and the output-name tokens
            // work from this table.
            if (tableVariables.Rows.Count == 0)
            {
                ShowErrorMessage("Check Variables table");
                WriteProcessingLog("Check Variables table.", "");
                return false;
            }

            int intResult = 0;
            bool boolResult = false;

            foreach (DataRow curRow in tableVariables.Rows)
            {
                switch (curRow["Name"].ToString())
                {
                    case "Number":
                        intResult = 0;
                        boolResult = int.TryParse(curRow["Value"].ToString(), out intResult);
                        if (!boolResult)
                        {
                            ShowErrorMessage("Value of Variable \"Number\" is not Numeric" + "\r\n" +
                                _outputFile + "\r\n" + curRow["Value"].ToString());
                            WriteProcessingLog("Value of Variable \"Number\" is not Numeric: " + _outputFile + " " +
                                curRow["Value"].ToString(), "");
                            return false;
                        }
                        break;

                    case "MaxFiles":
                    case "MaxFields":
                        intResult = 0;
                        boolResult = int.TryParse(curRow["Value"].ToString(), out intResult);
                        if (!boolResult)
                        {
                            ShowErrorMessage("Value of Variable \"MaxFields\" or \"MaxFiles\" is not Numeric" + "\r\n" +
                                _outputFile + "\r\n" + curRow["Value"].ToString());
                            WriteProcessingLog("Value of Variable \"MaxFields\" or \"MaxFiles\" is not Numeric: " + _outputFile + " " +
                                curRow["Value"].ToString(), "");
                            return false;
                        }
                        break;

                    // OutputRename holds a column position. The value at that position in the
                    // file's first line, header or not, replaces the output file name. Example:
                    // OutputRename 0 and a first line starting with a quoted INV42 turn
                    // C:\Out\Batch.xml into C:\Out\INV42.xml once quotes are removed. A position
                    // past the end of the line leaves the name unchanged.
                    case "OutputRename":
                        intResult = 0;
                        boolResult = int.TryParse(curRow["Value"].ToString(), out intResult);

                        if (boolResult)
                        {
                            string strLine;
                            using (StreamReader reader = new StreamReader(_indexFile))
                            {
                                strLine = reader.ReadLine();
                            }
                            Array tmpArray = strLine.Split(_splitSeparators, StringSplitOptions.None);

                            if (intResult < tmpArray.Length)
                            {
                                string newFileName = tmpArray.GetValue(intResult).ToString();
                                _outputFile = _outputFile.Replace(Path.GetFileNameWithoutExtension(_outputFile), newFileName).Replace("\"", string.Empty);
                                _outputFileName = Path.GetFileNameWithoutExtension(_outputFile);
                            }
                        }
                        break;
                }
            }
            return bResult;
        }

        #endregion
    }
}
