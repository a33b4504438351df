using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using SimpleCoverSheet;
using SimpleCoverSheet.Configuration;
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
    class Prog : IDisposable
    {
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "umf-" + Guid.NewGuid().ToString("N"));
        public readonly List<string> Messages = new List<string>();
        public Func<Form, bool> Dialogs = f => false;
        readonly Queue<Action<MainForm>> m_Steps = new Queue<Action<MainForm>>();
        readonly HashSet<Form> m_Seen = new HashSet<Form>();
        readonly string m_sOldConfigHome = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME");
        MainForm m_Form;
        Exception m_Failure;
        bool m_bBusy;

        public Prog()
        {
            Directory.CreateDirectory(Folder);
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Folder);
            File.WriteAllText(Path.Combine(Folder, "user-dirs.dirs"), "XDG_DESKTOP_DIR=\"" + Folder + "\"\n");
            CConfiguration.Instance.Reload();
        }

        public void Dispose()
        {
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", m_sOldConfigHome);
            CConfiguration.Instance.Reload();
            License.IsFreeware = true;
        }

        public Prog Step(Action<MainForm> step) { m_Steps.Enqueue(step); return this; }

        public static void Click(MainForm form, string item)
        {
            ((ToolStripItem)typeof(MainForm).GetField(item, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(form)).PerformClick();
        }

        void Post(Action action)
        {
            m_Form.BeginInvoke(new Action(() =>
            {
                try { action(); }
                catch (Exception ex) { m_Failure = m_Failure ?? ex; }
            }));
        }

        /// <summary>
        /// Accepts Mono's open or save dialog (a DialogForm) one tick after it shows, with fileName typed
        /// in (null keeps the name the program proposed); passes that name to seen. False until answered.
        /// </summary>
        public bool AnswerFileDialog(Form dialog, string fileName, Action<string> seen = null)
        {
            var owner = (FileDialog)dialog.GetType().GetField("owner", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(dialog);
            if (m_Seen.Add(dialog)) return false;
            var name = (ComboBox)typeof(FileDialog).GetField("fileNameComboBox", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(owner);
            if (fileName != null) name.Text = fileName;
            seen?.Invoke(name.Text);
            Post(() => ((Button)typeof(FileDialog).GetField("openSaveButton", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(owner)).PerformClick());
            return true;
        }

        public void Run(string sheet)
        {
            Thread thread = new Thread(() =>
            {
                using (var timer = new System.Windows.Forms.Timer { Interval = 200 })
                {
                    timer.Tick += (s, e) => Tick(timer);
                    timer.Start();
                    try
                    {
                        License.IsFreeware = false;
                        CommandLine.Instance = CommandLine.Parse(new[] { sheet });
                        using (var form = new MainForm(CommandLine.Instance.ConfigName))
                            form.ShowForm(false, false);
                    }
                    catch (Exception ex) { m_Failure = m_Failure ?? ex; }
                }
            });
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
            Assert.True(thread.Join(TimeSpan.FromSeconds(120)), "the program did not finish in time");
            if (m_Failure != null) throw new Exception("failed on the UI thread", m_Failure);
        }

        void Tick(System.Windows.Forms.Timer timer)
        {
            foreach (Form open in Application.OpenForms.Cast<Form>().ToList())
            {
                if (open is MainForm || !open.Visible || open.InvokeRequired) continue;
                if (m_Failure != null) { m_Steps.Clear(); open.Close(); continue; }
                try
                {
                    if (Dialogs(open)) return;
                }
                catch (Exception ex) { m_Failure = ex; return; }
                if (open.GetType().Name == "MessageBoxForm")
                {
                    Messages.Add(string.Join(" | ", open.GetType().GetFields(BindingFlags.Instance | BindingFlags.NonPublic)
                        .Where(f => f.FieldType == typeof(string)).Select(f => f.GetValue(open) as string).Where(s => s != null)));
                    open.Close();
                    return;
                }
            }
            if (m_bBusy) return;
            m_Form = m_Form ?? Application.OpenForms.OfType<MainForm>().FirstOrDefault(f => f.Visible && !f.InvokeRequired);
            if (m_Form == null) return;
            if (m_Steps.Count == 0)
            {
                timer.Stop();
                typeof(MainForm).GetField("m_bCoversheetChanged", BindingFlags.Instance | BindingFlags.NonPublic).SetValue(m_Form, false);
                m_Form.Close();
                return;
            }
            Action<MainForm> step = m_Steps.Dequeue();
            m_bBusy = true;
            Post(() => { try { step(m_Form); } finally { m_bBusy = false; } });
        }
    }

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

                int phase = 0;
                string proposed = null;
                prog.Dialogs = f =>
                {
                    if (f.GetType().Name != "DialogForm") return false;
                    if (prog.AnswerFileDialog(f, phase == 0 ? source : null, n => proposed = n)) phase++;
                    return true;
                };
                prog.Step(f =>
                {
                    f.UserBinder.Panel.Items["Client"].Value = "ACME";
                    f.UserBinder.Panel.Items["Matter"].Value = "42";
                    Prog.Click(f, "tsmiIndexFile");
                }).Run(sheetFile);

                Assert.Empty(prog.Messages);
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
                prog.Dialogs = f => f.GetType().Name == "DialogForm" && (prog.AnswerFileDialog(f, pdf) || true);
                prog.Step(f =>
                {
                    f.UserBinder.Panel.Items["Client"].Value = "ACME";
                    Prog.Click(f, "tsmiSaveAsPdf");
                }).Run(file.Path);

                Assert.Empty(prog.Messages);
                Assert.Equal(3, UserModeTesting.Pdf.Pages(pdf));
                Assert.Equal(new[] { new[] { "A1001", "ACME" }, new[] { "ACME", "B2002" }, new[] { "ACME", "C3003" } }, UserModeTesting.Pdf.Barcodes(pdf));
            }
        }
    }
}
