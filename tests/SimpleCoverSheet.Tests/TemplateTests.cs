/*
 * Checks the templates features and the Options and About menus by running the whole program
 * through ScriptedProgram. Steps act on the main form, and each test's Dialogs callback handles
 * the modal windows those steps open. Longer flows use a phase counter inside Dialogs: each phase
 * handles one expected window and then advances. Clicks that open further modal windows are
 * posted, so the callback can return and later ticks can answer those windows. Settings points the
 * program's settings and templates at a fresh temporary folder and restores them on dispose.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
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
    /// <summary>Starts the program the way Program.Main does and plays the steps on it (see ScriptedProgram).</summary>
    class Prog : ScriptedProgram<Prog>
    {
        /// <summary>
        /// Reads a named field through TestHost and casts it; a field of another type throws
        /// InvalidCastException.
        /// </summary>
        public static T Field<T>(object obj, string name) where T : class
        {
            return (T)TestHost.GetField(obj, name);
        }

        public void Run()
        {
            RunProgram(() => TestHost.StartLikeProgramMain());
        }
    }

    /// <summary>The program's settings file and templates folder in a folder of the test's own.</summary>
    class Settings : IDisposable
    {
        /// <summary>
        /// A new GUID for each instance, so no two tests share a settings folder.
        /// </summary>
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "tpl-" + Guid.NewGuid().ToString("N"));
        readonly string m_sOldConfigHome;

        public Settings()
        {
            Directory.CreateDirectory(Path.Combine(Folder, "Templates"));
            // Keeps the previous settings location so Dispose can put it back.
            m_sOldConfigHome = TestHost.UseSettingsAndDesktopFolder(Folder);
            // Points the configuration at the new Templates folder, which starts empty.
            CConfiguration.Instance.TemplatesFolder = TemplatesFolder;
        }

        public string TemplatesFolder { get { return Path.Combine(Folder, "Templates"); } }

        /// <summary>
        /// Restores the settings location, then deletes the folder and everything in it.
        /// </summary>
        public void Dispose()
        {
            TestHost.RestoreSettingsFolder(m_sOldConfigHome);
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
            // Title and Client are filled from text files and Notes from user input; they sit at y
            // = 10, 50 and 90.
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
            // Sorted by screen position, so index 0 is the topmost box whatever order the panel
            // holds its controls in.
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
            // Searches the whole tree depth-first and returns the first node with that text;
            // throws if there is none.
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
                // Phases: 0 manager open, 1 file dialog picks the sheet, 2 editor, 3 save dialog,
                // 4 manager lists the new template, 5 done.
                int phase = 0;
                string[] listed = null;
                var prog = new Prog();
                prog.Dialogs = f =>
                {
                    if (f is frmTemplatesManager && phase == 0)
                    {
                        phase = 1;
                        // Posted so this callback returns before Create New opens its modal file
                        // dialog, which a later tick answers.
                        prog.Post(() => TestHost.PerformClick(f, "btnCreateNew"));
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
                        // Notes is moved up, and then Title and Notes are grouped. The assertions
                        // below expect Client first, then the group holding Title and Notes.
                        tree.SelectedNode = Editor.Node(tree, "Notes");
                        TestHost.PerformClick(editor, "btnUp");
                        tree.SelectedNodes = new System.Collections.ArrayList { Editor.Node(tree, "Title"), Editor.Node(tree, "Notes") };
                        TestHost.PerformClick(editor, "btnGroup");
                        // With the Coversheet node selected, box 0 is the template's name and box
                        // 1 its description.
                        tree.SelectedNode = Editor.Node(tree, "Coversheet");
                        Editor.Boxes(editor)[0].Text = "Client sheet";
                        Editor.Boxes(editor)[1].Text = "Sheet for one client";
                        // For the Client element, box 0 becomes the header saved as
                        // WizardHeaders[1].
                        tree.SelectedNode = Editor.Node(tree, "Client");
                        Editor.Boxes(editor)[0].Text = "Who is the client?";
                        phase = 3;
                        prog.Post(() => TestHost.PerformClick(editor, "btnOk"));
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
                        // Returning true while the list is still empty keeps this phase waiting
                        // for later ticks.
                        if (list.Items.Count == 0) return true;
                        // Each row becomes name|description|file, taken from its named subitems.
                        listed = list.Items.Cast<ListViewItem>().Select(i => i.SubItems["Name"].Text + "|" + i.SubItems["TemplateDescription"].Text + "|" + i.SubItems["FileName"].Text).ToArray();
                        f.Close();
                        phase = 5;
                        return true;
                    }
                    return false;
                };
                prog.Step(f => TestHost.PerformClick(f, "tsmiTemplatesManager")).Run();

                Assert.Empty(prog.Messages);
                Assert.Equal(new[] { "Client sheet|Sheet for one client|" + templateFile }, listed);
                CCoversheetTemplate saved = CCoversheetTemplate.LoadTemplate(templateFile);
                CTemplateElement root = saved.CoversheetTemplateElement;
                Assert.Equal(new[] { "Client", "ConfigurationGroup" }, root.ChildElements.Select(e => e.Name));
                Assert.Equal(new[] { "Title", "Notes" }, root.ChildElements["ConfigurationGroup"].ChildElements.Select(e => e.Name));
                Assert.Equal("Who is the client?", saved["Client"].WizardHeaders[1].HeaderText);
                // All three labels are kept in the template's sheet.
                Assert.Equal(3, saved.Coversheet.Controls.Count);
            }
        }
        [Fact]
        public void FileNew_FromATemplate_RunsTheTemplateWizardToASheetWithTheChosenValues()
        {
            using (var settings = new Settings())
            {
                // The sheet is read back from the written file before the template is built from
                // it.
                CCoversheet sheet = SerializeUtility.DeserializeXML<CCoversheet>(SheetFile.Write(settings.Folder));
                var template = new CCoversheetTemplate("Clients", "One client a sheet", sheet);
                // WizardHeaders[1] is the header the wizard shows as its first caption, as the
                // captions assertion below shows.
                template["Client"].WizardHeaders[1].HeaderText = "Who is the client?";
                // Grouped elements are configured after the client, in the group's order.
                template.GroupTemplateElements(new CTemplateElementCollection { template["Title"], template["Notes"] });
                SerializeUtility.SerializeXML<CCoversheetTemplate>(Path.Combine(settings.TemplatesFolder, "Clients.CST"), template);
                // Two text files of two lines each. The first populated page gets clients.txt and
                // the second gets titles.txt.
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
                        // Picks the template option and the only listed template, then posts OK so
                        // the wizard opens on a later tick.
                        options.rbTemplate.Checked = true;
                        options.lstTemplates.SelectedIndex = 0;
                        prog.Post(() => options.btnOk.PerformClick());
                        return true;
                    }
                    var wizard = f as CTemplateWizard;
                    if (wizard == null) return false;
                    // Each page is handled once. Ticks that see the same page while Next is still
                    // pending only claim the window.
                    if (wizard.ActivePage == handled) return true;
                    handled = wizard.ActivePage;
                    captions.Add(Prog.Field<Label>(wizard, "lblMainCaption").Text);
                    // Populated pages take the next file in order, which the ExtraInfo assertions
                    // tie to Client and then Title.
                    if (handled is CWizardPage4_Populated)
                        Prog.Field<TextBox>(handled, "txtP4File").Text = files[filePages++];
                    prog.Post(() => wizard.btnNext.PerformClick());
                    return true;
                };
                prog.Step(f => TestHost.PerformClick(f, "tsmiNew"))
                    .Step(f =>
                    {
                        extraInfo = f.CsdCoverSheetDesigner.CoverSheet.Controls.OfType<CLabelControl>().ToDictionary(l => l.Name, l => l.ExtraInfo);
                    })
                    .Run();

                Assert.Empty(prog.Messages);
                // Five pages in order, the first showing the Client header set above.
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
                // Phases: 0 wait for the row and delete it, 1 confirmation box, 2 count rows and
                // close, 3 done. A count of -1 means it was never taken.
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
                            prog.Post(() => TestHost.PerformClick(f, "btnDelete"));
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
                    // The confirmation is a message box matched by type name. Its OK click is
                    // posted so the delete goes ahead after this callback returns.
                    if (phase == 1 && f.GetType().Name == "MessageBoxForm")
                    {
                        question = TestHost.MessageText(f);
                        phase = 2;
                        Button ok = f.Controls.OfType<Button>().First(b => b.Text == "OK");
                        prog.Post(() => ok.PerformClick());
                        return true;
                    }
                    return false;
                };
                prog.Step(f => TestHost.PerformClick(f, "tsmiTemplatesManager")).Run();

                Assert.Contains("Old", question);
                Assert.Equal(1, rowsBefore);
                Assert.Equal(0, rowsAfter);
                // The file itself is gone, not just its row.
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
            // One Settings instance for both runs, so the second run reads what the first one
            // saved.
            using (new Settings())
            {
                var first = new Prog();
                first.Step(f => TestHost.PerformClick(f, "tsmiOptionsLanguageRussian")).Run();

                // Reloaded between runs, so the second program starts from the saved file.
                CConfiguration.Instance.Reload();
                bool russianTicked = false, englishTicked = true;
                string culture = null;
                new Prog().Step(f =>
                {
                    russianTicked = Prog.Field<ToolStripMenuItem>(f, "tsmiOptionsLanguageRussian").Checked;
                    englishTicked = Prog.Field<ToolStripMenuItem>(f, "tsmiOptionsLanguageEnglish").Checked;
                    // The thread's UI culture shows that the saved choice was applied at startup.
                    culture = Thread.CurrentThread.CurrentUICulture.Name;
                }).Run();

                // Switching language shows exactly one message, about restarting, which the runner
                // closes.
                Assert.Single(first.Messages);
                Assert.Contains("restart", first.Messages[0], StringComparison.OrdinalIgnoreCase);
                Assert.True(russianTicked);
                Assert.False(englishTicked);
                Assert.Equal("ru-RU", culture);
            }
        }

        [Fact]
        public void FileExit_AfterChoosingRussian_SavesTheLanguageToConfigXml()
        {
            using (var settings = new Settings())
            {
                // Exit is clicked as a step, so the configuration is written on the program's
                // normal way out.
                new Prog().Step(f => TestHost.PerformClick(f, "tsmiOptionsLanguageRussian"))
                    .Step(f => TestHost.PerformClick(f, "tsmiExit")).Run();

                string config = Path.Combine(settings.Folder, "config.xml");
                Assert.True(File.Exists(config));
                // config.xml is written to the test's own settings folder, holding the culture as
                // a CurrentCulture element.
                Assert.Contains("<CurrentCulture>ru-RU</CurrentCulture>", File.ReadAllText(config));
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
            prog.Step(f => TestHost.PerformClick(f, "tsmiAbout")).Run();

            Assert.Contains(COEMLocalizer.ApplicationCaption, title);
            Assert.Equal(COEMLocalizer.ApplicationCaption, name);
            // The version label must match the main assembly's version string.
            Assert.Equal(typeof(MainForm).Assembly.GetName().Version.ToString(), version);
            Assert.Empty(prog.Messages);
        }
    }
}
