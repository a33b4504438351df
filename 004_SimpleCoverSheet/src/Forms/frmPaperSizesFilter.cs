/*
 * Lets the user choose which paper size families to show using eight checkboxes. The filter-taking
 * constructor copies an existing filter's flags into the boxes. The Filter property builds a new
 * CPaperSizesFilter from the boxes' current state each time it is read. OK and Cancel set the
 * dialog result and are the form's accept and cancel buttons, so Enter and Escape also close it.
 */
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using SimpleCoversheet;

namespace SimpleCoverSheet.Forms
{
    public class frmPaperSizesFilter : Form
    {
        private IContainer components;
        private Button btnOk;
        private Button btnCancel;
        private CheckBox chkShowISO216_A;
        private CheckBox chkShowISO216_B;
        private CheckBox chkShowISO269_C;
        private CheckBox chkShowISO217_SRA;
        private CheckBox chkShowD0;
        private CheckBox chkShowAmerican;
        private CheckBox chkShowEnglishPaper;
        private CheckBox chkShowEnglishBook;

        public CPaperSizesFilter Filter
        {
            get
            {
                // The arguments are positional and SRA comes before C, so their order must match
                // the CPaperSizesFilter constructor rather than the field order.
                return new CPaperSizesFilter(chkShowISO216_A.Checked, chkShowISO216_B.Checked, chkShowISO217_SRA.Checked, chkShowISO269_C.Checked, chkShowD0.Checked, chkShowAmerican.Checked, chkShowEnglishPaper.Checked, chkShowEnglishBook.Checked);
            }
        }

        public frmPaperSizesFilter()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Chains to the default constructor first so the checkboxes exist before they are set.
        /// </summary>
        public frmPaperSizesFilter(CPaperSizesFilter filter) : this()
        {
            chkShowISO216_A.Checked = filter.ShowISO216_A;
            chkShowISO216_B.Checked = filter.ShowISO216_B;
            chkShowISO217_SRA.Checked = filter.ShowISO217_SRA;
            chkShowISO269_C.Checked = filter.ShowISO269_C;
            chkShowD0.Checked = filter.ShowD0;
            chkShowAmerican.Checked = filter.ShowAmerican;
            chkShowEnglishPaper.Checked = filter.ShowEnglishPaper;
            chkShowEnglishBook.Checked = filter.ShowEnglishBook;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Control text, positions and sizes come from the form's resources through ApplyResources.
        /// Layout is suspended until every control has been added, then applied once.
        /// </summary>
        private void InitializeComponent()
        {
            ComponentResourceManager resources = new ComponentResourceManager(typeof(frmPaperSizesFilter));
            btnOk = new Button();
            btnCancel = new Button();
            chkShowISO216_A = new CheckBox();
            chkShowISO216_B = new CheckBox();
            chkShowISO269_C = new CheckBox();
            chkShowISO217_SRA = new CheckBox();
            chkShowD0 = new CheckBox();
            chkShowAmerican = new CheckBox();
            chkShowEnglishPaper = new CheckBox();
            chkShowEnglishBook = new CheckBox();
            SuspendLayout();
            btnOk.AccessibleDescription = null;
            btnOk.AccessibleName = null;
            resources.ApplyResources(btnOk, "btnOk");
            btnOk.BackgroundImage = null;
            btnOk.DialogResult = DialogResult.OK;
            btnOk.Font = null;
            btnOk.Name = "btnOk";
            btnOk.UseVisualStyleBackColor = true;
            btnCancel.AccessibleDescription = null;
            btnCancel.AccessibleName = null;
            resources.ApplyResources(btnCancel, "btnCancel");
            btnCancel.BackgroundImage = null;
            btnCancel.DialogResult = DialogResult.Cancel;
            btnCancel.Font = null;
            btnCancel.Name = "btnCancel";
            btnCancel.UseVisualStyleBackColor = true;
            chkShowISO216_A.AccessibleDescription = null;
            chkShowISO216_A.AccessibleName = null;
            resources.ApplyResources(chkShowISO216_A, "chkShowISO216_A");
            chkShowISO216_A.BackgroundImage = null;
            chkShowISO216_A.Font = null;
            chkShowISO216_A.Name = "chkShowISO216_A";
            chkShowISO216_A.UseVisualStyleBackColor = true;
            chkShowISO216_B.AccessibleDescription = null;
            chkShowISO216_B.AccessibleName = null;
            resources.ApplyResources(chkShowISO216_B, "chkShowISO216_B");
            chkShowISO216_B.BackgroundImage = null;
            chkShowISO216_B.Font = null;
            chkShowISO216_B.Name = "chkShowISO216_B";
            chkShowISO216_B.UseVisualStyleBackColor = true;
            chkShowISO269_C.AccessibleDescription = null;
            chkShowISO269_C.AccessibleName = null;
            resources.ApplyResources(chkShowISO269_C, "chkShowISO269_C");
            chkShowISO269_C.BackgroundImage = null;
            chkShowISO269_C.Font = null;
            chkShowISO269_C.Name = "chkShowISO269_C";
            chkShowISO269_C.UseVisualStyleBackColor = true;
            chkShowISO217_SRA.AccessibleDescription = null;
            chkShowISO217_SRA.AccessibleName = null;
            resources.ApplyResources(chkShowISO217_SRA, "chkShowISO217_SRA");
            chkShowISO217_SRA.BackgroundImage = null;
            chkShowISO217_SRA.Font = null;
            chkShowISO217_SRA.Name = "chkShowISO217_SRA";
            chkShowISO217_SRA.UseVisualStyleBackColor = true;
            chkShowD0.AccessibleDescription = null;
            chkShowD0.AccessibleName = null;
            resources.ApplyResources(chkShowD0, "chkShowD0");
            chkShowD0.BackgroundImage = null;
            chkShowD0.Font = null;
            chkShowD0.Name = "chkShowD0";
            chkShowD0.UseVisualStyleBackColor = true;
            chkShowAmerican.AccessibleDescription = null;
            chkShowAmerican.AccessibleName = null;
            resources.ApplyResources(chkShowAmerican, "chkShowAmerican");
            chkShowAmerican.BackgroundImage = null;
            chkShowAmerican.Font = null;
            chkShowAmerican.Name = "chkShowAmerican";
            chkShowAmerican.UseVisualStyleBackColor = true;
            chkShowEnglishPaper.AccessibleDescription = null;
            chkShowEnglishPaper.AccessibleName = null;
            resources.ApplyResources(chkShowEnglishPaper, "chkShowEnglishPaper");
            chkShowEnglishPaper.BackgroundImage = null;
            chkShowEnglishPaper.Font = null;
            chkShowEnglishPaper.Name = "chkShowEnglishPaper";
            chkShowEnglishPaper.UseVisualStyleBackColor = true;
            chkShowEnglishBook.AccessibleDescription = null;
            chkShowEnglishBook.AccessibleName = null;
            resources.ApplyResources(chkShowEnglishBook, "chkShowEnglishBook");
            chkShowEnglishBook.BackgroundImage = null;
            chkShowEnglishBook.Font = null;
            chkShowEnglishBook.Name = "chkShowEnglishBook";
            chkShowEnglishBook.UseVisualStyleBackColor = true;
            AcceptButton = btnOk;
            AccessibleDescription = null;
            AccessibleName = null;
            resources.ApplyResources(this, "$this");
            AutoScaleMode = AutoScaleMode.Font;
            BackgroundImage = null;
            CancelButton = btnCancel;
            Controls.Add(chkShowEnglishBook);
            Controls.Add(chkShowEnglishPaper);
            Controls.Add(chkShowAmerican);
            Controls.Add(chkShowD0);
            Controls.Add(chkShowISO217_SRA);
            Controls.Add(chkShowISO269_C);
            Controls.Add(chkShowISO216_B);
            Controls.Add(chkShowISO216_A);
            Controls.Add(btnCancel);
            Controls.Add(btnOk);
            Font = null;
            FormBorderStyle = FormBorderStyle.FixedToolWindow;
            Name = "frmPaperSizesFilter";
            ShowInTaskbar = false;
            ResumeLayout(false);
            PerformLayout();
        }
    }
}
