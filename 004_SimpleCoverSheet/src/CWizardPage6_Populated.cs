/*
 * Extends the name-and-text page with settings for a field filled from a data source: cycling,
 * iterating on data access, iteration order, a format string and a filter field. SetPageValues
 * reads those entries from the field's Hashtable and suggests an iteration order from the parent
 * wizard's numbering service. It offers the other fields the main form lists as filter choices,
 * then hands the table to the base page for the name and text. GetPageValues writes the controls
 * back into the same table before the base adds its own entries, so SetPageValues must come first.
 */
namespace SimpleCoverSheet
{
	using System;
	using System.Collections;
	using System.Windows.Forms;
	using SimpleCoverSheet.Localization;
	using SimpleCoversheet.Controls;
	using SimpleCoverSheet.Utils;
	using SimpleCoverSheetShared;

	/// <summary>
	/// Summary description for CWizardPage6_Populated.
	/// </summary>
	public class CWizardPage6_Populated : CWizardPage6Base
	{
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		public System.Windows.Forms.CheckBox chkP6Cycle;

		/// <summary>
		/// hashtable that contains all the field's information.
		/// </summary>
		private Hashtable m_htFieldInfo = null;

		/// <summary>
		/// CBindingSource object that holds the data about the binding source.
		/// </summary>
		private CBindingSource m_bsBindingSource = null;

		private System.Windows.Forms.CheckBox chkIterateOnDataAccess;
		private System.Windows.Forms.NumericUpDown nudIterationOrder;
		private System.Windows.Forms.Label lblIterationOrder;
		private System.Windows.Forms.Label lblP6Description;

		/// <summary>
		/// parent form object.
		/// </summary>
		private frmAddItemWizard m_frmParentForm = null;

		/// <summary>
		/// holds value that indicates whether the page should handle textbox events.
		/// </summary>
		private bool m_bHandleEvents = true;
		private System.Windows.Forms.TextBox txtFormatString;
		private System.Windows.Forms.Label lblFormatString;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.ComboBox cboFilterField;

		/// <summary>
		/// The base keeps its parent reference private and sets it only in SetPageValues, so this
		/// page stores its own from the constructor.
		/// </summary>
		public CWizardPage6_Populated(frmAddItemWizard parentForm, bool isLastPage) : base(parentForm, isLastPage)
		{
			this.InitializeComponent();

			// save parent form reference.
			m_frmParentForm = parentForm;

			// The description is filled at run time with the application caption.
			this.lblP6Description.Text = String.Format(Localizer.CWizardPage3_DescriptionLabelPopulate, COEMLocalizer.ApplicationCaption);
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

			// FormatString and FilterField are not required here; a missing entry reads as null
			// and leaves its control empty.
			if(!(m_htFieldInfo.ContainsKey("IsCycled") && 
				m_htFieldInfo.ContainsKey("IterateOnDataAccess") && 
				m_htFieldInfo.ContainsKey("IterationOrderValue") && 
				m_htFieldInfo.ContainsKey("DataSource")))
			{
				throw new System.InvalidOperationException("Invalid 'fieldInfo'.");
			}

			// Event handling is off while the controls are loaded, and the finally block turns it
			// back on even if a cast or lookup throws.
			try
			{
				// don't handle events anymore.
				m_bHandleEvents = false;

				this.chkP6Cycle.Checked = (bool)m_htFieldInfo["IsCycled"];
				this.chkIterateOnDataAccess.Checked = (bool)m_htFieldInfo["IterateOnDataAccess"];
				m_bsBindingSource = (CBindingSource)m_htFieldInfo["DataSource"];
				this.txtFormatString.Text = (string)m_htFieldInfo["FormatString"];

				int iterationOrderValue = (int)m_htFieldInfo["IterationOrderValue"];

				CCoversheetFieldControl wizardObject = this.m_frmParentForm.WizardObject as CCoversheetFieldControl;

				if((m_frmParentForm != null) && (m_frmParentForm.IterationNumberingService != null))
				{
					// An order of a field the service already knows for this data source is kept
					// if it is positive. Otherwise the next number is offered, so a highest order
					// of 3 gives 4.
					if(m_frmParentForm.IterationNumberingService.Contains(wizardObject, this.m_bsBindingSource) && (iterationOrderValue > 0))
					{
						// get iteration order value.
						nudIterationOrder.Value = iterationOrderValue;
					}
					else
					{
						nudIterationOrder.Value = m_frmParentForm.IterationNumberingService.GetMaxIterationValue(m_bsBindingSource) + 1;
					}
				}

				//GetAll fields
				// A designer or the template wizard opens the wizard without an owner; the fields are then the main form's.
				MainForm mainForm = this.ParentForm.Owner as MainForm ?? (MainForm)Application.OpenForms["MainForm"];
				var fields = mainForm.ListFields(ESCSBarcodeType.scsUserDBBarcode, ESCSLabelType.scsUserDBLabel);
				foreach (CCoversheetFieldControl Field in fields)
				{
					// The field being edited is left out, matched by the name stored in the table
					// rather than the name box.
					if(Field.Name != (string)m_htFieldInfo["Name"])
					{
						this.cboFilterField.Items.Add(Field.Name);
					}
				}
				// An empty or missing filter leaves the combo box blank.
				if (!String.IsNullOrEmpty((string)m_htFieldInfo["FilterField"]))
				{
					this.cboFilterField.Text = (string)m_htFieldInfo["FilterField"];
				}
			}
			finally
			{
				m_bHandleEvents = true;
			}

			// The base call comes after this page's own load, and it throws if Name or Text is
			// missing.
			base.SetPageValues(fieldInfo);

			this.FitControlSize();
		}

		/// <summary>
		/// Overrides CWizardPage.GetPageValue method to prepare and return the values the wizard page returns.
		/// </summary>
		public override object GetPageValues()
		{
			m_htFieldInfo["IsCycled"] = chkP6Cycle.Checked;
			m_htFieldInfo["IterateOnDataAccess"] = chkIterateOnDataAccess.Checked;
			// The control allows only whole numbers from 1 to int.MaxValue, so the value fits in
			// an int.
			m_htFieldInfo["IterationOrderValue"] = Convert.ToInt32(this.nudIterationOrder.Value);
			m_htFieldInfo["FormatString"] = this.txtFormatString.Text;
			// Typed text is saved even when it matches no listed field, and an empty box saves an
			// empty string.
			m_htFieldInfo["FilterField"] = this.cboFilterField.Text;

			return base.GetPageValues ();
		}

		/// <summary>
		/// Overrides CWizardPageBase.IsPageValid method to check whether values on this page are valid or not.
		/// </summary>
		public override bool IsPageValid()
		{
			// Adds no checks of its own, so only the base page's name rules apply.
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
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CWizardPage6_Populated));
			this.chkP6Cycle = new System.Windows.Forms.CheckBox();
			this.chkIterateOnDataAccess = new System.Windows.Forms.CheckBox();
			this.nudIterationOrder = new System.Windows.Forms.NumericUpDown();
			this.lblIterationOrder = new System.Windows.Forms.Label();
			this.lblP6Description = new System.Windows.Forms.Label();
			this.txtFormatString = new System.Windows.Forms.TextBox();
			this.lblFormatString = new System.Windows.Forms.Label();
			this.label1 = new System.Windows.Forms.Label();
			this.cboFilterField = new System.Windows.Forms.ComboBox();
			((System.ComponentModel.ISupportInitialize)(this.nudIterationOrder)).BeginInit();
			this.SuspendLayout();
			// 
			// chkP6Cycle
			// 
			resources.ApplyResources(this.chkP6Cycle, "chkP6Cycle");
			this.chkP6Cycle.Name = "chkP6Cycle";
			this.chkP6Cycle.UseVisualStyleBackColor = true;
			// 
			// chkIterateOnDataAccess
			// 
			resources.ApplyResources(this.chkIterateOnDataAccess, "chkIterateOnDataAccess");
			this.chkIterateOnDataAccess.Checked = true;
			this.chkIterateOnDataAccess.CheckState = System.Windows.Forms.CheckState.Checked;
			this.chkIterateOnDataAccess.Name = "chkIterateOnDataAccess";
			this.chkIterateOnDataAccess.UseVisualStyleBackColor = true;
			// 
			// nudIterationOrder
			// 
			resources.ApplyResources(this.nudIterationOrder, "nudIterationOrder");
			this.nudIterationOrder.Maximum = new decimal(new int[] {
            2147483647,
            0,
            0,
            0});
			this.nudIterationOrder.Minimum = new decimal(new int[] {
            1,
            0,
            0,
            0});
			this.nudIterationOrder.Name = "nudIterationOrder";
			this.nudIterationOrder.Value = new decimal(new int[] {
            1,
            0,
            0,
            0});
			// 
			// lblIterationOrder
			// 
			resources.ApplyResources(this.lblIterationOrder, "lblIterationOrder");
			this.lblIterationOrder.Name = "lblIterationOrder";
			// 
			// lblP6Description
			// 
			resources.ApplyResources(this.lblP6Description, "lblP6Description");
			this.lblP6Description.MaximumSize = new System.Drawing.Size(416, 90);
			this.lblP6Description.Name = "lblP6Description";
			// 
			// txtFormatString
			// 
			resources.ApplyResources(this.txtFormatString, "txtFormatString");
			this.txtFormatString.Name = "txtFormatString";
			// 
			// lblFormatString
			// 
			resources.ApplyResources(this.lblFormatString, "lblFormatString");
			this.lblFormatString.Name = "lblFormatString";
			// 
			// label1
			// 
			resources.ApplyResources(this.label1, "label1");
			this.label1.Name = "label1";
			// 
			// cboFilterField
			// 
			this.cboFilterField.FormattingEnabled = true;
			resources.ApplyResources(this.cboFilterField, "cboFilterField");
			this.cboFilterField.Name = "cboFilterField";
			// 
			// CWizardPage6_Populated
			// 
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.label1);
			this.Controls.Add(this.cboFilterField);
			this.Controls.Add(this.lblFormatString);
			this.Controls.Add(this.txtFormatString);
			this.Controls.Add(this.lblP6Description);
			this.Controls.Add(this.lblIterationOrder);
			this.Controls.Add(this.chkP6Cycle);
			this.Controls.Add(this.nudIterationOrder);
			this.Controls.Add(this.chkIterateOnDataAccess);
			this.Name = "CWizardPage6_Populated";
			this.Controls.SetChildIndex(this.chkIterateOnDataAccess, 0);
			this.Controls.SetChildIndex(this.nudIterationOrder, 0);
			this.Controls.SetChildIndex(this.chkP6Cycle, 0);
			this.Controls.SetChildIndex(this.lblIterationOrder, 0);
			this.Controls.SetChildIndex(this.txtP6Name, 0);
			this.Controls.SetChildIndex(this.lblP6Description, 0);
			this.Controls.SetChildIndex(this.txtFormatString, 0);
			this.Controls.SetChildIndex(this.lblFormatString, 0);
			this.Controls.SetChildIndex(this.cboFilterField, 0);
			this.Controls.SetChildIndex(this.label1, 0);
			((System.ComponentModel.ISupportInitialize)(this.nudIterationOrder)).EndInit();
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion
	}
}
