using System;
using System.Collections.Generic;
using System.Data.Odbc;
using System.Drawing;
using System.ComponentModel.Design;
using System.Drawing.Design;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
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
    public const string Dsn = "SheetTestDsn";

    public static void Create()
    {
        string dir = Path.Combine(Path.GetTempPath(), "scs-data-" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(dir);
        string db = Path.Combine(dir, "people.db");
        File.WriteAllText(Path.Combine(dir, "odbc.ini"), "[" + Dsn + "]\nDriver=SQLite3\nDatabase=" + db + "\n");
        Environment.SetEnvironmentVariable("ODBCINI", Path.Combine(dir, "odbc.ini"));
        using (var connection = new OdbcConnection("Driver=SQLite3;Database=" + db))
        {
            connection.Open();
            new OdbcCommand("CREATE TABLE People (Id INTEGER, Name TEXT, City TEXT)", connection).ExecuteNonQuery();
            for (int i = 1; i <= 12; i++)
            {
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
    public readonly List<string> Messages = new List<string>();
    readonly Queue<Action<MainForm>> m_Steps = new Queue<Action<MainForm>>();
    readonly Func<Form, bool> m_Dialogs;
    MainForm m_Form;
    bool m_bStepRunning, m_bClosing;
    Exception m_Failure;

    public SheetScript(Func<Form, bool> dialogs)
    {
        m_Dialogs = dialogs;
    }

    public SheetScript Step(Action<MainForm> step)
    {
        m_Steps.Enqueue(step);
        return this;
    }

    public void Run()
    {
        Thread thread = new Thread(() =>
        {
            using (var timer = new System.Windows.Forms.Timer { Interval = 150 })
            {
                timer.Tick += (s, e) => Tick(timer);
                timer.Start();
                try { typeof(MainForm).Assembly.EntryPoint.Invoke(null, new object[] { new string[0] }); }
                catch (Exception ex) { m_Failure = m_Failure ?? ex; }
            }
        });
        thread.SetApartmentState(ApartmentState.STA);
        thread.Start();
        Assert.True(thread.Join(TimeSpan.FromSeconds(120)), "the program did not finish the script in time");
        if (m_Failure != null) throw new Exception("failed on the UI thread", m_Failure);
    }

    /// <summary>Shows a dialog outside the program's main form, answering it the same way.</summary>
    public static void Modal(Func<Form, bool> dialogs, Action show)
    {
        Exception failure = null;
        Thread thread = new Thread(() =>
        {
            using (var timer = new System.Windows.Forms.Timer { Interval = 150 })
            {
                timer.Tick += (s, e) => Application.OpenForms.Cast<Form>().Where(f => f.Visible).Any(dialogs);
                timer.Start();
                try { show(); }
                catch (Exception ex) { failure = ex; }
            }
        });
        thread.SetApartmentState(ApartmentState.STA);
        thread.Start();
        Assert.True(thread.Join(TimeSpan.FromSeconds(60)), "the dialog was not closed in time");
        if (failure != null) throw new Exception("failed on the UI thread", failure);
    }

    void Tick(System.Windows.Forms.Timer timer)
    {
        List<Form> open = Application.OpenForms.Cast<Form>().Where(f => !(f is MainForm) && f.Visible).ToList();
        Form box = open.FirstOrDefault(f => f.GetType().Name == "MessageBoxForm");
        if (box != null)
        {
            if (!m_bClosing)
                Messages.Add(string.Join(" | ", box.GetType().GetFields(BindingFlags.Instance | BindingFlags.NonPublic)
                    .Where(f => f.FieldType == typeof(string)).Select(f => f.GetValue(box) as string)));
            box.Close();
            return;
        }
        if (open.Any(m_Dialogs))
            return;
        if (m_bStepRunning)
            return;
        m_Form = m_Form ?? Application.OpenForms.OfType<MainForm>().FirstOrDefault(f => f.Visible);
        if (m_Form == null)
            return;
        if (m_Steps.Count == 0)
        {
            timer.Stop();
            m_bClosing = true;
            typeof(MainForm).GetField("m_bCoversheetChanged", BindingFlags.Instance | BindingFlags.NonPublic).SetValue(m_Form, false);
            m_Form.Close();
            return;
        }
        Action<MainForm> step = m_Steps.Dequeue();
        m_bStepRunning = true;
        // Posted, so a modal dialog the step opens runs while this timer keeps ticking.
        m_Form.BeginInvoke(new Action(() =>
        {
            try { step(m_Form); }
            catch (Exception ex) { m_Failure = m_Failure ?? ex; m_Steps.Clear(); }
            finally { m_bStepRunning = false; }
        }));
    }
}

/// <summary>The program's non-public members the tests reach, by name.</summary>
static class P
{
    public static object Get(object obj, string name)
    {
        for (Type t = obj.GetType(); t != null; t = t.BaseType)
        {
            FieldInfo f = t.GetField(name, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public);
            if (f != null) return f.GetValue(obj);
        }
        throw new MissingMemberException(obj.GetType().Name, name);
    }

    public static void Call(object obj, string name)
    {
        for (Type t = obj.GetType(); t != null; t = t.BaseType)
        {
            MethodInfo m = t.GetMethod(name, BindingFlags.Instance | BindingFlags.NonPublic, null, new[] { typeof(object), typeof(EventArgs) }, null);
            if (m != null) { m.Invoke(obj, new object[] { obj, EventArgs.Empty }); return; }
        }
        throw new MissingMemberException(obj.GetType().Name, name);
    }

    public static T Service<T>(MainForm form) where T : class
    {
        return form.CsdCoverSheetDesigner.GetService(typeof(T)) as T;
    }
}

/// <summary>
/// Answers the program's dialogs: File > New with a blank sheet, and each wizard page by its type
/// name: the actions of the page's type and base types fill it, then Next is pressed. A page still
/// showing after its Next (its check failed) cancels the wizard; an exception is recorded as a page.
/// </summary>
class WizardAnswers
{
    readonly Dictionary<string, Action<CWizardPageBase>> m_Pages = new Dictionary<string, Action<CWizardPageBase>>();
    readonly HashSet<CWizardPageBase> m_Done = new HashSet<CWizardPageBase>();
    public readonly List<string> PagesSeen = new List<string>();
    readonly HashSet<Form> m_Busy = new HashSet<Form>();

    public WizardAnswers On(string pageType, Action<CWizardPageBase> fill)
    {
        m_Pages[pageType] = fill;
        return this;
    }

    public bool Answer(Form dialog)
    {
        var options = dialog as frmNewCoversheetOptions;
        if (options != null)
        {
            options.rbBlank.Checked = true;
            options.btnOk.PerformClick();
            return true;
        }
        var wizard = dialog as frmWizardBase;
        if (wizard == null)
            return false;
        CWizardPageBase page = wizard.ActivePage;
        if (m_Busy.Contains(wizard))
            return false; // its page is being answered; a wizard that page opened may be showing
        if (page == null || !page.Visible)
            return true;
        if (m_Done.Contains(page))
        {
            wizard.DialogResult = DialogResult.Cancel;
            return true;
        }
        m_Done.Add(page);
        PagesSeen.Add(page.GetType().Name);
        var types = new List<Type>();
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
                P.Call(wizard, "btnNext_Click");
            }
            // Recorded here: unhandled on the UI thread, Mono would end the program.
            catch (Exception ex) { PagesSeen.Add("error: " + (ex.InnerException ?? ex).Message); }
            finally { m_Busy.Remove(wizard); }
        }));
        return true;
    }
}

[Collection("windows")]
public class DataWizardTests
{
    static IDataSourceProviderService Data(MainForm f)
    {
        return P.Service<IDataSourceProviderService>(f);
    }

    [Fact]
    public void AddDataConnection_OnASQLiteDsn_TestsTheConnectionAndAddsItUnderItsName()
    {
        SheetDb.Create();
        CDataSourceConnection added = null;
        CDataSourceConnection[] listed = null;
        var answers = ConnectionAnswers();
        var script = new SheetScript(answers.Answer);
        script.Step(f => P.Call(f, "tsmiNew_Click"))
            .Step(f => added = Data(f).InvokeAddNewDataConnection(f, FormStartPosition.CenterParent))
            .Step(f => listed = Data(f).GetConnectionsList());
        script.Run();
        Assert.Empty(script.Messages);

        Assert.Equal(new[] { "CWizardPage18", "CWizardPage10", "CWizardPage15" }, answers.PagesSeen);
        Assert.NotNull(added);
        Assert.Equal("People", added.Name);
        Assert.Equal("People", added.Site.Name);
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
                page.rbP8Custom.Checked = true;
                page.txtCustom.Text = "Driver=NoSuchDriver;Database=/nonexistent.db";
            });
        var script = new SheetScript(answers.Answer);
        script.Step(f => P.Call(f, "tsmiNew_Click"))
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
                page.cboConnections.SelectedIndex = 0;
                tables = page.cboTableNames.Items.Cast<string>().ToArray();
                page.cboTableNames.SelectedItem = "People";
                previewRows = page.grdTableColumns.Rows.Count;
                page.grdTableColumns.Columns["Name"].Selected = true;
                page.grdTableColumns.Columns["City"].Selected = true;
            })
            .On("CWizardPage14", p => ((CWizardPage14)p).txtName.Text = "PeopleSource");
        var script = new SheetScript(answers.Answer);
        script.Step(f => P.Call(f, "tsmiNew_Click"))
            .Step(f => Data(f).InvokeAddNewDataConnection(f, FormStartPosition.CenterParent))
            .Step(f =>
            {
                added = Data(f).InvokeAddNewDataSource(f, FormStartPosition.CenterParent);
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
        Assert.Equal(new[] { "City", "Name" }, added.DataSourceColumns.OrderBy(c => c));
        Assert.Equal(12, added.BindingSource.Rows.Count);
        Assert.Equal("Name12", added.BindingSource.Rows[11]["Name"]);
    }

    /// <summary>Draws a new field of the given type on the sheet, as the toolbox and the mouse do.</summary>
    static void Draw(MainForm f, Type fieldType)
    {
        var toolbox = P.Service<IToolboxService>(f);
        toolbox.SetSelectedToolboxItem(toolbox.GetToolboxItems().Cast<ToolboxItem>().First(i => i.TypeName == fieldType.FullName));
        f.CsdCoverSheetDesigner.CreateNewComponent(new Rectangle(20, 20, 200, 40));
    }

    /// <summary>Answers for every page of the item wizard; the kind page checks the given button.</summary>
    static WizardAnswers ItemAnswers(string kindButton, string textFile, Func<string> column = null)
    {
        return ConnectionAnswers()
            .On("CWizardPage9", p =>
            {
                var page = (CWizardPage9)p;
                page.cboConnections.SelectedIndex = 0;
                page.cboTableNames.SelectedItem = "People";
                page.grdTableColumns.Columns["Name"].Selected = true;
                page.grdTableColumns.Columns["City"].Selected = true;
            })
            .On("CWizardPage14", p => ((CWizardPage14)p).txtName.Text = "PeopleSource")
            .On("CWizardPage2", p => ((RadioButton)P.Get(p, kindButton)).Checked = true)
            .On("CWizardPage5", p => ((RadioButton)P.Get(p, kindButton)).Checked = true)
            .On("CWizardPage8", p =>
            {
                ((ComboBox)P.Get(p, "cboDataSources")).SelectedIndex = 0;
                ((ComboBox)P.Get(p, "cboDisplayMember")).SelectedItem = column == null ? "Name" : column();
            })
            .On("CWizardPage3Base", p => { ((CWizardPage3Base)p).txtP3Name.Text = "Field"; ((TextBox)P.Get(p, "txtText")).Text = "Caption"; })
            .On("CWizardPage6Base", p => { ((CWizardPage6Base)p).txtP6Name.Text = "Field"; ((TextBox)P.Get(p, "txtText")).Text = "Caption"; })
            .On("CWizardPage3_UserInput", p => ((CWizardPage3_UserInput)p).txtP3Template.Text = "Your name")
            .On("CWizardPage6_UserInput", p => ((CWizardPage6_UserInput)p).txtP6Template.Text = "Your name")
            .On("CWizardPage6_Static", p => ((TextBox)P.Get(p, "txtValue")).Text = "12345")
            .On("CWizardPage4Base", p => ((CWizardPage4Base)p).txtP4File.Text = textFile)
            .On("CWizardPage7Base", p => ((TextBox)P.Get(p, "txtP7TextFileName")).Text = textFile);
    }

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
        string textFile = Path.Combine(Path.GetTempPath(), "scs-values-" + Guid.NewGuid().ToString("N") + ".txt");
        File.WriteAllLines(textFile, new[] { "Alpha", "Beta", "Gamma" });
        Type fieldType = field == "Label" ? typeof(CLabelControl) : typeof(CBarcodeControl);
        CCoversheetFieldControl inserted = null;
        var answers = ItemAnswers(kindButton, textFile);
        var script = new SheetScript(answers.Answer);
        script.Step(f => P.Call(f, "tsmiNew_Click"))
            .Step(f => Data(f).InvokeAddNewDataConnection(f, FormStartPosition.CenterParent))
            .Step(f => Data(f).InvokeAddNewDataSource(f, FormStartPosition.CenterParent).LoadData())
            .Step(f => Draw(f, fieldType))
            .Step(f =>
            {
                inserted = f.CsdCoverSheetDesigner.CoverSheet.Controls.OfType<CCoversheetFieldControl>().SingleOrDefault();
                inserted?.GetValues();
            });
        script.Run();
        Assert.Empty(script.Messages);

        Assert.Equal("CWizardPage18 CWizardPage10 CWizardPage15 CWizardPage9 CWizardPage14 " + itemPages, string.Join(" ", answers.PagesSeen));
        Assert.IsType(fieldType, inserted);
        Assert.Equal("Field", inserted.Name);
        Assert.Equal(kind, (inserted is CLabelControl ? (object)((CLabelControl)inserted).LabelType : ((CBarcodeControl)inserted).BarcodeType).ToString());
        object value = typeof(CCoversheetFieldControl).GetProperty(shown).GetValue(inserted);
        Assert.Equal(expected, value is List<string> ? string.Join("|", ((List<string>)value).Take(3)) : value);
    }

    [Fact]
    public void EditField_ADataBarcodeOpenedWithoutOwner_TakesTheNewColumn()
    {
        SheetDb.Create();
        string column = "Name";
        CBarcodeControl barcode = null;
        DialogResult edited = DialogResult.None;
        var answers = ItemAnswers("rbP5PopDB", null, () => column);
        var script = new SheetScript(answers.Answer);
        script.Step(f => P.Call(f, "tsmiNew_Click"))
            .Step(f => Data(f).InvokeAddNewDataConnection(f, FormStartPosition.CenterParent))
            .Step(f => Data(f).InvokeAddNewDataSource(f, FormStartPosition.CenterParent).LoadData())
            .Step(f => Draw(f, typeof(CBarcodeControl)))
            .Step(f =>
            {
                // The label designer and the template wizard open the wizard without an owner.
                column = "City";
                barcode = f.CsdCoverSheetDesigner.CoverSheet.Controls.OfType<CBarcodeControl>().Single();
                var host = (IDesignerHost)f.CsdCoverSheetDesigner.GetService(typeof(IDesignerHost));
                edited = new frmAddItemWizard(host, barcode, ESCSWizardMode.EditControl).ShowDialog();
                barcode.GetValues();
            });
        script.Run();
        Assert.Empty(script.Messages);

        Assert.Equal(DialogResult.OK, edited);
        Assert.Equal("CWizardPage5 CWizardPage8 CWizardPage6_Populated", string.Join(" ", answers.PagesSeen.Skip(8)));
        Assert.Equal("City", barcode.DisplayMember);
        Assert.Equal(new[] { "City1", "City2", "City3" }, barcode.Values.Take(3));
    }

    [Fact]
    public void TextLabelWizard_EditingATextLabel_ShowsItsTextAndKeepsTheNewOne()
    {
        var label = new CTextLabel { Text = "Hello" };
        string shown = null;
        DialogResult result = DialogResult.None;
        var answers = new WizardAnswers().On("CLabelTextPage", p =>
        {
            var text = (TextBox)P.Get(p, "txtText");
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
        var answers = ItemAnswers("rbP2PopDB", null)
            .On("CWizardPage8", p =>
            {
                P.Call(p, "btnAddDataSource_Click");
                ((ComboBox)P.Get(p, "cboDisplayMember")).SelectedItem = "Name";
            })
            .On("CWizardPage9", p =>
            {
                var page = (CWizardPage9)p;
                P.Call(p, "btnP9AddConnection_Click");
                page.cboTableNames.SelectedItem = "People";
                page.grdTableColumns.Columns["Name"].Selected = true;
            });
        var script = new SheetScript(answers.Answer);
        script.Step(f => P.Call(f, "tsmiNew_Click"))
            .Step(f => Draw(f, typeof(CLabelControl)))
            .Step(f =>
            {
                label = f.CsdCoverSheetDesigner.CoverSheet.Controls.OfType<CLabelControl>().Single();
                ((CBindingSource)label.DataSource).LoadData();
                label.GetValues();
            });
        script.Run();
        Assert.Empty(script.Messages);

        Assert.Equal("CWizardPage2 CWizardPage8 CWizardPage9 CWizardPage18 CWizardPage10 CWizardPage15 CWizardPage14 CWizardPage3_Populated",
            string.Join(" ", answers.PagesSeen));
        var source = (CBindingSource)label.DataSource;
        Assert.Equal("PeopleSource", source.Name);
        Assert.Equal("People", source.Connection.Name);
        Assert.Equal(new[] { "Name1", "Name2", "Name3" }, label.Values.Take(3));
    }
}
