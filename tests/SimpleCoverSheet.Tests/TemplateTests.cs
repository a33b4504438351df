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
using SimpleCoverSheet.Forms;
using SimpleCoverSheet.Templates;
using SimpleCoverSheet.Utils;
using SimpleCoverSheetShared;
using SimpleCoversheet;
using SimpleCoversheet.Controls;
using SimpleCoverSheet.Controls;
using Xunit;

namespace TemplateTesting
{
    /// <summary>
    /// Starts the program its own way on an STA thread; a timer plays the steps on the main form
    /// and hands every other open window to Dialogs (message boxes it leaves are noted and closed).
    /// </summary>
    class Prog
    {
        public readonly List<string> Messages = new List<string>();
        public Func<Form, bool> Dialogs = f => false;
        readonly Queue<Action<MainForm>> m_Steps = new Queue<Action<MainForm>>();
        MainForm m_Form;
        Exception m_Failure;
        bool m_bBusy;

        public Prog Step(Action<MainForm> step) { m_Steps.Enqueue(step); return this; }

        public static T Field<T>(object obj, string name) where T : class
        {
            for (Type t = obj.GetType(); t != null; t = t.BaseType)
            {
                FieldInfo f = t.GetField(name, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public);
                if (f != null) return (T)f.GetValue(obj);
            }
            throw new MissingMemberException(obj.GetType().Name, name);
        }

        public static void Click(object form, string button)
        {
            object item = Field<object>(form, button);
            if (item is ToolStripItem) ((ToolStripItem)item).PerformClick(); else ((Button)item).PerformClick();
        }

        public static string MessageText(Form box)
        {
            return string.Join(" | ", box.GetType().GetFields(BindingFlags.Instance | BindingFlags.NonPublic)
                .Where(f => f.FieldType == typeof(string)).Select(f => f.GetValue(box) as string).Where(s => s != null));
        }

        /// <summary>Runs the action later on the UI thread, so a modal window it opens leaves the timer ticking.</summary>
        public void Post(Action action)
        {
            m_Form.BeginInvoke(new Action(() =>
            {
                try { action(); }
                catch (Exception ex) { m_Failure = m_Failure ?? ex; }
            }));
        }

        /// <summary>
        /// Fills in and accepts an open or save file dialog of Mono's own, one tick after it shows
        /// (it lists its folder first); false for any other window.
        /// </summary>
        public bool AnswerFileDialog(Form dialog, string fileName)
        {
            if (dialog.GetType().Name != "DialogForm") return false;
            var owner = dialog.GetType().GetField("owner", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(dialog) as FileDialog;
            if (owner == null) return false;
            if (!m_Seen.Contains(dialog))
            {
                m_Seen.Add(dialog);
                return false;
            }
            ((ComboBox)typeof(FileDialog).GetField("fileNameComboBox", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(owner)).Text = fileName;
            Post(() => ((Button)typeof(FileDialog).GetField("openSaveButton", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(owner)).PerformClick());
            return true;
        }

        readonly HashSet<Form> m_Seen = new HashSet<Form>();

        public void Run()
        {
            Thread thread = new Thread(() =>
            {
                using (var timer = new System.Windows.Forms.Timer { Interval = 200 })
                {
                    timer.Tick += (s, e) => Tick(timer);
                    timer.Start();
                    try { typeof(MainForm).Assembly.EntryPoint.Invoke(null, new object[] { new string[0] }); }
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
                // Windows left by other runs belong to other threads.
                if (open is MainForm || !open.Visible || open.InvokeRequired) continue;
                // After a failure every window is closed, so the program ends.
                if (m_Failure != null) { m_Steps.Clear(); open.Close(); continue; }
                try
                {
                    if (Dialogs(open)) return;
                }
                catch (Exception ex) { m_Failure = ex; return; }
                if (open.GetType().Name == "MessageBoxForm")
                {
                    Messages.Add(MessageText(open));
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

    /// <summary>The program's settings file and templates folder in a folder of the test's own.</summary>
    class Settings : IDisposable
    {
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "tpl-" + Guid.NewGuid().ToString("N"));
        readonly string m_sOldConfigHome = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME");

        public Settings()
        {
            Directory.CreateDirectory(Path.Combine(Folder, "Templates"));
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Folder);
            // Mono's file dialogs open in the desktop folder and stop with a message where it is missing.
            File.WriteAllText(Path.Combine(Folder, "user-dirs.dirs"), "XDG_DESKTOP_DIR=\"" + Folder + "\"\n");
            CConfiguration.Instance.Reload();
            CConfiguration.Instance.TemplatesFolder = TemplatesFolder;
        }

        public string TemplatesFolder { get { return Path.Combine(Folder, "Templates"); } }

        public void Dispose()
        {
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", m_sOldConfigHome);
            CConfiguration.Instance.Reload();
            Directory.Delete(Folder, true);
        }
    }

    /// <summary>A saved sheet with two labels filled from text files and one the user types.</summary>
    static class SheetFile
    {
        public static string Write(string folder)
        {
            var sheet = new CCoversheet(new CCoversheetOptions(GraphicsUnit.Millimeter, new CPaperSizeCollection()["A6"],
                false, 5, 96, 96, ESCSOrientation.escsPortrait));
            string[] names = { "Title", "Client", "Notes" };
            ESCSLabelType[] kinds = { ESCSLabelType.scsTextFileLabel, ESCSLabelType.scsTextFileLabel, ESCSLabelType.scsUserInputLabel };
            for (int i = 0; i < names.Length; i++)
            {
                var label = new CLabelControl(kinds[i], names[i], "", null, false, true);
                label.Location = new Point(10, 10 + 40 * i);
                sheet.Controls.Add(label);
            }
            string path = Path.Combine(folder, "sheet.xcs");
            SerializeUtility.SerializeXML<CCoversheet>(path, sheet);
            return path;
        }
    }

    /// <summary>The text boxes of the editor's settings panel, top to bottom.</summary>
    static class Editor
    {
        public static TextBox[] Boxes(frmTemplateEditor editor)
        {
            return All(Prog.Field<Panel>(editor, "pnlEditControls")).OfType<TextBox>().OrderBy(t => t.PointToScreen(Point.Empty).Y).ToArray();
        }

        static IEnumerable<Control> All(Control parent)
        {
            foreach (Control c in parent.Controls)
            {
                yield return c;
                foreach (Control sub in All(c)) yield return sub;
            }
        }

        public static TreeNode Node(TreeView tree, string text)
        {
            return tree.Nodes.Cast<TreeNode>().SelectMany(Flatten).First(n => n.Text == text);
        }

        static IEnumerable<TreeNode> Flatten(TreeNode node)
        {
            yield return node;
            foreach (TreeNode child in node.Nodes)
                foreach (TreeNode n in Flatten(child)) yield return n;
        }
    }

    [Collection("windows")]
    public class TemplateTests
    {
        [Fact]
        public void TemplatesManager_CreateFromASavedSheet_EditedAndSaved_IsListed()
        {
            using (var settings = new Settings())
            {
                string sheetFile = SheetFile.Write(settings.Folder);
                string templateFile = Path.Combine(settings.TemplatesFolder, "Client.CST");
                int phase = 0;
                string[] listed = null;
                var prog = new Prog();
                prog.Dialogs = f =>
                {
                    if (f is frmTemplatesManager && phase == 0)
                    {
                        phase = 1;
                        prog.Post(() => Prog.Click(f, "btnCreateNew"));
                        return true;
                    }
                    if (phase == 1 && prog.AnswerFileDialog(f, sheetFile))
                    {
                        phase = 2;
                        return true;
                    }
                    if (f is frmTemplateEditor && phase == 2)
                    {
                        var editor = (frmTemplateEditor)f;
                        var tree = Prog.Field<TreeViewMS.TreeViewMS>(editor, "tvTemplateItems");
                        tree.SelectedNode = Editor.Node(tree, "Notes");
                        Prog.Click(editor, "btnUp");
                        tree.SelectedNodes = new System.Collections.ArrayList { Editor.Node(tree, "Title"), Editor.Node(tree, "Notes") };
                        Prog.Click(editor, "btnGroup");
                        tree.SelectedNode = Editor.Node(tree, "Coversheet");
                        Editor.Boxes(editor)[0].Text = "Client sheet";
                        Editor.Boxes(editor)[1].Text = "Sheet for one client";
                        tree.SelectedNode = Editor.Node(tree, "Client");
                        Editor.Boxes(editor)[0].Text = "Who is the client?";
                        phase = 3;
                        prog.Post(() => Prog.Click(editor, "btnOk"));
                        return true;
                    }
                    if (phase == 3 && prog.AnswerFileDialog(f, templateFile))
                    {
                        phase = 4;
                        return true;
                    }
                    if (f is frmTemplatesManager && phase == 4)
                    {
                        var list = Prog.Field<ListView>(f, "lvTemplatesList");
                        if (list.Items.Count == 0) return true;
                        listed = list.Items.Cast<ListViewItem>().Select(i => i.SubItems["Name"].Text + "|" + i.SubItems["TemplateDescription"].Text + "|" + i.SubItems["FileName"].Text).ToArray();
                        f.Close();
                        phase = 5;
                        return true;
                    }
                    return false;
                };
                prog.Step(f => Prog.Click(f, "tsmiTemplatesManager")).Run();

                Assert.Empty(prog.Messages);
                Assert.Equal(new[] { "Client sheet|Sheet for one client|" + templateFile }, listed);
                CCoversheetTemplate saved = CCoversheetTemplate.LoadTemplate(templateFile);
                CTemplateElement root = saved.CoversheetTemplateElement;
                Assert.Equal(new[] { "Client", "ConfigurationGroup" }, root.ChildElements.Select(e => e.Name));
                Assert.Equal(new[] { "Title", "Notes" }, root.ChildElements["ConfigurationGroup"].ChildElements.Select(e => e.Name));
                Assert.Equal("Who is the client?", saved["Client"].WizardHeaders[1].HeaderText);
                Assert.Equal(3, saved.Coversheet.Controls.Count);
            }
        }
        [Fact]
        public void FileNew_FromATemplate_RunsTheTemplateWizardToASheetWithTheChosenValues()
        {
            using (var settings = new Settings())
            {
                CCoversheet sheet = SerializeUtility.DeserializeXML<CCoversheet>(SheetFile.Write(settings.Folder));
                var template = new CCoversheetTemplate("Clients", "One client a sheet", sheet);
                template["Client"].WizardHeaders[1].HeaderText = "Who is the client?";
                // Grouped elements are configured after the client, in the group's order.
                template.GroupTemplateElements(new CTemplateElementCollection { template["Title"], template["Notes"] });
                SerializeUtility.SerializeXML<CCoversheetTemplate>(Path.Combine(settings.TemplatesFolder, "Clients.CST"), template);
                string[] files = { Path.Combine(settings.Folder, "clients.txt"), Path.Combine(settings.Folder, "titles.txt") };
                foreach (string file in files) File.WriteAllText(file, "one\ntwo\n");

                var captions = new List<string>();
                int filePages = 0;
                CWizardPageBase handled = null;
                Dictionary<string, string> extraInfo = null;
                var prog = new Prog();
                prog.Dialogs = f =>
                {
                    var options = f as frmNewCoversheetOptions;
                    if (options != null)
                    {
                        options.rbTemplate.Checked = true;
                        options.lstTemplates.SelectedIndex = 0;
                        prog.Post(() => options.btnOk.PerformClick());
                        return true;
                    }
                    var wizard = f as CTemplateWizard;
                    if (wizard == null) return false;
                    if (wizard.ActivePage == handled) return true;
                    handled = wizard.ActivePage;
                    captions.Add(Prog.Field<Label>(wizard, "lblMainCaption").Text);
                    if (handled is CWizardPage4_Populated)
                        Prog.Field<TextBox>(handled, "txtP4File").Text = files[filePages++];
                    prog.Post(() => wizard.btnNext.PerformClick());
                    return true;
                };
                prog.Step(f => Prog.Click(f, "tsmiNew"))
                    .Step(f =>
                    {
                        extraInfo = f.CsdCoverSheetDesigner.CoverSheet.Controls.OfType<CLabelControl>().ToDictionary(l => l.Name, l => l.ExtraInfo);
                    })
                    .Run();

                Assert.Empty(prog.Messages);
                Assert.Equal(new[] { "Who is the client?", "Main Caption", "Label", "Main Caption", "Label" }, captions);
                Assert.Equal(files[0], extraInfo["Client"]);
                Assert.Equal(files[1], extraInfo["Title"]);
            }
        }
        [Fact]
        public void TemplatesManager_Delete_RemovesTheFileAndItsRow()
        {
            using (var settings = new Settings())
            {
                CCoversheet sheet = SerializeUtility.DeserializeXML<CCoversheet>(SheetFile.Write(settings.Folder));
                string templateFile = Path.Combine(settings.TemplatesFolder, "old.cst");
                SerializeUtility.SerializeXML<CCoversheetTemplate>(templateFile, new CCoversheetTemplate("Old", "Not used", sheet));
                int phase = 0, rowsBefore = -1, rowsAfter = -1;
                string question = null;
                var prog = new Prog();
                prog.Dialogs = f =>
                {
                    if (f is frmTemplatesManager)
                    {
                        var list = Prog.Field<ListView>(f, "lvTemplatesList");
                        if (phase == 0 && list.Items.Count > 0)
                        {
                            rowsBefore = list.Items.Count;
                            list.Items[0].Selected = true;
                            phase = 1;
                            prog.Post(() => Prog.Click(f, "btnDelete"));
                            return true;
                        }
                        if (phase == 2)
                        {
                            rowsAfter = list.Items.Count;
                            f.Close();
                            phase = 3;
                            return true;
                        }
                        return false;
                    }
                    if (phase == 1 && f.GetType().Name == "MessageBoxForm")
                    {
                        question = Prog.MessageText(f);
                        phase = 2;
                        Button ok = f.Controls.OfType<Button>().First(b => b.Text == "OK");
                        prog.Post(() => ok.PerformClick());
                        return true;
                    }
                    return false;
                };
                prog.Step(f => Prog.Click(f, "tsmiTemplatesManager")).Run();

                Assert.Contains("Old", question);
                Assert.Equal(1, rowsBefore);
                Assert.Equal(0, rowsAfter);
                Assert.False(File.Exists(templateFile));
            }
        }
    }

    [Collection("windows")]
    public class OptionsTests
    {
        [Fact]
        public void Language_SwitchedToRussian_IsKeptAfterARestart()
        {
            using (new Settings())
            {
                var first = new Prog();
                first.Step(f => Prog.Click(f, "tsmiOptionsLanguageRussian")).Run();

                CConfiguration.Instance.Reload();
                bool russianTicked = false, englishTicked = true;
                string culture = null;
                new Prog().Step(f =>
                {
                    russianTicked = Prog.Field<ToolStripMenuItem>(f, "tsmiOptionsLanguageRussian").Checked;
                    englishTicked = Prog.Field<ToolStripMenuItem>(f, "tsmiOptionsLanguageEnglish").Checked;
                    culture = Thread.CurrentThread.CurrentUICulture.Name;
                }).Run();

                Assert.Single(first.Messages);
                Assert.Contains("restart", first.Messages[0], StringComparison.OrdinalIgnoreCase);
                Assert.True(russianTicked);
                Assert.False(englishTicked);
                Assert.Equal("ru-RU", culture);
            }
        }

        [Fact]
        public void About_ShowsTheApplicationNameAndVersion()
        {
            string title = null, name = null, version = null;
            var prog = new Prog
            {
                Dialogs = f =>
                {
                    if (!(f is frmAbout)) return false;
                    title = f.Text;
                    name = Prog.Field<Label>(f, "lblApplication").Text;
                    version = Prog.Field<Label>(f, "lblVersion").Text;
                    f.Close();
                    return true;
                }
            };
            prog.Step(f => Prog.Click(f, "tsmiAbout")).Run();

            Assert.Contains(COEMLocalizer.ApplicationCaption, title);
            Assert.Equal(COEMLocalizer.ApplicationCaption, name);
            Assert.Equal(typeof(MainForm).Assembly.GetName().Version.ToString(), version);
            Assert.Empty(prog.Messages);
        }
    }
}
