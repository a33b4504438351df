/*
 * Reads chosen top-level values from every template file in the configured templates folder, one
 * thread-pool work item per file, into one row per file. CheckTempltesFolder should run first,
 * since Directory.GetFiles throws for a missing folder. LoadTemplateDetails puts each file path
 * into the file-name column of a row and queues LoadItemDetails for it. Each work item fills the
 * other columns from matching child elements, reports its row through OneFileProcessedHandler and
 * signals its event. When WaitForAllFilesWasRead is true, the calling thread then waits on every
 * event and passes all rows to FolderProcessedHandler.
 */
using System;
using System.IO;
using System.Windows.Forms;
using System.Threading;

using SimpleCoverSheet.Localization;
using SimpleCoverSheet.Configuration;

namespace SimpleCoverSheet.Templates
{
    public class CTemplateFolderProcessor
    {
        public const string STR_TEMPLATEFILES_EXTENSION = ".cst";

        private const bool BOOL_WAITFORALL = true;

        /// <summary>
        /// Defaults to true; when false, LoadTemplateDetails returns right after queueing, and rows
        /// arrive only through the per-file handler.
        /// </summary>
        private bool m_bWaitForAllFilesWasRead = BOOL_WAITFORALL;
        public bool WaitForAllFilesWasRead
        {
            set
            {
                m_bWaitForAllFilesWasRead = value;
            }
            get
            {
                return m_bWaitForAllFilesWasRead;
            }
        }

        private OneFileProcessedDelegate m_dlgFileProcessedDelegate;
        /// <summary>
        /// Called on thread-pool threads, possibly several at once, once per file with that file's
        /// row.
        /// </summary>
        public OneFileProcessedDelegate OneFileProcessedHandler
        {
            get
            {
                return m_dlgFileProcessedDelegate;
            }
            set
            {
                m_dlgFileProcessedDelegate = value;
            }
        }

        private FolderProcessedDelegate m_dlgFolderProcessedDelegate;
        /// <summary>
        /// Called on the thread running LoadTemplateDetails, after every row is complete.
        /// </summary>
        public FolderProcessedDelegate FolderProcessedHandler
        {
            get
            {
                return m_dlgFolderProcessedDelegate;
            }
            set
            {
                m_dlgFolderProcessedDelegate = value;
            }
        }

        public delegate void OneFileProcessedDelegate(
            string[] columnsNames,
            object[] fileData,
            int fileNameColumn
            );

        public delegate void FolderProcessedDelegate(
            string[] columnsNames,
            object[][] fileData,
            int fileNameColumn);

        #region public void CheckTempltesFolder()

        public void CheckTempltesFolder()
        {
            //The configuration object
            if (!Directory.Exists(CConfiguration.Instance.TemplatesFolder))
            {
                //folder "Templates" is a subfolder of application startup folder
                string sDefaultTemplatesFolder = Path.Combine(Application.StartupPath, "Templates");

                if (!Directory.Exists(sDefaultTemplatesFolder))
                {
                    Directory.CreateDirectory(sDefaultTemplatesFolder);
                }

                CConfiguration.Instance.TemplatesFolder = sDefaultTemplatesFolder;
                CConfiguration.Instance.Save();
            }
        }

        #endregion

        /// <summary>
        /// The template files of the folder, whatever the case of their extension (".cst", ".CST"):
        /// a file-name pattern matches case-sensitively where the file system does.
        /// </summary>
        public static string[] GetTemplateFiles(string folder)
        {
            return Array.FindAll(Directory.GetFiles(folder, "*", SearchOption.TopDirectoryOnly),
                delegate(string file) { return string.Equals(Path.GetExtension(file), STR_TEMPLATEFILES_EXTENSION, StringComparison.OrdinalIgnoreCase); });
        }

        #region public void LoadTemplateDetails(object stateObject)

        /// <summary>
        /// The parameter is an object so that the method fits thread-start and thread-pool
        /// callbacks; anything other than ExecutionParams does nothing. With no template files,
        /// nothing is queued and the folder handler still gets an empty row array.
        /// </summary>
        public void LoadTemplateDetails(object stateObject)
        {
            ExecutionParams exParams = stateObject as ExecutionParams;
            if (exParams != null)
            {
                int i = 0;
                string[] sFiles = GetTemplateFiles(CConfiguration.Instance.TemplatesFolder);
                object[][] columnsDataCollection = new object[sFiles.Length][];
                ManualResetEvent[] manualEvents = new ManualResetEvent[sFiles.Length];

                for (i = 0; i < sFiles.Length; ++i)
                {
                    // Each row has one slot per requested column; only the file-name slot is set
                    // before the work item runs, and unmatched columns stay null.
                    columnsDataCollection[i] = new object[exParams.ColumnsToReturn.Length];
                    columnsDataCollection[i][exParams.FileNameColumn] = sFiles[i];
                    manualEvents[i] = new ManualResetEvent(false);

                    LoadData aoTmp = new LoadData(
                        columnsDataCollection[i],
                        manualEvents[i],
                        exParams);

                    ThreadPool.QueueUserWorkItem(LoadItemDetails, aoTmp);
                }

                if (m_bWaitForAllFilesWasRead)
                {
                    //Wait for all events
                    for (i = 0; i < manualEvents.Length; ++i)
                    {
                        manualEvents[i].WaitOne();
                    }
                    if (m_dlgFolderProcessedDelegate != null)
                    {
                        m_dlgFolderProcessedDelegate(exParams.ColumnsToReturn, columnsDataCollection, exParams.FileNameColumn);
                    }
                }
            }
        }

        private void LoadItemDetails(object stateObject)
        {
            // A state object that is not a LoadData returns without setting any event.
            LoadData covsheets = stateObject as LoadData;
            if (covsheets == null)
            {
                return;
            }

            try
            {
                String sCurrentElement;
                // The row must have exactly one slot per column name.
                if (covsheets.DataFromFile.Length != covsheets.ExecutionParams.ColumnsToReturn.Length)
                {
                    throw new ArgumentException("stateObject.DataFromFile");
                }

                sCurrentElement = covsheets.DataFromFile[covsheets.ExecutionParams.FileNameColumn] as string;

                // If the path is empty or the file is gone, nothing is read, but the handler below
                // still receives the row with only its path.
                if (!string.IsNullOrEmpty(sCurrentElement) && File.Exists(sCurrentElement))
                {
                    using (FileStream fsTemplateFile = new FileStream(sCurrentElement,
                        FileMode.Open,
                        FileAccess.Read,
                        FileShare.Read,
                        1024,                           //Buffer size
                        FileOptions.SequentialScan))    //Read sequentially
                    {
                        System.Xml.XmlTextReader reader = new System.Xml.XmlTextReader(fsTemplateFile);
                        // With no resolver, external resources such as DTDs are not fetched while
                        // reading.
                        reader.XmlResolver = null;
                        try
                        {
                            // Moves inside the root element; the loop then visits the root's
                            // direct children until its closing tag or the end of the file.
                            reader.ReadStartElement();

                            while (reader.NodeType != System.Xml.XmlNodeType.EndElement && !reader.EOF)
                            {
                                bool bItemProcessed = false;

                                if (reader.NodeType == System.Xml.XmlNodeType.Element)
                                {
                                    // The first column name equal to the child element's name
                                    // takes its text, and the file-name column is never
                                    // overwritten. Example: with columns
                                    // {"Path","Name","Description"} and file-name column 0, a
                                    // child element named Name whose text is Invoice sets slot 1
                                    // to "Invoice".
                                    for (int i = 0; i < covsheets.ExecutionParams.ColumnsToReturn.Length; ++i)
                                    {
                                        if (i != covsheets.ExecutionParams.FileNameColumn)
                                        {
                                            if (covsheets.ExecutionParams.ColumnsToReturn[i] == reader.Name)
                                            {
                                                // This reads the text and moves past the element,
                                                // which is why no Skip follows; an element that
                                                // holds child elements raises XmlException.
                                                covsheets.DataFromFile[i] = reader.ReadElementContentAsString();
                                                bItemProcessed = true;
                                                break;
                                            }
                                        }
                                    }
                                }

                                if (!bItemProcessed)
                                {
                                    // Unmatched nodes, such as other elements, whitespace and
                                    // comments, are passed over whole.
                                    reader.Skip();
                                }
                            }
                        }
                        catch (System.Xml.XmlException xmlEx)
                        {
                            // On any reading error, every column except the path holds the wrapped
                            // exception, replacing values already read, and the handler below
                            // still runs.
                            SetError(
                                covsheets.DataFromFile,
                                covsheets.ExecutionParams.FileNameColumn,
                                new ApplicationException(
                                    string.Format(Localizer.Error_WrongXMLFile, sCurrentElement),
                                    xmlEx));
                        }
                        catch (IOException ioEx)
                        {
                            SetError(
                                covsheets.DataFromFile,
                                covsheets.ExecutionParams.FileNameColumn,
                                new ApplicationException(
                                    string.Format(Localizer.Error_IOErrorOccured, sCurrentElement),
                                    ioEx));
                        }
                        catch (Exception ex)
                        {
                            SetError(
                                covsheets.DataFromFile,
                                covsheets.ExecutionParams.FileNameColumn,
                                new ApplicationException(
                                    Localizer.Error_UnexpectedErrorOccured,
                                    ex));
                        }
                    }
                }

                if (m_dlgFileProcessedDelegate != null)
                {
                    m_dlgFileProcessedDelegate(covsheets.ExecutionParams.ColumnsToReturn, covsheets.DataFromFile, covsheets.ExecutionParams.FileNameColumn);
                }
            }
            finally
            {
                // The event is set on every path, even when an exception leaves the method, so the
                // waiting loop in LoadTemplateDetails always ends.
                covsheets.ManualEvent.Set();
            }
        }

        /// <summary>
        /// Example: with 3 columns and file-name column 0, slots 1 and 2 get the exception and slot
        /// 0 keeps the path.
        /// </summary>
        private void SetError(object[] itemData, int fileNameColumn, Exception ex)
        {
            for (int i = 0; i < itemData.Length; ++i)
            {
                if (i != fileNameColumn)
                {
                    itemData[i] = ex;
                }
            }
        }

        #endregion

        #region Helper classes

        /// <summary>
        /// One per file: the row to fill, the event to signal and the shared column settings; a
        /// null argument throws.
        /// </summary>
        public class LoadData
        {
            public ManualResetEvent ManualEvent;
            public object[] DataFromFile;
            public ExecutionParams ExecutionParams;

            public LoadData(
                object[] dataFromFile,
                ManualResetEvent manualEvent,
                ExecutionParams executionParams)
            {
                if (dataFromFile == null)
                {
                    throw new ArgumentNullException("dataFromFile");
                }

                if (manualEvent == null)
                {
                    throw new ArgumentNullException("manualEvent");
                }

                if (executionParams == null)
                {
                    throw new ArgumentNullException("executionParams");
                }

                DataFromFile = dataFromFile;
                ManualEvent = manualEvent;
                ExecutionParams = executionParams;
            }
        }

        public class ExecutionParams
        {
            public string[] ColumnsToReturn;
            public int FileNameColumn;

            public ExecutionParams(string[] columnsToReturn, int fileNameColumn)
            {
                ColumnsToReturn = columnsToReturn;
                // The file-name column must index into the column names, for example 0 to 2 for
                // three names; a null array throws NullReferenceException here.
                if (fileNameColumn < 0 || fileNameColumn >= ColumnsToReturn.Length)
                {
                    throw new ArgumentOutOfRangeException("fileNameColumn");
                }
                FileNameColumn = fileNameColumn;
            }
        }

        #endregion
    }

}
