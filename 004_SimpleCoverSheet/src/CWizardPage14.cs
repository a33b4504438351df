/*
 * Wizard page that collects one name for a data source and checks it against the hosting
 * add-data-source form. SetPageValues must run first: it keeps a reference to the shared Hashtable
 * passed in, caches the parent form as frmAddDataSource and loads the "Name" entry into the text
 * box. GetPageValues writes the trimmed text back under "Name" and returns that same Hashtable.
 * IsPageValid and the TextChanged handler both ask the parent form's ValidateControlName whether
 * the name is acceptable. Errors inside these methods are wrapped in ApplicationException and
 * passed to ExceptionProcessor rather than propagating, except for IsPageValid's parent-form
 * check.
 */
using System;
using System.Windows.Forms;
using System.Collections;
using SimpleCoversheet.Controls.Utils;
using SimpleCoverSheet.Localization;

namespace SimpleCoverSheet
{
	/// <summary>
	/// Optional control name page.
	/// </summary>
	public class CWizardPage14 : SimpleCoverSheet.CWizardPageBase
	{
        #region Private members

        private System.Windows.Forms.Label lblName;

        /// <summary>
        /// Contains values entered on this page and others before them.
        /// </summary>
        private Hashtable m_htBindingSourceData;

        /// <summary>
        /// Form hosting this wizard.
        /// </summary>
        private frmAddDataSource m_frmParentForm;

        /// <summary>
        /// Shows the live validation message beside txtName; its ContainerControl is this page.
        /// </summary>
        private System.Windows.Forms.ErrorProvider epErrorProvider;

        //published

        public System.Windows.Forms.TextBox txtName;

        private System.ComponentModel.IContainer components;

        #endregion // Private members

        #region Public Members

        /// <summary>
        /// This control should be first in tab order.
        /// </summary>
        public override Control FirstPageControl 
        {
            get 
            {
                return this.txtName;
            }
        }
        #endregion // Public Members

        #region Constructor
        public CWizardPage14(Form parentForm, bool isLastPage) : 
            base(parentForm, isLastPage)
		{
            // Captions are assigned before the designer controls are built, and this page leaves
            // the description empty.
            this.MainCaption = Localizer.CompleteInsertion;
            this.DescriptionCaption = String.Empty;
            
            InitializeComponent();
        }

        #endregion // Constructor

        #region Wizard Page implementation


        /// <summary>
        /// Enables parent form to retrieve values entered here.
        /// </summary>
        /// <returns>Hashtable containing entered data.</returns>
        public override Object GetPageValues()
        {
            try
            {
                // The text is trimmed before it is stored, so "  Orders " is saved as "Orders". If
                // SetPageValues has not run, the Hashtable is null and the indexer throws; the
                // error is reported and null is returned below.
                this.m_htBindingSourceData["Name"] = this.txtName.Text.Trim();
            }
            catch(Exception ex)
            {
                ExceptionProcessor.Process(
					new ApplicationException(
                            Localizer.Error_ErrorWhileRetrievingPageValues, 
                                ex));    
            }

            return this.m_htBindingSourceData;
        }

		/// <summary>
		/// Set values
		/// </summary>
		/// <param name="bindingSourceData">Hashtable holding the values from all pages.</param>
		public override void SetPageValues(object bindingSourceData)
		{
            try 
			{
                if (bindingSourceData == null)
                {
                    throw new ArgumentNullException(
                                string.Format(
                                    Localizer.Error_InputParameterCouldNotBeNull, 
                                        "bindingSourceData"));
                }

                // The page keeps the caller's Hashtable itself, so later writes in GetPageValues
                // land in the same object the other pages share.
                this.m_htBindingSourceData = bindingSourceData as Hashtable;
                if (this.m_htBindingSourceData == null)
                {
                    throw new InvalidOperationException(
                            string.Format(
                                Localizer.Error_ExpectedObjectOfType, 
                                    "Hashtable"));
                }

                // The parent form is cached before the text box is filled. Assigning Text below
                // raises TextChanged, and that handler validates only once this reference is set.
                this.m_frmParentForm = this.ParentForm as frmAddDataSource;
                if (this.ParentForm == null)
                {
                    throw new ArgumentNullException(
                            Localizer.Error_ParentFormCouldNotBeNull);
                }
                
                // A missing "Name" key yields null from the Hashtable, which leaves the box empty.
                // A non-string value makes the cast throw, and the catch reports it.
                this.txtName.Text = (String)this.m_htBindingSourceData["Name"];
                
            }
			catch(Exception ex)
			{
                ExceptionProcessor.Process(
					new ApplicationException(
						Localizer.Error_ErrorWhileSettingPageValues, 
                            ex));
			}

            // This runs after the try, so layout is adjusted even when loading the values failed.
            FitControlSize();
        }

		/// <summary>
        /// Validates values entered by the user. It is called before moving to the next page.
		/// </summary>
		/// <returns>Page valid state.</returns>
        public override bool IsPageValid()
		{
            bool valid = false;

            if (this.m_frmParentForm == null)
            {
                // This check sits outside the try, so calling IsPageValid before SetPageValues
                // raises to the caller instead of being reported.
                throw new InvalidOperationException(
                        String.Format(
                            Localizer.Error_ExpectedObjectOfType, 
                                "frmAddItemWizard"));
            }

            try
            {
                String sErrorString = String.Empty;

                // Trim makes a whitespace-only entry count as empty, so it gets the enter-a-name
                // message instead of the parent form's check.
                if (String.IsNullOrEmpty(this.txtName.Text.Trim()))
                {
                    this.ShowInvalidContol(this.txtName, 
                        Localizer.PleaseEnterNameForDatasource);
                }
                else if(!this.m_frmParentForm.ValidateControlName(this.txtName.Text.Trim(), out sErrorString))
                {
                    this.ShowInvalidContol(this.txtName, sErrorString);
                }
                else
                {
                    valid = true;
                }
            }
            catch(Exception ex)
            {
                // Any failure is reported and the method still returns false, so the wizard stays
                // on this page.
                ExceptionProcessor.Process(
					new ApplicationException( 
                    Localizer.Error_UnexpectedErrorOccured, 
                        ex));
            }

			return valid;
        }
		#endregion // Wizard Page implementation

        #region Events
        /// <summary>
        /// Text in the textbox changed; updates the error provider directly.
        /// </summary>
        private void txtName_TextChanged(object sender, System.EventArgs e)
        {
            String sErrorString = String.Empty;

            // Validation is skipped until SetPageValues has cached the parent form, so text
            // changes made during designer setup are not validated.
            if (this.m_frmParentForm != null)
            {
                if(!this.m_frmParentForm.ValidateControlName(this.txtName.Text.Trim(), out sErrorString))
                {
                    this.epErrorProvider.SetError(this.txtName, sErrorString);
                }
                else
                {
                    // Clear removes every error on this provider; on this page only txtName is
                    // ever given one.
                    this.epErrorProvider.Clear();
                }
            }
        }
        #endregion // Events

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
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CWizardPage14));
			this.lblName = new System.Windows.Forms.Label();
			this.txtName = new System.Windows.Forms.TextBox();
			this.epErrorProvider = new System.Windows.Forms.ErrorProvider(this.components);
			((System.ComponentModel.ISupportInitialize)(this.epErrorProvider)).BeginInit();
			this.SuspendLayout();
			// 
			// lblName
			// 
			resources.ApplyResources(this.lblName, "lblName");
			this.lblName.Name = "lblName";
			// 
			// txtName
			// 
			resources.ApplyResources(this.txtName, "txtName");
			this.txtName.Name = "txtName";
			this.txtName.TextChanged += new System.EventHandler(this.txtName_TextChanged);
			// 
			// epErrorProvider
			// 
			this.epErrorProvider.ContainerControl = this;
			// 
			// CWizardPage14
			// 
			this.Controls.Add(this.lblName);
			this.Controls.Add(this.txtName);
			this.Name = "CWizardPage14";
			resources.ApplyResources(this, "$this");
			((System.ComponentModel.ISupportInitialize)(this.epErrorProvider)).EndInit();
			this.ResumeLayout(false);
			this.PerformLayout();

		}
        #endregion // Visual Studio generated code.
	}
}
