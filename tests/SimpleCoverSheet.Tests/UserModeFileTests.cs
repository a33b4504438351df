/*
 * End-to-end tests of the licensed user-mode file commands. Index File should move a scanned file
 * into the output folder, renamed from the values typed into the fields, and Save As PDF should
 * write one page per record. Prog points the settings folder and the file dialogs at a temporary
 * folder of its own, and runs the main form under ScriptedProgram's timer. Each test builds or
 * loads a sheet, sets Dialogs to answer Mono's file dialogs, and queues one step that fills the
 * fields and clicks the menu item. It then checks the message boxes that were noted and the files
 * left on disk.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using SimpleCoverSheet;
using SimpleCoverSheet.Utils;
using SimpleCoverSheetShared;
using SimpleCoversheet;
using SimpleCoversheet.Controls;
using SimpleCoverSheet.Controls;
using Xunit;

namespace UserModeFileTesting
{
    /// <summary>
    /// Opens a sheet licensed, as Program.Main does past the licence check, on an STA thread; a timer
    /// plays the steps on the main form, hands other windows to Dialogs and notes and closes message boxes.
    /// Mono's file dialogs open in a folder of the test's own (XDG_DESKTOP_DIR).
    /// </summary>
    class Prog : ScriptedProgram<Prog>, IDisposable
    {
        /// <summary>
        /// UseSettingsAndDesktopFolder creates this folder in the constructor. It serves as both
        /// the settings folder and the desktop where the file dialogs open, so the tests also put
        /// their input, output and sheet files here.
        /// </summary>
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "umf-" + Guid.NewGuid().ToString("N"));
        readonly string m_sOldConfigHome;

        public Prog()
        {
            m_sOldConfigHome = TestHost.UseSettingsAndDesktopFolder(Folder);
        }

        public void Dispose()
        {
            // Puts back the settings folder that the constructor replaced, then sets the licence
            // flag back to freeware, because Run clears it on the UI thread.
            TestHost.RestoreSettingsFolder(m_sOldConfigHome);
            License.IsFreeware = true;
        }

        public void Run(string sheet)
        {
            RunProgram(() =>
            {
                // The entry point's licence check is skipped here, so the licensed state has to be
                // set by hand; the form reads CommandLine.Instance, so that is parsed before the
                // form is built.
                License.IsFreeware = false;
                CommandLine.Instance = CommandLine.Parse(new[] { sheet });
                // ShowForm is given false for both print flags, so only the steps queued on Prog
                // drive the form; the using disposes the form once ShowForm returns, before the
                // STA thread ends.
                using (var form = new MainForm(CommandLine.Instance.ConfigName))
                    form.ShowForm(false, false);
            });
        }
    }

    /// <summary>
    /// xUnit runs the tests of one collection one after another, so no two runs share the
    /// process-wide XDG_CONFIG_HOME, licence flag or CommandLine.Instance at the same time.
    /// </summary>
    [Collection("windows")]
    public class UserModeFileTests
    {
        [Fact]
        public void IndexFile_Licensed_MovesTheSourceToTheOutputFolderNamedFromTheFieldValues()
        {
            using (var prog = new Prog())
            {
                string input = Path.Combine(prog.Folder, "in"), output = Path.Combine(prog.Folder, "out");
                Directory.CreateDirectory(input);
                Directory.CreateDirectory(output);
                string source = Path.Combine(input, "scan.tif");
                File.WriteAllText(source, "page");

                var sheet = new CCoversheet(new CCoversheetOptions(GraphicsUnit.Millimeter, new CPaperSizeCollection()["A6"],
                    false, 5, 96, 96, ESCSOrientation.escsPortrait));
                // With these settings the output file is expected to keep the source's base name,
                // with the field values appended after the "_" separator, and the original is
                // expected to be removed.
                sheet.InputFolder = input;
                sheet.OutputFolder = output;
                sheet.OutputSeparator = "_";
                sheet.KeepFilename = true;
                sheet.RemoveOriginal = true;
                var client = new CBarcodeControl(ESCSBarcodeType.scsUserInputBarcode, "Client", "", null, false, true);
                client.Location = new Point(10, 10);
                var matter = new CLabelControl(ESCSLabelType.scsUserInputLabel, "Matter", "", null, false, true);
                matter.Location = new Point(10, 190);
                sheet.Controls.Add(client);
                sheet.Controls.Add(matter);
                string sheetFile = Path.Combine(prog.Folder, "sheet.xcs");
                SerializeUtility.SerializeXML<CCoversheet>(sheetFile, sheet);

                // Counts the file dialogs answered so far: the first one gets the source path
                // typed in, and each later one keeps the name the program proposes.
                int phase = 0;
                string proposed = null;
                prog.Dialogs = f =>
                {
                    if (f.GetType().Name != "DialogForm") return false;
                    // AnswerFileDialog returns false on the tick a dialog first shows, so phase
                    // only advances once a dialog is really accepted. Returning true for every
                    // DialogForm makes Tick wait instead of playing the next step. proposed ends
                    // up holding the last dialog's name.
                    if (prog.AnswerFileDialog(f, phase == 0 ? source : null, n => proposed = n)) phase++;
                    return true;
                };
                prog.Step(f =>
                {
                    f.UserBinder.Panel.Items["Client"].Value = "ACME";
                    f.UserBinder.Panel.Items["Matter"].Value = "42";
                    TestHost.PerformClick(f, "tsmiIndexFile");
                }).Run(sheetFile);

                Assert.Empty(prog.Messages);
                // Traced: base name "scan" from scan.tif, then "ACME" and "42" joined with "_",
                // gives "scan_ACME_42", and the move keeps the ".tif" extension.
                Assert.Equal("scan_ACME_42", proposed);
                Assert.False(File.Exists(source));
                Assert.Equal(new[] { "scan_ACME_42.tif" }, Directory.GetFiles(output).Select(Path.GetFileName));
                Assert.Equal("page", File.ReadAllText(Path.Combine(output, "scan_ACME_42.tif")));
            }
        }

        [Fact]
        public void SaveAsPdf_Licensed_FromTheMenuWritesOnePagePerRecordWithItsValues()
        {
            using (var prog = new Prog())
            {
                var file = new UserModeTesting.SheetFile();
                string pdf = Path.Combine(prog.Folder, "sheets.pdf");
                // The "|| true" claims a DialogForm even on the tick before it is answered, so the
                // script waits for it rather than moving on.
                prog.Dialogs = f => f.GetType().Name == "DialogForm" && (prog.AnswerFileDialog(f, pdf) || true);
                prog.Step(f =>
                {
                    f.UserBinder.Panel.Items["Client"].Value = "ACME";
                    TestHost.PerformClick(f, "tsmiSaveAsPdf");
                }).Run(file.Path);

                Assert.Empty(prog.Messages);
                Assert.Equal(3, UserModeTesting.Pdf.Pages(pdf));
                // Pdf.Barcodes sorts each page's texts, so "ACME" comes first only where it sorts
                // before the record's code; the pages follow the table's rows A1001, B2002 and
                // C3003.
                Assert.Equal(new[] { new[] { "A1001", "ACME" }, new[] { "ACME", "B2002" }, new[] { "ACME", "C3003" } }, UserModeTesting.Pdf.Barcodes(pdf));
            }
        }
    }
}
