/*
 * Wizard page where the user picks how the barcode is constructed, with six public radio buttons
 * each mapped to an ESCSBarcodeType value. SetPageValues keeps a reference to the passed Hashtable
 * and checks the button matching its "BarcodeType" entry, or the static option when the entry is
 * scsNotSet or unlisted. GetPageValues calls the base version, derives the type through
 * GetBarcodeType, calls the parent wizard's ResetData when that type differs from the stored one,
 * and writes it back into the same table. SetPageValues must come first, since GetPageValues reads
 * the stored table without checking it.
 */
using System;
using System.Drawing;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;

using SimpleCoverSheet.Localization;

namespace SimpleCoverSheet {
	/// <summary>
	/// Summary description for CWizardPage5.
	/// </summary>
	public class CWizardPage5 : SimpleCoverSheet.CWizardPageBase {
		#region Fields
		/// <summary>
		/// Reference to the caller's table, not a copy; GetPageValues updates it in place and
		/// returns it.
		/// </summary>
		private System.Collections.Hashtable m_htFieldInfo;
		#endregion Fields

		#region Controls declararions
		// Controls
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;		
		private System.Windows.Forms.Label lblP5GroupLabel;
		public System.Windows.Forms.RadioButton rbP5Static;
		public System.Windows.Forms.RadioButton rbP5UserInput;
		public System.Windows.Forms.RadioButton rbP5PopDB;
		public System.Windows.Forms.RadioButton rbP5UserText;
		public System.Windows.Forms.RadioButton rbP5UserDB;
		public System.Windows.Forms.RadioButton rbP5PopText;
		#endregion

		#region Override properties
		/// <summary>
		/// Gets the Control, who will become focused when page is visible.
		/// </summary>
		public override Control FirstPageControl 
		{
			// Focus lands on the static option, which is also checked by default in
			// InitializeComponent.
			get { return this.rbP5Static; }
		}

		/// <summary>
		/// Gets the page's content alignment.
		/// </summary>
		public override ContentAlignment PageAlignment
		{
			get{ return ContentAlignment.MiddleCenter; }
		}

		/// <summary>
		/// Gets the information about whether this page is a key or not.
		/// </summary>
		public override bool IsKeyPage
		{
			get{ return true; }
		}
		#endregion

		#region Constructors
		/// <overloads>
		/// Initializes a new instance of the <see cref="CWizardPage5"/> class.
		/// </overloads>
		/// <summary>
		/// Initializes a new instance of the <see cref="CWizardPage5"/> class.
		/// </summary>
		/// <param name="parentForm"></param>
		/// <param name="isLastPage"></param>
		public CWizardPage5(frmAddItemWizard parentForm, bool isLastPage) : base(parentForm, isLastPage)
		{
			//
			// Required for Windows Form Designer support
			//
			this.MainCaption = Localizer.Barcode;
			this.DescriptionCaption = Localizer.SelectHowTheBarcodeWillBeConstructed;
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

			m_htFieldInfo = (fieldInfo as Hashtable);
			if(m_htFieldInfo == null)
				throw new ArgumentException(String.Format(Localizer.Error_ExpectedObjectOfType, "Hashtable"));

			// The value under this key is unboxed to ESCSBarcodeType in the switch, so it must be
			// a boxed value of that enum type.
			if(!m_htFieldInfo.ContainsKey("BarcodeType"))
				throw new InvalidOperationException("Invalid 'fieldInfo'.");
			//
			// Populate controls with data.
			//
			switch((ESCSBarcodeType)m_htFieldInfo["BarcodeType"])
			{
				case ESCSBarcodeType.scsPopDBBarcode:
					this.rbP5PopDB.Checked = true;
					break;
				case ESCSBarcodeType.scsPopTextBarcode:
					this.rbP5PopText.Checked = true;
					break;
				case ESCSBarcodeType.scsStaticBarcode:					
					this.rbP5Static.Checked = true;
					break;
				case ESCSBarcodeType.scsUserDBBarcode:
					this.rbP5UserDB.Checked = true;
					break;
				case ESCSBarcodeType.scsUserInputBarcode:
					this.rbP5UserInput.Checked = true;
					break;
				case ESCSBarcodeType.scsUserTextBarcode:
					this.rbP5UserText.Checked = true;
					break;
				// Unset or unknown types fall back to the static option; the other buttons are
				// cleared explicitly.
				case ESCSBarcodeType.scsNotSet:
				default:
					this.rbP5PopDB.Checked = false;
					this.rbP5PopText.Checked = false;
					this.rbP5Static.Checked = true;
					this.rbP5UserDB.Checked = false;
					this.rbP5UserInput.Checked = false;
					this.rbP5UserText.Checked = false;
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
			// The base result is not used; only this page's table is updated and returned.
			base.GetPageValues();
			ESCSBarcodeType bt = GetBarcodeType();

			// Example: stored scsPopDBBarcode, the user now checks the user-input button, so bt is
			// scsUserInputBarcode, the values differ and ResetData runs before the new type is
			// written.
			if((ESCSBarcodeType)m_htFieldInfo["BarcodeType"] != bt)
			{
				// Only an add-item wizard parent is reset; with any other parent the new type is
				// just stored.
				if(ParentForm is frmAddItemWizard)
					((frmAddItemWizard)ParentForm).ResetData();
			}

			m_htFieldInfo["BarcodeType"] = bt;
			return m_htFieldInfo;
		}

		/// <summary>
		/// Gets the barcode type.
		/// </summary>
		/// <returns>The barcode type of differen page variants.</returns>
		public ESCSBarcodeType GetBarcodeType()
		{
			// Static is the fallback, so this method never returns scsNotSet: a checked static
			// button and no checked button both give scsStaticBarcode.
			ESCSBarcodeType bt = ESCSBarcodeType.scsStaticBarcode;
			
			// Buttons are tested in a fixed order and the first checked one wins; the static
			// button is never tested directly.
			if(this.rbP5PopDB.Checked)
				bt = ESCSBarcodeType.scsPopDBBarcode;
			else	if(this.rbP5PopText.Checked)
				bt = ESCSBarcodeType.scsPopTextBarcode;
			else	if(this.rbP5UserDB.Checked)
				bt = ESCSBarcodeType.scsUserDBBarcode;
			else	if(this.rbP5UserInput.Checked)
				bt = ESCSBarcodeType.scsUserInputBarcode;
			else	if(this.rbP5UserText.Checked)
				bt = ESCSBarcodeType.scsUserTextBarcode;

			return bt;
		}
		#endregion Overrides of CWizardPageBase

		#region Dispose
		protected override void Dispose(bool disposing)
		{
			if (disposing && (this.components != null))
			{
				this.components.Dispose();
			}
			base.Dispose(disposing);
		}
		#endregion Dispose

		#region Design
		/// <summary>
		/// This method descends from base class and contains all controls, that should be displayed on the page....
		/// </summary>
		public override void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CWizardPage5));
			this.lblP5GroupLabel = new System.Windows.Forms.Label();
			this.rbP5Static = new System.Windows.Forms.RadioButton();
			this.rbP5UserInput = new System.Windows.Forms.RadioButton();
			this.rbP5PopDB = new System.Windows.Forms.RadioButton();
			this.rbP5UserText = new System.Windows.Forms.RadioButton();
			this.rbP5UserDB = new System.Windows.Forms.RadioButton();
			this.rbP5PopText = new System.Windows.Forms.RadioButton();
			this.SuspendLayout();
			// 
			// lblP5GroupLabel
			// 
			resources.ApplyResources(this.lblP5GroupLabel, "lblP5GroupLabel");
			this.lblP5GroupLabel.Name = "lblP5GroupLabel";
			// 
			// rbP5Static
			// 
			resources.ApplyResources(this.rbP5Static, "rbP5Static");
			this.rbP5Static.Checked = true;
			this.rbP5Static.Name = "rbP5Static";
			this.rbP5Static.TabStop = true;
			this.rbP5Static.UseVisualStyleBackColor = true;
			// 
			// rbP5UserInput
			// 
			resources.ApplyResources(this.rbP5UserInput, "rbP5UserInput");
			this.rbP5UserInput.Name = "rbP5UserInput";
			this.rbP5UserInput.UseVisualStyleBackColor = true;
			// 
			// rbP5PopDB
			// 
			resources.ApplyResources(this.rbP5PopDB, "rbP5PopDB");
			this.rbP5PopDB.Name = "rbP5PopDB";
			this.rbP5PopDB.UseVisualStyleBackColor = true;
			// 
			// rbP5UserText
			// 
			resources.ApplyResources(this.rbP5UserText, "rbP5UserText");
			this.rbP5UserText.Name = "rbP5UserText";
			this.rbP5UserText.UseVisualStyleBackColor = true;
			// 
			// rbP5UserDB
			// 
			resources.ApplyResources(this.rbP5UserDB, "rbP5UserDB");
			this.rbP5UserDB.Name = "rbP5UserDB";
			this.rbP5UserDB.UseVisualStyleBackColor = true;
			// 
			// rbP5PopText
			// 
			resources.ApplyResources(this.rbP5PopText, "rbP5PopText");
			this.rbP5PopText.Name = "rbP5PopText";
			this.rbP5PopText.UseVisualStyleBackColor = true;
			// 
			// CWizardPage5
			// 
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.lblP5GroupLabel);
			this.Controls.Add(this.rbP5PopText);
			this.Controls.Add(this.rbP5Static);
			this.Controls.Add(this.rbP5PopDB);
			this.Controls.Add(this.rbP5UserDB);
			this.Controls.Add(this.rbP5UserText);
			this.Controls.Add(this.rbP5UserInput);
			this.Name = "CWizardPage5";
			this.ResumeLayout(false);
			this.PerformLayout();
		}
		#endregion Design
	}
}
