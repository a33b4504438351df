/*
 * Wizard page that lets the user choose how an ODBC connection is made: a user or system DSN from
 * a list, a file DSN, a Microsoft Access database file, or a typed connection string. Each radio
 * button's handler resets all inputs through InitializeControls, enables the ones for its choice
 * and, through ChangePageSequence, asks the hosting wizard to rebuild the pages that follow.
 * SetPageValues maps the shared Hashtable's "DSNType" onto a radio button and its input.
 * GetPageValues does the reverse, writing "DSNType", "ConnectionString", "DSN" and, for most
 * choices, "DatabaseType" into that same Hashtable. IsPageValid routes to one validator per
 * choice, and most methods wrap failures and pass them to ExceptionProcessor.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Windows.Forms;
using System.IO;
using SimpleCoversheet.Controls.Utils;
using SimpleCoverSheet.Localization;
using System.Diagnostics;

namespace SimpleCoverSheet
{
	/// <summary>
	/// Page for configuring ODBC
	/// </summary>
	public class CWizardPage18 : SimpleCoverSheet.CWizardPageBase
	{
		#region Private members

		private Label lblDatabaseCapability;
		/// <summary>
		/// Offers three database kinds loaded from resources; InitializeControls resets it to the
		/// first entry.
		/// </summary>
		private ComboBox cboDatabaseType;

        /// <summary>
        /// Contains values entered on this page and others before them.
        /// </summary>
        private Hashtable m_htConnectionData;

        /// <summary>
        /// Form hosting this wizard.
        /// </summary>
        private frmWizardBase m_frmBaseWizard;

        /// <summary>
        /// Visual Studio designer variable.
        /// </summary>
		private System.ComponentModel.IContainer components = null;

		//published variables

		public System.Windows.Forms.TextBox txtCustom;
		public System.Windows.Forms.RadioButton rbP8Custom;
		private System.Windows.Forms.Button btnBrowseAccessFile;
		public System.Windows.Forms.TextBox txtAccessDBFile;
		public System.Windows.Forms.RadioButton rbP8AccessDBFile;
		private System.Windows.Forms.Button btnBrowseFileDSN;
		public System.Windows.Forms.TextBox txtFileDSN;
		public System.Windows.Forms.RadioButton rbP8FileDSN;
		public System.Windows.Forms.RadioButton rbP8UserSystemDSN;
		private System.Windows.Forms.Button btnODBCAdministrator;
		/// <summary>
		/// Drop-down list of DSN names filled by GetSystemDSNList; because its style is
		/// DropDownList, only listed names can be chosen.
		/// </summary>
		public System.Windows.Forms.ComboBox cboSystemDSN;

		#endregion // Private members


		#region Public properties

        /// <summary>
        /// This control should be first in tab order.
        /// </summary>
        public override Control FirstPageControl 
        {
            get 
            {
                return rbP8UserSystemDSN;
            }
        }

        /// <summary>
        /// Page content alignment.
        /// </summary>
        public override ContentAlignment PageAlignment 
        {
            get 
            {
                return ContentAlignment.MiddleCenter;
            }
        }

        /// <summary>
        /// Is this page included when creating configuration XML.
        /// </summary>
        public override bool IncludeIntoTemplateConfiguration 
        {
            get 
            {
                return true;
            }
        }

        public override bool IsKeyPage 
        {
            get 
            {
                return true;
            }   
        }
		#endregion // Public properties

		#region Constructors
		/// <summary>
		/// Constructors
		/// </summary>
		public CWizardPage18(Form parentForm, bool isLastPage )	: base(parentForm, isLastPage)
		{
            this.MainCaption = Localizer.ConfigureODBCDataConnection;
            this.DescriptionCaption = Localizer.SelectTheDataSource;

            // This is null when the host is not a frmWizardBase, and ChangePageSequence then does
            // nothing.
            this.m_frmBaseWizard = parentForm as frmWizardBase;

            // The designer sets rbP8UserSystemDSN.Checked before it wires that button's
            // CheckedChanged handler, so no handler runs during setup; the next calls do the setup
            // that handler would do.
            this.InitializeComponent();
            this.InitializeControls();

            // DSN names are loaded here because the default system-DSN choice never raised its
            // handler; InitializeControls has just disabled the list, so the next line enables it
            // again.
            GetSystemDSNList();
            this.cboSystemDSN.Enabled = true;
		}
		#endregion //Constructors

		#region Wizard Page implementation

		/// <summary>
		/// Retrieves the settings defined in this page and
		/// assign them to an internal object so we can report
		/// changes to parent form.
		/// </summary>
		/// <param name="connectionData">Reference to the object that 
		/// will hold the values from all pages
		/// </param>
		public override void SetPageValues(object connectionData)
		{
            // Unlike GetPageValues, this method has no try block. These exceptions reach the
            // caller, and so does the exception from unboxing a missing or wrongly typed
            // "DSNType".
            if (connectionData == null)
            {
                throw new ArgumentNullException(String.Format(Localizer.Error_InputParameterCouldNotBeNull, "connectionData"));
            }

            this.m_htConnectionData = connectionData as Hashtable;
            if (this.m_htConnectionData == null)
            {
                throw new ArgumentException(String.Format(Localizer.Error_ExpectedObjectOfType, "Hashtable"));
            }

            // Both plain ODBC DSN kinds map to the system-DSN choice. Checking a radio button
            // fires its handler, which clears the inputs, so the stored value is assigned only
            // after the button is checked.
            if ((DataService.ESCSDSNType)this.m_htConnectionData["DSNType"] == DataService.ESCSDSNType.dtODBCConfigured ||
                (DataService.ESCSDSNType)this.m_htConnectionData["DSNType"] == DataService.ESCSDSNType.dtODBCConfiguredForMsAccess)
            {
                this.rbP8UserSystemDSN.Checked = true;
                // This selects an entry only if that name is among the items loaded by
                // GetSystemDSNList.
                this.cboSystemDSN.SelectedItem = (String)this.m_htConnectionData["DSN"];
            }
            else if ((DataService.ESCSDSNType)this.m_htConnectionData["DSNType"] == DataService.ESCSDSNType.dtFileDSN)
            {
                this.rbP8FileDSN.Checked = true;
                this.txtFileDSN.Text = (String)this.m_htConnectionData["DSN"];
            }
            else if ((DataService.ESCSDSNType)this.m_htConnectionData["DSNType"] == DataService.ESCSDSNType.dtMsAccessFile)
            {
                this.rbP8AccessDBFile.Checked = true;
                this.txtAccessDBFile.Text = (String)this.m_htConnectionData["DSN"];
            }
            else
            {
                // Any other DSNType, including dtCustom, shows the stored connection string
                // instead of "DSN".
                this.rbP8Custom.Checked = true;
                this.txtCustom.Text = (String)this.m_htConnectionData["ConnectionString"];
            }
		}

		/// <summary>
		/// Retrieves the settings defined in this page and
		/// assign them to the global settings object so we can preserve
		/// values across all wizard pages.
		/// </summary>
		/// <returns>Retrieves page values needed for the control to be created.
		/// </returns>
		public override Object GetPageValues()
		{
			try
			{
                // ResetData is called through this concrete form type; with any other host the
                // method ends in the catch and returns the Hashtable unchanged.
                frmAddDataConnection parentForm = this.ParentForm as frmAddDataConnection;
                if (parentForm == null)
                {
                    throw new InvalidOperationException("Unsupported base form.");
                }

				if(rbP8UserSystemDSN.Checked == true)
				{
                    // When the stored kind is missing or different, the form's ResetData runs
                    // before the new kind is recorded; choosing the same kind again keeps the
                    // existing data.
                    if (this.m_htConnectionData["DSNType"] == null || 
                        (DataService.ESCSDSNType)this.m_htConnectionData["DSNType"] != DataService.ESCSDSNType.dtODBCConfigured)
                    {
                        parentForm.ResetData();
                        this.m_htConnectionData["DSNType"] = DataService.ESCSDSNType.dtODBCConfigured;
                    }

                    // For a DSN named Sales this gives "DSN=Sales;CNType=" followed by the integer
                    // value of dtODBCConfigured.
                    this.m_htConnectionData["ConnectionString"] = "DSN=" + this.cboSystemDSN.Text 
                                                    + ";CNType=" + ((Int32)DataService.ESCSDSNType.dtODBCConfigured).ToString();

                    // Stores the selected list item, whereas the connection string above is built
                    // from the combo box text.
                    this.m_htConnectionData["DSN"] = this.cboSystemDSN.SelectedItem;
                    this.m_htConnectionData["DatabaseType"] = this.cboDatabaseType.SelectedItem;
				}
				else if(rbP8FileDSN.Checked == true)
				{
                    if (this.m_htConnectionData["DSNType"] == null || 
                        (DataService.ESCSDSNType)this.m_htConnectionData["DSNType"] != DataService.ESCSDSNType.dtFileDSN)
                    {
                        parentForm.ResetData();
                        this.m_htConnectionData["DSNType"] = DataService.ESCSDSNType.dtFileDSN;
                    }

                    // For C:\dsn\sales.dsn the string becomes "FileDSN=C:\dsn\sales.dsn;CNType="
                    // plus the integer of dtFileDSN; "DSN" keeps the trimmed path.
                    this.m_htConnectionData["ConnectionString"] = "FileDSN=" + this.txtFileDSN.Text.ToString() 
                                                    + ";CNType=" + ((Int32)DataService.ESCSDSNType.dtFileDSN).ToString();
                    this.m_htConnectionData["DSN"] = this.txtFileDSN.Text.Trim();
                    this.m_htConnectionData["DatabaseType"] = this.cboDatabaseType.SelectedItem;
                }
                else if (rbP8AccessDBFile.Checked == true)
                {
                    if (this.m_htConnectionData["DSNType"] == null || 
                        (DataService.ESCSDSNType)this.m_htConnectionData["DSNType"] != DataService.ESCSDSNType.dtMsAccessFile)
                    {
                        parentForm.ResetData();
                        this.m_htConnectionData["DSNType"] = DataService.ESCSDSNType.dtMsAccessFile;
                    }

                    // The Access path is appended to the fixed Odbc base string and tagged with
                    // the integer of dtMsAccessFile; this branch writes no "DatabaseType".
                    this.m_htConnectionData["ConnectionString"] = DataService.Odbc.CONNECTION_STRING_BASE_ACCESS_FILE + this.txtAccessDBFile.Text
                                                    + ";CNType=" + ((Int32)DataService.ESCSDSNType.dtMsAccessFile).ToString();
                    this.m_htConnectionData["DSN"] = this.txtAccessDBFile.Text.Trim();

                }
                else if (rbP8Custom.Checked == true)
                {
                    if (this.m_htConnectionData["DSNType"] == null ||
                        (DataService.ESCSDSNType)this.m_htConnectionData["DSNType"] != DataService.ESCSDSNType.dtCustom)
                    {
                        parentForm.ResetData();
                        this.m_htConnectionData["DSNType"] = DataService.ESCSDSNType.dtCustom;
                    }

                    // The typed text is stored as the whole connection string and "DSN" is
                    // emptied, since no named source applies.
                    this.m_htConnectionData["ConnectionString"] = this.txtCustom.Text;
                    this.m_htConnectionData["DSN"] = String.Empty;
                    this.m_htConnectionData["DatabaseType"] = this.cboDatabaseType.SelectedItem;
                }
                else
                {
                    // Reached only when no radio button is checked; the catch below reports the
                    // error.
                    throw new NotSupportedException(Localizer.UnsupportedDataSource);
                }
			}
			catch(Exception ex)
			{
				ExceptionProcessor.Process(
                    new ApplicationException(
                            Localizer.Error_ErrorWhileRetrievingPageValues, 
                                ex));
			}

            // The Hashtable is returned even after a failure, holding whatever keys were written
            // before it.
            return this.m_htConnectionData;
		}

		/// <summary>
		/// Validates values entered by the user. It is called before moving
		/// to the next page
		/// </summary>
		public override bool IsPageValid()
		{
			bool bValid = false;

			try
			{
                // The validator for the checked radio button decides the result; an exception is
                // reported and leaves the result false.
                if (rbP8UserSystemDSN.Checked == true)
				{
					bValid = this.UserSystemDSNValidation();
				}
				else if(rbP8FileDSN.Checked == true)
				{
					bValid = this.FileDSNValidation();
				}
                else if (rbP8AccessDBFile.Checked == true)
                {
                    bValid = this.AccessFileValidation();
                }
                else if (rbP8Custom.Checked == true)
                {
                    bValid = this.CustomConnectionStringValidation();
                }
                else
                {
                    throw new NotSupportedException(Localizer.Error_UnexpectedErrorOccured);
                }
			}
			catch(Exception exc)
			{
                ExceptionProcessor.Process(
                    new ApplicationException(
                        Localizer.Error_UnexpectedErrorWhileValidating, 
                            exc));
			}

			return bValid;
		}

		#endregion // Wizard Page implementation

		#region Event handlers


		private void btnBrowseFileDSN_Click(object sender, System.EventArgs e)
		{
			try
			{
				// The current text is passed to GetFileName, and an empty or null result leaves
				// the text box unchanged.
				string sFileName = base.GetFileName(ESCSFileTypes.scsFileDSN, this.txtFileDSN.Text);
				if(!String.IsNullOrEmpty(sFileName))
				{
					this.txtFileDSN.Text = sFileName;
				}
			}
			catch(Exception ex)
			{
				ExceptionProcessor.Process(
					new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
			}
		}

		private void btnBrowseAccessFile_Click(object sender, System.EventArgs e)
		{
			try
			{
				string sFileName = base.GetFileName(ESCSFileTypes.scsAccessFile, this.txtAccessDBFile.Text);

				if(!String.IsNullOrEmpty(sFileName))
				{
					this.txtAccessDBFile.Text = sFileName;
				}
			}
			catch(Exception ex)
			{
				ExceptionProcessor.Process(
					new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
			}
		}

		private void btnODBCAdministrator_Click(object sender, System.EventArgs e)
		{
			try
			{
                ProcessStartInfo psInfo = new ProcessStartInfo();
				// odbcad32.exe is the Windows ODBC Data Source Administrator, started here through
				// the shell.
				psInfo.FileName = "odbcad32.exe";
                psInfo.UseShellExecute = true;

				Process PathOwner = new Process();
                PathOwner.StartInfo = psInfo;

                PathOwner.Start();
                // This blocks the page's UI thread until the administrator closes, so the DSN list
                // reloaded next includes any sources created there.
                PathOwner.WaitForExit();

                GetSystemDSNList();
			}
			catch(Exception ex)
			{
				// A failed start, for example when the program cannot be found, is reported with a
				// message about the administrator.
				ExceptionProcessor.Process(
					new ApplicationException(Localizer.PossiblyODBCAdministratorNotInstalled, ex));
			}
		}

		#endregion // Event handlers
	
		#region Utilities

		/// <summary>
		/// Initialize form's controls
		/// </summary>
        private void InitializeControls()
		{
			// Resets every input to empty and disabled; each radio handler calls this first and
			// then enables only its own inputs.
			this.cboSystemDSN.SelectedIndex = -1;
			this.cboSystemDSN.Enabled = false;

			this.txtFileDSN.Text = String.Empty;
			this.txtFileDSN.Enabled = false;

			this.txtAccessDBFile.Text = String.Empty;
            this.txtAccessDBFile.Enabled = false;

			this.txtCustom.Text = String.Empty;
			this.txtCustom.Enabled = false;

			this.btnBrowseFileDSN.Enabled = false;
			this.btnBrowseAccessFile.Enabled = false;

            this.cboDatabaseType.Enabled = true;
            // Always returns to the first of the three resource entries, so switching choices
            // discards any database type picked before.
            this.cboDatabaseType.SelectedIndex = 0;
        }

		private void rbP8UserSystemDSN_CheckedChanged(object sender, System.EventArgs e)
		{
			try
			{
                // Unlike the file and Access handlers, this handler has no Checked test, so it
                // also runs when the button is cleared.
                this.ChangePageSequence();

				this.InitializeControls();
				this.cboSystemDSN.Enabled = true;
				GetSystemDSNList();
			}
			catch(Exception ex)
			{
				ExceptionProcessor.Process(
					new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
			}
		}

		private void GetSystemDSNList()
		{
			try
			{
				// The names are fetched before Clear, so if GetDSN throws, the previous items stay
				// in the list.
				string[] saDSNList = DataService.Odbc.GetDSN();
                this.cboSystemDSN.Items.Clear();
                this.cboSystemDSN.Items.AddRange(saDSNList);
			}
			catch(Exception ex)
			{
				ExceptionProcessor.Process(
					new ApplicationException(Localizer.CouldNotGetListOfSystemDSN, ex));
			}
		}

		private void rbP8FileDSN_CheckedChanged(object sender, System.EventArgs e)
		{
			try
			{
				// CheckedChanged also fires when the button is cleared, and this test keeps that
				// case from resetting the controls.
				if(this.rbP8FileDSN.Checked == true)
				{
                    this.ChangePageSequence();

                    this.InitializeControls();
					this.txtFileDSN.Enabled = true;
					this.btnBrowseFileDSN.Enabled = true;
				} 
			}
			catch(Exception ex)
			{
				ExceptionProcessor.Process(
					new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
			}
		}

		private void rbP8AccessDBFile_CheckedChanged(object sender, System.EventArgs e)
		{
			try
			{
				if(this.rbP8AccessDBFile.Checked == true)
				{
                    this.ChangePageSequence();

					this.InitializeControls();
					this.txtAccessDBFile.Enabled = true;
					this.btnBrowseAccessFile.Enabled = true;
				}
			}
			catch(Exception ex)
			{
				ExceptionProcessor.Process(
					new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
			}
		}

		private void rbP8Custom_CheckedChanged(object sender, System.EventArgs e)
		{
			try
			{
                // Rebuilding the sequence first lets IsLastPage reflect the new choice. If it
                // throws, the catch skips the control reset below.
                this.ChangePageSequence();

				this.InitializeControls();
				this.txtCustom.Enabled = true;
			}
			catch(Exception ex)
			{
				ExceptionProcessor.Process(
					new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
			}
		}

        private void ChangePageSequence()
        {
            // Needs the host wizard captured in the constructor; without it the page order is left
            // as it is.
            if (this.m_frmBaseWizard != null)
            {
                // they want to create custom connection => validation after that page
                // may fail
                if (this.rbP8Custom.Checked == true && 
                    this.m_frmBaseWizard.WizardMode == ESCSWizardMode.wmCreate)
                {
                    // A custom string in create mode makes this page the last one; any other
                    // choice clears a flag set earlier.
                    this.IsLastPage = true;
                }
                else if (this.IsLastPage == true)
                {
                    this.IsLastPage = false;
                }

                this.m_frmBaseWizard.ClearPageSequence();
                // On frmAddDataConnection, page number 1 chooses the pages after this one from
                // rbP8Custom, and it throws when "DSNType" is absent from the wizard data.
                this.m_frmBaseWizard.CreatePagesSequence(1);
            }
        }

		private bool UserSystemDSNValidation()
		{
			bool bValid = false;

			// Checks the visible combo text; a null or whitespace value shows the select-a-DSN
			// message on the list.
			if(this.cboSystemDSN.Text == null ||
                String.Compare(this.cboSystemDSN.Text.Trim(),
                                    String.Empty) == 0)
			{
				this.ShowInvalidContol(this.cboSystemDSN,
                    Localizer.SelectDSN);
			}
			else
			{
				bValid = true;
			}

			return bValid;
		}

		private bool FileDSNValidation()
		{
			bool bValid = false;

			// An empty path and a path to no existing file get different messages, and File.Exists
			// is given the trimmed text.
			if(this.txtFileDSN.Text == null ||
                String.Compare(this.txtFileDSN.Text.Trim(),
                                    String.Empty) == 0)
			{
				this.ShowInvalidContol(this.txtFileDSN, 
                    Localizer.PleaseEnterFileName);
			}
			else if(!File.Exists(this.txtFileDSN.Text.Trim()))
			{
				this.ShowInvalidContol(this.txtFileDSN, 
                    Localizer.PleaseEnterValidFileName);
			}
			else
			{
				bValid = true;
			}

			return bValid;
		}

		private bool AccessFileValidation()
		{
			bool bValid = false;

			// Applies the same two checks as FileDSNValidation to the Access database path.
			if(this.txtAccessDBFile.Text == null ||
				this.txtAccessDBFile.Text.Trim().CompareTo(String.Empty) == 0)
			{
				this.ShowInvalidContol(this.txtAccessDBFile, 
					Localizer.PleaseEnterFileName);
			}
			else if(!File.Exists(this.txtAccessDBFile.Text.Trim()))
			{
				this.ShowInvalidContol(this.txtAccessDBFile, Localizer.PleaseEnterValidFileName);
			}
			else
			{
				bValid = true;
			}

			return bValid;
		}

		private bool CustomConnectionStringValidation()
		{
			bool bValid = false;

			if(this.txtCustom.Text == null ||
				this.txtCustom.Text.Trim().CompareTo(String.Empty) == 0)
			{
				this.ShowInvalidContol(this.txtCustom, 
					Localizer.PleaseEnterConnectionString);
			}
			else
			{
				// Only a non-empty string is passed to TestConnection; a false result marks the
				// text box with the invalid-connection message.
				bValid = TestConnection(this.txtCustom.Text.Trim());
				if(!bValid)
				{
					this.ShowInvalidContol(this.txtCustom, 
						Localizer.InvalidConnectionString);
				}
			}

			return bValid;
		}
        #endregion // Utilities

        private void CWizardPage18_Load(object sender, EventArgs e)
        {

        }

        #region Visual Studio generated code.

        protected override void Dispose( bool disposing )
		{
			if(disposing && components != null)
			{
				components.Dispose();
			}
			base.Dispose( disposing );
		}

		/// <summary>
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		public override void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CWizardPage18));
			this.txtCustom = new System.Windows.Forms.TextBox();
			this.rbP8Custom = new System.Windows.Forms.RadioButton();
			this.btnBrowseAccessFile = new System.Windows.Forms.Button();
			this.txtAccessDBFile = new System.Windows.Forms.TextBox();
			this.rbP8AccessDBFile = new System.Windows.Forms.RadioButton();
			this.btnBrowseFileDSN = new System.Windows.Forms.Button();
			this.txtFileDSN = new System.Windows.Forms.TextBox();
			this.rbP8FileDSN = new System.Windows.Forms.RadioButton();
			this.rbP8UserSystemDSN = new System.Windows.Forms.RadioButton();
			this.btnODBCAdministrator = new System.Windows.Forms.Button();
			this.cboSystemDSN = new System.Windows.Forms.ComboBox();
			this.lblDatabaseCapability = new System.Windows.Forms.Label();
			this.cboDatabaseType = new System.Windows.Forms.ComboBox();
			this.SuspendLayout();
			// 
			// txtCustom
			// 
			resources.ApplyResources(this.txtCustom, "txtCustom");
			this.txtCustom.Name = "txtCustom";
			// 
			// rbP8Custom
			// 
			resources.ApplyResources(this.rbP8Custom, "rbP8Custom");
			this.rbP8Custom.Name = "rbP8Custom";
			this.rbP8Custom.UseVisualStyleBackColor = true;
			this.rbP8Custom.CheckedChanged += new System.EventHandler(this.rbP8Custom_CheckedChanged);
			// 
			// btnBrowseAccessFile
			// 
			resources.ApplyResources(this.btnBrowseAccessFile, "btnBrowseAccessFile");
			this.btnBrowseAccessFile.Name = "btnBrowseAccessFile";
			this.btnBrowseAccessFile.UseVisualStyleBackColor = true;
			this.btnBrowseAccessFile.Click += new System.EventHandler(this.btnBrowseAccessFile_Click);
			// 
			// txtAccessDBFile
			// 
			resources.ApplyResources(this.txtAccessDBFile, "txtAccessDBFile");
			this.txtAccessDBFile.Name = "txtAccessDBFile";
			// 
			// rbP8AccessDBFile
			// 
			resources.ApplyResources(this.rbP8AccessDBFile, "rbP8AccessDBFile");
			this.rbP8AccessDBFile.Name = "rbP8AccessDBFile";
			this.rbP8AccessDBFile.UseVisualStyleBackColor = true;
			this.rbP8AccessDBFile.CheckedChanged += new System.EventHandler(this.rbP8AccessDBFile_CheckedChanged);
			// 
			// btnBrowseFileDSN
			// 
			resources.ApplyResources(this.btnBrowseFileDSN, "btnBrowseFileDSN");
			this.btnBrowseFileDSN.Name = "btnBrowseFileDSN";
			this.btnBrowseFileDSN.UseVisualStyleBackColor = true;
			this.btnBrowseFileDSN.Click += new System.EventHandler(this.btnBrowseFileDSN_Click);
			// 
			// txtFileDSN
			// 
			resources.ApplyResources(this.txtFileDSN, "txtFileDSN");
			this.txtFileDSN.Name = "txtFileDSN";
			// 
			// rbP8FileDSN
			// 
			resources.ApplyResources(this.rbP8FileDSN, "rbP8FileDSN");
			this.rbP8FileDSN.Name = "rbP8FileDSN";
			this.rbP8FileDSN.UseVisualStyleBackColor = true;
			this.rbP8FileDSN.CheckedChanged += new System.EventHandler(this.rbP8FileDSN_CheckedChanged);
			// 
			// rbP8UserSystemDSN
			// 
			resources.ApplyResources(this.rbP8UserSystemDSN, "rbP8UserSystemDSN");
			this.rbP8UserSystemDSN.Checked = true;
			this.rbP8UserSystemDSN.Name = "rbP8UserSystemDSN";
			this.rbP8UserSystemDSN.TabStop = true;
			this.rbP8UserSystemDSN.UseVisualStyleBackColor = true;
			this.rbP8UserSystemDSN.CheckedChanged += new System.EventHandler(this.rbP8UserSystemDSN_CheckedChanged);
			// 
			// btnODBCAdministrator
			// 
			resources.ApplyResources(this.btnODBCAdministrator, "btnODBCAdministrator");
			this.btnODBCAdministrator.Name = "btnODBCAdministrator";
			this.btnODBCAdministrator.UseVisualStyleBackColor = true;
			this.btnODBCAdministrator.Click += new System.EventHandler(this.btnODBCAdministrator_Click);
			// 
			// cboSystemDSN
			// 
			resources.ApplyResources(this.cboSystemDSN, "cboSystemDSN");
			this.cboSystemDSN.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cboSystemDSN.FormattingEnabled = true;
			this.cboSystemDSN.Name = "cboSystemDSN";
			// 
			// lblDatabaseCapability
			// 
			resources.ApplyResources(this.lblDatabaseCapability, "lblDatabaseCapability");
			this.lblDatabaseCapability.Name = "lblDatabaseCapability";
			// 
			// cboDatabaseType
			// 
			this.cboDatabaseType.FormattingEnabled = true;
			this.cboDatabaseType.Items.AddRange(new object[] {
            resources.GetString("cboDatabaseType.Items"),
            resources.GetString("cboDatabaseType.Items1"),
            resources.GetString("cboDatabaseType.Items2")});
			resources.ApplyResources(this.cboDatabaseType, "cboDatabaseType");
			this.cboDatabaseType.Name = "cboDatabaseType";
			// 
			// CWizardPage18
			// 
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.cboDatabaseType);
			this.Controls.Add(this.lblDatabaseCapability);
			this.Controls.Add(this.txtCustom);
			this.Controls.Add(this.rbP8Custom);
			this.Controls.Add(this.btnBrowseAccessFile);
			this.Controls.Add(this.txtAccessDBFile);
			this.Controls.Add(this.rbP8AccessDBFile);
			this.Controls.Add(this.btnBrowseFileDSN);
			this.Controls.Add(this.txtFileDSN);
			this.Controls.Add(this.rbP8FileDSN);
			this.Controls.Add(this.rbP8UserSystemDSN);
			this.Controls.Add(this.btnODBCAdministrator);
			this.Controls.Add(this.cboSystemDSN);
			this.Name = "CWizardPage18";
			this.Load += new System.EventHandler(this.CWizardPage18_Load);
			this.ResumeLayout(false);
			this.PerformLayout();

		}
        #endregion // Visual Studio generated code.
    }
}
