/*
 * Lets the user choose whether a cover sheet field is a barcode or a label. SetPageValues must be
 * called first: it stores the field-info Hashtable and checks the radio button that matches its
 * "FieldType" entry. GetPageValues then compares the chosen button with that stored type. If they
 * differ, it builds a fresh control of the chosen kind, names it through the parent wizard form,
 * and hands it to the form as its WizardObject.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
namespace SimpleCoverSheet
{
	public class CWizardPage1 : SimpleCoverSheet.CWizardPageBase
	{
		/// <summary>
		/// Set only by SetPageValues; GetPageValues reads it without a null check and returns this
		/// same instance.
		/// </summary>
		private System.Collections.Hashtable m_htFieldInfo;
		public System.Windows.Forms.RadioButton rbBarcode;
		public System.Windows.Forms.RadioButton rbLabel;
		private System.ComponentModel.IContainer components;

		public override ContentAlignment PageAlignment
		{
			get
			{
				return ContentAlignment.MiddleCenter;
			}
		}

		public CWizardPage1(SimpleCoverSheet.frmAddItemWizard parentForm,bool isLastPage) : base(parentForm,isLastPage)
		{
			this.MainCaption = Localization.Localizer.FieldWizard;
			this.DescriptionCaption = Localization.Localizer.SelectTypeOfField;
			this.Visible = false;

			this.InitializeComponent();
		}

		public override void SetPageValues(object fieldInfo)
		{
			if(fieldInfo == null)
                throw new ArgumentNullException(
                    String.Format(Localization.Localizer.Error_InputParameterCouldNotBeNull, "fieldInfo"));

			m_htFieldInfo = fieldInfo as Hashtable;
            if (m_htFieldInfo == null)
                throw new ArgumentException(
                    String.Format(Localization.Localizer.Error_ExpectedObjectOfType, "Hashtable"));

			// A missing "FieldType" key or a value of another type makes this unboxing cast throw
			// before any button is touched.
			ESCSFieldsTypes oFieldType = (ESCSFieldsTypes)m_htFieldInfo["FieldType"];
			if(oFieldType == ESCSFieldsTypes.scsBarcode)
			{
				this.rbBarcode.Checked = true;
			}
			else if(oFieldType == ESCSFieldsTypes.scsLabel)
			{
				this.rbLabel.Checked = true;
			}
			else
				throw new NotSupportedException(Localization.Localizer.CWizardPage1_WizardDoesNotSupportSuchCoversheetFieldType);
		}

		public override object GetPageValues()
		{
			ESCSFieldsTypes oFieldType = (ESCSFieldsTypes)m_htFieldInfo["FieldType"];

			if(rbBarcode.Checked == true)
			{
                // A new control replaces the wizard's object only when the selection changes type,
                // so an unchanged choice keeps the existing control and its settings.
                if(oFieldType != ESCSFieldsTypes.scsBarcode)
                {
                    frmAddItemWizard frm = ParentForm as frmAddItemWizard;
                    if(frm != null)
                    {
						CBarcodeControl oBarcode = new CBarcodeControl(ESCSBarcodeType.scsStaticBarcode);
						oBarcode.Name = CreateNameForControl(typeof(CBarcodeControl));
                        frm.WizardObject = oBarcode;
                    }
                }
            }
            else if(rbLabel.Checked == true)
            {
                if(oFieldType != ESCSFieldsTypes.scsLabel)
				{
                    frmAddItemWizard frm = ParentForm as frmAddItemWizard;
                    if(frm != null)
					{
						CLabelControl oLabel = new CLabelControl(ESCSLabelType.scsHandWrittenLabel);
						oLabel.Name = CreateNameForControl(typeof(CLabelControl));
                        frm.WizardObject = oLabel;
                    }
                }
            }

            // The table is returned untouched; a type change reaches the wizard only through
            // WizardObject.
            return m_htFieldInfo;
        }

        public string CreateNameForControl(Type objectType)
        {
			return (ParentForm as frmAddItemWizard).CreateNameForNewControl(objectType);
        }

        #region Windows Form Designer generated code
		protected override void Dispose( bool disposing )
		{
			if( disposing )
				if (components != null) components.Dispose();
			base.Dispose( disposing );
		}

		public override void InitializeComponent()
		{ 
			ComponentResourceManager resources = new ComponentResourceManager(typeof(CWizardPage1));
			this.rbBarcode = new RadioButton();
			this.rbLabel = new RadioButton();
			this.SuspendLayout();
			// 
			// rbBarcode
			// 
			this.rbBarcode.AccessibleDescription = null;
			this.rbBarcode.AccessibleName = null;
			resources.ApplyResources(this.rbBarcode, "rbBarcode");
			this.rbBarcode.BackgroundImage = null;
			this.rbBarcode.Font = null;
			this.rbBarcode.Name = "rbBarcode";
			this.rbBarcode.UseVisualStyleBackColor = true;
			// 
			// rbLabel
			// 
			this.rbLabel.AccessibleDescription = null;
			this.rbLabel.AccessibleName = null;
			resources.ApplyResources(this.rbLabel, "rbLabel");
			this.rbLabel.BackgroundImage = null;
			this.rbLabel.Checked = true;
			this.rbLabel.Font = null;
			this.rbLabel.Name = "rbLabel";
			this.rbLabel.TabStop = true;
			this.rbLabel.UseVisualStyleBackColor = true;
			// 
			// CWizardPage1
			// 
			this.AccessibleDescription = null;
			this.AccessibleName = null;
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = AutoScaleMode.Font;
			this.BackgroundImage = null;
			this.Controls.Add(this.rbBarcode);
			this.Controls.Add(this.rbLabel);
			this.Font = null;
			this.Name = "CWizardPage1";
			this.ResumeLayout(false);
			this.PerformLayout();
		}
		#endregion
	}
}
