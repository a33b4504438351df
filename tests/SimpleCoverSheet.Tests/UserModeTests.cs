/*
 * End-to-end tests of user mode: filling fields, paging through records, printing and writing
 * PDFs. SheetFile builds a SQLite table and a sheet file bound to it. Run plays steps on the main
 * form through StepPlayer and TestHost's STA thread, closing and noting each message box and
 * handing other windows to Dialogs. Printer and Pdf check the result from outside: printed jobs
 * are picked up as new PDF files from the cups-pdf queue's folder, pdfinfo counts their pages, and
 * the barcodes are read back from pages that pdftoppm renders to PNG.
 */
using System;
using System.Collections.Generic;
using System.Data.Odbc;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using SimpleCoverSheet;
using SimpleCoverSheet.UserMode;
using SimpleCoverSheet.UserMode.Controls;
using SimpleCoverSheet.Utils;
using SimpleCoverSheetShared;
using SimpleCoversheet;
using SimpleCoversheet.Controls;
using SimpleCoverSheet.Controls;
using Xunit;

namespace UserModeTesting
{
    /// <summary>A sheet file with a user field, and a label and a barcode filled from a SQLite table.</summary>
    class SheetFile
    {
        public readonly string Folder;
        public readonly string Path;
        public static readonly string[] Names = { "Alice", "Bob", "Carol" };
        public static readonly string[] Codes = { "A1001", "B2002", "C3003" };

        /// <summary>
        /// Each instance gets its own temporary folder, holding a fresh database and sheet file, so
        /// tests never share records or output paths.
        /// </summary>
        public SheetFile(bool requireAllFields = false)
        {
            Folder = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "um-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Folder);
            string db = System.IO.Path.Combine(Folder, "people.db");
            string connection = "Driver=SQLite3;Database=" + db;
            using (var conn = new OdbcConnection(connection))
            {
                conn.Open();
                new OdbcCommand("CREATE TABLE People (Name TEXT, Code TEXT)", conn).ExecuteNonQuery();
                for (int i = 0; i < Names.Length; i++)
                {
                    // ODBC parameters are positional, so the "?" placeholders take the values in
                    // the order they are added, and the names "@n" and "@c" play no part.
                    var insert = new OdbcCommand("INSERT INTO People VALUES (?, ?)", conn);
                    insert.Parameters.AddWithValue("@n", Names[i]);
                    insert.Parameters.AddWithValue("@c", Codes[i]);
                    insert.ExecuteNonQuery();
                }
            }

            var sheet = new CCoversheet(new CCoversheetOptions(GraphicsUnit.Millimeter, new CPaperSizeCollection()["A6"],
                false, 5, 96, 96, ESCSOrientation.escsPortrait));
            sheet.RequireAllFields = requireAllFields;
            // The sheet keeps its own copy of the connection string with an extra CNType setting
            // appended; the ODBC connection above is opened with the plain string.
            var dc = new CDataSourceConnection { Name = "People", ConnectionString = connection + ";CNType=4" };
            var source = new CBindingSource { Name = "PeopleTable" };
            source.SetDataSourceConfiguration(dc, "People", new[] { "Name", "Code" });
            sheet.Components.Add(dc);
            sheet.Components.Add(source);

            var client = new CBarcodeControl(ESCSBarcodeType.scsUserInputBarcode, "Client", "", null, false, true);
            client.Location = new Point(10, 10);
            // Person and Code both read from the same binding source, with IterationOrderValue 0
            // and 1, and only Code has IterateOnDataAccess set. Client is the field the user types
            // into.
            var person = new CLabelControl(ESCSLabelType.scsPopDBLabel, "Person", "", null, false, true);
            person.Location = new Point(10, 190);
            person.DataSource = source;
            person.DisplayMember = "Name";
            person.IterationOrderValue = 0;
            var code = new CBarcodeControl(ESCSBarcodeType.scsPopDBBarcode, "Code", "", null, false, true);
            code.Location = new Point(10, 230);
            code.DataSource = source;
            code.DisplayMember = "Code";
            code.IterationOrderValue = 1;
            code.IterateOnDataAccess = true;
            sheet.Controls.Add(client);
            sheet.Controls.Add(person);
            sheet.Controls.Add(code);

            Path = System.IO.Path.Combine(Folder, "sheet.xcs");
            SerializeUtility.SerializeXML<CCoversheet>(Path, sheet);
        }
    }

    /// <summary>Runs the program's form on an STA thread; a timer plays the steps and answers dialogs.</summary>
    class Run
    {
        public readonly List<string> Messages = new List<string>();
        public Func<Form, bool> Dialogs = f => false;
        readonly StepPlayer m_Player = new StepPlayer();

        public Run Step(Action<MainForm> step) { m_Player.Add(step); return this; }

        /// <summary>Starts the way Program.Main does; body is what runs on the STA thread.</summary>
        public void Go(Action body)
        {
            TestHost.RunOnStaThread(body, Tick, 200, 120, "the program did not finish in time", () => m_Player.Failure);
        }

        void Tick(System.Windows.Forms.Timer timer)
        {
            // Message boxes are handled before Dialogs, one per tick, so Dialogs never sees them.
            // A tick that closes a message box or has Dialogs claim a window plays no step.
            List<Form> dialogs = Application.OpenForms.Cast<Form>().Where(f => !(f is MainForm) && f.Visible).ToList();
            foreach (Form open in dialogs.Where(f => f.GetType().Name == "MessageBoxForm"))
            {
                string text = TestHost.MessageText(open);
                Messages.Add(text);
                open.Close();
                return;
            }
            foreach (Form open in dialogs)
                if (Dialogs(open)) return;
            // While a posted step is still running, including while a modal dialog it opened is
            // up, no further step is started.
            if (m_Player.StepRunning) return;
            // A run whose form is never shown plays no steps; its STA thread ends when body
            // returns.
            MainForm form = Application.OpenForms.OfType<MainForm>().FirstOrDefault(f => f.Visible);
            if (form == null) return;
            m_Player.PlayNext(timer, form);
        }
    }

    /// <summary>Pages of a PDF file: count, and the barcodes that can be read from each page's image.</summary>
    static class Pdf
    {
        /// <summary>
        /// Standard output is read to the end before WaitForExit, so a tool that writes more than
        /// the pipe can buffer cannot block waiting on its reader.
        /// </summary>
        static string Tool(string name, string args)
        {
            var psi = new System.Diagnostics.ProcessStartInfo(name, args) { UseShellExecute = false, RedirectStandardOutput = true };
            using (var p = System.Diagnostics.Process.Start(psi))
            {
                string output = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                return output;
            }
        }

        public static int Pages(string file)
        {
            // pdfinfo prints a line such as "Pages:          3"; Substring(6) drops the six
            // characters of "Pages:", and the rest parses to 3. First throws when no such line is
            // printed.
            string line = Tool("pdfinfo", "\"" + file + "\"").Split('\n').First(l => l.StartsWith("Pages:"));
            return int.Parse(line.Substring(6).Trim());
        }

        /// <summary>The texts of the barcodes on each page, sorted.</summary>
        public static List<string[]> Barcodes(string file)
        {
            string folder = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "um-pages-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            string prefix = System.IO.Path.Combine(folder, "page");
            // pdftoppm writes one PNG per page, each named from the prefix with the page number
            // added. Ordering the file names restores page order, so the result has one entry per
            // page.
            Tool("pdftoppm", "-r 200 -png \"" + file + "\" \"" + prefix + "\"");
            var reader = new ZXing.BarcodeReader { AutoRotate = false };
            reader.Options.TryHarder = true;
            var pages = new List<string[]>();
            foreach (string png in Directory.GetFiles(folder, "*.png").OrderBy(f => f))
                using (var bitmap = new Bitmap(png))
                    pages.Add((reader.DecodeMultiple(bitmap) ?? new ZXing.Result[0]).Select(r => r.Text).OrderBy(t => t).ToArray());
            return pages;
        }
    }

    /// <summary>The CUPS queue (cups-pdf) the tests print to, and the PDF files it writes.</summary>
    static class Printer
    {
        /// <summary>
        /// A static constructor runs once, before Folder, Files or WaitForNew are first used. The
        /// setup script is looked up three folders above the test binaries and is skipped when it
        /// is not there.
        /// </summary>
        static Printer()
        {
            // Starts cupsd and adds the default cups-pdf queue when that has not been done yet.
            string script = System.IO.Path.GetFullPath(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../scripts/cups-setup.sh"));
            if (File.Exists(script))
                System.Diagnostics.Process.Start("sh", "\"" + script + "\"").WaitForExit();
        }

        public static string Folder
        {
            // Printed jobs are looked for in a "PDF" folder under HOME, or under /root when HOME
            // is unset.
            get { return System.IO.Path.Combine(Environment.GetEnvironmentVariable("HOME") ?? "/root", "PDF"); }
        }

        public static string[] Files()
        {
            // A missing folder counts as no files, so a snapshot taken before the first job
            // compares cleanly with later ones.
            return Directory.Exists(Folder) ? Directory.GetFiles(Folder, "*.pdf") : new string[0];
        }

        /// <summary>Waits for the print job's PDF file that was not there before.</summary>
        public static string WaitForNew(string[] before)
        {
            // Tries up to 150 times, 200 ms apart. Once a new file appears, its length is read
            // every 500 ms until two readings agree, so a file cups-pdf is still writing is not
            // returned early. Returns null when nothing new appears.
            for (int i = 0; i < 150; i++)
            {
                string file = Files().Except(before).FirstOrDefault();
                if (file != null)
                {
                    long size = -1;
                    while (size != new FileInfo(file).Length) { size = new FileInfo(file).Length; Thread.Sleep(500); }
                    return file;
                }
                Thread.Sleep(200);
            }
            return null;
        }
    }

    [Collection("windows")]
    public class UserModeTests
    {
        /// <summary>Presses the OK button of Mono's print dialog.</summary>
        static bool AcceptPrintDialog(Form dialog)
        {
            // Looks through every nested control, not only the top level, and strips "&" mnemonics
            // so that "&OK" or "&Print" still match.
            Button ok = All(dialog).OfType<Button>().FirstOrDefault(b => b == dialog.AcceptButton || b.Text.Replace("&", "") == "OK" || b.Text.Replace("&", "") == "Print");
            if (ok == null) return false;
            ok.PerformClick();
            return true;
        }

        /// <summary>Program.Main after the licence check, which the refusing stand-in never passes.</summary>
        static void StartLicensed(string[] args)
        {
            // The licensed state is set by hand here, and ShowForm gets the parsed print flags, so
            // a /print or /pdf switch takes effect the way it would on a licensed start.
            License.IsFreeware = false;
            CommandLine.Instance = CommandLine.Parse(args);
            new MainForm(CommandLine.Instance.ConfigName).ShowForm(CommandLine.Instance.PrintCoversheet, CommandLine.Instance.PrintPDF);
        }

        /// <summary>
        /// Depth-first: each control comes before its children, so a button inside a panel or group
        /// box is found.
        /// </summary>
        static IEnumerable<Control> All(Control parent)
        {
            foreach (Control c in parent.Controls)
            {
                yield return c;
                foreach (Control sub in All(c)) yield return sub;
            }
        }

        [Fact]
        public void UserMode_FillsTheUserFieldAndPagesThroughTheSqliteRecords()
        {
            var file = new SheetFile();
            var seen = new List<string>();
            string client = null;
            License.IsFreeware = true;
            CommandLine.Instance = CommandLine.Parse(new[] { file.Path });
            var run = new Run();
            run.Step(f =>
            {
                CUserModeBinder binder = f.UserBinder;
                CUserModeControl input = binder.Panel.Items["Client"];
                input.Value = "ACME";
                var sheet = binder.CoverSheet;
                // Reads the sheet's own Client control to check that the value typed into the
                // user-mode panel reaches the sheet.
                client = ((CCoversheetFieldControl)sheet.Controls["Client"]).Value;
                for (int i = 0; i < binder.Count; i++)
                {
                    // Moving the navigator's binding source to each record updates the bound
                    // Person and Code controls. Reading them after each move gives the "Name/Code"
                    // pairs in table order.
                    binder.Panel.BindingNavigator.BindingSource.Position = i;
                    seen.Add(((CCoversheetFieldControl)sheet.Controls["Person"]).Value + "/" + ((CCoversheetFieldControl)sheet.Controls["Code"]).Value);
                }
            });
            run.Go(() => TestHost.StartLikeProgramMain(file.Path));

            Assert.Empty(run.Messages);
            Assert.Equal("ACME", client);
            Assert.Equal(new[] { "Alice/A1001", "Bob/B2002", "Carol/C3003" }, seen);
        }

        [Fact]
        public void Print_Freeware_PrintsTheCurrentSheetOnlyThroughCups()
        {
            var file = new SheetFile();
            string[] before = Printer.Files();
            bool printDialog = false;
            License.IsFreeware = true;
            CommandLine.Instance = CommandLine.Parse(new[] { file.Path });
            var run = new Run();
            run.Dialogs = d =>
            {
                // Only a window titled "Print" is claimed. printDialog records whether its OK or
                // Print button was found and pressed.
                if (d.Text != "Print") return false;
                printDialog = AcceptPrintDialog(d);
                return printDialog;
            };
            run.Step(f =>
            {
                f.UserBinder.Panel.Items["Client"].Value = "ACME";
                // Position 1 is the second row, Bob/B2002. The free version prints only this
                // current page, so the printed page is expected to carry "ACME" and "B2002".
                f.UserBinder.Position = 1;
                TestHost.PerformClick(f, "tbtnPrint");
            });
            run.Go(() => TestHost.StartLikeProgramMain(file.Path));

            string printed = Printer.WaitForNew(before);
            Assert.True(printDialog);
            // The free version's notice arrives as a message box, which Tick closes and notes. It
            // must be the only message seen.
            Assert.Equal(new[] { "Printing multiple coversheets is not available in the free version. Only the current page will be printed." }, run.Messages);
            Assert.NotNull(printed);
            Assert.Equal(1, Pdf.Pages(printed));
            Assert.Equal(new[] { "ACME", "B2002" }, Pdf.Barcodes(printed).Single());
        }

        [Fact]
        public void PrintAll_Licensed_FromTheCommandLinePrintsOnePagePerRecord()
        {
            var file = new SheetFile();
            string[] before = Printer.Files();
            // No steps are queued: the /print switch, passed through StartLicensed, does the
            // printing, and the "ACME" expected on every page comes from /field:ACME.
            string[] args = { file.Path, "/print", "/field:ACME" };
            var run = new Run();
            run.Go(() => StartLicensed(args));

            string printed = Printer.WaitForNew(before);
            Assert.Empty(run.Messages);
            Assert.NotNull(printed);
            Assert.Equal(3, Pdf.Pages(printed));
            Assert.Equal(new[] { new[] { "A1001", "ACME" }, new[] { "ACME", "B2002" }, new[] { "ACME", "C3003" } }, Pdf.Barcodes(printed));
        }

        [Fact]
        public void CommandLine_LicensedHiddenRun_WritesOnePdfPagePerRecordWithTheFieldValues()
        {
            var file = new SheetFile();
            string pdf = System.IO.Path.Combine(file.Folder, "out.pdf");
            string[] args = { file.Path, "/pdf:" + pdf, "/hide", "/field:ACME" };
            var run = new Run();
            run.Go(() =>
            {
                License.IsFreeware = false;
                CommandLine.Instance = CommandLine.Parse(args);
                MainForm form = new MainForm(CommandLine.Instance.ConfigName);
                // The parsed switches must turn on both the hidden mode and the PDF output.
                // PrintPDF is then called directly, and the form is never shown.
                Assert.True(CommandLine.Instance.HideGUI && CommandLine.Instance.PrintPDF);
                form.PrintPDF();
            });

            Assert.Empty(run.Messages);
            Assert.Equal(3, Pdf.Pages(pdf));
            Assert.Equal(new[] { new[] { "A1001", "ACME" }, new[] { "ACME", "B2002" }, new[] { "ACME", "C3003" } }, Pdf.Barcodes(pdf));
        }

        [Fact]
        public void SavePdf_IntoAMissingFolder_ShowsThePrintError_AndTheExporterWritesWhenAskedAgain()
        {
            var file = new SheetFile();
            // The first target lies in a folder that is never created, so writing there fails. The
            // second target is in the existing sheet folder.
            string missing = System.IO.Path.Combine(file.Folder, "missing", "out.pdf"), pdf = System.IO.Path.Combine(file.Folder, "out.pdf");
            string[] args = { file.Path, "/pdf:" + missing, "/hide", "/field:ACME" };
            var run = new Run();
            run.Go(() =>
            {
                License.IsFreeware = false;
                CommandLine.Instance = CommandLine.Parse(args);
                MainForm form = new MainForm(CommandLine.Instance.ConfigName);
                // The failing write shows "Error while printing." on this thread. Run's timer
                // closes that message box, which lets PrintPDF return so the body can go on.
                form.PrintPDF();
                var export = new CPrintPDF(form.UserBinder, pdf);
                export.Print();
                // The file is deleted between the two Print calls, so the three pages checked
                // below must come from the second call on the same exporter.
                File.Delete(pdf);
                export.Print();
            });

            Assert.Equal(new[] { "Error while printing." }, run.Messages);
            Assert.Equal(3, Pdf.Pages(pdf));
        }

        [Fact]
        public void CommandLine_Freeware_IgnoresThePrintSwitchesAndOpensTheSheet()
        {
            var file = new SheetFile();
            string pdf = System.IO.Path.Combine(file.Folder, "out.pdf");
            string[] args = { file.Path, "/pdf:" + pdf, "/print", "/hide", "/field:ACME" };
            string[] before = Printer.Files();
            bool userMode = false;
            // License.IsFreeware is not set here, so only the entry point's own licence check
            // decides it. The assertion below checks that it stayed freeware.
            CommandLine.Instance = CommandLine.Parse(args);
            var run = new Run();
            run.Step(f => userMode = f.UserBinder != null);
            run.Go(() => TestHost.StartLikeProgramMain(args));

            // Gives a print job started by the switches time to reach the cups-pdf folder before
            // the folder is compared with the snapshot taken earlier.
            Thread.Sleep(3000);
            Assert.True(License.IsFreeware);
            Assert.True(userMode);
            Assert.False(File.Exists(pdf));
            Assert.Equal(before, Printer.Files());
        }

        [Fact]
        public void Print_ARequiredFieldLeftEmpty_StopsWithTheMessage()
        {
            // The Client field is never filled in this test, so the required-field check should
            // stop printing before the print dialog opens.
            var file = new SheetFile(requireAllFields: true);
            bool printDialog = false;
            License.IsFreeware = true;
            CommandLine.Instance = CommandLine.Parse(new[] { file.Path });
            var run = new Run();
            run.Dialogs = d =>
            {
                if (d.Text != "Print") return false;
                // Closes the dialog straight away if it does appear, so a failing run still ends
                // instead of waiting on the dialog.
                printDialog = true;
                d.Close();
                return true;
            };
            run.Step(f => TestHost.PerformClick(f, "tbtnPrint"));
            run.Go(() => TestHost.StartLikeProgramMain(file.Path));

            Assert.False(printDialog);
            Assert.Contains(run.Messages, m => m.Contains("Please enter a value for each field to continue."));
        }
    }
}
