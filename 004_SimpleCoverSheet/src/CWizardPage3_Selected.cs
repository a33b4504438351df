/*
 * Extends the name-and-text page for fields filled from a selection list, with two options: limit
 * input to the list, and show only unique values. The limit option maps to a fill type, so
 * SetPageValues turns the stored type into a checkbox state. GetPageValues turns it back, then
 * chains to the base to add the name and text.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using SimpleCoverSheet.Localization;

namespace SimpleCoverSheet
{
    public class CWizardPage3_Selected : CWizardPage3Base
    {
        #region Data Members

        Hashtable       m_htFieldInfo;

        private System.Windows.Forms.CheckBox chkLimitToList;
        private System.Windows.Forms.CheckBox chkUniqueValues;
        System.ComponentModel.IContainer  components;
        #endregion //Data Members

        #region Constructor
        public CWizardPage3_Selected( frmAddItemWizard parentForm, bool isLastPage )
            :base( parentForm, isLastPage )
        {
            InitializeComponent();
        }
        #endregion //Constructor
        
        #region Overrides
        public override object GetPageValues(  )
        {
            #region check values
            // Example: a stored fill type other than scsDropDownList loads as unchecked and is
            // saved back as scsComboBox, so only these two types come out of this page.
            if( this.chkLimitToList.Checked )
                m_htFieldInfo["FillType"] = ESCSFillType.scsDropDownList;
            else
                m_htFieldInfo["FillType"] = ESCSFillType.scsComboBox;

            m_htFieldInfo["FilterUnique"] = chkUniqueValues.Checked;
            #endregion

            //--return to base----------
            return base.GetPageValues();
        }
        public override bool IsPageValid()
        {
            return base.IsPageValid();
        }

        public override void SetPageValues( object fieldInfo )
        {
            if( fieldInfo == null )
                throw new ArgumentNullException( string.Format( Localizer.Error_InputParameterCouldNotBeNull, "fieldInfo" ) );

            m_htFieldInfo = fieldInfo as Hashtable;
            if( m_htFieldInfo == null )
                throw new ArgumentException( string.Format( Localizer.Error_ExpectedObjectOfType, "Hashtable" ) );

            // Only FillType is checked here, so the FilterUnique entry must also be present and
            // hold a bool.
            if( !m_htFieldInfo.ContainsKey( "FillType" ) )
                throw new InvalidOperationException( "Invalid 'fieldInfo'." );

            //------------------
            //Field Fill Type
            //------------------
            this.chkLimitToList.Checked = (ESCSFillType)m_htFieldInfo["FillType"] == ESCSFillType.scsDropDownList;
            // Unboxing a missing or non-bool entry throws here before the base loads the name and
            // text.
            this.chkUniqueValues.Checked = (bool)m_htFieldInfo["FilterUnique"];

            //--return to base----------
            base.SetPageValues( fieldInfo );

            this.FitControlSize();
            return;
        }
        #endregion //Overrides

        protected override void Dispose( bool disposing )
        {
            if( disposing && components != null )
                components.Dispose();

            base.Dispose( disposing );
        }

        #region Designer Support
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CWizardPage3_Selected));
            this.chkLimitToList = new System.Windows.Forms.CheckBox();
            this.chkUniqueValues = new System.Windows.Forms.CheckBox();
            this.SuspendLayout();
            // 
            // chkLimitToList
            // 
            resources.ApplyResources(this.chkLimitToList, "chkLimitToList");
            this.chkLimitToList.Name = "chkLimitToList";
            this.chkLimitToList.UseVisualStyleBackColor = true;
            // 
            // chkUniqueValues
            // 
            resources.ApplyResources(this.chkUniqueValues, "chkUniqueValues");
            this.chkUniqueValues.Name = "chkUniqueValues";
            this.chkUniqueValues.UseVisualStyleBackColor = true;
            // 
            // CWizardPage3_Selected
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.chkUniqueValues);
            this.Controls.Add(this.chkLimitToList);
            this.Name = "CWizardPage3_Selected";
            this.Controls.SetChildIndex(this.chkLimitToList, 0);
            this.Controls.SetChildIndex(this.txtP3Name, 0);
            this.Controls.SetChildIndex(this.chkUniqueValues, 0);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion
    }
}
