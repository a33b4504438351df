namespace SimpleCoverSheet
{
	using System;
	using System.Collections;
	using System.Windows.Forms;
	using SimpleCoverSheet.Localization;
	using SimpleCoverSheet.Utils;

	/// <summary>
	/// Summary description for CWizardPage6_Static.
	/// </summary>
	public class CWizardPage6_Static : CWizardPage6Base
	{
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		/// <summary>
		/// hashtable that contains all the field's information.
		/// </summary>
		private Hashtable m_htFieldInfo = null;
		private System.Windows.Forms.Label lblValue;
		private System.Windows.Forms.TextBox txtValue;

		/// <summary>
		/// This page edits a fixed-value field; the value is kept under 'Value'.
		/// </summary>
		public CWizardPage6_Static(frmAddItemWizard parentForm, bool isLastPage) : base(parentForm, isLastPage)
		{
			this.InitializeComponent();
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

			if(!m_htFieldInfo.ContainsKey("Value"))
			{
				throw new System.InvalidOperationException("Invalid 'fieldInfo'.");
			}

			this.txtValue.Text = (string)m_htFieldInfo["Value"];

			base.SetPageValues(m_htFieldInfo);

			this.FitControlSize();
		}

		/// <summary>
		/// Overrides CWizardPage.GetPageValue method to prepare and return the values the wizard page returns.
		/// </summary>
		public override object GetPageValues()
		{
			// The value is stored untrimmed, even though validation trims it.
			m_htFieldInfo["Value"] = this.txtValue.Text;

			return base.GetPageValues ();
		}

		/// <summary>
		/// Overrides CWizardPageBase.IsPageValid method to check whether values on this page are valid or not.
		/// </summary>
		public override bool IsPageValid()
		{
			bool isValid = false;

			try
			{
				if(base.IsPageValid())
				{
					// A value made only of whitespace counts as empty and is rejected.
					if(String.IsNullOrEmpty(this.txtValue.Text.Trim()))
					{
						ShowInvalidContol(this.txtValue, Localization.Localizer.CWizardPage6_ValueParameterRequired);
					}
					else
					{
						isValid = true;						
					}
				}
			}
			catch(Exception exc)
			{
				// Any exception here is reported and the page is treated as invalid, so navigation
				// stops instead of failing.
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorWhileValidating, exc));
			}

			return isValid;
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
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CWizardPage6_Static));
			this.lblValue = new System.Windows.Forms.Label();
			this.txtValue = new System.Windows.Forms.TextBox();
			this.SuspendLayout();
			// 
			// lblValue
			// 
			resources.ApplyResources(this.lblValue, "lblValue");
			this.lblValue.Name = "lblValue";
			// 
			// txtValue
			// 
			resources.ApplyResources(this.txtValue, "txtValue");
			this.txtValue.Name = "txtValue";
			// 
			// CWizardPage6_Static
			// 
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.lblValue);
			this.Controls.Add(this.txtValue);
			this.Name = "CWizardPage6_Static";
			this.Controls.SetChildIndex(this.txtValue, 0);
			this.Controls.SetChildIndex(this.lblValue, 0);
			this.Controls.SetChildIndex(this.txtP6Name, 0);
			this.ResumeLayout(false);
			this.PerformLayout();
		}
		#endregion
	}
}
