/*
 * Entry point that applies command-line settings, sets up visual styles, branding and barcode
 * licensing, then either shows the main form or prints without it.
 */
using System;
using System.Windows.Forms;

using Simple.FileFunctions;
using Neodynamic.WinControls.BarcodeProfessional;


namespace SimpleCoverSheet
{
	static class Program
	{
		[STAThread]
		static void Main(params string[] args)
		{
            Simple.FileFunctions.Diag.ApplyCommandLine(args, "CS");

			Application.EnableVisualStyles();
			Application.SetCompatibleTextRenderingDefault(false);
            

            AppBranding.ProductKey = "SimpleCoversheet";
            FormBranding.ApplyToAllForms();

            BarcodeProfessional.LicenseOwner = "YOUR-BARCODE-LICENSE-OWNER";
            BarcodeProfessional.LicenseKey = "YOUR-BARCODE-LICENSE-KEY";

			License.ShowRegister(false);

            MainForm form = null;
            // With no arguments the form opens with defaults; otherwise it is built from the
            // configuration name in the shared command-line settings.
            if (args == null || args.Length == 0)
            {
                form = new MainForm();
            }
            else
            {
                form = new MainForm(SimpleCoverSheetShared.CommandLine.Instance.ConfigName);
            }
            
            // Freeware always opens the form with both print flags false; only licensed runs
            // honour the print and hide options.
            if (License.IsFreeware == false)
            {
                if (SimpleCoverSheetShared.CommandLine.Instance.HideGUI == false)
                {
                    form.ShowForm(SimpleCoverSheetShared.CommandLine.Instance.PrintCoversheet, SimpleCoverSheetShared.CommandLine.Instance.PrintPDF);
                    return;
                }
                else
                {
                    // With the GUI hidden but no print request, nothing runs and Main simply
                    // returns.
                    if (SimpleCoverSheetShared.CommandLine.Instance.PrintCoversheet == true)
                    {
                        System.Threading.Thread.Sleep(250);

                        // The PDF path takes precedence: when both print flags are set, only
                        // PrintPDF runs.
                        if (SimpleCoverSheetShared.CommandLine.Instance.PrintPDF == true)
                        {
                            form.PrintPDF();
                            return;
                        }
                        else
                        {
                            form.PrintAllCoversheets();
                            return;
                        }
                    }
                }
            }
            else
            {
                form.ShowForm(false, false);
            }
		}


	}
}   
