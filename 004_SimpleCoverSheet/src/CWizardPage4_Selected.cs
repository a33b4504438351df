/*
 * Builds a page-four variant for fields filled from a selection list, with one checkbox that
 * limits input to the list. SetPageValues maps the required FillType to the checkbox, and
 * GetPageValues maps it back before chaining to the base. Editing an existing item disables the
 * checkbox, so its fill type cannot change there.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using SimpleCoverSheet.Localization;

namespace SimpleCoverSheet
{
    public class CWizardPage4_Selected : CWizardPage4Base
    {
        #region Data Members

        Hashtable       m_htFieldInfo;

        private System.Windows.Forms.CheckBox chkLimitToList;
        System.ComponentModel.IContainer  components;
        #endregion //Data Members

        #region Constructor
        public CWizardPage4_Selected( frmAddItemWizard parentForm, bool isLastPage )
            :base( parentForm, isLastPage )
        {
            InitializeComponent();

            frmWizardBase wizardBase = this.ParentForm as frmWizardBase;
            // A parent that is not a frmWizardBase leaves the checkbox enabled.
            if( wizardBase != null && wizardBase.WizardMode == ESCSWizardMode.smEditExisting )
            {
                //only edit mode
                chkLimitToList.Enabled = false;
            }
        }
        #endregion //Constructor
        
        #region Overrides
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

            // FillType is read back by direct cast, so its absence is rejected up front.
            if( !m_htFieldInfo.ContainsKey( "FillType" ) )
                throw new InvalidOperationException( "Invalid 'fieldInfo'." );

            //------------------
            //Field Fill Type
            //------------------
            this.chkLimitToList.Checked = (ESCSFillType)m_htFieldInfo["FillType"] == ESCSFillType.scsDropDownList;

            //--return to base----------
            base.SetPageValues( fieldInfo );

            this.FitControlSize();
            return;
        }
        public override object GetPageValues(  )
        {
            #region check values
            // Only two types are written: a loaded type other than scsDropDownList comes back as
            // scsComboBox.
            if( this.chkLimitToList.Checked )
                m_htFieldInfo["FillType"] = ESCSFillType.scsDropDownList;
            else
                m_htFieldInfo["FillType"] = ESCSFillType.scsComboBox;
            #endregion

            //--return to base----------
            return base.GetPageValues();
        }
        #endregion //Overrides

        protected override void Dispose( bool disposing )
        {
            if( disposing && components != null )
                components.Dispose();

            base.Dispose( disposing );
        }

        #region Designer Support
        /// <summary>
        /// Reapplies this class's resources to the inherited txtP4File and txtP3Name; the final
        /// SetChildIndex calls leave txtP3Name frontmost and chkLimitToList behind both text boxes.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CWizardPage4_Selected));
            this.chkLimitToList = new System.Windows.Forms.CheckBox();
            this.SuspendLayout();
            //
            // txtP4File
            //
            this.txtP4File.AccessibleDescription = null;
            this.txtP4File.AccessibleName = null;
            resources.ApplyResources(this.txtP4File, "txtP4File");
            this.txtP4File.BackgroundImage = null;
            this.txtP4File.Font = null;
            // 
            // txtP3Name
            //
            this.txtP3Name.AccessibleDescription = null;
            this.txtP3Name.AccessibleName = null;
            resources.ApplyResources(this.txtP3Name, "txtP3Name");
            this.txtP3Name.BackgroundImage = null;
            this.txtP3Name.Font = null;
            // 
            // chkLimitToList
            // 
            this.chkLimitToList.AccessibleDescription = null;
            this.chkLimitToList.AccessibleName = null;
            resources.ApplyResources(this.chkLimitToList, "chkLimitToList");
            this.chkLimitToList.BackgroundImage = null;
            this.chkLimitToList.Font = null;
            this.chkLimitToList.Name = "chkLimitToList";
            this.chkLimitToList.UseVisualStyleBackColor = true;
            //
            // CWizardPage4_Selected
            //
            this.AccessibleDescription = null;
            this.AccessibleName = null;
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackgroundImage = null;
            this.Controls.Add( this.chkLimitToList );
            this.Font = null;
            this.Name = "CWizardPage4_Selected";
            this.Controls.SetChildIndex( this.chkLimitToList, 0 );
            this.Controls.SetChildIndex( this.txtP4File, 0 );
            this.Controls.SetChildIndex( this.txtP3Name, 0 );
            this.ResumeLayout( false );
            this.PerformLayout();
        }
        #endregion
    }
}
