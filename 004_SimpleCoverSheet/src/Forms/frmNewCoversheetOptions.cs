/*
 * Builds the File > New dialog in code. The blank-sheet controls are enabled only while Blank is
 * checked, and the template list only otherwise. The paper-size list joins the built-in sizes the
 * current filter shows with custom sizes added in this dialog; the filter and custom-size dialogs
 * refill it and reselect a size by name. On OK, Validate returns an error text or null. After
 * that, either Template or CoversheetOptions (which takes the screen DPI) is set with
 * CreateOption, so a caller reads the property that matches CreateOption after DialogResult.OK.
 * frmCustomPaperSize turns width and height typed in the chosen units into hundredths of an inch
 * and checks their range.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using SimpleCoversheet;
using SimpleCoverSheet.Configuration;
using SimpleCoverSheet.Localization;
using SimpleCoverSheet.Templates;
using SimpleCoverSheet.Utils;

namespace SimpleCoverSheet.Forms
{
    /// <summary>What File > New makes: a blank sheet, or a sheet from a template.</summary>
    public enum NewCoverSheetCreateOption
    {
        CreateNew = 0,
        FromTemplate = 1
    }

    /// <summary>
    /// File > New: paper size (filtered by series, or a custom size), units, orientation and grid
    /// of a blank sheet, or a template from the templates folder.
    /// </summary>
    public class frmNewCoversheetOptions : Form
    {
        private readonly CPaperSizeCollection m_PaperSizes = new CPaperSizeCollection();
        /// <summary>
        /// Not readonly, because an OK from the filter dialog replaces it.
        /// </summary>
        private CPaperSizesFilter m_Filter = new CPaperSizesFilter();
        /// <summary>
        /// Custom sizes live only as long as this dialog and are listed whatever the filter.
        /// </summary>
        private readonly List<CPaperSize> m_lstCustomSizes = new List<CPaperSize>();

        internal RadioButton rbBlank;
        internal RadioButton rbTemplate;
        internal ComboBox cboPaperSize;
        internal Button btnFilter;
        internal Button btnCustomSize;
        internal ComboBox cboUnits;
        internal ComboBox cboOrientation;
        internal CheckBox chkSnapToGrid;
        internal NumericUpDown nudGridSize;
        internal ListBox lstTemplates;
        internal Button btnOk;
        internal Button btnCancel;

        /// <summary>
        /// Indexed by cboUnits.SelectedIndex, so its order must match the items added to cboUnits:
        /// millimeters, inches, pixels.
        /// </summary>
        private static readonly GraphicsUnit[] ms_Units = { GraphicsUnit.Millimeter, GraphicsUnit.Inch, GraphicsUnit.Pixel };

        public frmNewCoversheetOptions()
        {
            InitializeComponent();
            FillPaperSizes(CCoversheetOptions.STR_DEFAULT_PAPERSIZE_NAME);
            cboUnits.SelectedIndex = 0;
            cboOrientation.SelectedIndex = 0;
            FillTemplates();
            UpdateEnabledState();
        }

        public NewCoverSheetCreateOption CreateOption { get; private set; }

        public CCoversheetOptions CoversheetOptions { get; private set; }

        public CCoversheetTemplate Template { get; private set; }

        private GraphicsUnit SelectedUnits
        {
            // No selection counts as millimeters.
            get { return cboUnits.SelectedIndex < 0 ? GraphicsUnit.Millimeter : ms_Units[cboUnits.SelectedIndex]; }
        }

        private void InitializeComponent()
        {
            Text = Localizer.Common_CaptionNew;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            ClientSize = new Size(420, 330);

            rbBlank = new RadioButton { Text = "Blank cover sheet", Checked = true, Bounds = new Rectangle(12, 10, 300, 22) };
            cboPaperSize = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Bounds = new Rectangle(130, 38, 170, 22) };
            btnFilter = new Button { Text = "Filter...", Bounds = new Rectangle(306, 37, 50, 24) };
            btnCustomSize = new Button { Text = "Custom...", Bounds = new Rectangle(358, 37, 55, 24) };
            cboUnits = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Bounds = new Rectangle(130, 68, 170, 22) };
            cboUnits.Items.AddRange(new object[] { Localizer.GraphicsUnitsMillimeter, Localizer.GraphicsUnitInch_Text, Localizer.GraphicsUnitPixel });
            cboOrientation = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Bounds = new Rectangle(130, 98, 170, 22) };
            cboOrientation.Items.AddRange(new object[] { Localizer.EEnumerations_OrientationPortrait, Localizer.EEnumerations_OrientationLandscape });
            chkSnapToGrid = new CheckBox { Text = "Snap to grid", Checked = true, Bounds = new Rectangle(130, 126, 120, 22) };
            nudGridSize = new NumericUpDown { DecimalPlaces = 2, Increment = 0.5m, Minimum = 0, Maximum = 1000, Value = 5, Bounds = new Rectangle(130, 152, 80, 22) };
            rbTemplate = new RadioButton { Text = "From a template", Bounds = new Rectangle(12, 184, 300, 22) };
            lstTemplates = new ListBox { Bounds = new Rectangle(30, 210, 383, 72), DisplayMember = "Name" };
            btnOk = new Button { Text = "OK", Bounds = new Rectangle(252, 294, 75, 26) };
            btnCancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Bounds = new Rectangle(338, 294, 75, 26) };

            Controls.AddRange(new Control[]
            {
                rbBlank,
                new Label { Text = "Paper size:", Bounds = new Rectangle(30, 41, 95, 20) }, cboPaperSize, btnFilter, btnCustomSize,
                new Label { Text = "Units:", Bounds = new Rectangle(30, 71, 95, 20) }, cboUnits,
                new Label { Text = "Orientation:", Bounds = new Rectangle(30, 101, 95, 20) }, cboOrientation,
                chkSnapToGrid,
                new Label { Text = Localizer.lblGridSize_Text, Bounds = new Rectangle(30, 155, 95, 20) }, nudGridSize,
                rbTemplate, lstTemplates, btnOk, btnCancel
            });
            AcceptButton = btnOk;
            CancelButton = btnCancel;

            rbBlank.CheckedChanged += (s, e) => UpdateEnabledState();
            rbTemplate.CheckedChanged += (s, e) => UpdateEnabledState();
            chkSnapToGrid.CheckedChanged += (s, e) => UpdateEnabledState();
            cboUnits.SelectedIndexChanged += new EventHandler(cboUnits_SelectedIndexChanged);
            btnFilter.Click += new EventHandler(btnFilter_Click);
            btnCustomSize.Click += new EventHandler(btnCustomSize_Click);
            btnOk.Click += new EventHandler(btnOk_Click);
        }

        private void UpdateEnabledState()
        {
            bool blank = rbBlank.Checked;
            cboPaperSize.Enabled = btnFilter.Enabled = btnCustomSize.Enabled = cboUnits.Enabled = cboOrientation.Enabled = chkSnapToGrid.Enabled = blank;
            // The grid size can be edited only for a blank sheet that snaps to the grid.
            nudGridSize.Enabled = blank && chkSnapToGrid.Checked;
            lstTemplates.Enabled = !blank;
        }

        /// <summary>Lists the sizes the filter shows and the custom ones, and selects the named one.</summary>
        private void FillPaperSizes(string selectName)
        {
            // Clearing the items also clears the selection. In the loop below a later match wins,
            // so when names repeat a custom size, which is listed last, is the one selected.
            cboPaperSize.Items.Clear();
            foreach (CPaperSize size in m_PaperSizes.GetFiltered(m_Filter))
                cboPaperSize.Items.Add(size);
            foreach (CPaperSize size in m_lstCustomSizes)
                cboPaperSize.Items.Add(size);
            for (int i = 0; i < cboPaperSize.Items.Count; i++)
                if (((CPaperSize)cboPaperSize.Items[i]).ShortPaperName == selectName)
                    cboPaperSize.SelectedIndex = i;
            // With a null name or no match the first size is selected. An empty list stays
            // unselected, and Validate reports that.
            if (cboPaperSize.SelectedIndex < 0 && cboPaperSize.Items.Count > 0)
                cboPaperSize.SelectedIndex = 0;
        }

        private void FillTemplates()
        {
            try
            {
                string folder = CConfiguration.Instance.TemplatesFolder;
                // A missing templates folder leaves the list empty without an error.
                if (string.IsNullOrEmpty(folder) || !Directory.Exists(folder))
                    return;
                foreach (string file in CTemplateFolderProcessor.GetTemplateFiles(folder))
                {
                    CCoversheetTemplate template = CCoversheetTemplate.LoadTemplate(file);
                    // Files that give no template are skipped.
                    if (template != null)
                        lstTemplates.Items.Add(template);
                }
            }
            catch (Exception ex)
            {
                // An exception stops the listing and keeps the templates loaded so far. The error
                // is passed to ExceptionProcessor and the dialog still opens.
                ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
            }
        }

        /// <summary>The grid size is kept between the sheet's limits, converted into the chosen units.</summary>
        private void cboUnits_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Resets the value to a default for the unit: 5 mm, 0.2 in or 10 px, all within the
            // box's range of 0 to 1000.
            switch (SelectedUnits)
            {
                case GraphicsUnit.Inch: nudGridSize.Value = 0.2m; nudGridSize.Increment = 0.05m; break;
                case GraphicsUnit.Pixel: nudGridSize.Value = 10; nudGridSize.Increment = 1; break;
                default: nudGridSize.Value = 5; nudGridSize.Increment = 0.5m; break;
            }
        }

        private void btnFilter_Click(object sender, EventArgs e)
        {
            using (frmPaperSizesFilter filterForm = new frmPaperSizesFilter(m_Filter))
            {
                if (filterForm.ShowDialog(this) == DialogResult.OK)
                {
                    // The previous size stays selected if it is still listed by name, and
                    // otherwise the first size is selected.
                    m_Filter = filterForm.Filter;
                    CPaperSize selected = cboPaperSize.SelectedItem as CPaperSize;
                    FillPaperSizes(selected == null ? null : selected.ShortPaperName);
                }
            }
        }

        private void btnCustomSize_Click(object sender, EventArgs e)
        {
            // Custom dimensions are typed in the sheet's units, so units must be chosen first.
            if (cboUnits.SelectedIndex < 0)
            {
                MessageBox.Show(this, Localizer.FormNewCoversheetOptions_SelectMeasureUnitsBeforeCreatingCustomPaperSize, Text,
                    MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }
            using (frmCustomPaperSize customForm = new frmCustomPaperSize(SelectedUnits))
            {
                if (customForm.ShowDialog(this) == DialogResult.OK)
                {
                    // Added even when a size of that name already exists, so the list can grow
                    // with repeated names.
                    m_lstCustomSizes.Add(customForm.PaperSize);
                    FillPaperSizes(customForm.PaperSize.ShortPaperName);
                }
            }
        }

        private void btnOk_Click(object sender, EventArgs e)
        {
            // Validate runs in both modes, so gridSize is always set.
            string error = Validate(out float gridSize);
            if (error != null)
            {
                MessageBox.Show(this, error, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }

            if (rbTemplate.Checked)
            {
                CreateOption = NewCoverSheetCreateOption.FromTemplate;
                // Validate has already made sure an item is selected.
                Template = (CCoversheetTemplate)lstTemplates.SelectedItem;
            }
            else
            {
                CreateOption = NewCoverSheetCreateOption.CreateNew;
                float dpiX, dpiY;
                // The DPI of the screen this form is on, read at the moment OK is pressed, travels
                // with the options.
                using (Graphics g = CreateGraphics())
                {
                    dpiX = g.DpiX;
                    dpiY = g.DpiY;
                }
                // Index 1 is landscape, and any other index is portrait.
                ESCSOrientation orientation = cboOrientation.SelectedIndex == 1 ? ESCSOrientation.escsLandscape : ESCSOrientation.escsPortrait;
                CoversheetOptions = new CCoversheetOptions(SelectedUnits, (CPaperSize)cboPaperSize.SelectedItem,
                    chkSnapToGrid.Checked, gridSize, dpiX, dpiY, orientation);
            }
            DialogResult = DialogResult.OK;
            Close();
        }

        /// <summary>The reason the choices can't make a sheet, or null.</summary>
        private string Validate(out float gridSize)
        {
            // Assigned before any early return, as the out parameter requires.
            gridSize = (float)nudGridSize.Value;
            if (rbTemplate.Checked)
                return lstTemplates.SelectedItem == null ? Localizer.FormNewCoversheetOptions_ChooseTemplate : null;
            if (cboPaperSize.SelectedItem == null)
                return Localizer.FormNewCoversheetOptionsForm_ChoosePaperSize;
            if (cboUnits.SelectedIndex < 0)
                return Localizer.FormNewCoversheetOptions_ChooseMeasureUnits;
            if (cboOrientation.SelectedIndex < 0)
                return Localizer.FormNewCoversheetOptions_ChoosePageOrientation;
            // Without snapping, the grid size is not checked.
            if (!chkSnapToGrid.Checked)
                return null;

            // The sheet accepts grid sizes between these pixel limits, in the chosen units.
            float min = ToUnits(CCoversheetOptions.SZ_GRIDSIZE_MINIMUM.Width), max = ToUnits(CCoversheetOptions.SZ_GRIDSIZE_MAXIMUM.Width);
            // The limits are rounded to two decimals, the box's precision. For instance, a limit
            // of 5 pixels at 96 DPI is 5 / 96 × 25.4 = 1.3229 mm, which is checked as 1.32.
            if (gridSize < Math.Round(min, 2) || gridSize > Math.Round(max, 2))
                return Localizer.FormNewCoversheetOptions_SpecifyProperGridSize + " " +
                    string.Format(Localizer.GridShouldBe, Localizer.lblGridSize_Text.TrimEnd(':'), Math.Round(min, 2), Math.Round(max, 2));
            return null;
        }

        private float ToUnits(int pixels)
        {
            float dpi;
            // Only the horizontal DPI is used, for both limits.
            using (Graphics g = CreateGraphics())
                dpi = g.DpiX;
            switch (SelectedUnits)
            {
                // Pixels divided by DPI give inches, and times 25.4 give millimeters. For example,
                // 96 px at 96 DPI is 1 in or 25.4 mm.
                case GraphicsUnit.Inch: return pixels / dpi;
                case GraphicsUnit.Pixel: return pixels;
                default: return pixels / dpi * 25.4f;
            }
        }
    }

    /// <summary>A paper size of the user's own, given in the sheet's units.</summary>
    public class frmCustomPaperSize : Form
    {
        /// <summary>
        /// The unit the typed width and height are read in.
        /// </summary>
        private readonly GraphicsUnit m_guUnits;
        internal TextBox txtName;
        internal TextBox txtWidth;
        internal TextBox txtHeight;

        public frmCustomPaperSize(GraphicsUnit units)
        {
            m_guUnits = units;
            Text = "Custom paper size";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            ClientSize = new Size(260, 140);
            txtName = new TextBox { Text = "Custom", Bounds = new Rectangle(100, 10, 148, 22) };
            txtWidth = new TextBox { Bounds = new Rectangle(100, 38, 80, 22) };
            txtHeight = new TextBox { Bounds = new Rectangle(100, 66, 80, 22) };
            Button btnOk = new Button { Text = "OK", Bounds = new Rectangle(92, 104, 75, 26) };
            Button btnCancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Bounds = new Rectangle(173, 104, 75, 26) };
            Controls.AddRange(new Control[]
            {
                new Label { Text = "Name:", Bounds = new Rectangle(10, 13, 85, 20) }, txtName,
                new Label { Text = "Width:", Bounds = new Rectangle(10, 41, 85, 20) }, txtWidth,
                new Label { Text = "Height:", Bounds = new Rectangle(10, 69, 85, 20) }, txtHeight,
                new Label { Text = units.ToString(), Bounds = new Rectangle(186, 41, 70, 20) },
                btnOk, btnCancel
            });
            AcceptButton = btnOk;
            CancelButton = btnCancel;
            btnOk.Click += new EventHandler(btnOk_Click);
        }

        /// <summary>The size entered, in hundredths of an inch.</summary>
        public CPaperSize PaperSize { get; private set; }

        private void btnOk_Click(object sender, EventArgs e)
        {
            string error = null;
            double width, height;
            // The checks run in order, and only the first failure is reported. The numbers are
            // parsed with the current culture.
            if (string.IsNullOrWhiteSpace(txtName.Text))
                error = Localizer.FormCustomPaperSize_EnterNameForPaperSize;
            else if (!double.TryParse(txtWidth.Text, out width))
                error = Localizer.FormCustomPaperSize_EnterProperPaperWidth;
            else if (width <= 0)
                error = Localizer.FormCustomPaperSize_EnterPositiveValueForPaperWidth;
            else if (!double.TryParse(txtHeight.Text, out height))
                error = Localizer.FormCustomPaperSize_EnterProperPaperHeight;
            else if (height <= 0)
                error = Localizer.FormCustomPaperSize_EnterPositiveValueForPaperHeight;
            else
            {
                // For example, 210 mm becomes 210 / 25.4 × 100 = 826.77, which rounds to 827.
                int w = ToHundredthsOfInch(width), h = ToHundredthsOfInch(height);
                // From a tenth of an inch up to 100 inches.
                if (w < 10 || w > 10000)
                    error = Localizer.FormCustomPaperSize_SpecifiedPaperWidthTooBigOrTooSmall;
                else if (h < 10 || h > 10000)
                    error = Localizer.FormCustomPaperSize_SpecifiedPaperHeightTooBigOrTooSmall;
                else
                    PaperSize = new CPaperSize(txtName.Text.Trim(), w, h);
            }
            if (error != null)
            {
                MessageBox.Show(this, error, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }
            // Reached only after PaperSize has been set.
            DialogResult = DialogResult.OK;
            Close();
        }

        private int ToHundredthsOfInch(double value)
        {
            switch (m_guUnits)
            {
                // For example, 8.5 in becomes 850.
                case GraphicsUnit.Inch: return (int)Math.Round(value * 100);
                case GraphicsUnit.Pixel:
                    // Converted through the horizontal DPI: 96 px at 96 DPI gives 100.
                    using (Graphics g = CreateGraphics())
                        return (int)Math.Round(value / g.DpiX * 100);
                // Millimeters and any other unit: 25.4 mm gives 100.
                default: return (int)Math.Round(value / 25.4 * 100);
            }
        }
    }
}
