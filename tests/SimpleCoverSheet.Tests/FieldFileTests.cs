/*
 * Drives the cover-sheet editor end to end. Each test queues steps on a Prog, which starts the
 * program as its entry point does on an STA thread. On every timer tick, Prog first lets the
 * test's Dialogs callback or the built-in message-box handling deal with one open window, and only
 * then plays the next queued step on the visible main form. Steps run inside the program's own
 * message loop, so their results are copied into locals and asserted only after Start returns.
 * Sheets writes a sheet file straight through the serializer and turns a sheet's field controls
 * into sorted one-line summaries that the assertions compare.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Windows.Forms;
using Neodynamic.WinControls.BarcodeProfessional;
using SimpleCoverSheet;
using SimpleCoverSheet.Configuration;
using SimpleCoverSheet.Designer.Services;
using SimpleCoverSheet.Forms;
using SimpleCoverSheet.Utils;
using SimpleCoverSheetShared;
using SimpleCoversheet;
using SimpleCoversheet.Controls;
using SimpleCoverSheet.Controls;
using Xunit;

namespace FieldFileTesting
{
    /// <summary>Starts the program the way Program.Main does and plays steps on its form; a timer answers dialogs.</summary>
    class Prog
    {
        /// <summary>
        /// Text of every message box seen, in the order they appeared. The tick handler closes each
        /// box after reading it, so tests assert on this list instead of on what a user would have
        /// clicked.
        /// </summary>
        public readonly List<string> Messages = new List<string>();
        /// <summary>
        /// Called with each visible window other than the main form. Returning true means the test
        /// dealt with that window and ends the tick, so nothing else happens until the next tick.
        /// The default claims no window.
        /// </summary>
        public Func<Form, bool> Dialogs = f => false;
        readonly StepPlayer m_Player = new StepPlayer();
        /// <summary>
        /// The main form the last step ran on, kept only so it can be disposed on the STA thread
        /// once the program returns.
        /// </summary>
        MainForm m_Form;

        /// <summary>
        /// Returns this Prog so steps can be chained. Steps play in the order added, one per tick
        /// that finds no dialog to handle and no step still running.
        /// </summary>
        public Prog Step(Action<MainForm> step) { m_Player.Add(step); return this; }

        public void Start(params string[] args)
        {
            // Set before startup, so the program's first licence check already sees freeware.
            SimpleCoverSheet.License.IsFreeware = true;
            // Published before startup, so code reading CommandLine.Instance sees the same
            // arguments that are handed to the start below; with no arguments it holds an empty
            // parse.
            CommandLine.Instance = CommandLine.Parse(args);
            // The body runs the program to completion on an STA thread while Tick is called from a
            // timer. The last argument supplies the failure a step recorded, if any.
            TestHost.RunOnStaThread(() =>
            {
                try { TestHost.StartLikeProgramMain(args); }
                // The program leaves its closed main form undisposed; Mono's finalizer would
                // dispose it later, off this thread, and fail.
                finally { if (m_Form != null) m_Form.Dispose(); }
            }, Tick, 150, 90, "the program did not finish in time", () => m_Player.Failure);
        }

        /// <summary>
        /// Handles at most one window per call: either a dialog the test claims, or a message box,
        /// whose text is recorded before it is closed. Only when neither was found and no step is
        /// still running does it play the next step.
        /// </summary>
        void Tick(System.Windows.Forms.Timer timer)
        {
            // Only this run's windows: a test that failed before may have left its own open.
            foreach (Form open in Application.OpenForms.Cast<Form>().Where(f => !f.InvokeRequired).Reverse().ToList())
            {
                // The main form and hidden windows are never offered to Dialogs; only visible
                // dialogs are candidates.
                if (open is MainForm || !open.Visible) continue;
                if (Dialogs(open)) return;
                // A message box that Dialogs did not claim is read into Messages and closed as if
                // dismissed. A test that expects no messages then fails on its assertion instead
                // of hanging.
                if (open.GetType().Name == "MessageBoxForm")
                {
                    Messages.Add(TestHost.MessageText(open));
                    open.Close();
                    return;
                }
            }
            // A step that opened a modal dialog stays running while later ticks answer that dialog
            // from inside its loop. No further step starts until it returns.
            if (m_Player.StepRunning) return;
            // InvokeRequired filters out a main form that belongs to another thread.
            MainForm form = Application.OpenForms.OfType<MainForm>().FirstOrDefault(f => f.Visible && !f.InvokeRequired);
            if (form == null) return;
            m_Form = form;
            m_Player.PlayNext(timer, form);
        }

        /// <summary>The text boxes of a dialog in tab order, filled in turn, then OK.</summary>
        public static void Answer(Form dialog, params string[] texts)
        {
            // Only text boxes that are direct children of the dialog are taken, in the order of
            // its Controls collection. More texts than boxes throws IndexOutOfRangeException;
            // fewer texts leaves the remaining boxes unchanged.
            TextBox[] boxes = dialog.Controls.OfType<TextBox>().ToArray();
            for (int i = 0; i < texts.Length; i++) boxes[i].Text = texts[i];
            ((Button)dialog.AcceptButton).PerformClick();
        }
    }

    /// <summary>
    /// Writes a sheet file without the editor and reduces a sheet to strings that can be compared.
    /// </summary>
    static class Sheets
    {
        /// <summary>An .xcs sheet holding one label and one static barcode, saved as the program saves.</summary>
        public static string Write(string folder)
        {
            // An A6 page in millimetres; the same option values are used for the sheets built in
            // the other tests.
            var sheet = new CCoversheet(new CCoversheetOptions(GraphicsUnit.Millimeter, new CPaperSizeCollection()["A6"],
                false, 5, 96, 96, ESCSOrientation.escsPortrait));
            var label = new CLabelControl(ESCSLabelType.scsStaticLabel, "Title", "Invoice", null, false, true);
            label.Location = new Point(20, 30);
            // A static barcode named Code with no text and value INV-42, so its summary reads
            // "CBarcodeControl Code 20,80 =INV-42".
            var barcode = new CBarcodeControl(ESCSBarcodeType.scsStaticBarcode, "Code", "INV-42", null, false, true);
            barcode.Location = new Point(20, 80);
            sheet.Controls.Add(label);
            sheet.Controls.Add(barcode);
            string path = Path.Combine(folder, "sheet.xcs");
            SerializeUtility.SerializeXML<CCoversheet>(path, sheet);
            return path;
        }

        /// <summary>
        /// Produces one line per field control as "TypeName Name X,Y Text=Value", sorted by name so
        /// the order the controls were added does not matter. For example, label Title at (20,30)
        /// with empty text and value Invoice gives "CLabelControl Title 20,30 =Invoice". Controls
        /// that are not field controls are left out.
        /// </summary>
        public static string[] Fields(CCoversheet sheet)
        {
            return sheet.Controls.OfType<CCoversheetFieldControl>().OrderBy(c => c.Name)
                .Select(c => c.GetType().Name + " " + c.Name + " " + c.Location.X + "," + c.Location.Y + " " + c.Text + "=" + c.Value).ToArray();
        }
    }

    /// <summary>
    /// The "windows" collection makes xUnit run these classes one at a time rather than in
    /// parallel. They all share Application.OpenForms and process-wide settings.
    /// </summary>
    [Collection("windows")]
    public class FieldFileTests
    {
        /// <summary>
        /// Runs once per file extension, and both names go through the same save, close and open
        /// sequence.
        /// </summary>
        [Theory]
        [InlineData("sheet.xcs")]
        [InlineData("sheet.bin")]
        public void SaveCloseOpen_ALabelAndABarcode_ComeBackWithTheirPositionsAndValues(string name)
        {
            string path = Path.Combine(TestHost.NewTempFolder("ff-"), name);
            string[] saved = null, opened = null;
            string shown = null;
            bool closed = false;
            // The New command opens a dialog that TestHost.AnswerNewSheetDialog answers; the tests
            // that start from an empty sheet install it.
            var prog = new Prog { Dialogs = TestHost.AnswerNewSheetDialog };
            // The first step only clicks New. The dialog it opens is answered on later ticks, so
            // the new sheet exists by the time the second step runs.
            prog.Step(f => TestHost.Click(f, "tsmiNew_Click")).Step(f =>
            {
                var host = TestHost.Service<IDesignerHost>(f);
                // Created through the designer host, so the controls join the current sheet as
                // designer components and get generated names, Label1 and Barcode1, which the
                // assertions use.
                var label = (CLabelControl)host.CreateComponent(typeof(CLabelControl));
                label.SetLabelType(ESCSLabelType.scsStaticLabel);
                label.Location = new Point(40, 40);
                label.Text = "Customer";
                label.Value = "ACME";
                var barcode = (CBarcodeControl)host.CreateComponent(typeof(CBarcodeControl));
                barcode.SetBarcodeType(ESCSBarcodeType.scsStaticBarcode);
                barcode.Location = new Point(40, 120);
                barcode.Value = "ABC-123";
                // Read from the sheet before saving so the assertion can compare memory with what
                // is read back. The positions are those the sheet reports: the assertion expects
                // 38,38 and 38,113, not the 40,40 and 40,120 set above.
                saved = Sheets.Fields(f.CsdCoverSheetDesigner.CoverSheet);
                // FileName is set by reflection so Save writes straight to this path. No save
                // dialog is expected, and any dialog it opened would go unanswered until the run
                // timed out.
                typeof(MainForm).GetProperty("FileName").SetValue(f, path);
                TestHost.Click(f, "tsmiSave_Click");
                TestHost.Click(f, "tsmiClose_Click");
                // A null designer or a null sheet both count as closed.
                closed = f.CsdCoverSheetDesigner == null || f.CsdCoverSheetDesigner.CoverSheet == null;
                // What File > Open does with the name its dialog returns.
                TestHost.Call(f, "LoadCoversheet", path);
                // If the open fails, opened stays null and the equality assertion fails, rather
                // than the step throwing inside the program.
                if (f.CsdCoverSheetDesigner.CoverSheet != null)
                {
                    opened = Sheets.Fields(f.CsdCoverSheetDesigner.CoverSheet);
                    shown = ((CLabelControl)f.CsdCoverSheetDesigner.CoverSheet.Controls["Label1"]).DisplayText;
                }
            });
            prog.Start();

            // Any message box, such as a save or open error, fails the test here.
            Assert.Empty(prog.Messages);
            Assert.True(closed);
            // Sorted by name, so the barcode comes first. It has no text, hence nothing between
            // its position and the equals sign.
            Assert.Equal(new[] { "CBarcodeControl Barcode1 38,113 =ABC-123", "CLabelControl Label1 38,38 Customer=ACME" }, saved);
            Assert.Equal(saved, opened);
            // An opened sheet is in User mode, where a label shows its value.
            Assert.Equal("Customer: ACME", shown);
        }

        [Fact]
        public void Save_IntoAFolderThatDoesNotExist_ShowsTheErrorAndKeepsTheSheetMarkedChanged()
        {
            // The "missing" parent folder is never created, so the save has to fail.
            string path = Path.Combine(TestHost.NewTempFolder("ff-"), "missing", "sheet.xcs");
            bool changed = false;
            var prog = new Prog { Dialogs = TestHost.AnswerNewSheetDialog };
            prog.Step(f => TestHost.Click(f, "tsmiNew_Click")).Step(f =>
            {
                // Adding one component marks the sheet changed; the flag is read after the failed
                // save to show it was not cleared.
                TestHost.Service<IDesignerHost>(f).CreateComponent(typeof(CLabelControl));
                typeof(MainForm).GetProperty("FileName").SetValue(f, path);
                TestHost.Click(f, "tsmiSave_Click");
                // The private field is read by reflection and must still be true after the failed
                // save.
                changed = (bool)typeof(MainForm).GetField("m_bCoversheetChanged", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(f);
            });
            prog.Start();

            // Exactly one message, the save error, and nothing else.
            Assert.Equal(new[] { "Error while saving coversheet to file." }, prog.Messages);
            Assert.True(changed);
        }

        [Theory]
        [InlineData(false)]
        [InlineData(true)]
        public void Start_WithASheetsPathOrItsUrlFrom127001_OpensTheSheet(bool url)
        {
            string folder = TestHost.NewTempFolder("ff-");
            // Written directly by the serializer, so starting with it tests only the program's
            // load path.
            string path = Sheets.Write(folder);
            string argument = path;
            HttpListener server = null;
            if (url)
            {
                // A random port from 18000 to 19999. HttpListener.Start throws if that port is
                // already taken.
                int port = 18000 + new Random().Next(2000);
                server = new HttpListener();
                server.Prefixes.Add("http://127.0.0.1:" + port + "/");
                server.Start();
                // Answers exactly one request, and sends the sheet's bytes whatever path is asked
                // for under the prefix. A second request would get no answer.
                server.BeginGetContext(ar =>
                {
                    HttpListenerContext context = server.EndGetContext(ar);
                    byte[] body = File.ReadAllBytes(path);
                    context.Response.ContentLength64 = body.Length;
                    context.Response.OutputStream.Write(body, 0, body.Length);
                    context.Response.Close();
                }, null);
                argument = "http://127.0.0.1:" + port + "/sheet.xcs";
            }
            string[] fields = null;
            WorkMode mode = WorkMode.Design;
            var prog = new Prog();
            // A single step: the sheet given on the command line must already be loaded when the
            // main form first becomes visible.
            prog.Step(f =>
            {
                fields = Sheets.Fields(f.CsdCoverSheetDesigner.CoverSheet);
                // WorkMode is read from shared static state, not from the form.
                mode = SharedProps.WorkMode;
            });
            // The listener is closed even when the program fails, which frees the port for later
            // tests.
            try { prog.Start(argument); }
            finally { if (server != null) server.Close(); }

            Assert.Empty(prog.Messages);
            Assert.Equal(new[] { "CBarcodeControl Code 20,80 =INV-42", "CLabelControl Title 20,30 =Invoice" }, fields);
            // A sheet opened at startup comes up in User mode rather than Design mode.
            Assert.Equal(WorkMode.User, mode);
        }

        [Fact]
        public void Barcode_RenderedOnTheSheet_DecodesToItsValueWithTheUnlicensedMarkBesideIt()
        {
            string decoded = null;
            int redBelow = 0;
            var prog = new Prog();
            prog.Step(f =>
            {
                // A standalone sheet that is never placed on the form; the step disposes it at its
                // end.
                var sheet = new CCoversheet(new CCoversheetOptions(GraphicsUnit.Millimeter, new CPaperSizeCollection()["A6"],
                    false, 5, 96, 96, ESCSOrientation.escsPortrait));
                var barcode = new CBarcodeControl(ESCSBarcodeType.scsStaticBarcode, "Code", "HELLO-123", null, false, true);
                barcode.Location = new Point(10, 10);
                barcode.AutoSize = true; // the box fits the symbol; the sheet cuts what lies outside it
                sheet.Controls.Add(barcode);
                // The bitmap has the sheet's pixel size, so sheet coordinates and image
                // coordinates are the same.
                using (var image = new Bitmap(sheet.Width, sheet.Height))
                {
                    sheet.DrawToBitmap(image, new Rectangle(0, 0, image.Width, image.Height));
                    // Where the barcode's own drawing lands on the sheet.
                    Rectangle inner = barcode.BarcodeControl.Bounds;
                    // The inner control's bounds are relative to the barcode control, so the
                    // barcode's position is added. For a barcode at (10,10) whose inner control
                    // sits at (3,4), the symbol starts at (13,14).
                    Rectangle symbol = new Rectangle(barcode.Left + inner.Left, barcode.Top + inner.Top, inner.Width, inner.Height);
                    // With the white around it that a reader needs.
                    Rectangle around = Rectangle.Intersect(Rectangle.Inflate(symbol, 20, 20), new Rectangle(0, 0, image.Width, image.Height));
                    // The Intersect above clips the 20-pixel margin to the image, because Clone
                    // throws for a rectangle that leaves the bitmap.
                    using (Bitmap part = image.Clone(around, image.PixelFormat))
                        decoded = new ZXing.BarcodeReader().Decode(part)?.Text;
                    // Scans from the symbol's vertical middle to its bottom, counting strongly red
                    // pixels (red above 150, green and blue below 100). More than 20 such pixels
                    // counts as the mark being present.
                    for (int y = symbol.Top + symbol.Height / 2; y < symbol.Bottom; y++)
                        for (int x = symbol.Left; x < symbol.Right; x++)
                        {
                            Color c = image.GetPixel(x, y);
                            if (c.R > 150 && c.G < 100 && c.B < 100) redBelow++;
                        }
                }
                // Disposed on the UI thread that created it.
                sheet.Dispose();
            });
            prog.Start();

            Assert.Equal("HELLO-123", decoded);
            Assert.True(redBelow > 20, "no unlicensed mark under the symbol");
            Assert.False(BarcodeProfessional.IsLicensed);
        }

        [Fact]
        public void BarcodeSettings_FromTheRightClickMenu_ChangesTheSymbology()
        {
            // Both start as Code39, so the assertions show the values really came from the
            // control.
            Symbology before = Symbology.Code39, after = Symbology.Code39;
            string decoded = null;
            bool settingsShown = false;
            var prog = new Prog();
            prog.Dialogs = d =>
            {
                // This handler replaces the default, so the new-sheet dialog still has to be
                // answered first.
                if (TestHost.AnswerNewSheetDialog(d)) return true;
                var settings = d as BarcodeConfigurator.frmConfigurationForm;
                if (settings == null) return false;
                settingsShown = true;
                // Climbs from the selected row to the grid's root. The search below then covers
                // only top-level rows and their direct children, so Symbology must sit no deeper
                // than one category.
                GridItem root = settings.PropertyGrid.SelectedGridItem;
                while (root.Parent != null) root = root.Parent;
                GridItem item = root.GridItems.Cast<GridItem>().SelectMany(c => new[] { c }.Concat(c.GridItems.Cast<GridItem>()))
                    .First(i => i.PropertyDescriptor != null && i.PropertyDescriptor.Name == "Symbology");
                object[] args = { Symbology.QRCode, null };
                // GridItem.Value is read-only, so this finds an instance method SetValue(object,
                // out string) by its signature and calls it; args[1] receives the out string.
                item.GetType().GetMethod("SetValue", new[] { typeof(object), typeof(string).MakeByRefType() }).Invoke(item, args);
                ((Button)settings.AcceptButton).PerformClick();
                return true;
            };
            prog.Step(f => TestHost.Click(f, "tsmiNew_Click")).Step(f =>
            {
                var barcode = (CBarcodeControl)TestHost.Service<IDesignerHost>(f).CreateComponent(typeof(CBarcodeControl));
                // The bounds run from (40,40) to (200,100), so the point (60,60) used for the
                // right click below falls inside the barcode.
                barcode.Bounds = new Rectangle(40, 40, 160, 60);
                barcode.SetBarcodeType(ESCSBarcodeType.scsStaticBarcode);
                barcode.Value = "QR-77";
                before = barcode.BarcodeControl.Symbology;
                // The barcode is selected first, so the context menu that opens belongs to this
                // selection.
                TestHost.Service<ISelectionService>(f).SetSelectedComponents(new[] { barcode }, SelectionTypes.Replace);
                var overlay = (Control)TestHost.Service<ISelectionUIOverlayService>(f);
                // Converts the sheet point into the overlay's coordinates, because the overlay
                // lies over the sheet and receives the mouse.
                Point client = overlay.PointToClient(f.CsdCoverSheetDesigner.CoverSheet.PointToScreen(new Point(60, 60)));
                // Calls the overlay's mouse-down handler directly with the right button instead of
                // sending real input.
                TestHost.Call(overlay, "SelectionUIOverlay_MouseDown", overlay, new MouseEventArgs(MouseButtons.Right, 1, client.X, client.Y, 0));
                var menuField = TestHost.Service<IMenuCommandService>(f).GetType().GetField("m_cmsContextMenu", BindingFlags.Instance | BindingFlags.NonPublic);
                var menu = (ContextMenuStrip)menuField.GetValue(TestHost.Service<IMenuCommandService>(f));
                // Matches the text with its & mnemonic marker removed. First throws if the item is
                // absent, which fails the step.
                ToolStripItem item = menu.Items.Cast<ToolStripItem>().First(i => i.Text.Replace("&", "") == "Barcode settings...");
                // The menu is closed before the click, and the item still performs its command.
                // The settings dialog it opens is modal, so the click returns only after Dialogs
                // has answered it.
                menu.Close();
                item.PerformClick();
                after = barcode.BarcodeControl.Symbology;
                // Decoding the rendered image shows the new symbology draws the same value, not
                // just that the property changed.
                using (var image = (Bitmap)barcode.BarcodeControl.GetBarcodeImage())
                    decoded = new ZXing.BarcodeReader().Decode(image)?.Text;
            });
            prog.Start();

            Assert.True(settingsShown);
            // Code128 is what a new static barcode on the sheet starts with.
            Assert.Equal(Symbology.Code128, before);
            Assert.Equal(Symbology.QRCode, after);
            Assert.Equal("QR-77", decoded);
        }

        [Fact]
        public void DesignPassword_SetThenUserModeAndBack_RefusesAWrongPasswordAndTakesTheRightOne()
        {
            // Three dialogs in order: the new password and its confirmation, a wrong entry, then
            // the right one. The Empty assertion checks that every answer was used.
            var answers = new Queue<string[]>(new[] { new[] { "s3cret", "s3cret" }, new[] { "wrong" }, new[] { "s3cret" } });
            var modes = new List<WorkMode>();
            string password = null;
            Form answering = null;
            var prog = new Prog();
            prog.Dialogs = d =>
            {
                if (TestHost.AnswerNewSheetDialog(d)) return true;
                // A dialog whose posted answer has not run yet is skipped, and returning false
                // lets the tick move on. Resetting answering afterwards lets the same dialog be
                // answered again if it stays open after a refusal.
                if (!(d is frmDesignPassword) || answering == d) return false;
                answering = d;
                // Posted, so the refusal's message box is answered by the next tick.
                d.BeginInvoke(new Action(() => { Prog.Answer(d, answers.Dequeue()); answering = null; }));
                return true;
            };
            // Each step blocks in its modal dialog until the answers above close it. The mode is
            // read right after each switch.
            prog.Step(f => TestHost.Click(f, "tsmiNew_Click"))
                .Step(f => { TestHost.Click(f, "designPasswordToolStripMenuItem_Click"); password = f.CsdCoverSheetDesigner.CoverSheet.Password; })
                .Step(f => { TestHost.Click(f, "UserMode_Click"); modes.Add(SharedProps.WorkMode); })
                .Step(f => { TestHost.Click(f, "DesignMode_Click"); modes.Add(SharedProps.WorkMode); });
            prog.Start();

            Assert.Equal("s3cret", password);
            Assert.Empty(answers);
            // The wrong entry produces exactly one message box, which the tick handler reads and
            // closes.
            Assert.Equal(new[] { "The password is wrong." }, prog.Messages);
            Assert.Equal(new[] { WorkMode.User, WorkMode.Design }, modes.ToArray());
        }

        [Theory]
        [InlineData(FillOrder.PerElement, "1,2,3", "True,True,True")]
        [InlineData(FillOrder.PerPage, "1,2,3", "False,False,True")]
        [InlineData(FillOrder.Manual, "9,8,7", "False,False,False")]
        public void FillOrder_FromTheOptionsMenu_RenumbersTheFieldsOfASourceInReadingOrder(FillOrder order, string numbers, string iterate)
        {
            // Both arrays are indexed by the FillOrder value, so their order must match the enum's
            // values.
            string[] handlers = { "oneRecordPerElementToolStripMenuItem_Click", "oneRecordPerPageToolStripMenuItem_Click", "manualToolStripMenuItem_Click" };
            string[] items = { "oneRecordPerElementToolStripMenuItem", "oneRecordPerPageToolStripMenuItem", "manualToolStripMenuItem" };
            string gotNumbers = null, gotIterate = null, @checked = null;
            var prog = new Prog { Dialogs = TestHost.AnswerNewSheetDialog };
            prog.Step(f => TestHost.Click(f, "tsmiNew_Click")).Step(f =>
            {
                var host = TestHost.Service<IDesignerHost>(f);
                // Every label is bound to this one source, so all three are renumbered together.
                var source = (CBindingSource)host.CreateComponent(typeof(CBindingSource));
                // Placed out of reading order; the numbers given by hand run backwards.
                var fields = new List<CLabelControl>();
                foreach (Point at in new[] { new Point(200, 40), new Point(40, 120), new Point(40, 40) })
                {
                    var label = (CLabelControl)host.CreateComponent(typeof(CLabelControl));
                    label.SetLabelType(ESCSLabelType.scsPopDBLabel);
                    label.Location = at;
                    label.DataSource = source;
                    fields.Add(label);
                }
                // Reading order is top to bottom, then left to right: (40,40), (200,40), (40,120).
                var reading = fields.OrderBy(c => c.Top).ThenBy(c => c.Left).ToList();
                // Hand numbers 9, 8 and 7 in reading order, with iteration off, so any change
                // afterwards comes from the menu command.
                for (int i = 0; i < 3; i++) { reading[i].IterationOrderValue = 9 - i; reading[i].IterateOnDataAccess = false; }
                // Manual is chosen first so every case switches from the same mode. In the Manual
                // case the same command then runs twice, and the hand numbers must survive it.
                TestHost.Click(f, "manualToolStripMenuItem_Click");
                TestHost.Click(f, handlers[(int)order]);
                gotNumbers = string.Join(",", reading.Select(c => c.IterationOrderValue));
                gotIterate = string.Join(",", reading.Select(c => c.IterateOnDataAccess));
                // Names of the checked fill-order items; exactly the chosen one must be checked.
                @checked = string.Join(",", items.Where(n => ((ToolStripMenuItem)typeof(MainForm).GetField(n, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(f)).Checked));
            });
            prog.Start();

            Assert.Empty(prog.Messages);
            // Per element gives 1,2,3 and every field iterates; per page gives 1,2,3 and only the
            // last iterates; manual keeps 9,8,7 and none iterates.
            Assert.Equal(numbers, gotNumbers);
            Assert.Equal(iterate, gotIterate);
            Assert.Equal(items[(int)order], @checked);
        }

        [Theory]
        [InlineData("notes.xcs")]
        [InlineData("notes.bin")]
        public void Open_AFileThatIsNotASheet_ShowsCouldNotOpenAndLeavesTheEditorEmpty(string name)
        {
            string path = Path.Combine(TestHost.NewTempFolder("ff-"), name);
            // Plain text under a sheet extension; both extensions must be rejected with the same
            // message.
            File.WriteAllText(path, "Shopping list: milk, bread");
            bool empty = false;
            var prog = new Prog();
            prog.Step(f =>
            {
                TestHost.Call(f, "LoadCoversheet", path);
                empty = f.CsdCoverSheetDesigner == null || f.CsdCoverSheetDesigner.CoverSheet == null;
            });
            prog.Start();

            // The message quotes the full path.
            Assert.Equal(new[] { "Could not open the file \"" + path + "\"." }, prog.Messages);
            Assert.True(empty);
        }

        [Serializable]
        public class Note
        {
            /// <summary>
            /// Static, so after the program's load attempt the test can see whether a Note's
            /// deserialization ever completed.
            /// </summary>
            public static bool Built;
            public string Text = "milk, bread";
            /// <summary>
            /// Runs once the formatter has finished building a Note.
            /// </summary>
            [System.Runtime.Serialization.OnDeserialized]
            void Done(System.Runtime.Serialization.StreamingContext context) { Built = true; }
        }

        [Fact]
        public void Open_ABinaryFileOfAnotherObject_IsRefusedBeforeTheObjectIsBuilt()
        {
            string path = Path.Combine(TestHost.NewTempFolder("ff-"), "notes.bin");
            // A binary file holding a Note, a serializable type that is not a sheet.
            using (FileStream file = File.Create(path))
                new System.Runtime.Serialization.Formatters.Binary.BinaryFormatter().Serialize(file, new Note());
            // Reset after writing. Serializing does not run the callback, but an earlier run in
            // the same process may have set it.
            Note.Built = false;
            var prog = new Prog();
            prog.Step(f => TestHost.Call(f, "LoadCoversheet", path));
            prog.Start();

            Assert.Equal(new[] { "Could not open the file \"" + path + "\"." }, prog.Messages);
            // False shows the load stopped before a Note was completed.
            Assert.False(Note.Built);
        }
    }
}
