/*
 * Wizard page where the user chooses how a label field is populated, with six radio buttons each
 * mapped to an ESCSLabelType value. SetPageValues keeps a reference to the passed Hashtable and
 * checks the button matching its "LabelType" entry. GetPageValues maps the checked button back and
 * writes it into that same table. SetPageValues must run before GetPageValues, which reads the
 * stored table without checking it. When the choice differs from the stored type, the parent
 * wizard's ResetData is called before the new type is saved.
 */
using System;
using System.Drawing;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;

using SimpleCoverSheet.Localization;

namespace SimpleCoverSheet {
	/// <summary>
	/// Summary description for CWizardPage2.
	/// </summary>
	public class CWizardPage2 : SimpleCoverSheet.CWizardPageBase {
		#region Fields
		/// <summary>
		/// Same Hashtable instance the caller passed to SetPageValues, so updates made in
		/// GetPageValues are visible to whoever holds that table.
		/// </summary>
		private System.Collections.Hashtable m_htFieldInfo;
		#endregion Fields

		#region Controls declararions
		// Controls
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;		
		private System.Windows.Forms.Label lblP2GroupLabel;
		internal System.Windows.Forms.RadioButton rbP2PopDB;
		internal System.Windows.Forms.RadioButton rbP2TextFile;
		internal System.Windows.Forms.RadioButton rbP2UserDB;
		internal System.Windows.Forms.RadioButton rbP2UserText;
		internal System.Windows.Forms.RadioButton rbP2UserInput;
		internal System.Windows.Forms.RadioButton rbP2Written;
		#endregion

		#region Override properties
		public override Control FirstPageControl
		{
			// The hand-written option takes focus first; it is also the button checked by default
			// in InitializeComponent.
			get { return this.rbP2Written; }
		}

		public override ContentAlignment PageAlignment
		{
			get{ return ContentAlignment.MiddleCenter; }
		}

		public override bool IsKeyPage
		{
			get{ return true; }
		}
		#endregion

		#region Constructors
		/// <overloads>
		/// Initializes a new instance of the <see cref="CWizardPage2"/> class.
		/// </overloads>
		/// <summary>
		/// Initializes a new instance of the <see cref="CWizardPage2"/> class.
		/// </summary>
		/// <param name="parentForm"></param>
		/// <param name="isLastPage"></param>
		public CWizardPage2(frmAddItemWizard parentForm, bool isLastPage) : base(parentForm, isLastPage)
		{
			//
			// Required for Windows Form Designer support
			//
			this.MainCaption = Localizer.Label;
			this.DescriptionCaption = Localizer.SelectHowTheFieldWillBePopulated;
			InitializeComponent();
		}
		#endregion Constructors

		#region Overrides of CWizardPageBase
		/// <summary>
		/// Sets the page values.
		/// </summary>
		/// <param name="fieldInfo">Input parameters.</param>
		public override void SetPageValues(object fieldInfo)
		{
			//
			// Check the input parameters.
			//
			if(fieldInfo == null)
				throw new ArgumentNullException(string.Format(Localizer.Error_InputParameterCouldNotBeNull, "fieldInfo"));

			// Any non-Hashtable argument makes this null, and the next check throws; the field is
			// left null in that case.
			m_htFieldInfo = (fieldInfo as Hashtable);
			if(m_htFieldInfo == null)
				throw new ArgumentException(String.Format(Localizer.Error_ExpectedObjectOfType, "Hashtable"));

			// The key must exist; its value is unboxed straight to ESCSLabelType in the switch, so
			// a null or differently typed value throws there.
			if(!m_htFieldInfo.ContainsKey("LabelType"))
				throw new InvalidOperationException("Invalid 'fieldInfo'.");
			//
			// Populate controls with data.
			//
			switch((ESCSLabelType)m_htFieldInfo["LabelType"])
			{
				case ESCSLabelType.scsPopDBLabel:
					this.rbP2PopDB.Checked = true;
					break;
				case ESCSLabelType.scsTextFileLabel:
					this.rbP2TextFile.Checked = true;
					break;
				case ESCSLabelType.scsUserDBLabel:
					this.rbP2UserDB.Checked = true;
					break;
				case ESCSLabelType.scsUserInputLabel:
					this.rbP2UserInput.Checked = true;
					break;
				case ESCSLabelType.scsUserTextLabel:
					this.rbP2UserText.Checked = true;
					break;
				case ESCSLabelType.scsHandWrittenLabel:
					this.rbP2Written.Checked = true;
					break;
				// scsNotSet and any unlisted value fall back to the hand-written option, matching
				// the designer default.
				case ESCSLabelType.scsNotSet:
				default:
					this.rbP2PopDB.Checked = false;
					this.rbP2TextFile.Checked = false;
					this.rbP2UserDB.Checked = false;
					this.rbP2UserInput.Checked = false;
					this.rbP2UserText.Checked = false;
					this.rbP2Written.Checked = true;
					break;
			}

			FitControlSize();
		}

		/// <summary>
		/// Gets the page values.
		/// </summary>
		/// <returns>Page's values.</returns>
		public override object GetPageValues()
		{
			// Stays scsNotSet only if no button is checked.
			ESCSLabelType lt = ESCSLabelType.scsNotSet;
			
			if(this.rbP2PopDB.Checked)
				lt = ESCSLabelType.scsPopDBLabel;
			else if(this.rbP2TextFile.Checked)
				lt = ESCSLabelType.scsTextFileLabel;
			else if(this.rbP2UserDB.Checked)
				lt = ESCSLabelType.scsUserDBLabel;
			else if(this.rbP2UserInput.Checked)
				lt = ESCSLabelType.scsUserInputLabel;
			else if(this.rbP2UserText.Checked)
				lt = ESCSLabelType.scsUserTextLabel;
			else if(this.rbP2Written.Checked)
				lt = ESCSLabelType.scsHandWrittenLabel;

			// Example: loaded as scsPopDBLabel, the user picks the text-file button, so lt is
			// scsTextFileLabel, the values differ and ResetData runs; re-picking the stored option
			// skips the reset.
			if((ESCSLabelType)m_htFieldInfo["LabelType"] != lt)
			{
				// The reset only happens when the owning form is the add-item wizard; with any
				// other parent the new type is just stored.
				if(ParentForm is frmAddItemWizard)
					((frmAddItemWizard)ParentForm).ResetData();
			}

			m_htFieldInfo["LabelType"] = lt;
			return m_htFieldInfo;
		}
		#endregion

		#region Dispose
		protected override void Dispose(bool disposing)
		{
			if (disposing && (this.components != null))
			{
				this.components.Dispose();
			}
			base.Dispose(disposing);
		}
		#endregion

		#region Design
		public override void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CWizardPage2));
			this.lblP2GroupLabel = new System.Windows.Forms.Label();
			this.rbP2PopDB = new System.Windows.Forms.RadioButton();
			this.rbP2TextFile = new System.Windows.Forms.RadioButton();
			this.rbP2UserDB = new System.Windows.Forms.RadioButton();
			this.rbP2UserText = new System.Windows.Forms.RadioButton();
			this.rbP2UserInput = new System.Windows.Forms.RadioButton();
			this.rbP2Written = new System.Windows.Forms.RadioButton();
			this.SuspendLayout();
			// 
			// lblP2GroupLabel
			// 
			this.lblP2GroupLabel.AccessibleDescription = null;
			this.lblP2GroupLabel.AccessibleName = null;
			resources.ApplyResources(this.lblP2GroupLabel, "lblP2GroupLabel");
			this.lblP2GroupLabel.Font = null;
			this.lblP2GroupLabel.Name = "lblP2GroupLabel";
			// 
			// rbP2PopDB
			// 
			this.rbP2PopDB.AccessibleDescription = null;
			this.rbP2PopDB.AccessibleName = null;
			resources.ApplyResources(this.rbP2PopDB, "rbP2PopDB");
			this.rbP2PopDB.BackgroundImage = null;
			this.rbP2PopDB.Font = null;
			this.rbP2PopDB.Name = "rbP2PopDB";
			this.rbP2PopDB.UseVisualStyleBackColor = true;
			// 
			// rbP2TextFile
			// 
			this.rbP2TextFile.AccessibleDescription = null;
			this.rbP2TextFile.AccessibleName = null;
			resources.ApplyResources(this.rbP2TextFile, "rbP2TextFile");
			this.rbP2TextFile.BackgroundImage = null;
			this.rbP2TextFile.Font = null;
			this.rbP2TextFile.Name = "rbP2TextFile";
			this.rbP2TextFile.UseVisualStyleBackColor = true;
			// 
			// rbP2UserDB
			// 
			this.rbP2UserDB.AccessibleDescription = null;
			this.rbP2UserDB.AccessibleName = null;
			resources.ApplyResources(this.rbP2UserDB, "rbP2UserDB");
			this.rbP2UserDB.BackgroundImage = null;
			this.rbP2UserDB.Font = null;
			this.rbP2UserDB.Name = "rbP2UserDB";
			this.rbP2UserDB.UseVisualStyleBackColor = true;
			// 
			// rbP2UserText
			// 
			this.rbP2UserText.AccessibleDescription = null;
			this.rbP2UserText.AccessibleName = null;
			resources.ApplyResources(this.rbP2UserText, "rbP2UserText");
			this.rbP2UserText.BackgroundImage = null;
			this.rbP2UserText.Font = null;
			this.rbP2UserText.Name = "rbP2UserText";
			this.rbP2UserText.UseVisualStyleBackColor = true;
			// 
			// rbP2UserInput
			// 
			this.rbP2UserInput.AccessibleDescription = null;
			this.rbP2UserInput.AccessibleName = null;
			resources.ApplyResources(this.rbP2UserInput, "rbP2UserInput");
			this.rbP2UserInput.BackgroundImage = null;
			this.rbP2UserInput.Font = null;
			this.rbP2UserInput.Name = "rbP2UserInput";
			this.rbP2UserInput.UseVisualStyleBackColor = true;
			// 
			// rbP2Written
			// 
			this.rbP2Written.AccessibleDescription = null;
			this.rbP2Written.AccessibleName = null;
			resources.ApplyResources(this.rbP2Written, "rbP2Written");
			this.rbP2Written.BackgroundImage = null;
			this.rbP2Written.Checked = true;
			this.rbP2Written.Font = null;
			this.rbP2Written.Name = "rbP2Written";
			this.rbP2Written.TabStop = true;
			this.rbP2Written.UseVisualStyleBackColor = true;
			// 
			// CWizardPage2
			// 
			this.AccessibleDescription = null;
			this.AccessibleName = null;
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackgroundImage = null;
			this.Controls.Add(this.lblP2GroupLabel);
			this.Controls.Add(this.rbP2PopDB);
			this.Controls.Add(this.rbP2TextFile);
			this.Controls.Add(this.rbP2Written);
			this.Controls.Add(this.rbP2UserDB);
			this.Controls.Add(this.rbP2UserInput);
			this.Controls.Add(this.rbP2UserText);
			this.Font = null;
			this.Name = "CWizardPage2";
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion Design
	}
}
