/*
 * Abstract base for image and PDF file operations. Each operation validates its source and
 * destination through CheckSourceDest, and returns a bool or a message array rather than letting
 * exceptions escape. Failures go through HandleErr into StatusMessage and LastException. Shared
 * public fields carry progress, the cancel flag, compression and resolution settings, which the
 * bulk operations reset before validating. Derived classes must implement GetPageCount and may
 * override the virtual operations, calling the base versions to reuse the validation. Helpers at
 * the end build FileFramePair arrays from a per-frame selection callback.
 */
using System;
using System.Text.RegularExpressions;
using System.Windows;
using System.IO;
using Simple.FileFunctions;

namespace Simple.FileEditor
{
    public abstract class FileBase
    {
        /// <summary>
        /// Set back to 0 at the start of ExportSelectedFiles, ConvertFiles, SplitFile and
        /// MergeFile; this class never advances it.
        /// </summary>
        public int CurrentProgress = 0;
        /// <summary>
        /// Stays 0 until SetPDFResolution accepts a pair of values.
        /// </summary>
        public int PDFXResolution;
        public int PDFYResolution;
        public Exception LastException = null;
        /// <summary>
        /// Cleared to false before each bulk operation, so a cancel request left over from an
        /// earlier operation does not carry into the next one.
        /// </summary>
        public bool CancelCurrentOp = false;
        public ConvertOption ColorConvert = ConvertOption.Auto;

        public virtual void New() { }

        public abstract int GetPageCount(String SourceFile);

        /// <summary>
        /// Inserts a decimal point three digits from the right of the millisecond count, so 12345
        /// becomes "12.345".
        /// </summary>
        private string ConvertToSeconds(long ms)
        {
            if (ms >= 1000)
            {
                return ms.ToString().Substring(0, ms.ToString().Length - 3) + "." +
                ms.ToString().Substring(ms.ToString().Length - 3);
            }
            else
            {
                return "0." + ms.ToString();
            }
        }
        /// <summary>
        /// Keeps both the readable message and the full exception, so callers that only get false
        /// back can inspect either one afterwards.
        /// </summary>
        public virtual void HandleErr(Exception ex)
        {
            StatusMessage = ex.Message;
            LastException = ex;

        }

        /// <summary>
        /// All validation failures are thrown inside the try and funnelled into HandleErr, so
        /// callers see false rather than an exception. A null DestFile skips the destination
        /// checks, which is how ConvertFiles validates sources alone. With MultiPageOutput set, the
        /// multi-page check runs before the type check. Each source must exist and be of an image
        /// or pdf type; the first bad file stops the loop.
        /// </summary>
        private bool CheckSourceDest(String[] SourceFile, String DestFile, bool MultiPageOutput = false)
        {
            try
            {
                if (DestFile != null)
                {
                    if (MultiPageOutput && !FileTypes.IsMultiPage(DestFile))
                    {
                        throw new Exception("Cannot append pages to single page file " + DestFile);
                    }
                    if (!FileTypes.IsInType(DestFile,"jpg,jpe,gif,png,bmp,tif,ico") &&  //Theoretically valid output types
                        !FileTypes.IsInType(DestFile, "pdf"))
                    {
                        throw new Exception("Output file not a valid image " + DestFile);
                    }
                }
                foreach (String sFile in SourceFile)
                {
                    if (!File.Exists(sFile))
                    {
                        throw new Exception("File not found " + sFile);
                    }

                    if (!FileTypes.IsInType(sFile, "jpg,jpe,gif,png,bmp,tif,ico") &&  //Theoretically valid image types
                       !FileTypes.IsInType(sFile, "pdf"))
                    {
                        throw new Exception("Source file not a valid image " + sFile);
                    }
                }
                // Only set after every check passes; for ConvertFiles this stores null.
                FileBeingProcessed = DestFile;
                return true;
            }
            catch (Exception catchErr)
            {
                HandleErr(catchErr);
                return false;
            }
        }

        /// <summary>
        /// PageNum is not used here; the answer depends only on whether the file is of the pdf
        /// type.
        /// </summary>
        public virtual bool IsNativePDFPage(String fileName, int PageNum)
        {
            if (FileTypes.IsInType(fileName, "pdf"))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Passes true for MultiPageOutput, so the destination must also pass
        /// FileTypes.IsMultiPage.
        /// </summary>
        public virtual bool AppendFiles(String SourceFile, String DestFile)
        {
            return CheckSourceDest(Strings.StringArray(SourceFile), DestFile, true);
        }
        public virtual bool ExportSelectedFiles(String[] SourceFiles, String DestFile, bool Overwrite, bool RemoveOriginals)
        {
            try
            {
                // GetUpperBound(0) + 1 is the element count; three files give upper bound 2 and
                // ProgressMax 3. A null array throws here and is reported through HandleErr.
                ProgressMax = SourceFiles.GetUpperBound(0) + 1;
                CurrentProgress = 0;
                CancelCurrentOp = false;
                return CheckSourceDest(SourceFiles, DestFile, false);
            }
            catch (Exception err)
            {
                HandleErr(err);
                return false;
            }
        }
        public virtual bool ConvertFiles(String[] SourceFiles, String FileType)
        {
            try
            {
                ProgressMax = SourceFiles.GetUpperBound(0) + 1;
                CurrentProgress = 0;
                CancelCurrentOp = false;
                // No destination is given, so only the source files are checked.
                return CheckSourceDest(SourceFiles, null, false);
            }
            catch (Exception err)
            {
                HandleErr(err);
                return false;
            }
        }
        /// <summary>
        /// Returns a one-element array. After a successful check that element is still null. On a
        /// failed check it holds "File not found" whatever the cause, and the real reason is in
        /// StatusMessage and LastException.
        /// </summary>
        public virtual String[] SplitFile(String SourceFile, String DestFile, String Separator="_", int PageNumberLength=4, int FileSize=1)
        {
            String[] retVal = new String[1];
            try
            {
                CurrentProgress = 0;
                CancelCurrentOp = false;
                if (!CheckSourceDest(Strings.StringArray(SourceFile), DestFile, false))
                {
                    retVal[0]="File not found";
                }
            }
            catch (Exception err)
            {
                HandleErr(err);
                retVal[0]=err.Message;
            }
            return retVal;
        }
        public virtual bool MergeFile(String[] SourceFiles, String DestFile, bool RemoveSource = true)
        {
            try
            {
                ProgressMax = SourceFiles.GetUpperBound(0) + 1;
                CurrentProgress = 0;
                CancelCurrentOp = false;
                return CheckSourceDest(SourceFiles, DestFile, false);
            }
            catch (Exception err)
            {
                HandleErr(err);
                return false;
            }
        }
        /// <summary>
        /// Like AppendFiles, this requires a multi-page destination.
        /// </summary>
        public virtual bool InsertPages(String SourceFile, String DestFile, int InsertBeforePage)
        {
            return CheckSourceDest(Strings.StringArray(SourceFile), DestFile, true);
        }
        public virtual bool ReplacePDFPage(String SourceFile, String DestFile, int InPageNumber, int OutPageNumber)
        {
            return true;
        }
        public virtual bool SaveTiffPage(String SourceFile, String DestFile, int PageNumber, int NewDPIX=0, int NewDPIY=0, bool ConvertPages = false)
        {
            try
            {
                bool retVal = CheckSourceDest(Strings.StringArray(SourceFile), DestFile, false);
                if (retVal)
                {
                    // Runs only after the general check passes, and further requires an image or
                    // pdf source together with a tif destination.
                    retVal = ((FileTypes.IsInType(SourceFile, "pdf") ||
                              FileTypes.IsInType(SourceFile, "jpg,jpe,gif,png,bmp,tif,ico")) &&
                              FileTypes.IsInType(DestFile, "tif"));
                }
                return retVal;
            }
            catch (Exception err)
            {
                HandleErr(err);
                return false;
            }
            
        }
        public virtual bool SavePDFPage(String SourceFile, String DestFile, int PageNumber)
        {
            try
            {
                bool retVal = CheckSourceDest(Strings.StringArray(SourceFile), DestFile, false);
                if (retVal)
                {
                    // Narrows the general check so that both the source and the destination must
                    // be of the pdf type.
                    retVal = (FileTypes.IsInType(SourceFile, "pdf") &&
                              FileTypes.IsInType(DestFile, "pdf"));
                }
                return retVal;
            }
            catch (Exception err)
            {
                HandleErr(err);
                return false;
            }

        }
        public virtual bool SaveImageAs(String SourceFile, String DestFile, int PageNumber)
        {
            return CheckSourceDest(Strings.StringArray(SourceFile), DestFile, false);
        }
        public virtual bool SavePagesAs(String SourceFile, String DestFile, int[] PageNumbers)
        {
            return CheckSourceDest(Strings.StringArray(SourceFile), DestFile, false);
        }
        public virtual bool ConvertTiffFile(String SourceFile, String DestFile)
        {
            return CheckSourceDest(Strings.StringArray(SourceFile), DestFile, false);
        }
        public virtual void SetJpegQuality(int NewValue, int BWCompType, int ColorCompType)
        {
            // Quality outside 1 to 100 is ignored and the old value kept. The two compression
            // settings are always assigned, because casting an int to an enum accepts any value
            // without error.
            if (NewValue > 0 && NewValue <= 100)
            {
                this.JpegQuality = NewValue;
            }
            this.BWCompression = (CompressionType)BWCompType;
            this.ColorCompression = (CompressionType)ColorCompType;

        }
        public virtual void SetPDFResolution(int xres, int yres)
        {
            // Both values must lie between 1 and 9999; if either is outside that range, neither
            // resolution changes.
            if (xres > 0 && xres < 10000 && yres > 0 && yres < 10000)
            {
                PDFXResolution = xres;
                PDFYResolution = yres;
            }
        }
        public virtual void SetColorConvertOption(int ColorConvertSetting)
        {
            this.ColorConvert = (ConvertOption)ColorConvertSetting;
        }
        /// <summary>
        /// NoConversion and BW are aliases that share the numeric values of Auto and BlackAndWhite.
        /// </summary>
        public enum ConvertOption
        {
            Auto = 0,
            BlackAndWhite = 1,
            Color = 2,
            Grayscale = 3,
            NoConversion = Auto,
            BW = BlackAndWhite
        }
        /// <summary>
        /// Several names share a value: G4 and JBIG2Compression equal Group4 (1), Zip equals LZW
        /// (2), and Jpeg equals JPEG (3).
        /// </summary>
        public enum CompressionType
        {
            None = 0,
            Group4 = 1,
            LZW = 2,
            JPEG = 3,
            Flate = 4,
            G4 = Group4,
            JBIG2Compression = Group4,
            Zip = LZW,
            Jpeg = JPEG,
        }
        public String StatusMessage = String.Empty;
        public int ProgressMax = 100;
        public int JpegQuality = 100;
        public String FileBeingProcessed = String.Empty;
        public CompressionType BWCompression = CompressionType.Group4;
        public CompressionType ColorCompression = CompressionType.JPEG;
        /// <summary>
        /// The array is passed by ref because Array.Resize replaces it. A null array becomes a
        /// single-element array; otherwise the array grows by one, copying on each call, and the
        /// new pair goes in the last slot.
        /// </summary>
        public void AddFrame(ref FileFramePair[] ffpArray, FileFramePair ffpNew)
        {
            if (ffpArray == null)
            {
                ffpArray = new FileFramePair[1];
            }
            else
            {
                Array.Resize(ref ffpArray, ffpArray.Length + 1);
            }
            ffpArray[ffpArray.Length-1]=ffpNew;
        }
        /// <summary>
        /// The callback returns one flag per frame of FileName, and each true index becomes a frame
        /// number. For example, {false, true, true} yields pairs for frames 1 and 2. Returns null
        /// when the callback returns null or no flag is true.
        /// </summary>
        public FileFramePair[] SelectMatchingFrames(Func<String, bool[]> SelectFunction, String FileName)
        {
            bool[] bMatches = SelectFunction(FileName);
            FileFramePair[] ffReturn=null;
            if (bMatches!=null)
            {
                for (int i = 0; i < bMatches.Length; i++)
                {
                    if (bMatches[i])
                    {
                        AddFrame(ref ffReturn, new FileFramePair(FileName, i));
                    }
                }
            }
            return ffReturn;
        }
        /// <summary>
        /// Returns the text of the first match. Match.ToString gives an empty string when nothing
        /// matches, and an invalid pattern throws in the Regex constructor, which is caught and
        /// also turned into an empty string.
        /// </summary>
        public virtual String MatchRegEx(String Expression, String TextToSearch)
        {
            try
            {
                Regex re = new Regex(Expression);
                Match m = re.Match(TextToSearch);
                return m.ToString();
            }
            catch
            {
                return String.Empty;
            }
        }
    }
}
