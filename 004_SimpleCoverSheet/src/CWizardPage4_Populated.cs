/*
 * Builds a page-four variant for populated fields that adds a single "cycled" checkbox on top of
 * the inherited page. SetPageValues requires the "IsCycled" key and shows it, and GetPageValues
 * writes it back before chaining to the base. In edit mode the checkbox is disabled, so an
 * existing field keeps its cycling setting.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using SimpleCoverSheet.Localization;

namespace SimpleCoverSheet
{
    public class CWizardPage4_Populated : CWizardPage4Base
    {
        #region Data Members
        Hashtable       m_htFieldInfo;
        private System.Windows.Forms.Label lblP4Description;
        public System.Windows.Forms.CheckBox chkP4Cycle;
        System.ComponentModel.IContainer  components;
        #endregion //Data Members
        #region Constructor
        public CWizardPage4_Populated( frmAddItemWizard parentForm, bool isLastPage ): base( parentForm, isLastPage )
        {
            InitializeComponent();
            // Reuses the page-three description text, formatted with the application caption.
            this.lblP4Description.Text = string.Format( Localizer.CWizardPage3_DescriptionLabelPopulate, SimpleCoverSheetShared.COEMLocalizer.ApplicationCaption );

            frmWizardBase wizardBase = this.ParentForm as frmWizardBase;
            if( wizardBase != null && wizardBase.WizardMode == ESCSWizardMode.smEditExisting )
            {
                //only edit mode
                this.chkP4Cycle.Enabled = false;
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

            // Only IsCycled is required at this level; the base checks its own keys when called
            // below.
            if( !m_htFieldInfo.ContainsKey( "IsCycled" ) )
                throw new InvalidOperationException( "Invalid 'fieldInfo'." );

            //------------------
            //data inside
            //------------------
            this.chkP4Cycle.Checked = (bool)m_htFieldInfo["IsCycled"];

            //--return to base----------
            base.SetPageValues( fieldInfo );

            this.FitControlSize();
            return;
        }
        
        public override object GetPageValues(  )
        {
            #region get display values
            // The checkbox state overwrites IsCycled in the shared table before the base adds its
            // own values.
            m_htFieldInfo["IsCycled"] = this.chkP4Cycle.Checked;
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
        /// Also reapplies this class's resources to the inherited txtP4File and txtP3Name; the null
        /// fonts make them use the page's font. Each SetChildIndex(…, 0) call moves a control to
        /// the front, so txtP3Name ends up on top.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CWizardPage4_Populated));
            this.lblP4Description = new System.Windows.Forms.Label();
            this.chkP4Cycle = new System.Windows.Forms.CheckBox();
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
            // lblP4Description
            // 
            this.lblP4Description.AccessibleDescription = null;
            this.lblP4Description.AccessibleName = null;
            resources.ApplyResources(this.lblP4Description, "lblP4Description");
            this.lblP4Description.Font = null;
            this.lblP4Description.MaximumSize = new System.Drawing.Size(409, 50);
            this.lblP4Description.Name = "lblP4Description";
            // 
            // chkP4Cycle
            // 
            this.chkP4Cycle.AccessibleDescription = null;
            this.chkP4Cycle.AccessibleName = null;
            resources.ApplyResources(this.chkP4Cycle, "chkP4Cycle");
            this.chkP4Cycle.BackgroundImage = null;
            this.chkP4Cycle.Font = null;
            this.chkP4Cycle.Name = "chkP4Cycle";
            this.chkP4Cycle.UseVisualStyleBackColor = true;
            // 
            // CWizardPage4_Populated
            // 
            this.AccessibleDescription = null;
            this.AccessibleName = null;
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackgroundImage = null;
            this.Controls.Add( this.lblP4Description );
            this.Controls.Add( this.chkP4Cycle );
            this.Font = null;
            this.Name = "CWizardPage4_Populated";
            this.Controls.SetChildIndex( this.chkP4Cycle, 0 );
            this.Controls.SetChildIndex( this.lblP4Description, 0 );
            this.Controls.SetChildIndex( this.txtP4File, 0 );
            this.Controls.SetChildIndex( this.txtP3Name, 0 );
            this.ResumeLayout( false );
            this.PerformLayout();
        }
        #endregion

    }
}
