/*
 * Covers program startup and some standalone pieces: what the editor shows with no arguments, that
 * a culture saved in the settings carries into menus and messages, the licence prompts, and
 * command-line parsing. UI tests go through Sta.Run, whose tick callback inspects the open
 * windows. The callback returns true once it has closed the window it waited for, which stops the
 * timer and lets the body return. Results are copied out and asserted afterwards.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using SimpleCoverSheet;
using SimpleCoverSheet.Configuration;
using SimpleCoverSheetShared;
using Xunit;

/// <summary>Runs code on an STA thread with a timer that looks at the open windows meanwhile.</summary>
static class Sta
{
    /// <summary>
    /// Returning true from onTick stops the timer. The body must then end on its own, usually
    /// because the window it showed was closed.
    /// </summary>
    public static void Run(Action body, Func<bool> onTick)
    {
        TestHost.RunOnStaThread(body, timer => { if (onTick()) timer.Stop(); }, 300, 60, "the window was not closed in time");
    }
}

[Collection("windows")]
public class StartTests
{
    /// <summary>
    /// Yields each item and then, depth-first, the items of its drop-down, so submenu entries are
    /// included.
    /// </summary>
    static IEnumerable<ToolStripItem> AllItems(ToolStripItemCollection items)
    {
        foreach (ToolStripItem item in items)
        {
            yield return item;
            if (item is ToolStripDropDownItem dd)
                foreach (ToolStripItem sub in AllItems(dd.DropDownItems))
                    yield return sub;
        }
    }

    static IEnumerable<Control> AllControls(Control parent)
    {
        foreach (Control c in parent.Controls)
        {
            yield return c;
            foreach (Control sub in AllControls(c))
                yield return sub;
        }
    }

    [Fact]
    public void Program_WithoutArguments_OpensTheEditorAsFreewareWithLabelledMenusAndToolbars()
    {
        string title = null;
        List<string> topMenus = null, unlabelled = null;
        int toolbars = 0;
        Sta.Run(
            () => TestHost.StartLikeProgramMain(),
            () =>
            {
                MainForm form = Application.OpenForms.OfType<MainForm>().FirstOrDefault(f => f.Visible);
                if (form == null) return false;
                title = form.Text;
                var strips = AllControls(form).OfType<ToolStrip>().ToList();
                MenuStrip menu = strips.OfType<MenuStrip>().Single();
                topMenus = menu.Items.Cast<ToolStripItem>().Where(i => i.Available).Select(i => i.Text.Replace("&", "")).ToList();
                // Counts tool strips that have at least one item, leaving out the menu bar and
                // open drop-downs.
                toolbars = strips.Count(s => !(s is MenuStrip) && !(s is ToolStripDropDown) && s.Items.Count > 0);
                // An item counts as unlabelled when it has neither text nor a tooltip; separators
                // are exempt.
                unlabelled = strips.SelectMany(s => AllItems(s.Items))
                    .Where(i => !(i is ToolStripSeparator) && string.IsNullOrEmpty(i.Text) && string.IsNullOrEmpty(i.ToolTipText))
                    .Select(i => i.Name).ToList();
                form.Close();
                return true;
            });

        Assert.Equal(COEMLocalizer.ApplicationCaption + " - Freeware", title);
        Assert.Equal(new[] { "File", "Options", "Help" }, topMenus);
        Assert.True(toolbars >= 2, "toolbars: " + toolbars);
        Assert.Empty(unlabelled);
    }

    [Fact]
    public void Program_WithRussianInTheSettings_ShowsItsMenuAndMessagesInRussian()
    {
        string folder = TestHost.NewTempFolder("ru-");
        string oldConfigHome = TestHost.UseSettingsAndDesktopFolder(folder);
        string message = null, fileMenu = null;
        try
        {
            // Saved and then reloaded, so the program reads the Russian culture from the settings
            // file at startup.
            CConfiguration.Instance.CurrentCulture = "ru-RU";
            CConfiguration.Instance.Save();
            CConfiguration.Instance.Reload();
            Sta.Run(
                () => TestHost.StartLikeProgramMain(Path.Combine(folder, "missing.xcs")),
                () =>
                {
                    Form box = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible && f.GetType().Name == "MessageBoxForm");
                    // Returning false after closing the box keeps the timer running until the main
                    // form appears.
                    if (box != null) { message = TestHost.MessageText(box); box.Close(); return false; }
                    MainForm form = Application.OpenForms.OfType<MainForm>().FirstOrDefault(f => f.Visible);
                    if (form == null) return false;
                    fileMenu = AllControls(form).OfType<MenuStrip>().Single().Items[0].Text;
                    TestHost.CloseWithoutSaving(form);
                    return true;
                });
        }
        finally
        {
            TestHost.RestoreSettingsFolder(oldConfigHome);
            Directory.Delete(folder, true);
        }

        Assert.Equal("&Файл", fileMenu);
        Assert.Contains("Не удалось открыть файл", message);
    }
}

[Collection("windows")]
public class LicenceTests
{
    [Fact]
    public void ShowRegister_TheStandInRefuses_SoTheProgramStaysFreeware()
    {
        // Cleared first, so the assertion below shows that ShowRegister set freeware again after
        // refusing.
        License.IsFreeware = false;

        Assert.False(License.ShowRegister(false));
        Assert.True(License.IsFreeware);
    }

    [Fact]
    public void FreewareWarning_AsksToOrderAndBlocksTheFeature()
    {
        License.IsFreeware = true;
        string asked = null;
        bool blocked = false;
        Sta.Run(
            () => blocked = License.FreewareWarning(),
            () =>
            {
                Form box = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible && f.Text == "Activation Required");
                if (box == null) return false;
                asked = box.Text;
                box.Close();
                return true;
            });

        Assert.Equal("Activation Required", asked);
        Assert.True(blocked);
    }
}

public class CommandLineTests
{
    [Fact]
    public void Parse_ReadsTheSwitchesAndTakesAnAbsolutePathForTheSheet()
    {
        // A leading slash on an absolute path is not read as a switch, while /hide and /verbose
        // are. An empty /field: still adds an empty entry, and -PDF: both turns on printing and
        // names the PDF output.
        CommandLine cl = CommandLine.Parse(new[] { "/home/u/sheet.xcs", "-PDF:/tmp/out.pdf", "/hide",
            "/field:first", "/field:", "/groupby:Id", "/verbose" });

        Assert.Equal("/home/u/sheet.xcs", cl.ConfigName);
        Assert.True(cl.PrintCoversheet);
        Assert.True(cl.PrintPDF);
        Assert.Equal("/tmp/out.pdf", cl.PdfOutput);
        Assert.True(cl.HideGUI);
        Assert.Equal(new[] { "first", "" }, cl.GetUserFields);
        Assert.Equal("Id", cl.GroupBy);
    }
}
