using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Threading;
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
        public readonly List<string> Messages = new List<string>();
        public Func<Form, bool> Dialogs = f => false;
        readonly Queue<Action<MainForm>> m_Steps = new Queue<Action<MainForm>>();
        Exception m_Failure;
        bool m_bBusy;
        MainForm m_Form;

        public Prog Step(Action<MainForm> step) { m_Steps.Enqueue(step); return this; }

        public void Start(params string[] args)
        {
            SimpleCoverSheet.License.IsFreeware = true;
            CommandLine.Instance = CommandLine.Parse(args);
            Thread thread = new Thread(() =>
            {
                using (var timer = new System.Windows.Forms.Timer { Interval = 150 })
                {
                    timer.Tick += (s, e) => Tick(timer);
                    timer.Start();
                    try { typeof(MainForm).Assembly.EntryPoint.Invoke(null, new object[] { args }); }
                    catch (Exception ex) { m_Failure = m_Failure ?? ex; }
                    // The program leaves its closed main form undisposed; Mono's finalizer would
                    // dispose it later, off this thread, and fail.
                    if (m_Form != null) m_Form.Dispose();
                }
            });
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
            Assert.True(thread.Join(TimeSpan.FromSeconds(90)), "the program did not finish in time");
            if (m_Failure != null) throw new Exception("failed on the UI thread", m_Failure);
        }

        void Tick(System.Windows.Forms.Timer timer)
        {
            // Only this run's windows: a test that failed before may have left its own open.
            foreach (Form open in Application.OpenForms.Cast<Form>().Where(f => !f.InvokeRequired).Reverse().ToList())
            {
                if (open is MainForm || !open.Visible) continue;
                if (Dialogs(open)) return;
                if (open.GetType().Name == "MessageBoxForm")
                {
                    Messages.Add(string.Join(" | ", open.GetType().GetFields(BindingFlags.Instance | BindingFlags.NonPublic)
                        .Where(f => f.FieldType == typeof(string)).Select(f => f.GetValue(open) as string).Where(s => s != null)));
                    open.Close();
                    return;
                }
            }
            if (m_bBusy) return;
            MainForm form = Application.OpenForms.OfType<MainForm>().FirstOrDefault(f => f.Visible && !f.InvokeRequired);
            if (form == null) return;
            m_Form = form;
            if (m_Steps.Count == 0)
            {
                timer.Stop();
                typeof(MainForm).GetField("m_bCoversheetChanged", BindingFlags.Instance | BindingFlags.NonPublic).SetValue(form, false);
                form.Close();
                return;
            }
            Action<MainForm> step = m_Steps.Dequeue();
            m_bBusy = true;
            // Posted, so a modal dialog the step opens runs while this timer keeps ticking.
            form.BeginInvoke(new Action(() =>
            {
                try { step(form); }
                catch (Exception ex) { m_Failure = m_Failure ?? ex; m_Steps.Clear(); }
                finally { m_bBusy = false; }
            }));
        }

        public static object Call(object obj, string name, params object[] args)
        {
            MethodInfo m = obj.GetType().GetMethods(BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public)
                .First(x => x.Name == name && x.GetParameters().Length == args.Length);
            return m.Invoke(obj, args);
        }

        public static void Click(MainForm form, string handler)
        {
            Call(form, handler, form, EventArgs.Empty);
        }

        public static T Service<T>(MainForm form) where T : class
        {
            return form.CsdCoverSheetDesigner.GetService(typeof(T)) as T;
        }

        /// <summary>Answers File > New with a blank sheet.</summary>
        public static bool NewSheetDialog(Form dialog)
        {
            var options = dialog as frmNewCoversheetOptions;
            if (options == null) return false;
            options.rbBlank.Checked = true;
            options.btnOk.PerformClick();
            return true;
        }

        /// <summary>The text boxes of a dialog in tab order, filled in turn, then OK.</summary>
        public static void Answer(Form dialog, params string[] texts)
        {
            TextBox[] boxes = dialog.Controls.OfType<TextBox>().ToArray();
            for (int i = 0; i < texts.Length; i++) boxes[i].Text = texts[i];
            ((Button)dialog.AcceptButton).PerformClick();
        }
    }

    static class Sheets
    {
        public static string Folder()
        {
            string folder = Path.Combine(Path.GetTempPath(), "ff-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            return folder;
        }

        /// <summary>An .xcs sheet holding one label and one static barcode, saved as the program saves.</summary>
        public static string Write(string folder)
        {
            var sheet = new CCoversheet(new CCoversheetOptions(GraphicsUnit.Millimeter, new CPaperSizeCollection()["A6"],
                false, 5, 96, 96, ESCSOrientation.escsPortrait));
            var label = new CLabelControl(ESCSLabelType.scsStaticLabel, "Title", "Invoice", null, false, true);
            label.Location = new Point(20, 30);
            var barcode = new CBarcodeControl(ESCSBarcodeType.scsStaticBarcode, "Code", "INV-42", null, false, true);
            barcode.Location = new Point(20, 80);
            sheet.Controls.Add(label);
            sheet.Controls.Add(barcode);
            string path = Path.Combine(folder, "sheet.xcs");
            SerializeUtility.SerializeXML<CCoversheet>(path, sheet);
            return path;
        }

        public static string[] Fields(CCoversheet sheet)
        {
            return sheet.Controls.OfType<CCoversheetFieldControl>().OrderBy(c => c.Name)
                .Select(c => c.GetType().Name + " " + c.Name + " " + c.Location.X + "," + c.Location.Y + " " + c.Text + "=" + c.Value).ToArray();
        }
    }

    [Collection("windows")]
    public class FieldFileTests
    {
        [Theory]
        [InlineData("sheet.xcs")]
        [InlineData("sheet.bin")]
        public void SaveCloseOpen_ALabelAndABarcode_ComeBackWithTheirPositionsAndValues(string name)
        {
            string path = Path.Combine(Sheets.Folder(), name);
            string[] saved = null, opened = null;
            string shown = null;
            bool closed = false;
            var prog = new Prog { Dialogs = Prog.NewSheetDialog };
            prog.Step(f => Prog.Click(f, "tsmiNew_Click")).Step(f =>
            {
                var host = Prog.Service<IDesignerHost>(f);
                var label = (CLabelControl)host.CreateComponent(typeof(CLabelControl));
                label.SetLabelType(ESCSLabelType.scsStaticLabel);
                label.Location = new Point(40, 40);
                label.Text = "Customer";
                label.Value = "ACME";
                var barcode = (CBarcodeControl)host.CreateComponent(typeof(CBarcodeControl));
                barcode.SetBarcodeType(ESCSBarcodeType.scsStaticBarcode);
                barcode.Location = new Point(40, 120);
                barcode.Value = "ABC-123";
                saved = Sheets.Fields(f.CsdCoverSheetDesigner.CoverSheet);
                typeof(MainForm).GetProperty("FileName").SetValue(f, path);
                Prog.Click(f, "tsmiSave_Click");
                Prog.Click(f, "tsmiClose_Click");
                closed = f.CsdCoverSheetDesigner == null || f.CsdCoverSheetDesigner.CoverSheet == null;
                // What File > Open does with the name its dialog returns.
                Prog.Call(f, "LoadCoversheet", path);
                if (f.CsdCoverSheetDesigner.CoverSheet != null)
                {
                    opened = Sheets.Fields(f.CsdCoverSheetDesigner.CoverSheet);
                    shown = ((CLabelControl)f.CsdCoverSheetDesigner.CoverSheet.Controls["Label1"]).DisplayText;
                }
            });
            prog.Start();

            Assert.Empty(prog.Messages);
            Assert.True(closed);
            Assert.Equal(new[] { "CBarcodeControl Barcode1 38,113 =ABC-123", "CLabelControl Label1 38,38 Customer=ACME" }, saved);
            Assert.Equal(saved, opened);
            // An opened sheet is in User mode, where a label shows its value.
            Assert.Equal("Customer: ACME", shown);
        }

        [Fact]
        public void Save_IntoAFolderThatDoesNotExist_ShowsTheErrorAndKeepsTheSheetMarkedChanged()
        {
            string path = Path.Combine(Sheets.Folder(), "missing", "sheet.xcs");
            bool changed = false;
            var prog = new Prog { Dialogs = Prog.NewSheetDialog };
            prog.Step(f => Prog.Click(f, "tsmiNew_Click")).Step(f =>
            {
                Prog.Service<IDesignerHost>(f).CreateComponent(typeof(CLabelControl));
                typeof(MainForm).GetProperty("FileName").SetValue(f, path);
                Prog.Click(f, "tsmiSave_Click");
                changed = (bool)typeof(MainForm).GetField("m_bCoversheetChanged", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(f);
            });
            prog.Start();

            Assert.Equal(new[] { "Error while saving coversheet to file." }, prog.Messages);
            Assert.True(changed);
        }

        [Theory]
        [InlineData(false)]
        [InlineData(true)]
        public void Start_WithASheetsPathOrItsUrlFrom127001_OpensTheSheet(bool url)
        {
            string folder = Sheets.Folder();
            string path = Sheets.Write(folder);
            string argument = path;
            HttpListener server = null;
            if (url)
            {
                int port = 18000 + new Random().Next(2000);
                server = new HttpListener();
                server.Prefixes.Add("http://127.0.0.1:" + port + "/");
                server.Start();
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
            prog.Step(f =>
            {
                fields = Sheets.Fields(f.CsdCoverSheetDesigner.CoverSheet);
                mode = SharedProps.WorkMode;
            });
            try { prog.Start(argument); }
            finally { if (server != null) server.Close(); }

            Assert.Empty(prog.Messages);
            Assert.Equal(new[] { "CBarcodeControl Code 20,80 =INV-42", "CLabelControl Title 20,30 =Invoice" }, fields);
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
                var sheet = new CCoversheet(new CCoversheetOptions(GraphicsUnit.Millimeter, new CPaperSizeCollection()["A6"],
                    false, 5, 96, 96, ESCSOrientation.escsPortrait));
                var barcode = new CBarcodeControl(ESCSBarcodeType.scsStaticBarcode, "Code", "HELLO-123", null, false, true);
                barcode.Location = new Point(10, 10);
                sheet.Controls.Add(barcode);
                using (var image = new Bitmap(sheet.Width, sheet.Height))
                {
                    sheet.DrawToBitmap(image, new Rectangle(0, 0, image.Width, image.Height));
                    // Where the barcode's own drawing lands on the sheet.
                    Rectangle inner = barcode.BarcodeControl.Bounds;
                    Rectangle symbol = new Rectangle(barcode.Left + inner.Left, barcode.Top + inner.Top, inner.Width, inner.Height);
                    // With the white around it that a reader needs.
                    Rectangle around = Rectangle.Intersect(Rectangle.Inflate(symbol, 20, 20), new Rectangle(0, 0, image.Width, image.Height));
                    using (Bitmap part = image.Clone(around, image.PixelFormat))
                        decoded = new ZXing.BarcodeReader().Decode(part)?.Text;
                    for (int y = symbol.Top + symbol.Height / 2; y < symbol.Bottom; y++)
                        for (int x = symbol.Left; x < symbol.Right; x++)
                        {
                            Color c = image.GetPixel(x, y);
                            if (c.R > 150 && c.G < 100 && c.B < 100) redBelow++;
                        }
                }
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
            Symbology before = Symbology.Code39, after = Symbology.Code39;
            string decoded = null;
            bool settingsShown = false;
            var prog = new Prog();
            prog.Dialogs = d =>
            {
                if (Prog.NewSheetDialog(d)) return true;
                var settings = d as BarcodeConfigurator.frmConfigurationForm;
                if (settings == null) return false;
                settingsShown = true;
                GridItem root = settings.PropertyGrid.SelectedGridItem;
                while (root.Parent != null) root = root.Parent;
                GridItem item = root.GridItems.Cast<GridItem>().SelectMany(c => new[] { c }.Concat(c.GridItems.Cast<GridItem>()))
                    .First(i => i.PropertyDescriptor != null && i.PropertyDescriptor.Name == "Symbology");
                object[] args = { Symbology.QRCode, null };
                item.GetType().GetMethod("SetValue", new[] { typeof(object), typeof(string).MakeByRefType() }).Invoke(item, args);
                ((Button)settings.AcceptButton).PerformClick();
                return true;
            };
            prog.Step(f => Prog.Click(f, "tsmiNew_Click")).Step(f =>
            {
                var barcode = (CBarcodeControl)Prog.Service<IDesignerHost>(f).CreateComponent(typeof(CBarcodeControl));
                barcode.Bounds = new Rectangle(40, 40, 160, 60);
                barcode.SetBarcodeType(ESCSBarcodeType.scsStaticBarcode);
                barcode.Value = "QR-77";
                before = barcode.BarcodeControl.Symbology;
                Prog.Service<ISelectionService>(f).SetSelectedComponents(new[] { barcode }, SelectionTypes.Replace);
                var overlay = (Control)Prog.Service<ISelectionUIOverlayService>(f);
                Point client = overlay.PointToClient(f.CsdCoverSheetDesigner.CoverSheet.PointToScreen(new Point(60, 60)));
                Prog.Call(overlay, "SelectionUIOverlay_MouseDown", overlay, new MouseEventArgs(MouseButtons.Right, 1, client.X, client.Y, 0));
                var menuField = Prog.Service<IMenuCommandService>(f).GetType().GetField("m_cmsContextMenu", BindingFlags.Instance | BindingFlags.NonPublic);
                var menu = (ContextMenuStrip)menuField.GetValue(Prog.Service<IMenuCommandService>(f));
                ToolStripItem item = menu.Items.Cast<ToolStripItem>().First(i => i.Text.Replace("&", "") == "Barcode settings...");
                menu.Close();
                item.PerformClick();
                after = barcode.BarcodeControl.Symbology;
                using (var image = (Bitmap)barcode.BarcodeControl.GetBarcodeImage())
                    decoded = new ZXing.BarcodeReader().Decode(image)?.Text;
            });
            prog.Start();

            Assert.True(settingsShown);
            Assert.Equal(Symbology.Code128, before);
            Assert.Equal(Symbology.QRCode, after);
            Assert.Equal("QR-77", decoded);
        }

        [Fact]
        public void DesignPassword_SetThenUserModeAndBack_RefusesAWrongPasswordAndTakesTheRightOne()
        {
            var answers = new Queue<string[]>(new[] { new[] { "s3cret", "s3cret" }, new[] { "wrong" }, new[] { "s3cret" } });
            var modes = new List<WorkMode>();
            string password = null;
            Form answering = null;
            var prog = new Prog();
            prog.Dialogs = d =>
            {
                if (Prog.NewSheetDialog(d)) return true;
                if (!(d is frmDesignPassword) || answering == d) return false;
                answering = d;
                // Posted, so the refusal's message box is answered by the next tick.
                d.BeginInvoke(new Action(() => { Prog.Answer(d, answers.Dequeue()); answering = null; }));
                return true;
            };
            prog.Step(f => Prog.Click(f, "tsmiNew_Click"))
                .Step(f => { Prog.Click(f, "designPasswordToolStripMenuItem_Click"); password = f.CsdCoverSheetDesigner.CoverSheet.Password; })
                .Step(f => { Prog.Click(f, "UserMode_Click"); modes.Add(SharedProps.WorkMode); })
                .Step(f => { Prog.Click(f, "DesignMode_Click"); modes.Add(SharedProps.WorkMode); });
            prog.Start();

            Assert.Equal("s3cret", password);
            Assert.Empty(answers);
            Assert.Equal(new[] { "The password is wrong." }, prog.Messages);
            Assert.Equal(new[] { WorkMode.User, WorkMode.Design }, modes.ToArray());
        }

        [Theory]
        [InlineData(FillOrder.PerElement, "1,2,3", "True,True,True")]
        [InlineData(FillOrder.PerPage, "1,2,3", "False,False,True")]
        [InlineData(FillOrder.Manual, "9,8,7", "False,False,False")]
        public void FillOrder_FromTheOptionsMenu_RenumbersTheFieldsOfASourceInReadingOrder(FillOrder order, string numbers, string iterate)
        {
            string[] handlers = { "oneRecordPerElementToolStripMenuItem_Click", "oneRecordPerPageToolStripMenuItem_Click", "manualToolStripMenuItem_Click" };
            string[] items = { "oneRecordPerElementToolStripMenuItem", "oneRecordPerPageToolStripMenuItem", "manualToolStripMenuItem" };
            string gotNumbers = null, gotIterate = null, @checked = null;
            var prog = new Prog { Dialogs = Prog.NewSheetDialog };
            prog.Step(f => Prog.Click(f, "tsmiNew_Click")).Step(f =>
            {
                var host = Prog.Service<IDesignerHost>(f);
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
                var reading = fields.OrderBy(c => c.Top).ThenBy(c => c.Left).ToList();
                for (int i = 0; i < 3; i++) { reading[i].IterationOrderValue = 9 - i; reading[i].IterateOnDataAccess = false; }
                Prog.Click(f, "manualToolStripMenuItem_Click");
                Prog.Click(f, handlers[(int)order]);
                gotNumbers = string.Join(",", reading.Select(c => c.IterationOrderValue));
                gotIterate = string.Join(",", reading.Select(c => c.IterateOnDataAccess));
                @checked = string.Join(",", items.Where(n => ((ToolStripMenuItem)typeof(MainForm).GetField(n, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(f)).Checked));
            });
            prog.Start();

            Assert.Empty(prog.Messages);
            Assert.Equal(numbers, gotNumbers);
            Assert.Equal(iterate, gotIterate);
            Assert.Equal(items[(int)order], @checked);
        }

        [Theory]
        [InlineData("notes.xcs")]
        [InlineData("notes.bin")]
        public void Open_AFileThatIsNotASheet_ShowsCouldNotOpenAndLeavesTheEditorEmpty(string name)
        {
            string path = Path.Combine(Sheets.Folder(), name);
            File.WriteAllText(path, "Shopping list: milk, bread");
            bool empty = false;
            var prog = new Prog();
            prog.Step(f =>
            {
                Prog.Call(f, "LoadCoversheet", path);
                empty = f.CsdCoverSheetDesigner == null || f.CsdCoverSheetDesigner.CoverSheet == null;
            });
            prog.Start();

            Assert.Equal(new[] { "Could not open the file \"" + path + "\"." }, prog.Messages);
            Assert.True(empty);
        }
    }
}
