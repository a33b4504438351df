/*
 * Runs the program's data connection, data source and field wizards end to end against a real ODBC
 * database. SheetDb builds a 12-row SQLite table behind a DSN. SheetScript starts the program
 * through its entry point on an STA thread and lets StepPlayer post each step to the main form.
 * Its timer closes and records message boxes and hands other windows to WizardAnswers.Answer.
 * Answer fills each wizard page through the actions registered for its type and base types,
 * presses Next and records the page's type name. The tests then compare those names, the recorded
 * messages and the objects the steps captured.
 */
using System;
using System.Collections.Generic;
using System.Data.Odbc;
using System.Drawing;
using System.ComponentModel.Design;
using System.Drawing.Design;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using SimpleCoverSheet;
using SimpleCoverSheet.Designer.Services;
using SimpleCoverSheet.Forms;
using SimpleCoversheet.Controls;
using SimpleCoverSheet.Controls;
using Xunit;

namespace DataWizardTesting;

/// <summary>A SQLite database of 12 people, named by a user DSN in an odbc.ini that $ODBCINI points at.</summary>
static class SheetDb
{
    /// <summary>
    /// The DSN name written into odbc.ini, which the connection test expects back as
    /// "DSN=SheetTestDsn;CNType=0".
    /// </summary>
    public const string Dsn = "SheetTestDsn";

    /// <summary>
    /// A fresh folder with a GUID name per call, so a database from an earlier test is never
    /// reused; ODBCINI is process-wide, so the last call decides which file the DSN names.
    /// </summary>
    public static void Create()
    {
        string dir = Path.Combine(Path.GetTempPath(), "scs-data-" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(dir);
        string db = Path.Combine(dir, "people.db");
        File.WriteAllText(Path.Combine(dir, "odbc.ini"), "[" + Dsn + "]\nDriver=SQLite3\nDatabase=" + db + "\n");
        Environment.SetEnvironmentVariable("ODBCINI", Path.Combine(dir, "odbc.ini"));
        // The table is filled through a driver connection string rather than the DSN, so only the
        // program goes through the DSN.
        using (var connection = new OdbcConnection("Driver=SQLite3;Database=" + db))
        {
            connection.Open();
            new OdbcCommand("CREATE TABLE People (Id INTEGER, Name TEXT, City TEXT)", connection).ExecuteNonQuery();
            // Ids 1 to 12 give rows Name1/City1 to Name12/City12; the tests rely on 12 being more
            // than the 10 preview rows and on Name12 being row index 11.
            for (int i = 1; i <= 12; i++)
            {
                // OdbcCommand binds "?" markers by position, so the parameter names are only
                // labels and the order of the AddWithValue calls must match the columns.
                var insert = new OdbcCommand("INSERT INTO People VALUES (?, ?, ?)", connection);
                insert.Parameters.AddWithValue("id", i);
                insert.Parameters.AddWithValue("name", "Name" + i);
                insert.Parameters.AddWithValue("city", "City" + i);
                insert.ExecuteNonQuery();
            }
        }
    }
}

/// <summary>
/// Starts the program on an STA thread and plays steps against it on the UI thread, one after the
/// other, while a timer answers the dialogs they open and records each message box shown.
/// </summary>
class SheetScript
{
    /// <summary>
    /// Each message box shown while steps still remain; boxes closed after closing has begun are
    /// not recorded.
    /// </summary>
    public readonly List<string> Messages = new List<string>();
    readonly StepPlayer m_Player = new StepPlayer();
    /// <summary>
    /// Returns true for a window it has handled or is still handling, which makes Tick skip playing
    /// a step on that tick.
    /// </summary>
    readonly Func<Form, bool> m_Dialogs;
    MainForm m_Form;
    /// <summary>
    /// Set on the tick that hands PlayNext an empty queue, so that PlayNext closes the form instead
    /// of playing a step; message boxes after that are closed unrecorded.
    /// </summary>
    bool m_bClosing;

    public SheetScript(Func<Form, bool> dialogs)
    {
        m_Dialogs = dialogs;
    }

    public SheetScript Step(Action<MainForm> step)
    {
        m_Player.Add(step);
        return this;
    }

    public void Run()
    {
        // StepPlayer.Failure is checked before the program's own exception, so a failed step is
        // what the test reports; ticks every 150 ms, gives up after 120 s.
        TestHost.RunOnStaThread(() => TestHost.StartLikeProgramMain(), Tick, 150, 120, "the program did not finish the script in time", () => m_Player.Failure);
    }

    /// <summary>Shows a dialog outside the program's main form, answering it the same way.</summary>
    public static void Modal(Func<Form, bool> dialogs, Action show)
    {
        // No steps and no message box handling here: show must return by itself once dialogs has
        // closed its window, within 60 s.
        TestHost.RunOnStaThread(show, timer => Application.OpenForms.Cast<Form>().Where(f => f.Visible).Any(dialogs), 150, 60, "the dialog was not closed in time");
    }

    /// <summary>
    /// Message boxes come first, then dialogs, then steps, so a step only starts when no window
    /// waits for an answer and the previous step has returned.
    /// </summary>
    void Tick(System.Windows.Forms.Timer timer)
    {
        List<Form> open = Application.OpenForms.Cast<Form>().Where(f => !(f is MainForm) && f.Visible).ToList();
        Form box = open.FirstOrDefault(f => f.GetType().Name == "MessageBoxForm");
        if (box != null)
        {
            if (!m_bClosing)
                Messages.Add(TestHost.MessageText(box, leaveOutNulls: false));
            // Closing the box lets the code that showed it go on; the next box or step waits for a
            // later tick.
            box.Close();
            return;
        }
        if (open.Any(m_Dialogs))
            return;
        // True while a posted step runs, including while it sits inside a modal dialog, so two
        // steps never overlap.
        if (m_Player.StepRunning)
            return;
        // The main form is looked up once and kept; until it is visible no step is played.
        m_Form = m_Form ?? Application.OpenForms.OfType<MainForm>().FirstOrDefault(f => f.Visible);
        if (m_Form == null)
            return;
        if (m_Player.AllPlayed)
            m_bClosing = true;
        m_Player.PlayNext(timer, m_Form);
    }
}

/// <summary>
/// Answers the program's dialogs: File > New with a blank sheet, and each wizard page by its type
/// name: the actions of the page's type and base types fill it, then Next is pressed. A page still
/// showing after its Next (its check failed) cancels the wizard; an exception is recorded as a page.
/// </summary>
class WizardAnswers
{
    /// <summary>
    /// Keyed by simple type name (page or base class); a second On for the same name replaces the
    /// first action.
    /// </summary>
    readonly Dictionary<string, Action<CWizardPageBase>> m_Pages = new Dictionary<string, Action<CWizardPageBase>>();
    /// <summary>
    /// Page instances already answered; a new wizard has new page instances, so an edit wizard's
    /// pages are answered again.
    /// </summary>
    readonly HashSet<CWizardPageBase> m_Done = new HashSet<CWizardPageBase>();
    /// <summary>
    /// Page type names in the order answered, plus "error: ..." entries; tests compare it with
    /// whole expected sequences.
    /// </summary>
    public readonly List<string> PagesSeen = new List<string>();
    /// <summary>
    /// Wizards whose page actions or Next are still running on the UI thread.
    /// </summary>
    readonly HashSet<Form> m_Busy = new HashSet<Form>();

    public WizardAnswers On(string pageType, Action<CWizardPageBase> fill)
    {
        m_Pages[pageType] = fill;
        return this;
    }

    /// <summary>
    /// True for the New sheet dialog and for wizards this class handles or waits on; false for any
    /// other window and for a busy wizard, so a window opened by a running page action gets
    /// answered instead.
    /// </summary>
    public bool Answer(Form dialog)
    {
        if (TestHost.AnswerNewSheetDialog(dialog))
            return true;
        var wizard = dialog as frmWizardBase;
        if (wizard == null)
            return false;
        CWizardPageBase page = wizard.ActivePage;
        if (m_Busy.Contains(wizard))
            return false; // its page is being answered; a wizard that page opened may be showing
        // A page not yet shown counts as pending: true holds back steps without doing anything.
        if (page == null || !page.Visible)
            return true;
        if (m_Done.Contains(page))
        {
            // Cancelling ends ShowDialog with Cancel, so the calling wizard method yields nothing,
            // as the bad connection string test expects (added stays null).
            wizard.DialogResult = DialogResult.Cancel;
            return true;
        }
        m_Done.Add(page);
        PagesSeen.Add(page.GetType().Name);
        var types = new List<Type>();
        // Walks from the page's type up to CWizardPageBase (excluded) and inserts at the front, so
        // base class actions run before derived ones; for a page of type B deriving from A, A's
        // action fills the shared fields first.
        for (Type t = page.GetType(); t != typeof(CWizardPageBase); t = t.BaseType)
            types.Insert(0, t);
        m_Busy.Add(wizard);
        // Posted, so the timer keeps answering the dialogs a page action or Next opens.
        wizard.BeginInvoke(new Action(() =>
        {
            try
            {
                foreach (Type t in types)
                {
                    Action<CWizardPageBase> fill;
                    if (m_Pages.TryGetValue(t.Name, out fill))
                        fill(page);
                }
                // Invokes the page's btnNext_Click handler through reflection, the way the
                // button's click would.
                TestHost.Click(wizard, "btnNext_Click");
            }
            // Recorded here: unhandled on the UI thread, Mono would end the program.
            catch (Exception ex) { PagesSeen.Add("error: " + (ex.InnerException ?? ex).Message); }
            finally { m_Busy.Remove(wizard); }
        }));
        // Returns at once, before the posted actions run, so Tick holds off the next step
        // meanwhile.
        return true;
    }
}

/// <summary>
/// Tests in one xUnit collection do not run in parallel; they share Application.OpenForms and the
/// process-wide ODBCINI.
/// </summary>
[Collection("windows")]
public class DataWizardTests
{
    /// <summary>
    /// The data source service comes from the sheet designer of the running main form.
    /// </summary>
    static IDataSourceProviderService Data(MainForm f)
    {
        return TestHost.Service<IDataSourceProviderService>(f);
    }

    [Fact]
    public void AddDataConnection_OnASQLiteDsn_TestsTheConnectionAndAddsItUnderItsName()
    {
        SheetDb.Create();
        CDataSourceConnection added = null;
        CDataSourceConnection[] listed = null;
        var answers = ConnectionAnswers();
        var script = new SheetScript(answers.Answer);
        // File > New comes first; Answer picks a blank sheet in that dialog through
        // AnswerNewSheetDialog.
        script.Step(f => TestHost.Click(f, "tsmiNew_Click"))
            .Step(f => added = Data(f).InvokeAddNewDataConnection(f, FormStartPosition.CenterParent))
            .Step(f => listed = Data(f).GetConnectionsList());
        script.Run();
        Assert.Empty(script.Messages);

        // Only pages 18 and 15 have actions; page 10 is passed with its defaults by Next.
        Assert.Equal(new[] { "CWizardPage18", "CWizardPage10", "CWizardPage15" }, answers.PagesSeen);
        Assert.NotNull(added);
        Assert.Equal("People", added.Name);
        Assert.Equal("People", added.Site.Name);
        // The DSN chosen on page 18 appears in the stored connection string.
        Assert.Equal("DSN=" + SheetDb.Dsn + ";CNType=0", added.ConnectionString);
        Assert.Equal(new[] { added }, listed);
    }

    [Fact]
    public void AddDataConnection_BadCustomConnectionString_WarnsAndStaysOnThePage()
    {
        CDataSourceConnection added = null;
        var answers = new WizardAnswers()
            .On("CWizardPage18", p =>
            {
                var page = (CWizardPage18)p;
                // A custom string naming a driver that does not exist; the page's check shows one
                // message box and keeps the page, so the next visit cancels the wizard.
                page.rbP8Custom.Checked = true;
                page.txtCustom.Text = "Driver=NoSuchDriver;Database=/nonexistent.db";
            });
        var script = new SheetScript(answers.Answer);
        script.Step(f => TestHost.Click(f, "tsmiNew_Click"))
            .Step(f => added = Data(f).InvokeAddNewDataConnection(f, FormStartPosition.CenterParent));
        script.Run();

        Assert.Null(added);
        Assert.Equal(new[] { "CWizardPage18" }, answers.PagesSeen);
        Assert.Single(script.Messages);
        Assert.Contains("Invalid connection string.", script.Messages[0]);
    }

    /// <summary>Page answers that add the DSN connection "People".</summary>
    static WizardAnswers ConnectionAnswers()
    {
        return new WizardAnswers()
            .On("CWizardPage18", p => ((CWizardPage18)p).cboSystemDSN.SelectedItem = SheetDb.Dsn)
            .On("CWizardPage15", p => ((CWizardPage15)p).txtP11Name.Text = "People");
    }

    [Fact]
    public void AddDataSource_OnATableOfTheConnection_PreviewsTenRowsAndKeepsTheChosenColumns()
    {
        SheetDb.Create();
        string[] tables = null;
        int previewRows = 0;
        CBindingSource added = null;
        var answers = ConnectionAnswers()
            .On("CWizardPage9", p =>
            {
                var page = (CWizardPage9)p;
                // Index 0 is the only connection, "People", added by the previous step.
                page.cboConnections.SelectedIndex = 0;
                tables = page.cboTableNames.Items.Cast<string>().ToArray();
                page.cboTableNames.SelectedItem = "People";
                // Read after the table is chosen: the preview grid shows 10 rows of the 12.
                previewRows = page.grdTableColumns.Rows.Count;
                // The selected grid columns become the data source's columns.
                page.grdTableColumns.Columns["Name"].Selected = true;
                page.grdTableColumns.Columns["City"].Selected = true;
            })
            .On("CWizardPage14", p => ((CWizardPage14)p).txtName.Text = "PeopleSource");
        var script = new SheetScript(answers.Answer);
        script.Step(f => TestHost.Click(f, "tsmiNew_Click"))
            .Step(f => Data(f).InvokeAddNewDataConnection(f, FormStartPosition.CenterParent))
            .Step(f =>
            {
                added = Data(f).InvokeAddNewDataSource(f, FormStartPosition.CenterParent);
                // LoadData reads the whole table, hence 12 rows below against 10 in the preview.
                added.LoadData();
            });
        script.Run();
        Assert.Empty(script.Messages);

        Assert.Equal(new[] { "People" }, tables);
        Assert.Equal(10, previewRows);
        Assert.Equal("PeopleSource", added.Name);
        Assert.Equal("PeopleSource", added.Site.Name);
        Assert.Equal("People", added.ConnectionName);
        Assert.Equal("People", added.TableName);
        // Sorted because the order in which the source keeps its columns is not asserted.
        Assert.Equal(new[] { "City", "Name" }, added.DataSourceColumns.OrderBy(c => c));
        Assert.Equal(12, added.BindingSource.Rows.Count);
        Assert.Equal("Name12", added.BindingSource.Rows[11]["Name"]);
    }

    /// <summary>Draws a new field of the given type on the sheet, as the toolbox and the mouse do.</summary>
    static void Draw(MainForm f, Type fieldType)
    {
        // Picks the toolbox item whose TypeName is the control's full type name.
        var toolbox = TestHost.Service<IToolboxService>(f);
        toolbox.SetSelectedToolboxItem(toolbox.GetToolboxItems().Cast<ToolboxItem>().First(i => i.TypeName == fieldType.FullName));
        // Creating the component in this 200 x 40 rectangle opens the item wizard, which
        // ItemAnswers fills.
        f.CsdCoverSheetDesigner.CreateNewComponent(new Rectangle(20, 20, 200, 40));
    }

    /// <summary>Answers for every page of the item wizard; the kind page checks the given button.</summary>
    static WizardAnswers ItemAnswers(string kindButton, string textFile, Func<string> column = null)
    {
        // kindButton is a radio button field of page 2 (labels) or page 5 (barcodes); a wizard
        // shows only one of them, so one name serves both actions. column is called when page 8 is
        // answered, so a test can change it between two wizards.
        return ConnectionAnswers()
            .On("CWizardPage9", p =>
            {
                // Same choices as the data source test: connection 0, table People, columns Name
                // and City.
                var page = (CWizardPage9)p;
                page.cboConnections.SelectedIndex = 0;
                page.cboTableNames.SelectedItem = "People";
                page.grdTableColumns.Columns["Name"].Selected = true;
                page.grdTableColumns.Columns["City"].Selected = true;
            })
            .On("CWizardPage14", p => ((CWizardPage14)p).txtName.Text = "PeopleSource")
            .On("CWizardPage2", p => ((RadioButton)TestHost.GetField(p, kindButton)).Checked = true)
            .On("CWizardPage5", p => ((RadioButton)TestHost.GetField(p, kindButton)).Checked = true)
            .On("CWizardPage8", p =>
            {
                ((ComboBox)TestHost.GetField(p, "cboDataSources")).SelectedIndex = 0;
                ((ComboBox)TestHost.GetField(p, "cboDisplayMember")).SelectedItem = column == null ? "Name" : column();
            })
            .On("CWizardPage3Base", p => { ((CWizardPage3Base)p).txtP3Name.Text = "Field"; ((TextBox)TestHost.GetField(p, "txtText")).Text = "Caption"; })
            .On("CWizardPage6Base", p => { ((CWizardPage6Base)p).txtP6Name.Text = "Field"; ((TextBox)TestHost.GetField(p, "txtText")).Text = "Caption"; })
            .On("CWizardPage3_UserInput", p => ((CWizardPage3_UserInput)p).txtP3Template.Text = "Your name")
            .On("CWizardPage6_UserInput", p => ((CWizardPage6_UserInput)p).txtP6Template.Text = "Your name")
            .On("CWizardPage6_Static", p => ((TextBox)TestHost.GetField(p, "txtValue")).Text = "12345")
            .On("CWizardPage4Base", p => ((CWizardPage4Base)p).txtP4File.Text = textFile)
            .On("CWizardPage7Base", p => ((TextBox)TestHost.GetField(p, "txtP7TextFileName")).Text = textFile);
    }

    /// <summary>
    /// Each row: field type, kind button, pages after the connection and source pages, expected
    /// LabelType or BarcodeType name, property read, expected value; lists compare their first
    /// three items joined by "|". For rbP2PopDB, page 8 picks column Name, so Values start
    /// Name1|Name2|Name3.
    /// </summary>
    [Theory]
    [InlineData("Label", "rbP2Written", "CWizardPage2 CWizardPage3Base", "scsHandWrittenLabel", "Text", "Caption")]
    [InlineData("Label", "rbP2UserInput", "CWizardPage2 CWizardPage3_UserInput", "scsUserInputLabel", "ExtraInfo", "Your name")]
    [InlineData("Label", "rbP2UserText", "CWizardPage2 CWizardPage4_Selected", "scsUserTextLabel", "Values", "Alpha|Beta|Gamma")]
    [InlineData("Label", "rbP2TextFile", "CWizardPage2 CWizardPage4_Populated", "scsTextFileLabel", "Values", "Alpha|Beta|Gamma")]
    [InlineData("Label", "rbP2PopDB", "CWizardPage2 CWizardPage8 CWizardPage3_Populated", "scsPopDBLabel", "Values", "Name1|Name2|Name3")]
    [InlineData("Label", "rbP2UserDB", "CWizardPage2 CWizardPage8 CWizardPage3_Selected", "scsUserDBLabel", "Values", "Name1|Name2|Name3")]
    [InlineData("Barcode", "rbP5Static", "CWizardPage5 CWizardPage6_Static", "scsStaticBarcode", "Value", "12345")]
    [InlineData("Barcode", "rbP5UserInput", "CWizardPage5 CWizardPage6_UserInput", "scsUserInputBarcode", "ExtraInfo", "Your name")]
    [InlineData("Barcode", "rbP5UserText", "CWizardPage5 CWizardPage7_Selected", "scsUserTextBarcode", "Values", "Alpha|Beta|Gamma")]
    [InlineData("Barcode", "rbP5PopText", "CWizardPage5 CWizardPage7_Populated", "scsPopTextBarcode", "Values", "Alpha|Beta|Gamma")]
    [InlineData("Barcode", "rbP5PopDB", "CWizardPage5 CWizardPage8 CWizardPage6_Populated", "scsPopDBBarcode", "Values", "Name1|Name2|Name3")]
    [InlineData("Barcode", "rbP5UserDB", "CWizardPage5 CWizardPage8 CWizardPage6_Selected", "scsUserDBBarcode", "Values", "Name1|Name2|Name3")]
    public void InsertField_OfEachKind_TheFieldTakesTheChosenData(string field, string kindButton, string itemPages, string kind, string shown, string expected)
    {
        SheetDb.Create();
        // A unique file per run; its three lines are what the text-based kinds expect.
        string textFile = Path.Combine(Path.GetTempPath(), "scs-values-" + Guid.NewGuid().ToString("N") + ".txt");
        File.WriteAllLines(textFile, new[] { "Alpha", "Beta", "Gamma" });
        Type fieldType = field == "Label" ? typeof(CLabelControl) : typeof(CBarcodeControl);
        CCoversheetFieldControl inserted = null;
        var answers = ItemAnswers(kindButton, textFile);
        var script = new SheetScript(answers.Answer);
        script.Step(f => TestHost.Click(f, "tsmiNew_Click"))
            .Step(f => Data(f).InvokeAddNewDataConnection(f, FormStartPosition.CenterParent))
            .Step(f => Data(f).InvokeAddNewDataSource(f, FormStartPosition.CenterParent).LoadData())
            .Step(f => Draw(f, fieldType))
            .Step(f =>
            {
                // SingleOrDefault gives null when the wizard added nothing, so the assertions
                // below fail rather than this step.
                inserted = f.CsdCoverSheetDesigner.CoverSheet.Controls.OfType<CCoversheetFieldControl>().SingleOrDefault();
                // GetValues fills the field's values from its text file or loaded data source.
                inserted?.GetValues();
            });
        script.Run();
        Assert.Empty(script.Messages);

        // Every row first runs the connection pages (18, 10, 15) and the data source pages (9,
        // 14).
        Assert.Equal("CWizardPage18 CWizardPage10 CWizardPage15 CWizardPage9 CWizardPage14 " + itemPages, string.Join(" ", answers.PagesSeen));
        Assert.IsType(fieldType, inserted);
        Assert.Equal("Field", inserted.Name);
        // Labels and barcodes keep their kind in different properties; both are compared by enum
        // name.
        Assert.Equal(kind, (inserted is CLabelControl ? (object)((CLabelControl)inserted).LabelType : ((CBarcodeControl)inserted).BarcodeType).ToString());
        // Looked up on the base class, so one property name serves labels and barcodes.
        object value = typeof(CCoversheetFieldControl).GetProperty(shown).GetValue(inserted);
        Assert.Equal(expected, value is List<string> ? string.Join("|", ((List<string>)value).Take(3)) : value);
    }

    [Fact]
    public void InsertLabel_NamedInTheWizardThenCopiedAndPasted_TheCopyTakesANewName()
    {
        string[] names = null;
        // A written label reads no file, so the text file is null.
        var script = new SheetScript(ItemAnswers("rbP2Written", null).Answer);
        script.Step(f => TestHost.Click(f, "tsmiNew_Click"))
            .Step(f => Draw(f, typeof(CLabelControl)))
            .Step(f =>
            {
                var label = f.CsdCoverSheetDesigner.CoverSheet.Controls.OfType<CLabelControl>().Single();
                // Copy acts on the selection, so the label must be selected first.
                TestHost.Service<ISelectionService>(f).SetSelectedComponents(new[] { label });
                TestHost.PerformClick(f, "tsmiCopyToolStripMenuItem");
                TestHost.PerformClick(f, "tsmiPasteToolStripMenuItem");
                names = f.CsdCoverSheetDesigner.CoverSheet.Controls.OfType<CLabelControl>().Select(c => c.Name).ToArray();
            });
        script.Run();
        Assert.Empty(script.Messages);

        // The paste must add a second label whose name differs from "Field".
        Assert.Equal(2, names.Length);
        Assert.Contains("Field", names);
        Assert.NotEqual(names[0], names[1]);
    }

    [Fact]
    public void EditField_ADataBarcodeOpenedWithoutOwner_TakesTheNewColumn()
    {
        SheetDb.Create();
        string column = "Name";
        CBarcodeControl barcode = null;
        DialogResult edited = DialogResult.None;
        // The lambda reads column when page 8 is answered: "Name" on insert, "City" on edit.
        var answers = ItemAnswers("rbP5PopDB", null, () => column);
        var script = new SheetScript(answers.Answer);
        script.Step(f => TestHost.Click(f, "tsmiNew_Click"))
            .Step(f => Data(f).InvokeAddNewDataConnection(f, FormStartPosition.CenterParent))
            .Step(f => Data(f).InvokeAddNewDataSource(f, FormStartPosition.CenterParent).LoadData())
            .Step(f => Draw(f, typeof(CBarcodeControl)))
            .Step(f =>
            {
                // The label designer and the template wizard open the wizard without an owner.
                column = "City";
                barcode = f.CsdCoverSheetDesigner.CoverSheet.Controls.OfType<CBarcodeControl>().Single();
                var host = (IDesignerHost)f.CsdCoverSheetDesigner.GetService(typeof(IDesignerHost));
                // Answered by the same timer; OK means the edit was accepted.
                edited = new frmAddItemWizard(host, barcode, ESCSWizardMode.EditControl).ShowDialog();
                // Values are rebuilt from the newly chosen column.
                barcode.GetValues();
            });
        script.Run();
        Assert.Empty(script.Messages);

        Assert.Equal(DialogResult.OK, edited);
        // Skip(8) drops the five connection and source pages and the three insert pages (5, 8,
        // 6_Populated), leaving the edit wizard's pages.
        Assert.Equal("CWizardPage5 CWizardPage8 CWizardPage6_Populated", string.Join(" ", answers.PagesSeen.Skip(8)));
        Assert.Equal("City", barcode.DisplayMember);
        Assert.Equal(new[] { "City1", "City2", "City3" }, barcode.Values.Take(3));
    }

    [Fact]
    public void TextLabelWizard_EditingATextLabel_ShowsItsTextAndKeepsTheNewOne()
    {
        // No main form is needed; Modal shows the wizard on its own STA thread.
        var label = new CTextLabel { Text = "Hello" };
        string shown = null;
        DialogResult result = DialogResult.None;
        var answers = new WizardAnswers().On("CLabelTextPage", p =>
        {
            var text = (TextBox)TestHost.GetField(p, "txtText");
            shown = text.Text;
            text.Text = "World";
        });
        SheetScript.Modal(answers.Answer, () => result = new frmAddTextLabelWizard(null, label, ESCSWizardMode.Update).ShowDialog());

        Assert.Equal(DialogResult.OK, result);
        Assert.Equal("Hello", shown);
        Assert.Equal("World", label.Text);
    }

    [Fact]
    public void InsertLabel_FromTheProgramStart_AddsItsDataSourceAndConnectionThroughTheWizardButtons()
    {
        SheetDb.Create();
        CLabelControl label = null;
        // No connection or data source exists yet: page 8's button opens the data source wizard,
        // whose page 9 opens the connection wizard inside it.
        var answers = ItemAnswers("rbP2PopDB", null)
            .On("CWizardPage8", p =>
            {
                // Runs while the item wizard is busy, so Answer returns false for it and answers
                // the data source wizard this click opens.
                TestHost.Click(p, "btnAddDataSource_Click");
                ((ComboBox)TestHost.GetField(p, "cboDisplayMember")).SelectedItem = "Name";
            })
            .On("CWizardPage9", p =>
            {
                var page = (CWizardPage9)p;
                // Opens the connection wizard; after it closes the new connection is offered and
                // the People table can be chosen.
                TestHost.Click(p, "btnP9AddConnection_Click");
                page.cboTableNames.SelectedItem = "People";
                page.grdTableColumns.Columns["Name"].Selected = true;
            });
        var script = new SheetScript(answers.Answer);
        script.Step(f => TestHost.Click(f, "tsmiNew_Click"))
            .Step(f => Draw(f, typeof(CLabelControl)))
            .Step(f =>
            {
                // The data source was made inside the item wizard and is not loaded yet, so it is
                // loaded before GetValues.
                label = f.CsdCoverSheetDesigner.CoverSheet.Controls.OfType<CLabelControl>().Single();
                ((CBindingSource)label.DataSource).LoadData();
                label.GetValues();
            });
        script.Run();
        Assert.Empty(script.Messages);

        // The nesting shows in the order: 2 and 8 of the item wizard, 9 of the data source wizard,
        // 18, 10 and 15 of the connection wizard, 14 back in the data source wizard, then
        // 3_Populated.
        Assert.Equal("CWizardPage2 CWizardPage8 CWizardPage9 CWizardPage18 CWizardPage10 CWizardPage15 CWizardPage14 CWizardPage3_Populated",
            string.Join(" ", answers.PagesSeen));
        var source = (CBindingSource)label.DataSource;
        Assert.Equal("PeopleSource", source.Name);
        Assert.Equal("People", source.Connection.Name);
        Assert.Equal(new[] { "Name1", "Name2", "Name3" }, label.Values.Take(3));
    }
}
