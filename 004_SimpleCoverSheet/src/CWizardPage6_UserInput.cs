namespace SimpleCoverSheet
{
	using System;
	using System.Collections;
	using System.Windows.Forms;
	using SimpleCoverSheet.Localization;
	using SimpleCoverSheet.Utils;

	/// <summary>
	/// Summary description for CWizardPage6_UserInput.
	/// </summary>
	public class CWizardPage6_UserInput : CWizardPage6Base
	{
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		/// <summary>
		/// hashtable that contains all the field's information.
		/// </summary>
		private Hashtable m_htFieldInfo = null;
		private System.Windows.Forms.Label lblP6Description;
		private System.Windows.Forms.Label lblP6Template;
		public System.Windows.Forms.TextBox txtP6Template;

		/// <summary>
		/// This page edits a text template field; the template is kept under 'ExtraInfo'.
		/// </summary>
		public CWizardPage6_UserInput(frmAddItemWizard parentForm, bool isLastPage) : base(parentForm, isLastPage)
		{
			this.InitializeComponent();

			// Five newline strings are passed as format arguments, so each placeholder {0} to {4}
			// in the localized text becomes a line break.
			this.lblP6Description.Text = String.Format(Localizer.TemplatesConsist, ArrayList.Repeat(Environment.NewLine, 5).ToArray());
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

			// 'ExtraInfo' must be present, but its value may be null; a null template shows as an
			// empty text box.
			if(!m_htFieldInfo.ContainsKey("ExtraInfo"))
			{
				throw new System.InvalidOperationException("Invalid 'fieldInfo'.");
			}

			this.txtP6Template.Text = (string)m_htFieldInfo["ExtraInfo"];

			base.SetPageValues(m_htFieldInfo);

			this.FitControlSize();
		}

		/// <summary>
		/// Overrides CWizardPage.GetPageValue method to prepare and return the values the wizard page returns.
		/// </summary>
		public override object GetPageValues()
		{
			// Leading and trailing whitespace is dropped from the template before it is stored.
			m_htFieldInfo["ExtraInfo"] = txtP6Template.Text.Trim();

			return base.GetPageValues ();
		}

		/// <summary>
		/// Overrides CWizardPageBase.IsPageValid method to check whether values on this page are valid or not.
		/// </summary>
		public override bool IsPageValid()
		{
			return base.IsPageValid();
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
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
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CWizardPage6_UserInput));
			this.lblP6Description = new System.Windows.Forms.Label();
			this.lblP6Template = new System.Windows.Forms.Label();
			this.txtP6Template = new System.Windows.Forms.TextBox();
			this.SuspendLayout();
			// 
			// txtP6Name
			// 
			this.txtP6Name.AccessibleDescription = null;
			this.txtP6Name.AccessibleName = null;
			resources.ApplyResources(this.txtP6Name, "txtP6Name");
			this.txtP6Name.BackgroundImage = null;
			this.txtP6Name.Font = null;
			// 
			// lblP6Description
			// 
			this.lblP6Description.AccessibleDescription = null;
			this.lblP6Description.AccessibleName = null;
			resources.ApplyResources(this.lblP6Description, "lblP6Description");
			this.lblP6Description.Font = null;
			this.lblP6Description.MaximumSize = new System.Drawing.Size(416, 90);
			this.lblP6Description.Name = "lblP6Description";
			// 
			// lblP6Template
			// 
			this.lblP6Template.AccessibleDescription = null;
			this.lblP6Template.AccessibleName = null;
			resources.ApplyResources(this.lblP6Template, "lblP6Template");
			this.lblP6Template.Font = null;
			this.lblP6Template.Name = "lblP6Template";
			// 
			// txtP6Template
			// 
			this.txtP6Template.AccessibleDescription = null;
			this.txtP6Template.AccessibleName = null;
			resources.ApplyResources(this.txtP6Template, "txtP6Template");
			this.txtP6Template.BackgroundImage = null;
			this.txtP6Template.Font = null;
			this.txtP6Template.Name = "txtP6Template";
			// 
			// CWizardPage6_UserInput
			// 
			this.AccessibleDescription = null;
			this.AccessibleName = null;
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackgroundImage = null;
			this.Controls.Add(this.lblP6Description);
			this.Controls.Add(this.lblP6Template);
			this.Controls.Add(this.txtP6Template);
			this.Font = null;
			this.Name = "CWizardPage6_UserInput";
			this.Controls.SetChildIndex(this.txtP6Template, 0);
			this.Controls.SetChildIndex(this.lblP6Template, 0);
			this.Controls.SetChildIndex(this.lblP6Description, 0);
			this.Controls.SetChildIndex(this.txtP6Name, 0);
			this.ResumeLayout(false);
			this.PerformLayout();
		}
		#endregion
	}
}
