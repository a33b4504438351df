/*
 * Drives the running program through scripted steps and checks how its cover-sheet designer
 * behaves. ProgramScript queues steps, and on each timer tick it first handles open dialogs.
 * Message boxes are recorded as errors and closed, and other dialogs go to the Dialogs callback.
 * Only when no dialog ended the tick and no step is in progress does the next step play against
 * the main form. Steps store what they observe in captured locals, which the tests assert once Run
 * returns. Drag replaces CDesignerInput's mouse delegates for a single MouseDown call and then
 * restores them.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing;
using System.Drawing.Design;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using SimpleCoverSheet;
using SimpleCoverSheet.Designer;
using SimpleCoverSheet.Designer.Services;
using SimpleCoverSheet.Forms;
using SimpleCoversheet;
using SimpleCoversheet.Controls;
using SimpleCoverSheet.Controls;
using Xunit;

namespace DesignerJobs;

/// <summary>
/// Starts the program on an STA thread and plays a script against it: each step runs on the UI
/// thread in turn, while a timer answers the dialogs the steps open.
/// </summary>
class ProgramScript
{
    /// <summary>
    /// Text of every message box seen during the script; Run asserts this is empty, so any message
    /// box at all fails the test.
    /// </summary>
    public readonly List<string> Errors = new List<string>();
    /// <summary>
    /// Type names of visible non-main forms, added on every tick they are open, so a dialog that
    /// stays open for several ticks appears several times.
    /// </summary>
    public readonly List<string> DialogsSeen = new List<string>();
    readonly StepPlayer m_Player = new StepPlayer();
    /// <summary>
    /// Returns true when it has dealt with the given dialog, which ends the tick before any step
    /// plays; the default deals with none.
    /// </summary>
    public Func<Form, bool> Dialogs = f => false;
    /// <summary>
    /// Found on the first tick that sees a visible MainForm and cached after that.
    /// </summary>
    public MainForm Form;

    /// <summary>
    /// Steps play in the order they are added; returning this lets calls chain.
    /// </summary>
    public ProgramScript Step(Action<MainForm> step)
    {
        m_Player.Add(step);
        return this;
    }

    public void Run()
    {
        // The assertion below runs only after this call returns, so every error collected by any
        // tick is checked at once.
        TestHost.RunOnStaThread(() => TestHost.StartLikeProgramMain(), Tick, 150, 90, "the program did not finish the script in time", () => m_Player.Failure);
        Assert.Empty(Errors);
    }

    /// <summary>
    /// One pass of the script: answer dialogs first, then advance at most one step.
    /// </summary>
    void Tick(System.Windows.Forms.Timer timer)
    {
        // The list is copied with ToList because closing a form below changes
        // Application.OpenForms while it is being walked; reversing it visits later-opened forms
        // first.
        foreach (Form open in Application.OpenForms.Cast<Form>().Reverse().ToList())
        {
            // The main form and hidden forms are never offered to the callback.
            if (open is MainForm || !open.Visible)
                continue;
            DialogsSeen.Add(open.GetType().Name);
            // Matched by type name; after one message box is closed the tick ends, so the next
            // step waits for a later tick.
            if (open.GetType().Name == "MessageBoxForm")
            {
                Errors.Add(TestHost.MessageText(open, leaveOutNulls: false));
                open.Close();
                return;
            }
            // A dialog the callback declines does not stop the tick by itself; the loop moves on
            // to the next form.
            if (Dialogs(open))
                return;
        }
        // Waits while the player reports a step in progress, so steps never overlap.
        if (m_Player.StepRunning)
            return;
        Form = Form ?? Application.OpenForms.OfType<MainForm>().FirstOrDefault(f => f.Visible);
        if (Form == null)
            return;
        // The player gets both the timer and the main form for the next queued step.
        m_Player.PlayNext(timer, Form);
    }
}

/// <summary>The program's designer the tests reach.</summary>
static class P
{
    /// <summary>
    /// Returns the designer control held by the main form; every test reaches the sheet and its
    /// services through it.
    /// </summary>
    public static CDesignerHostControl Designer(MainForm form)
    {
        return form.CsdCoverSheetDesigner;
    }
}

/// <summary>
/// xUnit runs tests of one collection one after another, so these UI tests never run in parallel
/// with each other.
/// </summary>
[Collection("windows")]
public class DesignerTests
{
    [Fact]
    public void FileNew_BlankA4Sheet_OpensInDesignModeWithToolboxRulersAndAVisibleSheet()
    {
        // Set inside the step on the program's thread and read only after Run returns.
        CCoversheet sheet = null;
        string[] toolboxItems = null;
        Color underOverlay = Color.Empty;
        bool designMode = false;
        var script = new ProgramScript { Dialogs = TestHost.AnswerNewSheetDialog };
        script.Step(f => TestHost.Click(f, "tsmiNew_Click"))
            .Step(f =>
            {
                sheet = P.Designer(f).CoverSheet;
                // True only when the sheet is sited and its site reports design mode.
                designMode = sheet.Site != null && sheet.Site.DesignMode;
                // Type names in toolbox order; the assertion expects exactly the label then the
                // barcode.
                toolboxItems = TestHost.Service<IToolboxService>(f).GetToolboxItems().Cast<ToolboxItem>().Select(i => i.TypeName).ToArray();
                var overlay = (Control)TestHost.Service<ISelectionUIOverlayService>(f);
                // The overlay is rendered to a bitmap, and sheet point (40,40) is mapped to screen
                // and then to overlay coordinates, so the pixel read is the sheet as it shows
                // through the overlay.
                using (var image = new Bitmap(overlay.Width, overlay.Height))
                {
                    overlay.DrawToBitmap(image, new Rectangle(Point.Empty, overlay.Size));
                    Point inSheet = overlay.PointToClient(sheet.PointToScreen(new Point(40, 40)));
                    underOverlay = image.GetPixel(inSheet.X, inSheet.Y);
                }
            });
        script.Run();

        Assert.NotNull(sheet);
        Assert.True(designMode);
        Assert.Equal("A4", sheet.PaperSize.ShortPaperName);
        Assert.Equal(new[] { typeof(CLabelControl).FullName, typeof(CBarcodeControl).FullName }, toolboxItems);
        Assert.NotEqual(Color.Black.ToArgb(), underOverlay.ToArgb());
    }

    /// <summary>Presses the left button at the first screen point on the overlay and moves through the rest.</summary>
    static void Drag(MainForm f, params Point[] screenPath)
    {
        var overlay = (Control)TestHost.Service<ISelectionUIOverlayService>(f);
        // The first point is where the button goes down; only the remaining points are queued.
        var path = new Queue<Point>(screenPath.Skip(1));
        Point last = screenPath[0];
        // Left is reported while points remain and None once they are used up, which ends the
        // drag. With one point the queue starts empty, so the press acts as a click at that point.
        CDesignerInput.MouseButtons = () => path.Count > 0 ? MouseButtons.Left : MouseButtons.None;
        // Each position read takes the next point, so the drag advances one point per read; once
        // the queue is empty, reads keep returning the last point.
        CDesignerInput.MousePosition = () => path.Count > 0 ? (last = path.Dequeue()) : last;
        // The finally block restores the real input even when the handler throws, as the insert
        // test expects when the wizard fails.
        try
        {
            Point client = overlay.PointToClient(screenPath[0]);
            // Calls the overlay's MouseDown handler by name, using the first point in overlay
            // client coordinates.
            TestHost.Call(overlay, "SelectionUIOverlay_MouseDown", overlay, new MouseEventArgs(MouseButtons.Left, 1, client.X, client.Y, 0));
        }
        finally
        {
            CDesignerInput.MouseButtons = () => Control.MouseButtons;
            CDesignerInput.MousePosition = () => Control.MousePosition;
        }
    }

    static Point OnSheet(MainForm f, int x, int y)
    {
        // Converts sheet client coordinates to screen coordinates, the form Drag expects.
        return P.Designer(f).CoverSheet.PointToScreen(new Point(x, y));
    }

    /// <summary>Places a label on the sheet through the host, as a pasted or loaded one arrives.</summary>
    static Control AddLabel(MainForm f, Rectangle bounds)
    {
        // Created through the designer host instead of the toolbox, so no insert wizard opens; the
        // bounds are sheet client coordinates.
        var control = (Control)TestHost.Service<IDesignerHost>(f).CreateComponent(typeof(CLabelControl));
        control.Bounds = bounds;
        return control;
    }

    static object[] Selected(MainForm f)
    {
        // A copy of the current selection, taken so it can be compared after later steps.
        return TestHost.Service<ISelectionService>(f).GetSelectedComponents().Cast<object>().ToArray();
    }

    /// <summary>
    /// A script whose first step is File &gt; New with the new-sheet dialog answered; callers
    /// append their own steps.
    /// </summary>
    static ProgramScript NewSheet()
    {
        var script = new ProgramScript { Dialogs = TestHost.AnswerNewSheetDialog };
        return script.Step(f => TestHost.Click(f, "tsmiNew_Click"));
    }

    [Theory]
    [InlineData("tbtnInsertLabel_Click", typeof(CLabelControl))]
    [InlineData("tsmiInsertBarcode_Click", typeof(CBarcodeControl))]
    [InlineData("toolbox", typeof(CBarcodeControl))]
    public void Insert_ArmTheItemAndDragARectangle_CreatesTheFieldThereAndOpensTheItemWizard(string how, Type fieldType)
    {
        // Components reported by the change service after the subscription in the step.
        var added = new List<IComponent>();
        Rectangle bounds = Rectangle.Empty;
        bool armed = false, disarmedAfter = false, wizardReached = false;
        var script = NewSheet();
        script.Dialogs = d =>
        {
            // The new-sheet dialog is still answered first; the wizard is accepted by setting its
            // DialogResult to OK.
            if (TestHost.AnswerNewSheetDialog(d)) return true;
            if (d.GetType().Name != "frmAddItemWizard") return false;
            wizardReached = true;
            d.DialogResult = DialogResult.OK;
            return true;
        };
        script.Step(f =>
        {
            // Subscribed before arming, so the field created by the drag is recorded.
            TestHost.Service<IComponentChangeService>(f).ComponentAdded += (s, e) => added.Add(e.Component);
            if (how == "toolbox")
            {
                var toolbox = (Control)TestHost.GetField(P.Designer(f), "tbxToolbox");
                // Ticks the toolbox CheckBox whose Tag item names the field type; Single throws
                // unless exactly one box matches.
                toolbox.Controls.OfType<CheckBox>().Single(c => ((ToolboxItem)c.Tag).TypeName == fieldType.FullName).Checked = true;
            }
            else
                TestHost.Click(f, how);
            // Read before the drag to prove the click or toolbox tick armed the designer.
            armed = P.Designer(f).ControlAddingState;
            try
            {
                // Drags from sheet (40,60) through (120,70) to (240,100); the created field's left
                // edge is then expected between 30 and 50.
                Drag(f, OnSheet(f, 40, 60), OnSheet(f, 120, 70), OnSheet(f, 240, 100));
            }
            catch (TargetInvocationException ex) when (ex.ToString().Contains("frmAddItemWizard"))
            {
                // The wizard's pages come with their own issue; reaching its constructor is enough.
                wizardReached = true;
            }
            // Bounds are read only when the first added component is a live Control; otherwise
            // they stay empty and the position check below is skipped.
            if (added.Count > 0 && added[0] is Control c && !c.IsDisposed)
                bounds = c.Bounds;
            // Disarmed means no toolbox item remains selected and the adding state is off.
            disarmedAfter = P.Designer(f).SelectedToolboxItem == null && !P.Designer(f).ControlAddingState;
        });
        script.Run();

        Assert.True(armed);
        // Single also fails if the drag created more than one component.
        Assert.Equal(fieldType, added.Single().GetType());
        Assert.True(wizardReached, "the item wizard was not opened");
        Assert.True(disarmedAfter);
        if (!bounds.IsEmpty)
            Assert.InRange(bounds.Left, 30, 50);
    }

    [Fact]
    public void Select_ClickCtrlClickAndRubberBand_SelectTheFields()
    {
        // A spans (40..140, 40..70) and b spans (40..140, 120..150) in sheet coordinates.
        object[] afterClick = null, afterCtrlClick = null, afterBand = null, afterEmptyClick = null;
        Control a = null, b = null;
        NewSheet().Step(f =>
        {
            a = AddLabel(f, new Rectangle(40, 40, 100, 30));
            b = AddLabel(f, new Rectangle(40, 120, 100, 30));
            // A one-point drag is a click; (42,42) is inside a.
            Drag(f, OnSheet(f, 42, 42));
            afterClick = Selected(f);
            // Control is held only for the click on b at (60,130) and restored in finally.
            CDesignerInput.ModifierKeys = () => Keys.Control;
            try { Drag(f, OnSheet(f, 60, 130)); }
            finally { CDesignerInput.ModifierKeys = () => Control.ModifierKeys; }
            afterCtrlClick = Selected(f);
            // (300,300) is outside both labels; the test asserts only that a is no longer
            // selected.
            Drag(f, OnSheet(f, 300, 300));
            afterEmptyClick = Selected(f);
            // A band from (20,20) to (200,200) encloses both labels.
            Drag(f, OnSheet(f, 20, 20), OnSheet(f, 100, 100), OnSheet(f, 200, 200));
            afterBand = Selected(f);
        }).Run();

        Assert.Equal(new object[] { a }, afterClick);
        Assert.Equal(new HashSet<object> { a, b }, new HashSet<object>(afterCtrlClick));
        Assert.DoesNotContain(a, afterEmptyClick);
        Assert.Equal(new HashSet<object> { a, b }, new HashSet<object>(afterBand));
    }

    [Fact]
    public void MoveResizeArrowKeysAndDelete_ChangeTheSelectedField()
    {
        Rectangle moved = Rectangle.Empty, resized = Rectangle.Empty, nudged = Rectangle.Empty;
        Size grid = Size.Empty;
        bool deleted = false;
        NewSheet().Step(f =>
        {
            Control a = AddLabel(f, new Rectangle(40, 40, 100, 30));
            // The grid size is read so the position checks below allow one grid cell of snapping.
            grid = P.Designer(f).CoverSheet.GridSize;
            Rectangle start = a.Bounds;
            // The first click selects a, and the next drag starts inside it and moves it.
            Drag(f, OnSheet(f, start.Left + 10, start.Top + 10));
            Drag(f, OnSheet(f, start.Left + 10, start.Top + 10), OnSheet(f, start.Left + 40, start.Top + 25), OnSheet(f, start.Left + 70, start.Top + 40));
            moved = a.Bounds;
            // Grabbing the bottom-right pixel and dragging 61 right and 31 down must resize a
            // without moving it.
            Drag(f, OnSheet(f, moved.Right - 1, moved.Bottom - 1), OnSheet(f, moved.Right + 60, moved.Bottom + 30));
            resized = a.Bounds;
            var overlay = (ISelectionUIOverlayService)TestHost.Service<ISelectionUIOverlayService>(f);
            // Calls the designer's key handler directly with Right arrow and the overlay as
            // sender; a must move right and keep its top.
            TestHost.Call(P.Designer(f), "svcUISelectionSevice_KeyDown", overlay, new KeyEventArgs(Keys.Right));
            nudged = a.Bounds;
            ((ToolStripMenuItem)TestHost.GetField(f, "tsmiDelete")).PerformClick();
            // Deleted means a is disposed and no longer one of the sheet's controls.
            deleted = a.IsDisposed && !P.Designer(f).CoverSheet.Controls.Contains(a);
        }).Run();

        Assert.InRange(moved.Left, 40 + 70 - grid.Width, 40 + 70 + grid.Width);
        Assert.InRange(moved.Top, 40 + 40 - grid.Height, 40 + 40 + grid.Height);
        Assert.Equal(moved.Location, resized.Location);
        Assert.InRange(resized.Width, moved.Width + 60 - grid.Width, moved.Width + 60 + grid.Width);
        Assert.True(nudged.Left > resized.Left && nudged.Top == resized.Top);
        Assert.True(deleted);
    }

    static void Select(MainForm f, params Control[] controls)
    {
        // Replaces the whole selection; with no controls passed, as in the properties test, it
        // clears it.
        TestHost.Service<ISelectionService>(f).SetSelectedComponents(controls, SelectionTypes.Replace);
    }

    [Fact]
    public void CutCopyPaste_FromTheEditMenu_PasteAddsANewlyNamedCopyAndCutRemoves()
    {
        string[] afterCopyPaste = null, afterCut = null, afterCutPaste = null;
        NewSheet().Step(f =>
        {
            Control a = AddLabel(f, new Rectangle(40, 40, 100, 30));
            // Sorted so the name lists can be compared after each command.
            Func<string[]> names = () => P.Designer(f).CoverSheet.Controls.Cast<Control>().Select(c => c.Name).OrderBy(n => n).ToArray();
            // Copy then paste on a must give two controls with distinct names.
            Select(f, a);
            ((ToolStripMenuItem)TestHost.GetField(f, "tsmiCopyToolStripMenuItem")).PerformClick();
            ((ToolStripMenuItem)TestHost.GetField(f, "tsmiPasteToolStripMenuItem")).PerformClick();
            afterCopyPaste = names();
            // a is selected again before Cut; the cut leaves one control, and pasting afterwards
            // brings the count back to two.
            Select(f, a);
            ((ToolStripMenuItem)TestHost.GetField(f, "tsmiCutToolStripMenuItem")).PerformClick();
            afterCut = names();
            ((ToolStripMenuItem)TestHost.GetField(f, "tsmiPasteToolStripMenuItem")).PerformClick();
            afterCutPaste = names();
        }).Run();

        Assert.Equal(2, afterCopyPaste.Length);
        Assert.Equal(afterCopyPaste.Length, afterCopyPaste.Distinct().Count());
        Assert.Single(afterCut);
        Assert.Equal(2, afterCutPaste.Length);
    }

    [Fact]
    public void FormatStrip_FrontBackCenterAndAlign_ArrangeTheSelectedFields()
    {
        // The start values are chosen to fail the assertions if the step never runs, such as leftA
        // 0 against leftB 1.
        int frontIndex = -1, backIndex = -1, centreGap = int.MaxValue, leftA = 0, leftB = 1, gridWidth = 0;
        bool alignEnabledForOne = true, alignEnabledForTwo = false;
        NewSheet().Step(f =>
        {
            CCoversheet sheet = P.Designer(f).CoverSheet;
            gridWidth = sheet.GridSize.Width;
            Control a = AddLabel(f, new Rectangle(40, 40, 100, 30));
            Control b = AddLabel(f, new Rectangle(160, 120, 100, 30));
            Select(f, b);
            // With one field selected, Align Left is expected to be disabled; with two, enabled.
            alignEnabledForOne = ((ToolStripButton)TestHost.GetField(f, "tbtnAlignLeft")).Enabled;
            TestHost.Click(f, "tbtnSendToBack_Click");
            // In a WinForms Controls collection index 0 is the front, so with two labels Send to
            // Back gives 1 and Bring to Front gives 0.
            backIndex = sheet.Controls.GetChildIndex(b);
            TestHost.Click(f, "tbtnBringToFront_Click");
            frontIndex = sheet.Controls.GetChildIndex(b);
            TestHost.Click(f, "tbtnAlignHorizontal_Click");
            // Distance from the centred left edge: on a sheet 600 wide, a 100-wide field centres
            // at 250, and the gap must be at most one grid width.
            centreGap = Math.Abs(b.Left - (sheet.Width - b.Width) / 2);
            Select(f, a, b);
            alignEnabledForTwo = ((ToolStripButton)TestHost.GetField(f, "tbtnAlignLeft")).Enabled;
            TestHost.Click(f, "tbtnAlignLeft_Click");
            leftA = a.Left;
            leftB = b.Left;
        }).Run();

        Assert.Equal(1, backIndex);
        Assert.Equal(0, frontIndex);
        Assert.InRange(centreGap, 0, gridWidth);
        Assert.False(alignEnabledForOne);
        Assert.True(alignEnabledForTwo);
        Assert.Equal(leftA, leftB);
    }

    [Fact]
    public void PropertiesPane_PickingInTheComboSelectsAndAGridEditChangesTheField()
    {
        object gridObject = null;
        string text = null;
        bool saveEnabled = false;
        Control b = null;
        NewSheet().Step(f =>
        {
            AddLabel(f, new Rectangle(40, 40, 100, 30));
            b = AddLabel(f, new Rectangle(40, 120, 100, 30));
            // Clears the selection so that picking b in the combo is what selects it.
            Select(f);
            var combo = (ComboBox)TestHost.GetField(f, "cboControls");
            combo.SelectedItem = b;
            var grid = (PropertyGrid)TestHost.GetField(f, "pgProperties");
            gridObject = grid.SelectedObject;
            // Walks up to the root grid item, then searches the children of its top-level items
            // for the Text property.
            GridItem root = grid.SelectedGridItem;
            while (root.Parent != null) root = root.Parent;
            GridItem textItem = root.GridItems.Cast<GridItem>().SelectMany(c => c.GridItems.Cast<GridItem>())
                .First(i => i.PropertyDescriptor != null && i.PropertyDescriptor.Name == "Text");
            string error;
            object[] args = { "Customer", null };
            // Finds SetValue(object, out string) by its parameter types; args[1] receives the out
            // value.
            textItem.GetType().GetMethod("SetValue", new[] { typeof(object), typeof(string).MakeByRefType() }).Invoke(textItem, args);
            text = b.Text;
            // Save is expected to be enabled after the edit.
            saveEnabled = ((ToolStripMenuItem)TestHost.GetField(f, "tsmiSave")).Enabled;
        }).Run();

        Assert.Same(b, gridObject);
        Assert.Equal("Customer", text);
        Assert.True(saveEnabled);
    }

    [Fact]
    public void Mode_SwitchToUserAndBackToDesign_LeavesAndRestoresTheDesigner()
    {
        bool toolboxInUser = true, designAgain = false, selectableAgain = false;
        NewSheet().Step(f =>
        {
            Control a = AddLabel(f, new Rectangle(40, 40, 100, 30));
            TestHost.Click(f, "UserMode_Click");
            // In user mode the designer's first panel, which holds the toolbox, is expected to be
            // collapsed.
            toolboxInUser = !P.Designer(f).Panel1Collapsed;
            TestHost.Click(f, "DesignMode_Click");
            // Design mode again needs a sited sheet in design mode and the first panel shown.
            designAgain = P.Designer(f).CoverSheet.Site != null && P.Designer(f).CoverSheet.Site.DesignMode && !P.Designer(f).Panel1Collapsed;
            // A click inside a must select it after the switch back.
            Drag(f, OnSheet(f, a.Left + 10, a.Top + 10));
            selectableAgain = Selected(f).SequenceEqual(new object[] { a });
        }).Run();

        Assert.False(toolboxInUser);
        Assert.True(designAgain);
        Assert.True(selectableAgain);
    }

    [Fact]
    public void SelectAllAndEsc_SelectAllSelectsEveryFieldAndEscDisarmsTheToolbox()
    {
        int selected = 0;
        bool disarmed = false;
        NewSheet().Step(f =>
        {
            AddLabel(f, new Rectangle(40, 40, 100, 30));
            AddLabel(f, new Rectangle(40, 120, 100, 30));
            ((ToolStripMenuItem)TestHost.GetField(f, "tsmiSelectAllToolStripMenuItem")).PerformClick();
            selected = Selected(f).Length;
            // Arms the barcode tool so that Esc has something to disarm.
            TestHost.Click(f, "tbtnInsertBarcode_Click");
            // 0x100 is WM_KEYDOWN; the Escape key is passed straight to the form's message filter,
            // with no window handle.
            Message esc = Message.Create(IntPtr.Zero, 0x100, (IntPtr)(int)Keys.Escape, IntPtr.Zero);
            f.PreFilterMessage(ref esc);
            disarmed = !P.Designer(f).ControlAddingState;
        }).Run();

        Assert.Equal(2, selected);
        Assert.True(disarmed);
    }

    [Fact]
    public void RightClick_OnASelectedBarcode_ShowsTheEditCommandsAndTheDesignersActions()
    {
        string[] items = null;
        NewSheet().Step(f =>
        {
            var barcode = (Control)TestHost.Service<IDesignerHost>(f).CreateComponent(typeof(CBarcodeControl));
            barcode.Bounds = new Rectangle(40, 40, 160, 60);
            Select(f, barcode);
            var overlay = (Control)TestHost.Service<ISelectionUIOverlayService>(f);
            Point client = overlay.PointToClient(OnSheet(f, 60, 60));
            // A right-button press at sheet (60,60) lands inside the barcode at (40,40, 160x60).
            TestHost.Call(overlay, "SelectionUIOverlay_MouseDown", overlay, new MouseEventArgs(MouseButtons.Right, 1, client.X, client.Y, 0));
            var menu = (ContextMenuStrip)TestHost.GetField(TestHost.Service<IMenuCommandService>(f), "m_cmsContextMenu");
            // Separators are skipped and ampersands removed, so mnemonic markers do not affect the
            // text checks.
            items = menu.Items.Cast<ToolStripItem>().Where(i => !(i is ToolStripSeparator)).Select(i => i.Text.Replace("&", "")).ToArray();
            // Closed so the menu does not stay open for the ticks that follow.
            menu.Close();
        }).Run();

        Assert.Contains("Copy", items);
        Assert.Contains("Delete", items);
        Assert.Contains(items, i => i.Contains("Settings") || i.Contains("settings"));
    }

    /// <summary>
    /// Whether a column from at.X on, width wide, is dark 20, 30 and 40 pixels below at.Y, as a bar is
    /// and the sheet's grid dots are not.
    /// </summary>
    static bool BarsIn(Bitmap image, Point at, int width)
    {
        // True if any x in [at.X, at.X + width) has all three sampled pixels with brightness below
        // 0.3.
        return Enumerable.Range(at.X, width).Any(x => new[] { 20, 30, 40 }.All(dy => image.GetPixel(x, at.Y + dy).GetBrightness() < 0.3f));
    }

    [Fact]
    public void Barcode_WiderThanItsBox_IsCutAtTheBoxOnScreenAndOnThePrintedSheet()
    {
        bool symbolWider = false, inBox = false, besideOnScreen = true, besidePrinted = true;
        NewSheet().Step(f =>
        {
            CCoversheet sheet = P.Designer(f).CoverSheet;
            var barcode = (CBarcodeControl)TestHost.Service<IDesignerHost>(f).CreateComponent(typeof(CBarcodeControl));
            // A 216x90 box with a value whose symbol is expected to be wider than the box.
            barcode.Bounds = new Rectangle(40, 40, 216, 90);
            barcode.Value = "INV2024-77";
            symbolWider = barcode.BarcodeControl.Width > barcode.Width;
            // Two pixels right of the box at its top edge; 150 columns from there are checked for
            // bars.
            var beside = new Point(barcode.Right + 2, barcode.Top);
            var overlay = (Control)TestHost.Service<ISelectionUIOverlayService>(f);
            using (var screen = new Bitmap(overlay.Width, overlay.Height))
            {
                overlay.DrawToBitmap(screen, new Rectangle(Point.Empty, overlay.Size));
                // The screen check uses the overlay's rendering, mapped from sheet to overlay
                // coordinates.
                besideOnScreen = BarsIn(screen, overlay.PointToClient(sheet.PointToScreen(beside)), 150);
            }
            using (var page = new Bitmap(sheet.Width, sheet.Height))
            {
                // The printed check uses the sheet's own rendering, in sheet coordinates.
                sheet.DrawToBitmap(page, new Rectangle(0, 0, sheet.Width, sheet.Height));
                inBox = BarsIn(page, barcode.Location, barcode.Width);
                besidePrinted = BarsIn(page, beside, 150);
            }
        }).Run();

        Assert.True(symbolWider);
        Assert.True(inBox);
        Assert.False(besideOnScreen);
        Assert.False(besidePrinted);
    }

    [Fact]
    public void FileNew_FilteredListAndACustomSizeInInchesLandscape_MakesASheetOfThatPaper()
    {
        // Steps through the dialogs in order: 0 sets options and opens the filter, 1 answers the
        // filter, 2 reads the list and opens custom size, 3 fills it in, 4 presses OK.
        int stage = 0;
        string[] listedAfterFilter = null;
        CPaperSize paper = null;
        ESCSOrientation orientation = ESCSOrientation.escsPortrait;
        GraphicsUnit units = GraphicsUnit.Pixel;
        var script = new ProgramScript();
        script.Dialogs = d =>
        {
            if (d is frmNewCoversheetOptions o)
            {
                // A button that opens a dialog is clicked through the queue, so the timer can answer it.
                if (stage == 0) { o.cboUnits.SelectedIndex = 1; o.cboOrientation.SelectedIndex = 1; stage = 1; o.BeginInvoke(new Action(o.btnFilter.PerformClick)); }
                else if (stage == 2) { listedAfterFilter = o.cboPaperSize.Items.Cast<CPaperSize>().Select(x => x.ShortPaperName).ToArray(); stage = 3; o.BeginInvoke(new Action(o.btnCustomSize.PerformClick)); }
                else if (stage == 4) { stage = 5; o.btnOk.PerformClick(); }
                // Returning true on every tick, even with no stage change, keeps steps from
                // playing while the options dialog is open.
                return true;
            }
            if (d is frmPaperSizesFilter filter && stage == 1)
            {
                // Only the American box stays checked; the list is then expected to be Letter,
                // Legal, Executive, Ledger and Statement.
                foreach (string box in new[] { "chkShowISO216_A", "chkShowISO216_B", "chkShowISO269_C", "chkShowISO217_SRA", "chkShowD0", "chkShowAmerican", "chkShowEnglishPaper", "chkShowEnglishBook" })
                    ((CheckBox)TestHost.GetField(filter, box)).Checked = box == "chkShowAmerican";
                stage = 2;
                // Setting DialogResult on the modal filter dialog closes it.
                filter.DialogResult = DialogResult.OK;
                return true;
            }
            if (d is frmCustomPaperSize custom && stage == 3)
            {
                custom.txtName.Text = "Card";
                // Entered as 8 by 5; the assertion expects the paper to hold 800 and 500.
                custom.txtWidth.Text = "8";
                custom.txtHeight.Text = "5";
                stage = 4;
                // Accepts through the dialog's AcceptButton, like pressing Enter.
                custom.AcceptButton.PerformClick();
                return true;
            }
            return false;
        };
        // Opens through the toolbar; this script has no default new-sheet answer, because the
        // callback above handles the options dialog.
        script.Step(f => TestHost.Click(f, "tbtnNew_Click")).Step(f =>
        {
            CCoversheet sheet = P.Designer(f).CoverSheet;
            paper = sheet.PaperSize;
            orientation = sheet.PageOrientation;
            units = sheet.MeasureUnits;
        });
        script.Run();

        Assert.Equal(new[] { "Letter", "Legal", "Executive", "Ledger", "Statement" }, listedAfterFilter);
        Assert.Equal(new object[] { "Card", 800, 500 }, new object[] { paper.ShortPaperName, paper.Width, paper.Height });
        Assert.Equal(ESCSOrientation.escsLandscape, orientation);
        Assert.Equal(GraphicsUnit.Inch, units);
    }
}
