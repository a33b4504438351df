using System;
using System.Windows.Forms;
using System.ComponentModel.Design;
using System.IO;
using System.Drawing;

namespace SimpleCoverSheet
{
    /// <summary>
    /// Form that wraps the wizard page used to 
    /// configure a text label.
    /// </summary>
    public sealed class frmAddTextLabelWizard : frmWizardBase
    {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components;

        #region Constructors -----------------------------------------------------
        /// <summary>
        /// Overloaded constructor. 
        /// </summary>
        /// <param name="designerHost">
        /// Designer host the wizard runs in.
        /// </param>
        /// <param name="mode">
        /// Mode of the wizard.
        /// </param>
        public frmAddTextLabelWizard(IDesignerHost designerHost, ESCSWizardMode mode)
            : this(designerHost, null, mode)
        { }

        /// <summary>
        /// In Update mode a text label is required; otherwise a new CTextLabel is created as the
        /// wizard object.
        /// </summary>
        public frmAddTextLabelWizard(IDesignerHost designerHost, SimpleCoversheet.Controls.CTextLabel textLabel, ESCSWizardMode mode)
            : base(designerHost, textLabel, mode)
        {
            if (textLabel == null && mode == ESCSWizardMode.Update)
                throw new ArgumentNullException(String.Format(SimpleCoverSheet.Localization.Localizer.Error_InputParameterCouldNotBeNull, "textLabel"));

            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();

            // logocs.ico is preferred over Logo.ico; with neither present the default icon stays.
            if (File.Exists(System.Windows.Forms.Application.StartupPath + @"\logocs.ico"))
            {
                this.Icon = new System.Drawing.Icon(System.Windows.Forms.Application.StartupPath + @"\logocs.ico");
            }
            else if (File.Exists(System.Windows.Forms.Application.StartupPath + @"\Logo.ico"))
            {
                this.Icon = new System.Drawing.Icon(System.Windows.Forms.Application.StartupPath + @"\Logo.ico");
            }
            if (textLabel == null)
                WizardObject = new SimpleCoversheet.Controls.CTextLabel();


            // Single-page wizard, so its only page is also the last.
            CWizardPageBase[] pagelist = new CWizardPageBase[] { new CLabelTextPage(this, true) };
            // No header image is passed for this wizard.
            InitializeWizard(null, pagelist, mode);
            SetPagesSequence(pagelist);

            if (mode == ESCSWizardMode.Design)
            {
                ActivateFirstDesignerPage(pagelist[0]);
            }
        }
        #endregion

        #region Component Designer generated code
        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            if( disposing && components != null )
            {
                components.Dispose();
            }
            base.Dispose( disposing );
        }

        #region Component Designer generated code
        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmAddTextLabelWizard));
            ((System.ComponentModel.ISupportInitialize)(this.picTopImage)).BeginInit();
            this.SuspendLayout();
            // 
            // frmAddTextLabelWizard
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Name = "frmAddTextLabelWizard";
            ((System.ComponentModel.ISupportInitialize)(this.picTopImage)).EndInit();
            this.ResumeLayout(false);

        }
        #endregion

        #endregion
    }
}
