/*
 * Wizard form for adding or updating a data connection, built on frmWizardBase with three pages:
 * the ODBC choice page, then CWizardPage10 and CWizardPage15. The constructor checks that update
 * mode has a connection object, then sets the icon and caption. It creates an empty
 * CDataSourceConnection for new connections, registers the pages and builds the first page order.
 * The ODBC page also calls CreatePagesSequence(1) whenever its choice changes, and that overload
 * picks the following pages by whether a custom connection string is selected.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.ComponentModel.Design;

using SimpleCoverSheet.Localization;

using SimpleCoversheet.Controls;

namespace SimpleCoverSheet
{
	/// <summary>
	/// Summary description for frmAddDataConnection.
	/// </summary>
	public class frmAddDataConnection : frmWizardBase
	{
        #region Private members

        /// <summary>
        /// Visual Studio editor variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Mode the wizard was opened in.
        /// </summary>
        private ESCSWizardMode m_wmWizardMode;

        #endregion //Private members

        #region Public properties
        #region Top panel
        /// <summary>
        /// Image on the top panel.
        /// </summary>
        public Image TopPanelImage
        {
            set
            {
                // Reads and writes the inherited picTopImage control directly; nothing is cached
                // here.
                this.picTopImage.Image = value;
            }
            get
            {
                return picTopImage.Image;
            }
        }
        #endregion // Top panel
        #endregion // Public properties

        #region Constructors
        /// <summary>
		/// Constructor
		/// </summary>
		public frmAddDataConnection(IDesignerHost designerHost, ESCSWizardMode mode) : 
            this(designerHost, null, mode)
		{
        }

        public frmAddDataConnection(IDesignerHost designerHost, CDataSourceConnection cnsBuilder, ESCSWizardMode mode)
            : base(designerHost, cnsBuilder, mode)
        {
            // Update mode edits an existing connection, so a null builder is rejected there;
            // create mode accepts null.
            if (cnsBuilder == null && mode == ESCSWizardMode.wmUpdate)
            {
                throw new ArgumentNullException(String.Format(Localizer.Error_InputParameterCouldNotBeNull, "parser"));
            }

            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();

            // logocs.ico in the startup folder is used before Logo.ico; with neither present the
            // form keeps its default icon.
            if(System.IO.File.Exists(Application.StartupPath + "\\logocs.ico"))
            {
                this.Icon = new System.Drawing.Icon(Application.StartupPath + "\\logocs.ico");
            }
            else if(System.IO.File.Exists(Application.StartupPath + "\\Logo.ico"))
            {
				this.Icon = new System.Drawing.Icon(Application.StartupPath + "\\Logo.ico");
            }

			if(mode == ESCSWizardMode.wmUpdate)
			{
				this.Text = Localizer.FormAddDataConnection_UpdateCaption;
			}
			else
			{
				this.Text = Localizer.FormAddDataConnection_AddCaption;
			}

            // A fresh CDataSourceConnection becomes the wizard object only when no builder was
            // passed.
            if (cnsBuilder == null)
            {
                this.WizardObject = new CDataSourceConnection();
            }

            this.m_wmWizardMode = mode;

			// Only the last page is created with isLastPage true; the ODBC page may change its own
			// flag later through ChangePageSequence.
			CWizardPageBase[] pages = new CWizardPageBase[3] 
				{
					new CWizardPage18(this, false),
					new CWizardPage10(this, false),
					new CWizardPage15(this, true)
				};

            InitializeWizard(SimpleCoverSheet.Properties.Resources.data_connection, 
                                pages, 
                                mode);

            CreatePagesSequence();
            // Activates the ODBC page, the first element of the array.
            ActivateFirstDesignerPage(pages[0]);

        }
        #endregion // Constructors

        internal override void CreatePagesSequence(int pageNumber)
        {
            if(pageNumber == 1)
            {
                // The key must exist before any call, including the one made from the constructor;
                // otherwise this throws.
                if (!this.WizardObjectData.ContainsKey("DSNType"))
                {
                    throw new InvalidOperationException("Key 'DSNType' was not found.");
                }

                CWizardPageBase[] pagesSequence = null;

                // This is null when another page is active, which falls through to the two-page
                // sequence.
                CWizardPage18 firstPage = this.ActivePage as CWizardPage18;

                // custom data source type selected => skip to the last page
                if (firstPage != null && firstPage.rbP8Custom.Checked == true)
                {
                    // With the custom radio button checked the sequence is just Pages[3];
                    // otherwise it is Pages[2] followed by Pages[3].
                    pagesSequence = new CWizardPageBase[] { this.Pages[3] };
                }
                else
                {
                    pagesSequence = new CWizardPageBase[] { this.Pages[2], this.Pages[3] };
                }

                SetPagesSequence(pagesSequence);
            }
        }

        private void CreatePagesSequence()
        {
            // Seeds the sequence with Pages[1], then lets the page-1 overload pass the pages after
            // it to SetPagesSequence.
            CWizardPageBase[] pagesSequence = new CWizardPageBase[] { this.Pages[1] };
            SetPagesSequence(pagesSequence);
            CreatePagesSequence(1);
        }

        #region Visual Studio generated code.
        /// <summary>
		/// Visual Studio generated code.
		/// </summary>
        protected override void Dispose( bool disposing )
		{
            if( disposing && components != null)
            {
                components.Dispose();
            }

            base.Dispose( disposing );
        }

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmAddDataConnection));
			((System.ComponentModel.ISupportInitialize)(this.picTopImage)).BeginInit();
			this.SuspendLayout();
			// 
			// frmAddDataConnection
			// 
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Name = "frmAddDataConnection";
			((System.ComponentModel.ISupportInitialize)(this.picTopImage)).EndInit();
			this.ResumeLayout(false);
		}
        #endregion // Visual Studio generated code
    }
}
