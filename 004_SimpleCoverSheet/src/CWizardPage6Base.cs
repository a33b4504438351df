/*
 * Provides the wizard page that edits a field's name and text, on which the other page variants
 * build. SetPageValues takes a Hashtable, copies its Name and Text entries into the two text boxes
 * and keeps the table. GetPageValues writes the edited values back into that same table, so
 * SetPageValues must run first. The name is checked through the parent wizard's
 * ValidateControlName twice: live as the user types, shown by the error provider, and again in
 * IsPageValid. In view-only mode both text boxes are disabled.
 */
namespace SimpleCoverSheet
{
	using System;
	using System.Collections;
	using System.Windows.Forms;
	using SimpleCoverSheet.Localization;
	using SimpleCoverSheet.Utils;

	/// <summary>
	/// Summary description for CWizardPage6Base.
	/// </summary>
	public class CWizardPage6Base : CWizardPageBase
	{

		/// <summary>
		/// Set only in SetPageValues; while it is null, txtP6Name_TextChanged skips the name check.
		/// </summary>
		private frmAddItemWizard m_frmParentForm = null;

		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;
		private System.Windows.Forms.Label lblP6Name;
		public System.Windows.Forms.TextBox txtP6Name;
		private System.Windows.Forms.Label lblText;
		private System.Windows.Forms.TextBox txtText;

		/// <summary>
		/// Hashtable that contains all the field's information.
		/// </summary>
		private Hashtable m_htFieldInfo = null;
		private System.Windows.Forms.ErrorProvider epErrorProvider;

		public override Control FirstPageControl
		{
			get
			{
				return this.txtP6Name;
			}
		}

		public CWizardPage6Base()
		{
			this.InitializeComponent();
		}

		public CWizardPage6Base(frmAddItemWizard parentForm, bool isLastPage) : base(parentForm, isLastPage)
		{
			this.MainCaption = Localizer.CompleteInsertion;
			this.DescriptionCaption = String.Empty;
			this.InitializeComponent();

			// disable controls if the wizard is in view only mode.
			frmWizardBase baseForm = this.ParentForm as frmWizardBase;

			// If the parent is not a frmWizardBase, the controls stay enabled.
			if((baseForm != null) && (baseForm.WizardMode == ESCSWizardMode.scsViewOnly))
			{
				this.txtP6Name.Enabled = false;
				this.txtText.Enabled = false;
			}
		}

		/// <summary>
		/// Overrides CWizardPage.SetPageValues method to set the page values.
		/// </summary>
		public override void SetPageValues(object fieldInfo)
		{
			if(fieldInfo == null)
			{
				throw new ArgumentNullException(String.Format(Localizer.Error_InputParameterCouldNotBeNull, "fieldInfo"));
			}
			else
			{
				// get hashtable.
				m_htFieldInfo = fieldInfo as Hashtable;

				if(m_htFieldInfo == null)
				{
					throw new ArgumentException(String.Format(Localizer.Error_ExpectedObjectOfType, "Hashtable"));
				}
			}

			if(!(m_htFieldInfo.ContainsKey("Name") && m_htFieldInfo.ContainsKey("Text")))
			{
				throw new System.InvalidOperationException("Invalid 'fieldInfo'.");
			}

			if(this.ParentForm == null)
			{
				throw new ArgumentNullException(Localizer.Error_ParentFormCouldNotBeNull);
			}
			else
			{
				// This is assigned before the text boxes are filled, so setting txtP6Name below
				// raises TextChanged with a parent present and the loaded name is checked at once.
				m_frmParentForm = ParentForm as frmAddItemWizard;
			}

			this.txtP6Name.Text = (string)m_htFieldInfo["Name"];
			this.txtText.Text = (string)m_htFieldInfo["Text"];

			base.SetPageValues(m_htFieldInfo);
		}

		/// <summary>
		/// Overrides CWizardPage.GetPageValue method to prepare and return the values the wizard page returns.
		/// </summary>
		public override object GetPageValues()
		{
			// The name is stored trimmed, so "  Total " becomes "Total", while the text is kept
			// exactly as typed.
			m_htFieldInfo["Name"] = this.txtP6Name.Text.Trim();
			m_htFieldInfo["Text"] = this.txtText.Text;

			return base.GetPageValues ();
		}


		/// <summary>
		/// Overrides CWizardPageBase.IsPageValid method to check whether values on this page are valid or not.
		/// </summary>
		public override bool IsPageValid()
		{
			bool isValid = false;

			// These two checks sit outside the try block, so their exceptions reach the caller
			// instead of going to ExceptionProcessor.
			if(this.ParentForm == null)
			{
				throw new ArgumentNullException(Localizer.Error_ParentFormCouldNotBeNull);
			}

			frmAddItemWizard parentForm = this.ParentForm as frmAddItemWizard;

			if(parentForm == null)
			{
				throw new InvalidOperationException(String.Format(Localizer.Error_ExpectedObjectOfType, "frmAddItemWizard"));
			}

			try
			{
				if(base.IsPageValid())
				{
					string errorMsg = String.Empty;

					// The checks run in order: the page base first, then an empty name, then the
					// wizard's name rules. The first failure marks the name box and leaves isValid
					// false.
					if(String.IsNullOrEmpty(txtP6Name.Text.Trim()))
					{
						ShowInvalidContol(txtP6Name, Localization.Localizer.NameCannotBeEmpty);
					}
					else if(!parentForm.ValidateControlName(txtP6Name.Text.Trim(), out errorMsg))
					{
						ShowInvalidContol(txtP6Name, errorMsg);
					}
					else
					{
						isValid = true;
					}
				}
			}
			catch(Exception exc)
			{
				// Any exception while validating is reported, and the page counts as invalid.
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorWhileValidating, exc));
			}

			return isValid;
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if(disposing)
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose(disposing);
		}

		#region Component Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CWizardPage6Base));
			this.lblP6Name = new System.Windows.Forms.Label();
			this.txtP6Name = new System.Windows.Forms.TextBox();
			this.lblText = new System.Windows.Forms.Label();
			this.txtText = new System.Windows.Forms.TextBox();
			this.epErrorProvider = new System.Windows.Forms.ErrorProvider(this.components);
			((System.ComponentModel.ISupportInitialize)(this.epErrorProvider)).BeginInit();
			this.SuspendLayout();
			// 
			// lblP6Name
			// 
			resources.ApplyResources(this.lblP6Name, "lblP6Name");
			this.lblP6Name.Name = "lblP6Name";
			// 
			// txtP6Name
			// 
			resources.ApplyResources(this.txtP6Name, "txtP6Name");
			this.txtP6Name.Name = "txtP6Name";
			this.txtP6Name.TextChanged += new System.EventHandler(this.txtP6Name_TextChanged);
			// 
			// lblText
			// 
			resources.ApplyResources(this.lblText, "lblText");
			this.lblText.Name = "lblText";
			// 
			// txtText
			// 
			resources.ApplyResources(this.txtText, "txtText");
			this.txtText.Name = "txtText";
			// 
			// epErrorProvider
			// 
			this.epErrorProvider.ContainerControl = this;
			// 
			// CWizardPage6Base
			// 
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.txtText);
			this.Controls.Add(this.lblText);
			this.Controls.Add(this.lblP6Name);
			this.Controls.Add(this.txtP6Name);
			this.Name = "CWizardPage6Base";
			((System.ComponentModel.ISupportInitialize)(this.epErrorProvider)).EndInit();
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion

		private void txtP6Name_TextChanged(object sender, EventArgs e)
		{
			string error = String.Empty;

			if(this.m_frmParentForm != null)
			{
				// A failed check puts the message on the name box; a passing one clears every
				// error the provider shows.
				if(!this.m_frmParentForm.ValidateControlName(this.txtP6Name.Text.Trim(), out error))
				{
					this.epErrorProvider.SetError(this.txtP6Name, error);
				}
				else
				{
					this.epErrorProvider.Clear();
				}
			}
		}
	}
}
