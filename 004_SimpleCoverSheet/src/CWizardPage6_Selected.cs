namespace SimpleCoverSheet
{
	using System;
	using System.Collections;
	using System.Windows.Forms;

	/// <summary>
	/// Summary description for CWizardPage6_Selected.
	/// </summary>
	public class CWizardPage6_Selected : CWizardPage6Base
	{
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		private System.Windows.Forms.CheckBox chkLimitToList;

		/// <summary>
		/// hashtable that contains all the field's information.
		/// </summary>
		private Hashtable m_htFieldInfo = null;
		private System.Windows.Forms.ComboBox cboFilterField;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.CheckBox chkUniqueValues;

		/// <summary>
		/// This page edits the options of a list-choice field: limit to list, filter field and
		/// unique values.
		/// </summary>
		public CWizardPage6_Selected(frmAddItemWizard parentForm, bool isLastPage) : base(parentForm, isLastPage)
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
				throw new ArgumentNullException(String.Format(Localization.Localizer.Error_InputParameterCouldNotBeNull, "fieldInfo"));
			}
			else
			{
				// get hashtable.
				m_htFieldInfo = fieldInfo as Hashtable;

				if(m_htFieldInfo == null)
				{
					throw new ArgumentException(String.Format(Localization.Localizer.Error_ExpectedObjectOfType, "Hashtable"));
				}
			}

			if(!m_htFieldInfo.ContainsKey("FillType"))
			{
				throw new System.InvalidOperationException("Invalid 'fieldInfo'.");
			}

			// Only scsDropDownList ticks the box; every other fill type leaves it unchecked.
			this.chkLimitToList.Checked = ((ESCSFillType)m_htFieldInfo["FillType"] == ESCSFillType.scsDropDownList);

			//GetAll fields
			// A designer or the template wizard opens the wizard without an owner; the fields are then the main form's.
			MainForm mainForm = this.ParentForm.Owner as MainForm ?? (MainForm)Application.OpenForms["MainForm"];
			// The filter list offers every user database field except this field itself.
			var fields = mainForm.ListFields(ESCSBarcodeType.scsUserDBBarcode, ESCSLabelType.scsUserDBLabel);
			foreach (CCoversheetFieldControl Field in fields)
			{
				if(Field.Name != (string)m_htFieldInfo["Name"])
				{
					this.cboFilterField.Items.Add(Field.Name);
				}
			}
			if (!String.IsNullOrEmpty((string)m_htFieldInfo["FilterField"]))
			{
				this.cboFilterField.Text = (string)m_htFieldInfo["FilterField"];
			}

			// 'FilterUnique' is not in the key check above, yet it must be present and hold a
			// bool; unboxing a missing value throws.
			this.chkUniqueValues.Checked = (bool)m_htFieldInfo["FilterUnique"];

			base.SetPageValues(m_htFieldInfo);

			this.FitControlSize();
		}

		/// <summary>
		/// Overrides CWizardPage.GetPageValue method to prepare and return the values the wizard page returns.
		/// </summary>
		public override object GetPageValues()
		{
			// Only two fill types are ever written back, so any other fill type read in
			// SetPageValues is saved as scsComboBox.
			if(this.chkLimitToList.Checked)
			{
				m_htFieldInfo["FillType"] = ESCSFillType.scsDropDownList;
			}
			else
			{
				m_htFieldInfo["FillType"] = ESCSFillType.scsComboBox;
			}

			// Text is saved, so a blank combo box stores an empty string rather than null.
			m_htFieldInfo["FilterField"] = this.cboFilterField.Text;
			m_htFieldInfo["FilterUnique"] = this.chkUniqueValues.Checked;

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
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CWizardPage6_Selected));
			this.chkLimitToList = new System.Windows.Forms.CheckBox();
			this.cboFilterField = new System.Windows.Forms.ComboBox();
			this.label1 = new System.Windows.Forms.Label();
			this.chkUniqueValues = new System.Windows.Forms.CheckBox();
			this.SuspendLayout();
			// 
			// chkLimitToList
			// 
			resources.ApplyResources(this.chkLimitToList, "chkLimitToList");
			this.chkLimitToList.Name = "chkLimitToList";
			this.chkLimitToList.UseVisualStyleBackColor = true;
			// 
			// cboFilterField
			// 
			this.cboFilterField.FormattingEnabled = true;
			resources.ApplyResources(this.cboFilterField, "cboFilterField");
			this.cboFilterField.Name = "cboFilterField";
			// 
			// label1
			// 
			resources.ApplyResources(this.label1, "label1");
			this.label1.Name = "label1";
			// 
			// chkUniqueValues
			// 
			resources.ApplyResources(this.chkUniqueValues, "chkUniqueValues");
			this.chkUniqueValues.Name = "chkUniqueValues";
			this.chkUniqueValues.UseVisualStyleBackColor = true;
			// 
			// CWizardPage6_Selected
			// 
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.chkUniqueValues);
			this.Controls.Add(this.chkLimitToList);
			this.Controls.Add(this.label1);
			this.Controls.Add(this.cboFilterField);
			this.Name = "CWizardPage6_Selected";
			this.Controls.SetChildIndex(this.cboFilterField, 0);
			this.Controls.SetChildIndex(this.label1, 0);
			this.Controls.SetChildIndex(this.chkLimitToList, 0);
			this.Controls.SetChildIndex(this.txtP6Name, 0);
			this.Controls.SetChildIndex(this.chkUniqueValues, 0);
			this.ResumeLayout(false);
			this.PerformLayout();
		}
		#endregion
	}
}
