using System;
using System.Diagnostics;
using System.Windows.Forms;
using System.Drawing.Printing;
using System.Drawing;
using ISimpleRegister;

namespace SimpleCoverSheet.UserMode
{
    /// <summary>
    /// Prints sheets by moving the binder to each page in turn and drawing the on-screen coversheet
    /// into a bitmap. Page numbers are 1-based, while the binder Position is 0-based.
    /// </summary>
    public class CPrintCoverSheet
    {
        private const string PrintDocumentName = "CoverSheet";

        /// <summary>
        /// Holds the next 1-based page to print. It is set before printing starts and advanced by
        /// PrintDocumentPrintPage.
        /// </summary>
        private int m_curPage = 0; //The current page to print
        CUserModeBinder m_binder;//The user mode binder which holds the covershet information

        /// <summary>
        /// Creates new CPrintCoverSheet
        /// </summary>
        public CPrintCoverSheet(CUserModeBinder binder)
        {
            m_binder = binder;
        }
        private PaperSize GetPaperSize(PrinterSettings settings, PaperKind kind)
        {
            foreach (PaperSize size in settings.PaperSizes)
                if (size.Kind == kind)
                    return size;
            return null;
        }
        private PaperSize GetPaperSize(PrinterSettings settings, string paperName)
        {
            foreach (PaperSize size in settings.PaperSizes)
                if (size.PaperName.Equals(paperName))
                    return size;
            return null;            
        }
        /// <summary>
        /// Prints the current coversheet page
        /// </summary>
        public void Print()
        {
            PrintDocument document = null;
            try
            {
                //Create the document we will be printing during from bitmap images
                document = new PrintDocument();
                document.DocumentName = PrintDocumentName;
                document.PrinterSettings.MinimumPage = 1;
                if(License.IsFreeware)
                {
                    if(m_binder.Count >1)
                    {
                        MessageBox.Show("Printing multiple coversheets is not available in the free version. Only the current page will be printed.");
                    }
                    // In the free edition the range is capped at one sheet, however many the
                    // binder holds.
                    document.PrinterSettings.MaximumPage = 1; //We currently only support single page printing.
                }
                else
                {
                    document.PrinterSettings.MaximumPage = m_binder.Count;
                }
                document.DefaultPageSettings.Landscape = (m_binder.CoverSheet.PageOrientation == ESCSOrientation.escsLandscape);
                // Legal and Letter use the standard paper kinds. Any other name becomes a custom
                // size built from the sheet's width and height, which PaperSize takes in
                // hundredths of an inch.
                document.DefaultPageSettings.PaperSize = new PaperSize();
                switch (m_binder.CoverSheet.PaperSize.ShortPaperName)
                {                    
                    case "Legal": document.DefaultPageSettings.PaperSize.RawKind = (int)PaperKind.Legal; break;
                    case "Letter": document.DefaultPageSettings.PaperSize.RawKind = (int)PaperKind.Letter; break;
                    default:
                        document.DefaultPageSettings.PaperSize = new PaperSize(m_binder.CoverSheet.PaperSize.ShortPaperName
                            , m_binder.CoverSheet.PaperSize.Width, m_binder.CoverSheet.PaperSize.Height);
                        break;
                }

                //Add an event handler which will print each page of the document
                document.PrintPage += new PrintPageEventHandler(PrintDocumentPrintPage);

                PrintDialog printDlg = new PrintDialog();
                {
                    printDlg.AllowPrintToFile = false;
                    printDlg.Document = document;
                    printDlg.UseEXDialog = true;
                    // Range options are offered only for more than one sheet in the licensed
                    // edition. FromPage and ToPage start out as the full range, 1 to Count.
                    if (m_binder.Count > 1 && !License.IsFreeware)
                    {    
                        //Allow Current page/Some pages options if the user is the licensed version
                        printDlg.AllowCurrentPage = true;
                        printDlg.AllowSomePages = true;
                        printDlg.PrinterSettings.FromPage = printDlg.PrinterSettings.MinimumPage;
                        printDlg.PrinterSettings.ToPage = printDlg.PrinterSettings.MaximumPage;
                    }
                    if (printDlg.ShowDialog() == DialogResult.OK)
                    {
                        //Figure out what range we will be printing from
                        switch (printDlg.PrinterSettings.PrintRange)
                        {
                            case PrintRange.SomePages:
                                // Only the start page is set here; where printing stops is decided
                                // page by page in PrintDocumentPrintPage.
                                m_curPage = printDlg.PrinterSettings.FromPage;
                                break;
                            case PrintRange.AllPages:
                                // The free edition prints the one sheet on screen, as its
                                // message says; otherwise all pages from the first.
                                m_curPage = License.IsFreeware ? m_binder.Position + 1 : 1;
                                break;
                            case PrintRange.CurrentPage:
                                m_curPage = m_binder.Position + 1; //BindingSource is zero based, coversheet pages start with 1
                                break;
                            default:
                                // Selection is never offered because AllowSelection stays false,
                                // so no other range is expected.
                                Trace.Assert(false);
                                break;
                        }

                        // Print blocks while PrintPage is raised once per page, so m_curPage must
                        // already be set.
                        document.Print();
                    }
                }
            }
            catch(Exception ex)
            {                
                // Errors are shown to the user and not rethrown, and the document is still
                // disposed.
                MessageBox.Show(ex.Message);
            }
            finally
            {
                if (document != null)
                {
                    document.Dispose();
                    document = null;
                }
            }
        }

        /// <summary>
        /// Prints all loaded coversheet sheets
        /// </summary>
        public void PrintAll()
        {
            // If FreewareWarning returns true, nothing is printed.
            if (License.FreewareWarning())
            {
                return;
            }
            PrintDocument document = null;
            try
            {
                //Create the document we will be printing during from bitmap images
                document = new PrintDocument();
                document.DocumentName = PrintDocumentName;
                document.PrinterSettings.MinimumPage = 1;
                document.PrinterSettings.MaximumPage = m_binder.Count;

                document.DefaultPageSettings.Landscape = (m_binder.CoverSheet.PageOrientation == ESCSOrientation.escsLandscape);
                // Unlike Print, the paper size here is always custom-built from the sheet's name
                // and dimensions, even for Legal and Letter.
                document.DefaultPageSettings.PaperSize = new PaperSize(m_binder.CoverSheet.PaperSize.ShortPaperName
                    , m_binder.CoverSheet.PaperSize.Width, m_binder.CoverSheet.PaperSize.Height);
                //Add an event handler which will print each page of the document
                document.PrintPage += new PrintPageEventHandler(PrintDocumentPrintPage);

                //Figure out what range we will be printing from
                m_curPage = 1; //We are printing all pages
                document.Print();
            }
            catch (Exception ex)
            {
                throw ex; //Let the main form catch this exception                
            }
            finally
            {
                if (document != null)
                {
                    document.Dispose();
                    document = null;
                }
            }
        }
        /// <summary>
        /// Draws page m_curPage and decides whether another page follows. Requires 1 &lt;=
        /// m_curPage &lt;= binder Count.
        /// </summary>
        private void PrintDocumentPrintPage(object sender, System.Drawing.Printing.PrintPageEventArgs e)
        {
            Trace.Assert(m_curPage > 0 && m_curPage <= m_binder.Count);

            int indexToRestore = -1; //Position to restore the user back to after we are done
            //If we are printing all pages, we need to first retrieve the appropriate bitmap for the requested page
            if (m_curPage != m_binder.Position + 1)
            {
                // When the page is not the one on screen, the binder is moved to it, and the
                // user's position is kept so it can be restored afterwards.
                indexToRestore = m_binder.Position;
                m_binder.Position = m_curPage - 1; //The bindingsource is zero based, coversheet is 1 based
            }

            Rectangle sheetBounds = new Rectangle(0, 0
                , m_binder.CoverSheet.Width, m_binder.CoverSheet.Height);

            Bitmap image = new Bitmap(sheetBounds.Width, sheetBounds.Height);
            // Pending window messages are processed around the capture, so the sheet shows the new
            // position's data before it is drawn.
            Application.DoEvents();
            m_binder.CoverSheet.DrawToBitmap(image, sheetBounds);
            Application.DoEvents();
		    e.Graphics.DrawImage(image, 0, 0);

		    if( indexToRestore != -1 )
            {
			    m_binder.Position = indexToRestore;
            }

		    // The test uses m_curPage before the increment. With FromPage 2 and ToPage 4, pages 2,
		    // 3 and 4 print, and the test fails on page 4.
		    switch( e.PageSettings.PrinterSettings.PrintRange )
            {
                case PrintRange.SomePages:
                    //We are printing only selected pages so we must keep strack
                    //of which pages we need to print next
                    e.HasMorePages = (m_curPage < e.PageSettings.PrinterSettings.ToPage);
                    break;
                // All pages stop at MaximumPage, which is binder Count, or 1 for the free edition
                // in Print.
                case PrintRange.AllPages:
                    //Increment the number of the page we are supposed to print. If the result
                    //is greater than the number of covershets we have then we are out of pages
                    //and need to print.
                    e.HasMorePages = (m_curPage < e.PageSettings.PrinterSettings.MaximumPage);
                    break;
                case PrintRange.CurrentPage:
                    e.HasMorePages = false;
                    break;
		    }
		
		    // Advanced after every page, including the last, so it must be reset before each print
		    // job.
		    m_curPage++;
        }
    }
}
