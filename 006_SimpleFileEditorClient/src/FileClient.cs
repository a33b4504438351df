using System;
using System.IO;
using Atalasoft.Licensing;
using Simple.FileEditor.Client;
using Atalasoft.Imaging;
using Atalasoft.Imaging.Codec;
using Atalasoft.Imaging.ImageProcessing;
using Atalasoft.Imaging.ImageProcessing.Document;
using Atalasoft.Imaging.Codec.Tiff;
using Atalasoft.Imaging.Codec.Pdf;
using Atalasoft.PdfDoc;
using System.Drawing;
using System.Runtime.InteropServices;
using Simple.FileFunctions;
using System.Reflection;
using static Simple.FileEditor.FileBase;

namespace Simple.FileEditor.Client
{
	/// <summary>
	/// This is the main class that contains the methods to edit (ClassInterfaceType='none')
	/// Note: Any methods added here will require the DLL be regeistered
	/// </summary>
	[ComVisible(true)]
	[ClassInterface(ClassInterfaceType.None)]
	[Guid("5EF0BC10-1876-4EE9-97F9-7FAFCB701A08")]
	[ProgId("FileEditorClient")]
	[ComDefaultInterface(typeof(iFileClient))]
	public class FileClient : FileBase, iFileClient
	{
		private PdfEncoder _encPDF;
		private TiffEncoder _encTIFF;
		private JpegEncoder _encJPEG;
		private GifEncoder _encGIF;
		private PngEncoder _encPNG;
		private BmpEncoder _encBMP;
		private AdvancedPdfDecoder _pdfd = null;

		/// <summary>
		/// Contructor
		/// </summary>
		public FileClient()
		{
			// The license is registered before any encoder or decoder below is created, so those
			// objects are built under it.
			AtalaLicense.SetAssemblyLicense("<?xml version='1.0' encoding='utf-8'?>\r\n            <License>\r\n              <Assembly>Atalasoft.dotImage.Barcoding.Reading</Assembly>\r\n              <Assembly>Atalasoft.PdfDoc</Assembly>\r\n              <Assembly>Atalasoft.dotImage</Assembly>\r\n              <Assembly>Atalasoft.dotImage.Ocr</Assembly>\r\n              <Assembly>Atalasoft.dotImage.PdfRasterizer</Assembly>\r\n              <Version>10.2</Version>\r\n              <Name>ScanStore CCW ver 10.2 11/13/2012</Name>\r\n              <ServerCPUs>4</ServerCPUs>\r\n              <TiedAssembly>Simple.FileEditor.Client</TiedAssembly>\r\n              <Flag name='PdfTranslator' />\r\n              <Flag name='v2Signature' />\r\n              <Flag name='TextExtract'>on</Flag>\r\n              <Flag name='All1Dand2D' />\r\n              <Flag name='Document' />\r\n              <Signature>LICENSE-SIGNATURE-PLACEHOLDER</Signature>\r\n            </License>");

			_encPDF = new PdfEncoder();
			_encTIFF = new TiffEncoder();
			_encJPEG = new JpegEncoder();
			_encGIF = new GifEncoder();
			_encPNG = new PngEncoder();
			_encBMP = new BmpEncoder();
			_encPDF.JpegQuality = JpegQuality;
			// Compression is picked per image when each page is encoded, so a mixed file can hold
			// black-and-white and colour pages with different compression.
			_encPDF.SetEncoderCompression += new EncoderCompressionEventHandler(SetEncoderCompressionPDF);
			_encTIFF.JpegQuality = JpegQuality;
			_encTIFF.SetEncoderCompression += new EncoderCompressionEventHandler(SetEncoderCompressionTIFF);
			// The encoders start with the quality held at construction; SetJpegQuality pushes
			// later changes to all three.
			_encJPEG.Quality = JpegQuality;

			// This decoder is added to the shared registry, so GetDecoder and GetImageInfo calls
			// elsewhere in this class can read PDF input, rasterized at PDFXResolution.
			_pdfd = new AdvancedPdfDecoder();
			_pdfd.Resolution = PDFXResolution;
			RegisteredDecoders.Decoders.Add(_pdfd);
		}
		public override void New()
		{
			base.New();
		}

		//Custom PDF encoder settings to force the CCITT4 / JBIG2Encoding
		private void SetEncoderCompressionPDF(object sender, EncoderCompressionEventArgs e)
		{
			try
			{
				// The 1bpp indexed test comes first; ColorDepth > 1 then covers grayscale and
				// colour, and the last branch takes any other image of depth 1 or less.
				if (e.Image.PixelFormat == PixelFormat.Pixel1bppIndexed)
				{//B&W
					if (BWCompression == CompressionType.JBIG2Compression)
					{
						e.Compression = new PdfCodecCompression(PdfCompressionType.Jbig2);
					}
					else
					{
						e.Compression = new PdfCodecCompression(PdfCompressionType.Default);
					}
				}
				else if (e.Image.ColorDepth > 1)
				{
					// Only Flate and Zip map to a specific PDF compression; every other
					// ColorCompression value gets the encoder default.
					if (ColorCompression == CompressionType.Flate)
					{
						e.Compression = new PdfCodecCompression(PdfCompressionType.Flate);
					}
					else if (ColorCompression == CompressionType.Zip)
					{
						e.Compression = new PdfCodecCompression(PdfCompressionType.RunLength);
					}
					else
					{
						e.Compression = new PdfCodecCompression(PdfCompressionType.Default);
					}
				}
				else
				{
					e.Compression = new PdfCodecCompression(PdfCompressionType.Flate);
				}
			}
			catch (Exception ex)
			{
				// A failure here is only recorded in StatusMessage, and the encoder goes on with
				// whatever compression the arguments already held.
				StatusMessage = ex.Message;
			}
		}
		//Custom TIFF endoder to force the CCITT4 Encoding
		private void SetEncoderCompressionTIFF(object sender, EncoderCompressionEventArgs e)
		{
			try
			{
				// The branches mirror the PDF handler, so the same BWCompression and
				// ColorCompression settings drive both formats.
				if (e.Image.PixelFormat == PixelFormat.Pixel1bppIndexed)
				{//B&W
					if (BWCompression == CompressionType.JBIG2Compression)
					{
						e.Compression = new TiffCodecCompression(TiffCompression.Ccitt4);
					}
					else
					{
						e.Compression = new TiffCodecCompression(TiffCompression.Default);
					}
				}
				else if (e.Image.ColorDepth > 1)
				{
					if (ColorCompression == CompressionType.Flate)
					{
						e.Compression = new TiffCodecCompression(TiffCompression.Adobe);
					}
					else if (ColorCompression == CompressionType.Zip)
					{
						e.Compression = new TiffCodecCompression(TiffCompression.Lzw);
					}
					else
					{
						e.Compression = new TiffCodecCompression(TiffCompression.Default);
					}
				}
				else
				{
					e.Compression = new TiffCodecCompression(TiffCompression.Flate);
				}
			}
			catch (Exception ex)
			{
				StatusMessage = ex.Message;
			}
		}

		//really don't need this with the new pdf encoder but keep it for future reference
		private void SetEncoderCompression(AtalaImage ai)
		{
			// This sets the shared TIFF encoder's Compression property, so the choice carries over
			// to every later save that uses _encTIFF.
			if (ai.PixelFormat == PixelFormat.Pixel1bppIndexed)
			{//B&W
				if (BWCompression == CompressionType.JBIG2Compression)
				{
					_encTIFF.Compression = TiffCompression.Ccitt4;
				}
				else
				{
					_encTIFF.Compression = TiffCompression.Default;
				}
			}
			else if (ai.ColorDepth > 1)
			{
				if (ColorCompression == CompressionType.Flate)
				{
					_encTIFF.Compression = TiffCompression.Adobe;
				}
				else if (ColorCompression == CompressionType.Zip)
				{
					_encTIFF.Compression = TiffCompression.Lzw;
				}
				else
				{
					_encTIFF.Compression = TiffCompression.Default;
				}
			}
			else
			{
				_encTIFF.Compression = TiffCompression.Flate;
			}
		}

		/// <summary>
		/// Return the correct file decoder based on the file's content
		/// </summary>
		/// <param name="FilePath">The full name of the file</param>
		/// <returns>The appropriate decoder for the file</returns>
		public ImageDecoder GetImageDecoder(string FilePath)
		{
			try
			{
				// The decoder is chosen from the file's content, not its extension; the stream is
				// closed before the decoder is returned.
				using (FileStream fs = new FileStream( FilePath, FileMode.Open, FileAccess.Read))
				{
					return RegisteredDecoders.GetDecoder(fs);
				}
			}
			catch (Exception ex)
			{
				StatusMessage = ex.Message;
				return null;
			}
		}

		/// <summary>
		/// Return the correct file encoder based on the files extensions
		/// </summary>
		/// <param name="FilePath">The full name of the file</param>
		/// <returns>The appropriate encoder based on the files extension</returns>
		public ImageEncoder GetImageEncoder(string FilePath)
		{
			try
			{
				var filetype = FileTypes.GetFileType(FilePath);
				switch (filetype)
				{
					case FileTypes.DocFileTypes.jpg:
						return _encJPEG;
					case FileTypes.DocFileTypes.tif:
						return _encTIFF;
					case FileTypes.DocFileTypes.pdf:
					case FileTypes.DocFileTypes.pdfa:
						return _encPDF;
					case FileTypes.DocFileTypes.gif:
						return _encGIF;
					case FileTypes.DocFileTypes.png:
						return _encPNG;
					case FileTypes.DocFileTypes.bmp:
						return _encBMP;
					default:
						// Any type without an encoder gives null, and callers that cast or save
						// with the result will then fail inside their own try blocks.
						return null;
				}
			}
			catch (Exception ex)
			{
				StatusMessage = ex.Message;
			}
			return null;
		}

		/// <summary>
		/// Check if the passed in file is a valid format based on its extensions
		/// </summary>
		/// <param name="fs">FileStream of the file</param>
		/// <param name="fType">Extension extension of the file</param>
		/// <returns>Return true if the there is a matching decoder for the file and if the decoder says its a valid format</returns>
		public bool IsValidFile(FileStream fs, FileTypes.DocFileTypes fType)
		{
			try
			{
				// Each case creates a new decoder only to check the format of the stream passed
				// in.
				switch (fType)
				{
					case FileTypes.DocFileTypes.tif:
						TiffDecoder tifd = new TiffDecoder();
						return tifd.IsValidFormat(fs);
					case FileTypes.DocFileTypes.pdf:
						PdfDecoder pd = new PdfDecoder();
						return pd.IsValidFormat(fs);
					case FileTypes.DocFileTypes.jpg:
						JpegDecoder jd = new JpegDecoder();
						return jd.IsValidFormat(fs);
					case FileTypes.DocFileTypes.gif:
						GifDecoder gd = new GifDecoder();
						return gd.IsValidFormat(fs);
					case FileTypes.DocFileTypes.bmp:
						BmpDecoder ld = new BmpDecoder();
						return ld.IsValidFormat(fs);
					case FileTypes.DocFileTypes.png:
						PngDecoder nd = new PngDecoder();
						return nd.IsValidFormat(fs);
					default:
						// Types without a decoder listed here are reported as valid.
						return true;
				}
			}
			catch (Exception ex)
			{
				StatusMessage = ex.Message;
				return false;
			}
		}
		/// <summary>
		/// Return if the PDF page is native or not
		/// </summary>
		/// <param name="fileName">PDF file name</param>
		/// <param name="PageNum">PDF page number</param>
		/// <returns>Return true if the page is native</returns>
		override public bool IsNativePDFPage(string fileName, int PageNum)
		{
			// The base check can only veto; it never makes the answer true by itself.
			if( base.IsNativePDFPage(fileName, PageNum) == false )
				return false;

			try
			{
				bool nativePage = false;
				if (FileTypes.IsInType(fileName, "pdf"))
				{
					using (FileStream fs = new FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
					{
						Document pdfDocument = new Atalasoft.Imaging.Codec.Pdf.Document(fs);
						// PageNum is one-based. The method returns true when the page is not just
						// a single image, and any file that is not a PDF counts as false.
						nativePage = pdfDocument.Pages[PageNum - 1].SingleImageOnly;
						pdfDocument.Dispose();
					}
				}
				else
					nativePage = true;
				return (!nativePage);
			}
			catch
			{
				// Any failure, including a page number out of range, reports the page as not
				// native.
				return false;
			}
		}

		/// <summary>
		/// Import, Copy, paste, append, combine, or merge 2 files
		/// </summary>
		/// <param name="SourceFile">Full name of the first file</param>
		/// <param name="DestFile">Full name of the destination file</param>
		/// <returns>False if there was an error</returns>
		/// <remarks>DestFile will be created or modified with the contents of the SourceFile</remarks>
		public override bool AppendFiles(string SourceFile, string DestFile)
		{
			if (!base.AppendFiles(SourceFile, DestFile))
				return false;

			try
			{
				var source = FileTypes.GetFileType(SourceFile);
				var dest = FileTypes.GetFileType(DestFile);
				string[] arySource;
				// The temporary file keeps the destination's extension, so the combine calls below
				// write the right format.
				var tempName = Files.TempFileExt(FileTypes.GetFileExtension(DestFile), "Northbeam Labs");
				if (source == dest)
				{//original behavior, combining 2 file of the same type without any type conversion
					// With no destination yet, a plain copy is enough and nothing needs combining.
					if (!File.Exists(DestFile))
					{
						File.Copy(SourceFile, DestFile);
						File.Delete(tempName);
						return true;
					}
					// DestFile is listed first so the source pages end up after the existing
					// pages.
					arySource = new string[] { DestFile, SourceFile };
					if (!FileTypes.IsMultiPage(source))
						throw new Exception("Cannot append pages to single page file " + DestFile);
					if (source == FileTypes.DocFileTypes.tif)
						TiffDocument.Combine(tempName, arySource);
					else if ((source == FileTypes.DocFileTypes.pdf) || (dest == FileTypes.DocFileTypes.pdfa))
						PdfDocument.Combine(tempName, arySource);
					// This waits for DestFile to be released before it is deleted and replaced by
					// the combined temp file.
					Files.WaitForFileInUse(DestFile, 1000, 100);
					File.Delete(DestFile);
					File.Move(tempName, DestFile);
				}
				else
				{//new behavior, adding 2 files of different types. SourceFile gets converted to the file type of DestFile then added
					AtalaImage img = null;
					var rd = File.OpenRead(SourceFile);
					// The cast assumes the destination is a multipage type; an encoder that is not
					// multi-framed throws here and is reported through HandleErr.
					var enc = (MultiFramedImageEncoder)GetImageEncoder(DestFile);
					var tmpfile2 = Files.TempFileExt(FileTypes.GetFileExtension(DestFile), "Northbeam Labs");
					if (FileTypes.IsMultiPage(source))
					{
						var dec = (MultiFramedImageDecoder)GetImageDecoder(SourceFile);
						int cnt = dec.GetFrameCount(rd);
						// Each frame is combined into DestFile on its own pass, so after frame i
						// the destination holds its old pages plus frames 0 to i.
						for (int i = 0; i < cnt; i++)
						{
							// This check is repeated each pass because the first pass may create
							// DestFile.
							if (File.Exists(DestFile))
								arySource = new string[] { DestFile, tmpfile2 };
							else
								arySource = new string[] { tmpfile2 };
							img = dec.Read(rd, i);
							// Every converted page is resampled to the PDF resolution and, if set,
							// converted to black and white before it is saved.
							img = ResampleImage(img, PDFXResolution, PDFYResolution, ColorConvert);
							img.Save(tmpfile2, enc);
							img.Dispose();
							// Only TIFF goes to TiffDocument; every other destination type is
							// combined as PDF.
							if (dest == FileTypes.DocFileTypes.tif)
								TiffDocument.Combine(tempName, arySource);
							else
								PdfDocument.Combine(tempName, arySource);
							File.Delete(tmpfile2);
							File.Delete(DestFile);
							File.Move(tempName, DestFile);
						}
					}
					else
					{
						var dec = GetImageDecoder(SourceFile);
						img = dec.Read(rd);
						img = ResampleImage(img, PDFXResolution, PDFYResolution, ColorConvert);
						img.Save(tmpfile2, enc);
						img.Dispose();
						if(File.Exists(DestFile))
							arySource = new string[] { DestFile, tmpfile2 };
						else
							arySource = new string[] { tmpfile2 };

						if (dest == FileTypes.DocFileTypes.tif)
							TiffDocument.Combine(tempName, arySource);
						else
							PdfDocument.Combine(tempName, arySource);
						File.Delete(tmpfile2);
						File.Delete(DestFile);
						File.Move(tempName, DestFile);
					}
					// The source stream is closed only on success; an exception skips this line.
					rd.Close();
				}
				return true;
			}
			catch (Exception ex)
			{
				HandleErr(ex);
				return false;
			}
		}


		/// <summary>
		/// Export, Save as, one or more files to a new file
		/// </summary>
		/// <param name="SourceFiles">Array of full file names of files to export</param>
		/// <param name="DestFile">Full name of the destination files. Can be single page or multipage</param>
		/// <param name="Overwrite">For single page files wether to overwrite the file or to add page</param>
		/// <param name="RemoveOriginals">Remove the original files after processing</param>
		/// <returns>False if there was an error</returns>
		public override bool ExportSelectedFiles(string[] SourceFiles, string DestFile, bool Overwrite, bool RemoveOriginals)
		{
			if (!base.ExportSelectedFiles(SourceFiles, DestFile, Overwrite, RemoveOriginals))
				return false;
			bool retVal = false;
			try
			{
                // Progress counts source files, not pages.
                ProgressMax = SourceFiles.Length;
				CurrentProgress = 0;
				CancelCurrentOp = false;
				string tempFile = Files.TempFileExt(FileTypes.GetFileExtension(DestFile), "Northbeam Labs");
				if (FileTypes.IsMultiPage(DestFile))//TIFF or PDF destination
				{
					foreach (string file in SourceFiles)
					{//create a single page file and add it to the previous file
						if (CancelCurrentOp)
							break;
						StatusMessage = "Exporting " + file;
						FileBeingProcessed = file;
						bool appended = AppendFiles(file, tempFile);
						// Originals are deleted as soon as each one is appended, so a cancel or a
						// failure part way leaves the earlier ones already removed.
						if (RemoveOriginals && appended)
							File.Delete(file);

						CurrentProgress++;
					}
					if (!CancelCurrentOp)
					{//if it was canceled then you wont have any of the source pages so just remove this send file
						// Without Overwrite an existing destination keeps its pages and gets the
						// exported ones after them.
						if (File.Exists(DestFile) && (!Overwrite))//In case they are doing page(s) insertion we need to handle this nicely, add pages the inserted pages to the orignal insert pages
						{
							AppendFiles(tempFile, DestFile);
							File.Delete(tempFile);
						}
						else
							Files.Move(tempFile, DestFile, true, true);
					}
				}
				else
				{//DestFile is a single page file so put each SourceFiles into a copy of DestFile
					foreach (string file in SourceFiles)
					{
						if (CancelCurrentOp)
							break;

						StatusMessage = "Exporting " + file;
						if (FileTypes.IsMultiPage(file))
						{
							// Each page goes to its own numbered copy of DestFile, with the page
							// number passed one-based.
							int totpgs = this.GetPageCount(file);
							for (int i = 0; i < totpgs; i++)
							{
								SaveImageAs(file, Files.UniqueFile(DestFile, 4, "-", true), i + 1);
							}
						}
						else
							SaveImageAs(file, Files.UniqueFile(DestFile, 4, "-", true), 0);
						CurrentProgress++;

					}
				}
				// Progress is set to its maximum even after a cancel, so callers must check the
				// message for the cancel prefix.
				CurrentProgress = ProgressMax;
				StatusMessage = "Export completed";
				if (CancelCurrentOp)
					StatusMessage = "(CANCELED) " + StatusMessage;

				retVal = true;
			}
			catch (Exception ex)
			{
				HandleErr(ex);
				retVal = false;
			}
			finally
			{
				FileBeingProcessed = string.Empty;
			}
			return retVal;
		}

		/// <summary>
		/// Simple export file wrapper around ExportSelectedFiles
		/// </summary>
		/// <param name="SourceFile">Full file name to export</param>
		/// <param name="DestFile">Full name of the destination files. Can be single page or multipage</param>
		/// <param name="Overwrite">For single page files wether to overwrite the file or to add page</param>
		/// <param name="RemoveOriginals">Remove the original files after processing</param>
		/// <returns>False if there was an error</returns>
		public bool ExportFile(String SourceFile, string DestFile, bool Overwrite, bool RemoveOriginals)
		{
			return ExportSelectedFiles(Strings.StringArray(SourceFile), DestFile, Overwrite, RemoveOriginals);
		}

		/// <summary>
		/// Export selected page(s) per file to a new file. If multiple pages of the same file the alll of the pages will be exported
		/// </summary>
		/// <param name="SourceFiles">Zero based frame number and Array of full file names of files to export</param>
		/// <param name="DestFile">Full name of the destination files. Can be single page or multipage</param>
		/// <param name="Overwrite">For single page files wether to overwrite the file or to add page</param>
		/// <param name="RemoveOriginals">Remove the original files after processing</param>
		/// <returns>False if there was an error</returns>
		public bool ExportSelectedFrames(FileFramePair[] SourceFiles, string DestFile, bool Overwrite, bool RemoveOriginals)
		{
			bool retVal = false;
			try
			{
                ProgressMax = SourceFiles.Length;
				CurrentProgress = 0;
				CancelCurrentOp = false;

				// The first output name is reserved before the loop; each change of source file,
				// or every pair for a single-page destination, adds another name.
				string[] tmpfiles = new string[] { Files.UniqueFile(DestFile, 4, "-", true) };
				// SourceFiles must hold at least one pair; an empty array throws here and the
				// method returns false.
				var pgAry =new int[] { SourceFiles[0].Frame };
				var ndx = 0;
				string curFile = SourceFiles[0].FileName;
				foreach (var ffpair in SourceFiles)
				{
				    if (CancelCurrentOp)
						break;
					// For a single-page destination every pair is written on its own. For a
					// multipage one, consecutive pairs of the same file are grouped; the same file
					// later in the list starts a new group.
					if ((curFile != ffpair.FileName) || (!FileTypes.IsMultiPage(DestFile) && (ndx > 0)))
					{
						SavePagesAs(curFile, tmpfiles[tmpfiles.Length - 1], pgAry);
						pgAry = new int[] { ffpair.Frame };
						curFile = ffpair.FileName;
						ndx = 1;
						StatusMessage = "Exporting " + curFile;
						Strings.StringAdd(ref tmpfiles, Files.UniqueFile(DestFile, 4, "-", true));
					}
					else
					{
						// The page array grows one slot at a time. ndx is 1 after each new group,
						// because the first frame is already in place.
						if (ndx == pgAry.Length)
							Array.Resize(ref pgAry,ndx +1);
						pgAry[ndx] = ffpair.Frame;
						ndx++;
					}
					CurrentProgress++;
				}

				// The last group is never written inside the loop, so it is saved here, also after
				// a cancel.
				SavePagesAs(curFile, tmpfiles[tmpfiles.Length - 1], pgAry);
				StatusMessage = "Creating output file";
				if (FileTypes.IsMultiPage(DestFile))
				{
					// The temp files are merged in order and then deleted. For single-page
					// destinations they stay as the numbered output files.
					MergeFile(tmpfiles, DestFile, true);
				}

				CurrentProgress = ProgressMax;
				StatusMessage = "Export completed";
				if (CancelCurrentOp)
					StatusMessage = "(CANCELED) " + StatusMessage;

				retVal = true;
			}
			catch (Exception ex)
			{
				HandleErr(ex);
				retVal = false;
			}
			finally
			{
				FileBeingProcessed = string.Empty;
			}
			return retVal;
		}

		/// <summary>
		/// Re-encode a TIFF file into the destination file with the TIFF encoder
		/// </summary>
		/// <param name="SourceFile">Full name of the source TIFF file</param>
		/// <param name="DestFile">Full name of the destination file</param>
		/// <returns>False if there was an error</returns>
		public override bool ConvertTiffFile(string SourceFile, string DestFile)
		{
		    if (!base.ConvertTiffFile(SourceFile, DestFile))
				return false;
			try
			{
				using (AtalaFileStream fs = new AtalaFileStream(SourceFile, FileMode.Open, FileAccess.Read))
				{
					// All frames of the source are read, then re-encoded with the shared TIFF
					// encoder and its compression handler.
					var imgColl = new ImageCollection(fs);
					using (var afs = new AtalaFileStream(DestFile, FileMode.Create, FileAccess.Write))
					{
						_encTIFF.Save(afs, imgColl);
					}
				}
				return true;
			}
			catch (Exception ex)
			{
				HandleErr(ex);
				return false;
			}
		}

		/// <summary>
		/// Convert a set of files to matching file format.
		/// </summary>
		/// <param name="SourceFiles">Full name of the array of source files</param>
		/// <param name="FileType">The file type extension to convert to</param>
		/// <returns>False if there was an error</returns>
		public override bool ConvertFiles(string[] SourceFiles, string FileType)
		{
			if (!base.ConvertFiles(SourceFiles, FileType))
				return false;
			string tmp;
			string[] ary;
			bool retVal = false;
			try
			{
				CancelCurrentOp = false;
				// One temp name is reused for every file, because each converted file is moved
				// away before the next one starts.
				tmp = Files.TempFileExt(FileType, "Northbeam Labs");
				ary = new string[] { "" };
				foreach (var file in SourceFiles)
				{
					if(CancelCurrentOp)
						break;
					ary[0] = file;
					if (!FileTypes.IsInType(file, FileType))
					{
						// A single-page type is exported straight beside the original as numbered
						// pages (name-0001.jpg, ...); a multipage type goes through tmp.
						string target = FileTypes.IsMultiPage(tmp) ? tmp : FileTypes.SetType(file, FileType);
						if (!ExportSelectedFiles(ary, target, true, true))
							return false;
						File.Delete(file);
						if (target == tmp)
							File.Move(tmp, FileTypes.SetType(file, FileType));
					}
				}

                retVal = true;
			}
			catch (Exception ex)
			{
				HandleErr(ex);
				retVal = false;
			}
			return retVal;
		}

		/// <summary>
		/// Split a file into files with a fixed number of pages each
		/// </summary>
		/// <param name="SourceFile">Name of the file to split</param>
		/// <param name="DestFile">Destination file name where the first file created gets the page number in the file name</param>
		/// <param name="Separator">File name separator</param>
		/// <param name="PageNumberLength">Number of digits of the number added to the split file names</param>
		/// <param name="FileSize">Number of pages per split file</param>
		/// <returns>Array of split file names</returns>
		public override string[] SplitFile(string SourceFile, string DestFile, string Separator = "_", int PageNumberLength = 4, int FileSize = 1)
		{
			var ret =  base.SplitFile(SourceFile, DestFile, Separator, PageNumberLength, FileSize);
			// A non-null first entry from the base check ends the split with null.
			if (ret[0] != null)
				return null;
			int x = 0;
			string tmp = "";
			// fsize counts down the pages still needed for the current piece and is reset to
			// FileSize after each save.
			int fsize = FileSize;//pages left for the current split file
			try
			{
				if (FileTypes.IsInType(SourceFile, "pdf"))
				{
					PdfDocument pdf = new PdfDocument(SourceFile);
					if (pdf.Pages.Count == 1)
					{
						// A single-page file is copied whole, and ret keeps whatever the base
						// returned.
						pdf.Close();
						if (!File.Exists(DestFile))
							File.Copy(SourceFile, DestFile);
						else
							File.Copy(SourceFile, Files.UniqueFile(DestFile, PageNumberLength, Separator, true));
					}
					else
					{
						PdfDocument pdfTmp = new PdfDocument();
						// This is ceiling division: 7 pages with FileSize 3 gives (7 + 2) / 3 = 3
						// files. A FileSize of 0 throws here, and ret is returned as it was.
						ret = new string[(pdf.Pages.Count + FileSize - 1) / FileSize];

						foreach (PdfPage page in pdf.Pages)
						{
							// On cancel, the pages already collected still go to the leftover save
							// below, so ret can end with nulls.
							if (CancelCurrentOp)
								break;
							pdfTmp.Pages.Add(page);

							fsize--;
							if (fsize == 0)
							{
								tmp = Files.UniqueFile(DestFile, PageNumberLength, Separator, true);
								ret[x] = tmp;
								pdfTmp.Save(tmp);
								pdfTmp.Close();
								pdfTmp = new PdfDocument();
								fsize = FileSize;
								x++;
							}
						}
						// Leftover pages fewer than FileSize become the last file; for 7 pages
						// with FileSize 3 this is page 7.
						if( (fsize > 0) && (pdfTmp.Pages.Count > 0 ))
						{
							tmp = Files.UniqueFile(DestFile, PageNumberLength, Separator, true);
							ret[x] = tmp;
							x++;
							pdfTmp.Save(tmp);
							pdfTmp.Close();
						}
						pdf.Close();
						pdfTmp = null;
					}
					pdf = null;
				}
				else if (FileTypes.IsInType(SourceFile, "tif"))
				{
					using (FileStream fs = new FileStream(SourceFile, FileMode.Open, FileAccess.Read))
					{
						TiffDocument tiff = new TiffDocument(fs);
						if (tiff.Pages.Count == 1)
						{
							tiff = null;
							if (!File.Exists(DestFile))
								File.Copy(SourceFile, DestFile);
							else
								File.Copy(SourceFile, Files.UniqueFile(DestFile, PageNumberLength, Separator, true));
						}
						else
						{
							TiffDocument tifTmp = new TiffDocument();
							ret = new string[(tiff.Pages.Count + FileSize - 1) / FileSize];
							// Unlike the PDF branch, the TIFF loop does not check CancelCurrentOp.
							foreach (TiffPage page in tiff.Pages)
							{
								tifTmp.Pages.Add(page);
								fsize--;
								if (fsize == 0)
								{
									tmp = Files.UniqueFile(DestFile, PageNumberLength, Separator, true);
									ret[x] = tmp;
									tifTmp.Save(tmp);
									tifTmp = new TiffDocument();
									fsize = FileSize;
									x++;
								}
							}
							if( (fsize > 0) && (tifTmp.Pages.Count > 0 ))
							{
								tmp = Files.UniqueFile(DestFile, PageNumberLength, Separator, true);
								ret[x] = tmp;
								tifTmp.Save(tmp);
								tifTmp = null;
								x++;
							}
							tifTmp = null;
							tiff = null;
						}
					}
				}
				return ret;
			}
			catch (Exception ex)
			{
				HandleErr(ex);
				return ret;
			}
		}


		/// <summary>
		/// Merge, combines, multiple files into a single file. Supports PDF, TIFF and TXT files
		/// </summary>
		/// <param name="SourceFiles">Array of full names of files to combine</param>
		/// <param name="DestFile">Full name of the files to combine together</param>
		///	<param name="RemoveSource">Set to false to prevent the deletion of the source files</param>
		/// <returns>False if there was an error completing the task</returns>
		public override bool MergeFile(string[] SourceFiles, string DestFile, bool RemoveSource = true)
		{
			try
			{
				// An existing destination is removed only when the base check passes; otherwise
				// the combine below writes over it.
				if(base.MergeFile(SourceFiles, DestFile, RemoveSource))
				{
					if(File.Exists(DestFile))
						File.Delete(DestFile);
				}
				// Destinations other than PDF, TIFF or text produce nothing, yet the sources are
				// still deleted when RemoveSource is set.
				if (FileTypes.IsInType(DestFile, "pdf"))
				{
					PdfDocument.Combine(DestFile, SourceFiles);
				}
				else if (FileTypes.IsInType(DestFile, "tif"))
				{
					TiffDocument.Combine(DestFile, SourceFiles);
				}
				else if (FileTypes.IsInType(DestFile, "txt"))
				{
					foreach (string s in SourceFiles)
					{
						TextFiles.AppendTextFiles(DestFile, s);
					}
				}
				if (RemoveSource)
				{
					foreach (string s in SourceFiles)
						File.Delete(s);
				}
				return true;
			}
			catch (Exception ex)
			{
				HandleErr(ex);
				return false;
			}
		}


		/// <summary>
		/// Insert one file before a specif page within another file
		/// </summary>
		/// <param name="SourceFile">File to insert</param>
		/// <param name="DestFile">File being inserted into</param>
		/// <param name="InsertBeforePage">Page location for inserting</param>
		/// <returns>False if there was an error</returns>
		public override bool InsertPages(string SourceFile, string DestFile, int InsertBeforePage)
		{
			if (!base.InsertPages(SourceFile, DestFile, InsertBeforePage))
				return false;
			try
			{
				// The result is built in a temp file and moved over DestFile only after the whole
				// save succeeds.
				string tempFile = Files.TempFileExt(FileTypes.GetFileExtension(DestFile), "Northbeam Labs");

				if (FileTypes.IsInType(DestFile, "tif"))
				{//TIFF
					TiffDocument tiffDoc = new TiffDocument();
					using (AtalaFileStream sourceFs = new AtalaFileStream(SourceFile, FileMode.Open, FileAccess.Read))
					{
						using (AtalaFileStream destFs = new AtalaFileStream(DestFile, FileMode.Open, FileAccess.Read))
						{
							TiffDocument destDoc = new TiffDocument(destFs);
							TiffDocument sourceDoc = new TiffDocument(sourceFs);

							//add pages before insert location
							for (int i = 0; i < InsertBeforePage - 1; i++)
							{
								tiffDoc.Pages.Add(destDoc.Pages[i]);
							}

							//add pages from source file
							for (int i = 0; i < sourceDoc.Pages.Count; i++)
							{
								tiffDoc.Pages.Add(sourceDoc.Pages[i]);
							}

							//add remaining pages
							for (int i = InsertBeforePage - 1; i < destDoc.Pages.Count; i++)
							{
								tiffDoc.Pages.Add(destDoc.Pages[i]);
							}
							tiffDoc.Save(tempFile);
						}
					}
				}
				else
				{//PDF
					PdfDocument pdfDoc = new PdfDocument();
					PdfDocument destDoc = new PdfDocument(DestFile);
					PdfDocument sourceDoc = new PdfDocument(SourceFile);

					//add pages before insert location
					for (int i = 0; i < InsertBeforePage - 1; i++)
					{
						pdfDoc.Pages.Add(destDoc.Pages[i]);
					}

					//add pages from source file
					for (int i = 0; i < sourceDoc.Pages.Count; i++)
					{
						pdfDoc.Pages.Add(sourceDoc.Pages[i]);
					}

					//add remaining pages
					for (int i = InsertBeforePage - 1; i < destDoc.Pages.Count; i++)
					{
						pdfDoc.Pages.Add(destDoc.Pages[i]);
					}
					pdfDoc.Save(tempFile);

					destDoc.Close();
					sourceDoc.Close();
					pdfDoc.Close();
				}
				Files.Move(tempFile, DestFile, true, true);

				return true;
			}
			catch (Exception ex)
			{
				HandleErr(ex);
				return false;
			}
		}

		/// <summary>
		/// Replace a PDF page
		/// </summary>
		/// <param name="SourceFile">PDF file name to replace with</param>
		/// <param name="DestFile">PDF file name being referenced</param>
		/// <param name="InPageNumber">PDF page to replace with</param>
		/// <param name="OutPageNumber">PDF page being referenced</param>
		/// <returns>False if there was an error</returns>
		public override bool ReplacePDFPage(string SourceFile, string DestFile, int InPageNumber, int OutPageNumber)
		{
			try
			{
				if (!File.Exists(DestFile))
				{
					AppendFiles(SourceFile, DestFile);
				}
				else
				{
					PdfDocument pdfSource = new PdfDocument(SourceFile);
					PdfDocument pdfDest = new PdfDocument(DestFile);

					// A target page past the end of the file, with a one-page source, becomes an
					// append instead of a replace.
					if ((pdfDest.Pages.Count < OutPageNumber) && (pdfSource.Pages.Count == 1))
					{
						pdfSource.Close();
						pdfDest.Close();
						AppendFiles(SourceFile, DestFile);
					}
					else
					{
						PdfDocument pdfDoc = new PdfDocument();
						// The output keeps the destination's page count; InPageNumber and
						// OutPageNumber are one-based, and only the matching page is swapped.
						for (int i = 0; i < pdfDest.Pages.Count; i++)
						{
							if (i == OutPageNumber - 1)
								pdfDoc.Pages.Add(pdfSource.Pages[InPageNumber - 1]);
							else
								pdfDoc.Pages.Add(pdfDest.Pages[i]);
						}

						var tempPDF = Files.TempFileExt("pdf", "Northbeam Labs");
						pdfDoc.Save(tempPDF);
						pdfDoc.Close();
						pdfSource.Close();
						pdfDest.Close();

						File.Delete(DestFile);
						File.Move(tempPDF, DestFile);
					}
				}
				return true;
			}
			catch (Exception ex)
			{
				StatusMessage = ex.Message;
				return false;
			}
		}

		/// <summary>
		/// Return the number of pages within a file
		/// </summary>
		/// <param name="SourceFile">Full name of the file</param>
		/// <returns>Number of pages in teh file</returns>
		public override int GetPageCount(string SourceFile)
		{
			// The registered decoders are used, so PDF files count through the added PDF decoder.
			var inf = RegisteredDecoders.GetImageInfo(SourceFile as String);
			return inf.FrameCount;
		}

		/// <summary>
		/// Return the number of pages within a file
		/// </summary>
		/// <param name="fs">File stream of the file</param>
		/// <param name="fileName">Full name of the file</param>
		/// <returns>Number of pages in teh file</returns>
		public int GetPageCount(FileStream fs, string fileName)
		{
			return GetPageCount(fs, FileTypes.GetFileType(fileName));
		}

		/// <summary>
		/// Return the number of pages within a file
		/// </summary>
		/// <param name="fs">File stream of the file</param>
		/// <param name="doctype">File type of the file</param>
		/// <returns>Number of pages in teh file</returns>
		public int GetPageCount(FileStream fs, FileTypes.DocFileTypes doctype)
		{
			ImageInfo dimi = null;
			// Types other than TIFF and PDF count as one page.
			int pageCount = 1;
			// The stream position is saved so the caller can go on reading from where it was.
			long iniPos = fs.Position;
			if (doctype == FileTypes.DocFileTypes.tif)
			{
				TiffDecoder tifd = new TiffDecoder();
				dimi = tifd.GetImageInfo(fs);
			}
			else if (doctype == FileTypes.DocFileTypes.pdf)
			{
				PdfDecoder tifd = new PdfDecoder();
				dimi = tifd.GetImageInfo(fs);
			}

			if (dimi != null)
				pageCount = dimi.FrameCount;

			fs.Position = iniPos;
			return pageCount;
		}



		/// <summary>
		/// Save a single page from a multipage file
		/// </summary>
		/// <param name="SourceFile">Source file name</param>
		/// <param name="DestFile">Destination file name</param>
		/// <param name="PageNumber">Page being saved</param>
		/// <returns>False if there was an error</returns>
		public override bool SaveTiffPage(string SourceFile, string DestFile, int PageNumber, int NewDPIX = 0, int NewDPIY = 0, bool ConvertPages = false)
		{
			if (!base.SaveTiffPage(SourceFile, DestFile, PageNumber, NewDPIX, NewDPIY, ConvertPages))
				return false;
			try
			{
				using (FileStream fs = new FileStream(SourceFile, FileMode.Open, FileAccess.Read))
				{
					using( var fStream = new FileStream(DestFile, FileMode.Create, FileAccess.Write))
					{
						// PageNumber is one-based here.
						using (AtalaImage ai = new AtalaImage(fs, PageNumber - 1))
						{
							AtalaImage outImg;
							// Without ConvertPages the defaults apply, zero DPI and no conversion,
							// so the page is re-encoded unchanged.
							if (!ConvertPages)
								outImg = ResampleImage(ai);
							else
								outImg = ResampleImage(ai, NewDPIX, NewDPIY, ColorConvert);
							_encTIFF.Save(fStream, outImg);
							outImg.Dispose();
						}
					}
				}
				return true;
			}
			catch (Exception ex)
			{
				HandleErr(ex);
				return false;
			}
		}

		/// <summary>
		/// Resample a image in memory if the new DPI is varying from the current DPI
		/// </summary>
		/// <param name="ai">Image to resample</param>
		/// <param name="NewDPIX">New X DPI to resample with</param>
		/// <param name="NewDPIY">New Y DPI to resample with</param>
		/// <param name="ColorConvert">Function will also converted the colors if set</param>
		/// <returns>Return the resampled image</returns>
		public AtalaImage ResampleImage(AtalaImage ai, int NewDPIX = 0, int NewDPIY = 0, FileBase.ConvertOption ColorConvert = FileBase.ConvertOption.NoConversion)
		{
			// Both DPI values must be positive; zero means leave the resolution as it is.
			if ((NewDPIX > 0) && (NewDPIY > 0))
			{
				float dx = (float)NewDPIX / (float)ai.Resolution.X;
				float dy = (float)NewDPIY / (float)ai.Resolution.Y;
				if ((dx != 1) || (dy != 1))
				{
					// The pixel size scales with the DPI ratio: a 1700 by 2200 page at 200 DPI
					// resampled to 300 DPI gives a factor of 1.5 and a size of 2550 by 3300.
					Size tmpSize = new Size((int)((float)ai.Width * dx), (int)((float)ai.Height * dy));
					Atalasoft.Imaging.Dpi tmpDpi = new Dpi(NewDPIX, NewDPIY,  ai.Resolution.Units);
					ResampleCommand reSize = new ResampleCommand(tmpSize);
					// Resampling returns a new image, so the resolution must be set on the result,
					// not on the original.
					ai = ((AtalaImage)((reSize).Apply(ai).Image));
					ai.Resolution = tmpDpi;
				}
			}
			if (ColorConvert == ConvertOption.BW)
			{
				BinarizeCommand tmpBW = new BinarizeCommand();
				// This lets the command run on colour or grayscale input of any pixel format.
				tmpBW.ApplyToAnyPixelFormat = true;
				ai = ((AtalaImage)((tmpBW).Apply(ai).Image));
			}
			return ai;
		}

		/// <summary>
		/// Save a page a a PDF document
		/// </summary>
		/// <param name="SourceFile">PDF file to pull the page from</param>
		/// <param name="DestFile">Destination PDF file</param>
		/// <param name="PageNumber">Page in SourceFile to save to the DestFile</param>
		/// <returns>False if there was an error</returns>
		public override bool SavePDFPage(string SourceFile, string DestFile, int PageNumber)
		{
			if (!base.SavePDFPage(SourceFile, DestFile, PageNumber))
				return false;
			try
			{
				PdfDocument pdfDoc = new PdfDocument(SourceFile);
				PdfDocument savepdfDoc = new PdfDocument();
				// PageNumber is one-based; DestFile is replaced, not added to.
				savepdfDoc.Pages.Add(pdfDoc.Pages[PageNumber - 1]);
				savepdfDoc.Save(DestFile);
				pdfDoc.Close();
				savepdfDoc.Close();
				return true;
			}
			catch (Exception ex)
			{
				HandleErr(ex);
				return false;
			}
		}

		/// <summary>
		/// Save a image as a new file using the encoder of the destination file type
		/// </summary>
		/// <param name="SourceFile">File to save information from</param>
		/// <param name="DestFile">Destination file</param>
		/// <param name="PageNumber">Page number to select when dealing with multiple pages files</param>
		/// <returns>False if the base check failed</returns>
		public override bool SaveImageAs(string SourceFile, string DestFile, int PageNumber)
		{
			if (base.SaveImageAs(SourceFile, DestFile,  PageNumber))
			{
		  		using (AtalaFileStream fs = new AtalaFileStream(SourceFile, FileMode.Open, FileAccess.Read))
				{
					AtalaImage ai = null;
					// Multipage sources take a one-based page; single-page sources ignore
					// PageNumber.
					if (FileTypes.IsMultiPage(SourceFile))
						ai = new AtalaImage(fs, PageNumber -1);
					else
						ai = new AtalaImage(fs);

					// The encoder comes from the destination extension, so this call is also how a
					// file is converted between formats.
					ai.Save(DestFile, GetImageEncoder(DestFile));
					ai.Dispose();
				}
				return true;
			}
			return false;
		}

		/// <summary>
		/// Save each selected page from a multipage file into a single multipage file
		/// </summary>
		/// <param name="SourceFile">Source file name</param>
		/// <param name="DestFile">Destination file name</param>
		/// <param name="PageNumbers"> Array of pages to save</param>
		/// <returns>False if there was an error</returns>
		/// <remarks>Designed to be faster from using SaveTiffPage in a loop</remarks>
		public override bool SavePagesAs(string SourceFile, string DestFile, int[] PageNumbers)
		{
			bool ret = false;
			if (base.SavePagesAs(SourceFile, DestFile, PageNumbers))
			{
				try
				{
					var srctype = FileTypes.GetFileType(SourceFile);
					var dsttype = FileTypes.GetFileType(DestFile);
					// Only same-type multipage copies keep the pages without re-encoding; every
					// other case goes page by page through SaveImageAs.
					if ((srctype == dsttype) && (FileTypes.IsMultiPage(srctype)))
					{
						if (srctype == FileTypes.DocFileTypes.tif)
						{
							using (AtalaFileStream fs = new AtalaFileStream(SourceFile, FileMode.Open, FileAccess.Read))
							{
								TiffDocument tifOld = new TiffDocument(fs);
								TiffDocument tif = new TiffDocument();
								foreach (int pg in PageNumbers)
								{
									// PageNumbers are zero-based indexes here.
									tif.Pages.Add(tifOld.Pages[pg]);
								}
								using (AtalaFileStream nfs = new AtalaFileStream(DestFile, FileMode.Create, FileAccess.Write))
								{
									tif.Save(nfs);
								}
							}
						}
						else
						{
							using (AtalaFileStream fs = new AtalaFileStream(SourceFile, FileMode.Open, FileAccess.Read))
							{

								PdfDocument pdfOld = new PdfDocument(fs);
								PdfDocument pdf = new PdfDocument();
								foreach (int pg in PageNumbers)
								{
									pdf.Pages.Add(pdfOld.Pages[pg]);
								}
								using (AtalaFileStream nfs = new AtalaFileStream(DestFile, FileMode.Create, FileAccess.Write))
								{
									pdf.Save(nfs);
								}
							}
						}
					}
					else
					{
						var pageTmp = Files.TempFileExt(FileTypes.GetFileExtension(DestFile), "Northbeam Labs");
						bool firstPage = true;
						foreach (int pg in PageNumbers)
						{
							// PageNumbers are zero-based but SaveImageAs takes one-based pages. For a
							// multipage destination each page after the first is appended to DestFile.
							if (firstPage || !FileTypes.IsMultiPage(dsttype))
								SaveImageAs(SourceFile, DestFile, pg + 1);
							else
							{
								SaveImageAs(SourceFile, pageTmp, pg + 1);
								AppendFiles(pageTmp, DestFile);
							}
							firstPage = false;
						}
						File.Delete(pageTmp);
					}
					ret = true;
				}
				catch (Exception ex)
				{
					HandleErr(ex);
				}
			}
			return ret;
		}

		public override void SetJpegQuality(int NewValue, int BWCompType, int ColorCompType)
		{
			base.SetJpegQuality(NewValue, BWCompType, ColorCompType);
			_encJPEG.Quality = NewValue;
			// Quality changes reach the JPEG encoder and the JPEG settings of the PDF and TIFF
			// encoders alike.
			_encPDF.JpegQuality = NewValue;
			_encTIFF.JpegQuality = NewValue;
		}
		/// <summary>
		/// Set the PDF rendering resolution
		/// </summary>
		/// <param name="xres">Horizontal resolution, also used by the PDF decoder</param>
		/// <param name="yres">Vertical resolution</param>
		public override void SetPDFResolution(int xres, int yres)
		{
			base.SetPDFResolution(xres, yres);
			// The decoder takes a single resolution, so only xres reaches it; yres is kept by the
			// base only.
			_pdfd.Resolution = xres; 
		}
		public override void SetColorConvertOption(int ColorConvertSetting)
		{
			base.SetColorConvertOption(ColorConvertSetting);
		}
		 public override string MatchRegEx(string Expression, string TextToSearch)
		{
			return base.MatchRegEx(Expression, TextToSearch);
		}
	}
}
