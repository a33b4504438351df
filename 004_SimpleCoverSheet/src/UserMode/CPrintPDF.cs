/*
 * Exports each loaded coversheet to one PDF file, one page per sheet. It moves the binder to each
 * position, repaints its panel, renders the sheet into a bitmap and places that bitmap as a PNG on
 * a page of the same physical size. Print is the entry point: it turns the request away while the
 * SavingInBackground flag is set and otherwise runs the whole export on the calling thread.
 */
using SimpleCoverSheetShared.Log;
using System.Drawing;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace SimpleCoverSheet.UserMode
{
    public class CPrintPDF
    {
        /// <summary>
        /// binder supplies the sheets and the current position; output is the path the PDF is
        /// written to.
        /// </summary>
        private CUserModeBinder binder;
        private string output;

        public CPrintPDF(CUserModeBinder binder,string PdfOutput)
        {
            this.binder = binder;
            this.output = PdfOutput;
        }

        // PDFsharp 6 takes images as streams only.
        private static System.IO.MemoryStream ToPngStream(Image image)
        {
            System.IO.MemoryStream stream = new System.IO.MemoryStream();
            image.Save(stream, System.Drawing.Imaging.ImageFormat.Png);
            stream.Position = 0;
            return stream;
        }

     

        private void SavePDFPages()
        {
            try
            {
                // Set for the length of the export and cleared in finally even when saving throws,
                // so Print can refuse a second request.
                SavingInBackground = true;

                using (PdfSharp.Pdf.PdfDocument document = new PdfSharp.Pdf.PdfDocument())
                {
                    document.Info.Title = SimpleCoverSheetShared.COEMLocalizer.ApplicationName + " Barcode Sheet";

                    int TotalMax = 0;

                    // TotalMax stays zero in the freeware edition, so the loop below adds no
                    // pages.
                    if( ! License.IsFreeware)
                    {
                        TotalMax = binder.Count;
                    }


                    for (int i = 0; i < TotalMax; i++)
                    {
                        // Moving the position switches which sheet the binder shows, and the
                        // invalidate and refresh below repaint its panel before it is captured;
                        // the binder is left on the last sheet afterwards.
                        binder.Position = i;
                                         
					    // A failure on one sheet is swallowed and the loop goes on with the next
					    // one.
					    try {
						    binder.Panel.Invalidate();
						    binder.Panel.Refresh();
						    Rectangle sheetBounds = new Rectangle(0, 0, binder.CoverSheet.Width, binder.CoverSheet.Height);
						    using (Bitmap image = new Bitmap(sheetBounds.Width, sheetBounds.Height))
						    {
							    binder.CoverSheet.DrawToBitmap(image, sheetBounds);
							    // The page takes the sheet's size, as the printer's paper does.
							    PdfSharp.Pdf.PdfPage page = document.AddPage();
							    // Pixels are turned into points (72 per inch) through the bitmap's
							    // DPI; e.g. 816 px at 96 dpi gives 612 pt, which is 8.5 inches.
							    page.Width = PdfSharp.Drawing.XUnit.FromPoint(image.Width * 72.0 / image.HorizontalResolution);
							    page.Height = PdfSharp.Drawing.XUnit.FromPoint(image.Height * 72.0 / image.VerticalResolution);
							    using (PdfSharp.Drawing.XGraphics xgraphics = PdfSharp.Drawing.XGraphics.FromPdfPage(page))
							    {
								    using (PdfSharp.Drawing.XImage ximage = PdfSharp.Drawing.XImage.FromStream(ToPngStream(image)))
								    {
									    double widthInPoints = ((double)ximage.PixelWidth) * 72 / image.HorizontalResolution;
									    double heightInPoints = ((double)ximage.PixelHeight) * 72 / image.VerticalResolution;
									    // Turns off smoothing, so viewers that scale the page keep
									    // the sheet's pixels sharp.
									    ximage.Interpolate = false;

									    // Drawn from the top-left at the same size as the page, so
									    // the image fills it.
									    xgraphics.DrawImage(ximage, 0, 0, widthInPoints, heightInPoints);
								    }
							    }
						    }
					    }
					    catch { }
                    }
                    // The file is saved on this thread, before the using block disposes the
                    // document. Without a GUI that is all; otherwise it is then opened with its
                    // associated application on a task.
                    document.Save(this.output);
                    if (!SimpleCoverSheetShared.CommandLine.Instance.HideGUI)
                    {
                        string file = this.output;
                        System.Threading.Tasks.Task.Factory.StartNew(() => System.Diagnostics.Process.Start(file));
                    }
                }
            }
            catch
            {
                throw; //Let the main form catch this exception
            }
            finally                
            {
                SavingInBackground = false;                
            }
        }

        bool SavingInBackground = false;
        public bool Print()
        {
            // While a save is under way the call is turned away with a message and false;
            // otherwise true is returned once the export has finished.
            if (SavingInBackground)
            {
                MessageBox.Show("Please wait for the previous job to complete.");
                return false;
            }
            else
            {
                SavePDFPages();

                return true;
            }

        }
    }
}
