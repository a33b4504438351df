using System;
using System.Runtime.InteropServices;
using BitMiracle.LibTiff.Classic;
using System.IO;

namespace Simple.FileEditor.Server
{
    /// <summary>
    /// The fixed Guid and ProgId are how COM clients find and create this class, so changing either
    /// breaks callers that are already registered.
    /// </summary>
    [Guid("A17A9421-BAC9-4D25-B761-D686D38B33BC")]
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.None)]
    [ComDefaultInterface(typeof(iFileServer))]
    [ProgId("FileEditorServer")]
    public class FileServer : FileBase, iFileServer
    {

        /// <summary>
        /// Returns a new instance of the fileserver class
        /// </summary>
        public override void New()
        {
            base.New();
        }

        /// <summary>
        /// Returns the number of pages in a multi-page file
        /// </summary>
        /// <param name="SourceFile"></param>
        /// <returns></returns>
        public override int GetPageCount(string SourceFile)
        {
            // This starting value is always overwritten by the directory count below.
            int retval = 1;
            Tiff source = Tiff.Open(SourceFile, "r");
            if (source == null) { throw new Exception("Cannot open source file: " + SourceFile); };
            // Each TIFF directory is one page, so a three-page file returns 3.
            using (source)
                retval = source.NumberOfDirectories();

            return retval;
        }

        /// <summary>
        /// Copies the current directory information from one tiff to another
        /// </summary>
        /// <param name="srcTif"></param>
        /// <param name="dstTif"></param>
        /// <param name="NewCompression"></param>
        /// <returns></returns>
        private bool CopyCurrentDirectory(Tiff srcTif, Tiff dstTif, Compression NewCompression = (Compression)(-1))
        {
            // Fill order, planar config and rows per strip start at zero and the tile sizes at -1,
            // and all are handed to the Copier unchanged; only the compression differs between
            // callers.
            FillOrder fillorder = 0;
            int tilewidth = -1;
            int tilelength = -1;
            PlanarConfig config = 0;
            int rowsperstrip = 0;
            Copier cp = new Copier();

            // The default of (Compression)(-1) is passed straight to the Copier when no new
            // compression is requested.
            cp.m_compression = NewCompression;
            cp.m_config = config;
            cp.m_predictor = cp.m_defpredictor;
            cp.m_fillorder = fillorder;
            cp.m_rowsperstrip = rowsperstrip;
            cp.m_tilewidth = tilewidth;
            cp.m_tilelength = tilelength;
            cp.m_g3opts = cp.m_defg3opts;

            return cp.Copy(srcTif, dstTif);
        }

        /// <summary>
        /// Saves a tiff page as a new file
        /// </summary>
        /// <param name="SourceFile">Source file name</param>
        /// <param name="DestFile">Destination file name</param>
        /// <param name="PageNumber">Page number to copy</param>
        /// <param name="NewDPIX">New resolution. Leave as 0 to skip resample</param>
        /// <param name="NewDPIY">New resolution. Leave as 0 to skip resample</param>
        /// <param name="ConvertPages">If set to true, will convert the new destination file to the current compression or color settings</param>
        /// <returns></returns>
        public override bool SaveTiffPage(string SourceFile, string DestFile, int PageNumber, int NewDPIX = 0, int NewDPIY = 0, bool ConvertPages = false)
        {
            // The base call checks the arguments; nothing is opened unless it returns true.
            bool retval = base.SaveTiffPage(SourceFile, DestFile, PageNumber, NewDPIX, NewDPIY, ConvertPages); // test input variables

            if (retval)
            {
                Tiff src = null;
                Tiff dst = null;

                // Reset so that any failure after this point reports false.
                retval = false;
                try
                {
                    src = Tiff.Open(SourceFile, "r");
                    dst = Tiff.Open(DestFile, "w");

                    // select the page number; a page the file does not have fails the job
                    if (!src.SetDirectory((short)(PageNumber -1))) { throw new Exception("Page " + PageNumber + " not found in " + SourceFile); }
                    
                    // if we need to convert the file (best to do it before getting image specs)
                    if (ConvertPages)
                    {
                        // Only the first BITSPERSAMPLE value is read; 1 means a bitonal page,
                        // anything else goes through the colour converter.
                        int bitsPerSample = src.GetField(TiffTag.BITSPERSAMPLE)[0].ToInt();

                        // Copy the current directory of source tiff to destination tiff
                        if (bitsPerSample == 1)
                        {
                            // Bitonal pages only support G4 or no compression; any other setting
                            // falls back to G4.
                            switch (BWCompression)
                            {
                                case CompressionType.G4:
                                    retval = CopyCurrentDirectory(src, dst, Compression.CCITTFAX4);
                                    break;
                                case CompressionType.None:
                                    retval = CopyCurrentDirectory(src, dst, Compression.NONE);
                                    break;
                                default:
                                    retval = CopyCurrentDirectory(src, dst, Compression.CCITTFAX4);
                                    break;
                            }

                        }
                        else
                        {
                            Converter convert = new Converter();
                            // Colour settings that are not None, LZW or Jpeg fall back to no
                            // compression.
                            switch (ColorCompression)
                            {
                                case CompressionType.None:
                                    convert.m_compression = Compression.NONE;
                                    break;
                                case CompressionType.LZW:
                                    convert.m_compression = Compression.LZW;
                                    break;
                                case CompressionType.Jpeg:
                                    convert.m_compression = Compression.JPEG;
                                    convert.m_jpegquality = JpegQuality;
                                    break;
                                default:
                                    convert.m_compression = Compression.NONE;
                                    break;
                            }
                            
                            retval = convert.tiffcvt(src, dst);
                        }
                    }
                    else
                    {
                        // Without conversion the page is copied with the default compression
                        // argument.
                        retval = CopyCurrentDirectory(src, dst);
                    }


                    // The directory is written only after a successful copy, so a failed copy
                    // returns false without writing the page.
                    if (retval) { retval = dst.WriteDirectory(); }

                    // Disposing closes both files; this must happen before the destination is used
                    // elsewhere.
                    src.Dispose();
                    dst.Dispose();

                }
                catch (Exception ex)
                {
                    // The message and exception are kept so a COM caller, which only sees the
                    // bool, can read why it failed.
                    StatusMessage = ex.Message;
                    if (src != null) { src.Dispose(); }
                    if (dst != null) { dst.Dispose(); }

                    retval = false;
                    this.LastException = ex;
                }

            }


            return retval;
        }

        /// <summary>
        /// Converts the compression of an existing tiff file
        /// </summary>
        /// <param name="SourceFile">Source file to convert</param>
        /// <param name="DestFile">Destination tiff file</param>
        /// <returns></returns>
        public override bool ConvertTiffFile(string SourceFile, string DestFile)
        {
            // The base call checks the arguments; false skips all file access.
            bool retval = base.ConvertTiffFile(SourceFile, DestFile); // check input parameters

            if (retval)
            {
                Tiff source = null;
                Tiff dest = null;

                retval = false;
                try
                {
                    // Open the source and destination files
                    source = Tiff.Open(SourceFile, "r");
                    if (source == null) { throw new Exception("Cannot open source file: " + SourceFile); };

                    dest = Tiff.Open(DestFile, "w");
                    if (dest == null) { throw new Exception("Cannot create destination file: " + DestFile); };

                    // Setup a new converter
                    Converter conv = new Converter();
                    // Colour pages are always written as LZW here, whatever ColorCompression is
                    // set to.
                    conv.m_compression = Compression.LZW;

                    retval = true;
                    // Each pass handles the current directory, then ReadDirectory moves to the
                    // next page. The loop stops after the last page or at the first page that
                    // fails.
                    do
                    {
                        int bitsPerSample = source.GetField(TiffTag.BITSPERSAMPLE)[0].ToInt();

                        // Copy the current directory of source tiff to destination tiff
                        if (bitsPerSample > 1)
                        {
                            retval = conv.tiffcvt(source, dest);
                        }
                        else
                        {
                            retval = CopyCurrentDirectory(source, dest, Compression.CCITTFAX4);
                        }

                        // Each page needs its own WriteDirectory, or the next page would overwrite
                        // it in the destination.
                        if (retval) { retval = dest.WriteDirectory(); }

                    } while (retval && source.ReadDirectory());

                    source.Dispose();
                    dest.Dispose();

                }
                catch (Exception ex)
                {
                    StatusMessage = ex.Message;
                    if (source != null) { source.Dispose(); }
                    if (dest != null) { dest.Dispose(); }

                    retval = false;
                }
            }
            
            return retval;
        }




        /// <summary>
        /// Saves an existing file as a new file
        /// </summary>
        /// <param name="SourceFile">Source file name</param>
        /// <param name="DestFile">Destination file name</param>
        /// <param name="PageNumber">If the source file is multi-page, then specify the page to save as the new file.  If not specified, will default to 1</param>
        /// <returns></returns>
        public override bool SaveImageAs(string SourceFile, string DestFile, int PageNumber)
        {
            bool retval = base.SaveImageAs(SourceFile, DestFile, PageNumber);

            if (retval)
            {
                // A TIFF to TIFF save keeps TIFF data and goes through the single-page path
                // instead of GDI+.
                if (Simple.FileFunctions.FileTypes.IsInType(SourceFile, "tif"))
                {
                    if (Simple.FileFunctions.FileTypes.IsInType(DestFile, "tif"))
                    {
                        // The page number is 1-based, as SaveTiffPage expects; 0 (not given) means page 1.
                        return SaveTiffPage(SourceFile, DestFile, PageNumber < 1 ? 1 : PageNumber);
                    }
                }

                // Any other source is decoded by GDI+ and written as a colour LZW TIFF.
                if (Simple.FileFunctions.FileTypes.IsInType(DestFile, "tif" ))
                {
                    Bitmaps.ConvertToTiff(SourceFile, DestFile);
                }
                else if (Simple.FileFunctions.FileTypes.IsInType(DestFile, "jpg,jpe"))
                {
                    Bitmaps.ConvertToJpeg(SourceFile, DestFile, JpegQuality, PageNumber);
                }
                else
                {
                    // Destination types other than TIFF and JPEG are not supported, so nothing is
                    // written.
                    return false;
                }

                return true;
            }
            else
            {
                return false;
            }

        }

        /// <summary>
        /// Sets the quality of jpegs when using abstract layer to open image
        /// </summary>
        /// <param name="NewValue"></param>
        /// <param name="BWCompType"></param>
        /// <param name="ColorCompType"></param>
        public override void SetJpegQuality(int NewValue, int BWCompType, int ColorCompType)
        {
            base.SetJpegQuality (NewValue, BWCompType, ColorCompType);
        }

        /// <summary>
        /// Get the MD5 of a file passed to it
        /// </summary>
        /// <param name="filePath">Path and file name for input file</param>
        /// <returns></returns>
        public string GetMD5HashFromFile(string filePath)
        {
            return Simple.FileFunctions.Files.GetMD5HashFromFile(filePath);
        }

        public override string MatchRegEx(string Expression, string TextToSearch)
        {
            return base.MatchRegEx(Expression, TextToSearch);
        }
    }
}
