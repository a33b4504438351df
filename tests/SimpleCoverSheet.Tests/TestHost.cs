using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using SimpleCoverSheet;
using SimpleCoverSheet.Configuration;
using SimpleCoverSheet.Forms;
using Xunit;

/// <summary>What the test classes share: running the program on an STA thread, reaching its members, set-up.</summary>
static class TestHost
{
    /// <summary>
    /// Runs body on a new STA thread while a Windows Forms timer calls tick every tickInterval milliseconds;
    /// waits up to timeoutSeconds, then rethrows what failed on that thread: first what tickFailure reports,
    /// else body's own exception.
    /// </summary>
    public static void RunOnStaThread(Action body, Action<System.Windows.Forms.Timer> tick, int tickInterval,
        int timeoutSeconds, string timeoutMessage, Func<Exception> tickFailure = null)
    {
        Exception bodyFailure = null;
        Thread thread = new Thread(() =>
        {
            using (var timer = new System.Windows.Forms.Timer { Interval = tickInterval })
            {
                timer.Tick += (s, e) => tick(timer);
                timer.Start();
                try { body(); }
                catch (Exception ex) { bodyFailure = ex; }
            }
        });
        thread.SetApartmentState(ApartmentState.STA);
        thread.Start();
        Assert.True(thread.Join(TimeSpan.FromSeconds(timeoutSeconds)), timeoutMessage);
        Exception failure = (tickFailure == null ? null : tickFailure()) ?? bodyFailure;
        if (failure != null) throw new Exception("failed on the UI thread", failure);
    }

    /// <summary>Starts the program the way Program.Main does, through the assembly's entry point.</summary>
    public static void StartLikeProgramMain(params string[] args)
    {
        typeof(MainForm).Assembly.EntryPoint.Invoke(null, new object[] { args });
    }

    /// <summary>Closes the main form without the question whether to save the changed sheet.</summary>
    public static void CloseWithoutSaving(MainForm form)
    {
        typeof(MainForm).GetField("m_bCoversheetChanged", BindingFlags.Instance | BindingFlags.NonPublic).SetValue(form, false);
        form.Close();
    }

    /// <summary>The texts a message box holds, joined with " | "; leaveOutNulls drops the unset ones.</summary>
    public static string MessageText(Form box, bool leaveOutNulls = true)
    {
        var texts = box.GetType().GetFields(BindingFlags.Instance | BindingFlags.NonPublic)
            .Where(f => f.FieldType == typeof(string)).Select(f => f.GetValue(box) as string);
        return string.Join(" | ", leaveOutNulls ? texts.Where(s => s != null) : texts);
    }

    /// <summary>Answers File > New with a blank sheet; false for any other window.</summary>
    public static bool AnswerNewSheetDialog(Form dialog)
    {
        var options = dialog as frmNewCoversheetOptions;
        if (options == null) return false;
        options.rbBlank.Checked = true;
        options.btnOk.PerformClick();
        return true;
    }

    /// <summary>A field of obj or of its base types, public or not, by name.</summary>
    public static object GetField(object obj, string name)
    {
        for (Type t = obj.GetType(); t != null; t = t.BaseType)
        {
            FieldInfo f = t.GetField(name, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public);
            if (f != null) return f.GetValue(obj);
        }
        throw new MissingMemberException(obj.GetType().Name, name);
    }

    /// <summary>Calls a method of obj or of its base types, public or not, by name and number of arguments.</summary>
    public static object Call(object obj, string name, params object[] args)
    {
        for (Type t = obj.GetType(); t != null; t = t.BaseType)
        {
            MethodInfo m = t.GetMethods(BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public)
                .FirstOrDefault(x => x.Name == name && x.GetParameters().Length == args.Length);
            if (m != null) return m.Invoke(obj, args);
        }
        throw new MissingMemberException(obj.GetType().Name, name);
    }

    /// <summary>Calls an event handler of the window by name, as its control's click would.</summary>
    public static void Click(object window, string handler)
    {
        Call(window, handler, window, EventArgs.Empty);
    }

    /// <summary>Clicks the menu item, toolbar button or button held in the owner's field of that name.</summary>
    public static void PerformClick(object owner, string fieldName)
    {
        object item = GetField(owner, fieldName);
        if (item is ToolStripItem) ((ToolStripItem)item).PerformClick(); else ((Button)item).PerformClick();
    }

    public static T Service<T>(MainForm form) where T : class
    {
        return form.CsdCoverSheetDesigner.GetService(typeof(T)) as T;
    }

    /// <summary>A new empty folder in the temp folder, its name starting with prefix.</summary>
    public static string NewTempFolder(string prefix)
    {
        string folder = Path.Combine(Path.GetTempPath(), prefix + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(folder);
        return folder;
    }

    /// <summary>
    /// Makes folder the program's settings folder (XDG_CONFIG_HOME) and the desktop, where Mono's file
    /// dialogs open (they stop with a message where it is missing); returns the old XDG_CONFIG_HOME.
    /// </summary>
    public static string UseSettingsAndDesktopFolder(string folder)
    {
        string oldConfigHome = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME");
        Directory.CreateDirectory(folder);
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", folder);
        File.WriteAllText(Path.Combine(folder, "user-dirs.dirs"), "XDG_DESKTOP_DIR=\"" + folder + "\"\n");
        CConfiguration.Instance.Reload();
        return oldConfigHome;
    }

    /// <summary>Puts XDG_CONFIG_HOME back and reloads the program's settings from there.</summary>
    public static void RestoreSettingsFolder(string oldConfigHome)
    {
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", oldConfigHome);
        CConfiguration.Instance.Reload();
    }
}

/// <summary>
/// The program on an STA thread; a timer plays the steps on the main form one after the other, hands every
/// other open window of this run to Dialogs, and notes and closes the message boxes Dialogs leaves. After a
/// failure every window is closed, so the program ends.
/// </summary>
class ScriptedProgram<TSelf> where TSelf : ScriptedProgram<TSelf>
{
    public readonly List<string> Messages = new List<string>();
    public Func<Form, bool> Dialogs = f => false;
    readonly Queue<Action<MainForm>> m_Steps = new Queue<Action<MainForm>>();
    readonly HashSet<Form> m_Seen = new HashSet<Form>();
    MainForm m_Form;
    Exception m_Failure;
    bool m_bBusy;

    public TSelf Step(Action<MainForm> step) { m_Steps.Enqueue(step); return (TSelf)this; }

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
    /// Accepts Mono's open or save file dialog (a DialogForm) one tick after it shows (it lists its folder
    /// first), with fileName typed in (null keeps the name the program proposed); passes that name to seen.
    /// False for any other window and until answered.
    /// </summary>
    public bool AnswerFileDialog(Form dialog, string fileName, Action<string> seen = null)
    {
        if (dialog.GetType().Name != "DialogForm") return false;
        var owner = dialog.GetType().GetField("owner", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(dialog) as FileDialog;
        if (owner == null) return false;
        if (m_Seen.Add(dialog)) return false;
        var name = (ComboBox)typeof(FileDialog).GetField("fileNameComboBox", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(owner);
        if (fileName != null) name.Text = fileName;
        seen?.Invoke(name.Text);
        Post(() => ((Button)typeof(FileDialog).GetField("openSaveButton", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(owner)).PerformClick());
        return true;
    }

    /// <summary>Runs body, which starts the program, on the STA thread while the timer plays the script.</summary>
    protected void RunProgram(Action body)
    {
        TestHost.RunOnStaThread(body, Tick, 200, 120, "the program did not finish in time", () => m_Failure);
    }

    void Tick(System.Windows.Forms.Timer timer)
    {
        foreach (Form open in Application.OpenForms.Cast<Form>().ToList())
        {
            // Windows left by other runs belong to other threads.
            if (open is MainForm || !open.Visible || open.InvokeRequired) continue;
            if (m_Failure != null) { m_Steps.Clear(); open.Close(); continue; }
            try
            {
                if (Dialogs(open)) return;
            }
            catch (Exception ex) { m_Failure = ex; return; }
            if (open.GetType().Name == "MessageBoxForm")
            {
                Messages.Add(TestHost.MessageText(open));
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
            TestHost.CloseWithoutSaving(m_Form);
            return;
        }
        Action<MainForm> step = m_Steps.Dequeue();
        m_bBusy = true;
        Post(() => { try { step(m_Form); } finally { m_bBusy = false; } });
    }
}

/// <summary>The steps of a script, played on the program's main form one at a time from a timer's ticks.</summary>
class StepPlayer
{
    readonly Queue<Action<MainForm>> m_Steps = new Queue<Action<MainForm>>();
    /// <summary>What a step threw first; a step that throws ends the script.</summary>
    public Exception Failure;
    public bool StepRunning { get; private set; }
    public bool AllPlayed { get { return m_Steps.Count == 0; } }

    public void Add(Action<MainForm> step) { m_Steps.Enqueue(step); }

    /// <summary>
    /// Once every step has been played, stops the timer and closes the form without saving; else posts the
    /// next step to the form, so a modal dialog the step opens runs while the timer keeps ticking.
    /// </summary>
    public void PlayNext(System.Windows.Forms.Timer timer, MainForm form)
    {
        if (AllPlayed)
        {
            timer.Stop();
            TestHost.CloseWithoutSaving(form);
            return;
        }
        Action<MainForm> step = m_Steps.Dequeue();
        StepRunning = true;
        form.BeginInvoke(new Action(() =>
        {
            try { step(form); }
            catch (Exception ex) { Failure = Failure ?? ex; m_Steps.Clear(); }
            finally { StepRunning = false; }
        }));
    }
}
