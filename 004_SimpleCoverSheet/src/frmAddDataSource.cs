using System;
using System.Collections;
using System.Drawing;
using System.Windows.Forms;
using System.ComponentModel.Design;
using System.IO;

namespace SimpleCoverSheet
{
    /// <summary>
    /// Form that wraps the wizard pages used to 
    /// configure a binding source data connection.
    /// </summary>
    public class frmAddDataSource : frmWizardBase
    {
        //Contains the mode of the wizard i.e Add/Edit
        private ESCSWizardMode m_wmWizardMode;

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
        public frmAddDataSource(System.ComponentModel.Design.IDesignerHost designerHost, ESCSWizardMode mode)
            : this(designerHost, null, mode)
        { }

        /// <summary>
        /// In Update mode a binding source is required; without one a new empty CBindingSource
        /// becomes the wizard object.
        /// </summary>
        public frmAddDataSource(System.ComponentModel.Design.IDesignerHost designerHost, SimpleCoversheet.Controls.CBindingSource bindingSource, ESCSWizardMode mode)
            : base(designerHost, bindingSource, mode)
        {
            if (bindingSource == null && mode == ESCSWizardMode.Update)
                throw new ArgumentNullException(String.Format(SimpleCoverSheet.Localization.Localizer.Error_InputParameterCouldNotBeNull, "parser"));

            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();

            // logocs.ico wins over Logo.ico; with neither file present the default icon is kept.
            if (File.Exists(System.Windows.Forms.Application.StartupPath + @"\logocs.ico"))
            {
                this.Icon = new System.Drawing.Icon(System.Windows.Forms.Application.StartupPath + @"\logocs.ico");
            }
            else if (File.Exists(System.Windows.Forms.Application.StartupPath + @"\Logo.ico"))
            {
                this.Icon = new System.Drawing.Icon(System.Windows.Forms.Application.StartupPath + @"\Logo.ico");
            }
            if (mode == ESCSWizardMode.Update)
            {
                this.Text = SimpleCoverSheet.Localization.Localizer.FormAddDataSource_UpdateCaption;
            }
            else
            {
                this.Text = SimpleCoverSheet.Localization.Localizer.FormAddDataSource_AddCaption;
            }
            
            if (bindingSource == null)
                WizardObject = new SimpleCoversheet.Controls.CBindingSource();

            m_wmWizardMode = mode;
      
            CWizardPageBase[] pagelist = null;
            // Design mode shows only the data page as the last page; other modes append
            // CWizardPage14 after it.
            if(mode == ESCSWizardMode.Design)
            {
                // When BindingSource is added, then it automatically opens Configuration Wizard.  It should not show a Complete page with it.
                pagelist = new CWizardPageBase[] { new CWizardPage9(this, true) };
            }
            else
            {
                pagelist = new CWizardPageBase[] { new CWizardPage9(this, false), new CWizardPage14(this, true) };
            }

            InitializeWizard(SimpleCoverSheet.Properties.Resources.data_connection, pagelist, mode);
            // Pages must be created and registered before the first designer page is activated.
            SetPagesSequence(pagelist);

            if (mode == ESCSWizardMode.Design)
            {
                ActivateFirstDesignerPage(pagelist[0]);
            }
        }
        #endregion

        #region Overriden abstract methods of frmWizardBase ----------------------

        /// <summary>
        /// Applies the data collected by the wizard pages to the binding source.
        /// </summary>                     
        /// <exception cref="ApplicationException">
        /// Thrown wrapping all errors
        /// </exception>
        protected override bool SetSourceData(object sourceObject, Hashtable sourceData, string[] protectedProperties)
        {
            bool opRes = false;
            try
            {
                if (sourceObject == null)
                    throw new ArgumentNullException(
                        String.Format(SimpleCoverSheet.Localization.Localizer.Error_InputParameterCouldNotBeNull, "sourceObject"));

                SimpleCoversheet.Controls.CBindingSource bindingSource = sourceObject as SimpleCoversheet.Controls.CBindingSource;
                
                // Checked separately because the as-cast above yields null for a wrong type.
                if (sourceObject is SimpleCoversheet.Controls.CBindingSource == false)
                    throw new ArgumentException(String.Format(SimpleCoverSheet.Localization.Localizer.Error_ExpectedObjectOfType, "CBindingSource"));

                bindingSource.SetDataSourceConfiguration((SimpleCoversheet.Controls.CDataSourceConnection)sourceData["Connection"],
                                                        (string)sourceData["TableName"], (string[])sourceData["DataSourceColumns"]);
                bindingSource.Name = (string)sourceData["Name"];
                opRes = true;
            }
            catch (Exception ex)
            {
                SimpleCoversheet.Controls.Utils.ExceptionProcessor.Process(
                    new ApplicationException(SimpleCoverSheet.Localization.Localizer.Error_UnexpectedErrorOccured, ex));
            }
            return opRes;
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmAddDataSource));
            ((System.ComponentModel.ISupportInitialize)(this.picTopImage)).BeginInit();
            this.SuspendLayout();
            // 
            // frmAddDataSource
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Name = "frmAddDataSource";
            ((System.ComponentModel.ISupportInitialize)(this.picTopImage)).EndInit();
            this.ResumeLayout(false);
        }
        #endregion

        #endregion
    }
}
