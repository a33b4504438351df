/*
 * Extends the name-and-text page for populated fields with cycling, iterate-on-access, iteration
 * order and a format string. SetPageValues reads these from the shared Hashtable, including the
 * binding source that scopes iteration numbering, and then lets the base load the name and text.
 * GetPageValues writes the four values back before the base adds the name and text. Any iteration
 * order that is not positive is replaced by the next free number for the data source, found
 * through the parent form's numbering service.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using SimpleCoverSheet.Localization;
using SimpleCoversheet.Controls;

namespace SimpleCoverSheet
{
    public class CWizardPage3_Populated : CWizardPage3Base
    {
        #region Data Members
        Hashtable       m_htFieldInfo;
        /// <summary>
        /// The data source taken from the field info; it scopes the iteration numbers the parent's
        /// numbering service hands out.
        /// </summary>
        CBindingSource m_bsBindingSource;

        frmAddItemWizard m_frmParentForm;
        public System.Windows.Forms.CheckBox chkP3Cycle;
        private System.Windows.Forms.Label lblIterationOrder;
        private System.Windows.Forms.NumericUpDown nudIterationOrder;
        private System.Windows.Forms.CheckBox chkIterateOnDataAccess;
        System.ComponentModel.IContainer  components;
        private System.Windows.Forms.Label lblP3Description;
        private System.Windows.Forms.TextBox txtFormatString;
        private System.Windows.Forms.Label lblFormatString;
        bool m_bHandleEvents = true;
        #endregion //Data Members
        #region Constructor
        public CWizardPage3_Populated( frmAddItemWizard parentForm, bool isLastPage )
            :base( parentForm, isLastPage )
        {
            InitializeComponent();
            // Kept here at construction because SetPageValues needs the numbering service before
            // the base assigns its own copy.
            m_frmParentForm = parentForm;
            this.lblP3Description.Text = string.Format( Localizer.CWizardPage3_DescriptionLabelPopulate, SimpleCoverSheetShared.COEMLocalizer.ApplicationCaption );
        }
        #endregion //Constructor

        #region Overrides
        public override object GetPageValues()
        {
            #region check values
            m_htFieldInfo["IsCycled"]           = this.chkP3Cycle.Checked;
            m_htFieldInfo["IterateOnDataAccess"]= this.chkIterateOnDataAccess.Checked;
            // The decimal value always fits in an int, because the control's range is 1 to
            // int.MaxValue.
            m_htFieldInfo["IterationOrderValue"]= Convert.ToInt32(this.nudIterationOrder.Value);
            m_htFieldInfo["FormatString"]       = this.txtFormatString.Text;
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

            // FormatString is not required: a missing entry reads as null, which the string cast
            // below accepts.
            if( !m_htFieldInfo.ContainsKey( "IsCycled" ) || !m_htFieldInfo.ContainsKey( "IterateOnDataAccess" ) || !m_htFieldInfo.ContainsKey( "IterationOrderValue" ) || !m_htFieldInfo.ContainsKey( "DataSource" ) )
                throw new InvalidOperationException( "Invalid 'fieldInfo'." );

            //------------------
            //data inside
            //------------------
            try
            {
                // Cleared while the controls are filled; the finally block restores it even if one
                // of the casts throws.
                m_bHandleEvents = false;
                this.chkP3Cycle.Checked          = (bool)m_htFieldInfo["IsCycled"];
                this.chkIterateOnDataAccess.Checked = (bool)m_htFieldInfo["IterateOnDataAccess"];
                m_bsBindingSource                = (CBindingSource)m_htFieldInfo["DataSource"];
                this.txtFormatString.Text        = (string)m_htFieldInfo["FormatString"];
                // An order of 0 or -1 (a field that did not iterate) means none has been assigned
                // yet and is replaced by a default below. The control's Minimum is 1, so neither
                // could be shown.
                int iterOrder = (int)m_htFieldInfo["IterationOrderValue"];
                CCoversheetFieldControl fieldControl = m_frmParentForm.WizardObject as CCoversheetFieldControl;
                // Example: if the service has not yet numbered this field for the source and its
                // highest number there is 3, the order becomes 4; if the field is already
                // numbered, it falls back to 1.
                if( iterOrder <= 0 )
                {
                    iterOrder = 1;
                    if( m_frmParentForm != null && m_frmParentForm.IterationNumberingService != null && !m_frmParentForm.IterationNumberingService.Contains( fieldControl, m_bsBindingSource ) )
                        iterOrder = m_frmParentForm.IterationNumberingService.GetMaxIterationValue( m_bsBindingSource ) + 1;
                }
                this.nudIterationOrder.Value = iterOrder;
            }
            finally
            {
                m_bHandleEvents = true;
            }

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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CWizardPage3_Populated));
            this.chkP3Cycle = new System.Windows.Forms.CheckBox();
            this.lblIterationOrder = new System.Windows.Forms.Label();
            this.nudIterationOrder = new System.Windows.Forms.NumericUpDown();
            this.chkIterateOnDataAccess = new System.Windows.Forms.CheckBox();
            this.lblP3Description = new System.Windows.Forms.Label();
            this.txtFormatString = new System.Windows.Forms.TextBox();
            this.lblFormatString = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.nudIterationOrder)).BeginInit();
            this.SuspendLayout();
            // 
            // chkP3Cycle
            // 
            resources.ApplyResources(this.chkP3Cycle, "chkP3Cycle");
            this.chkP3Cycle.Name = "chkP3Cycle";
            this.chkP3Cycle.UseVisualStyleBackColor = true;
            // 
            // lblIterationOrder
            // 
            resources.ApplyResources(this.lblIterationOrder, "lblIterationOrder");
            this.lblIterationOrder.Name = "lblIterationOrder";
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
            // chkIterateOnDataAccess
            // 
            resources.ApplyResources(this.chkIterateOnDataAccess, "chkIterateOnDataAccess");
            this.chkIterateOnDataAccess.Checked = true;
            this.chkIterateOnDataAccess.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkIterateOnDataAccess.Name = "chkIterateOnDataAccess";
            this.chkIterateOnDataAccess.UseVisualStyleBackColor = true;
            // 
            // lblP3Description
            // 
            resources.ApplyResources(this.lblP3Description, "lblP3Description");
            this.lblP3Description.BackColor = System.Drawing.SystemColors.Control;
            this.lblP3Description.MaximumSize = new System.Drawing.Size(409, 90);
            this.lblP3Description.Name = "lblP3Description";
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
            // CWizardPage3_Populated
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.lblFormatString);
            this.Controls.Add(this.txtFormatString);
            this.Controls.Add(this.lblP3Description);
            this.Controls.Add(this.lblIterationOrder);
            this.Controls.Add(this.nudIterationOrder);
            this.Controls.Add(this.chkIterateOnDataAccess);
            this.Controls.Add(this.chkP3Cycle);
            this.Name = "CWizardPage3_Populated";
            this.Controls.SetChildIndex(this.chkP3Cycle, 0);
            this.Controls.SetChildIndex(this.txtP3Name, 0);
            this.Controls.SetChildIndex(this.chkIterateOnDataAccess, 0);
            this.Controls.SetChildIndex(this.nudIterationOrder, 0);
            this.Controls.SetChildIndex(this.lblIterationOrder, 0);
            this.Controls.SetChildIndex(this.lblP3Description, 0);
            this.Controls.SetChildIndex(this.txtFormatString, 0);
            this.Controls.SetChildIndex(this.lblFormatString, 0);
            ((System.ComponentModel.ISupportInitialize)(this.nudIterationOrder)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion

    }
}
