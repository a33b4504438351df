/*
 * Extends the name-and-text page for user-input fields with a template string, stored under
 * "ExtraInfo". SetPageValues requires that key and shows its value. GetPageValues writes back the
 * trimmed template before the base adds the name and text. The description label's format text is
 * filled with line breaks when the page is built.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using SimpleCoverSheet.Localization;

namespace SimpleCoverSheet
{
    public class CWizardPage3_UserInput : CWizardPage3Base
    {
        #region Data Members

        Hashtable       m_htFieldInfo;

        private System.Windows.Forms.Label lblP3Description;
        private System.Windows.Forms.Label lblP3Template;
        public System.Windows.Forms.TextBox txtP3Template;
        System.ComponentModel.IContainer  components;
        #endregion //Data Members

        #region Constructor
        public CWizardPage3_UserInput( frmAddItemWizard parentForm, bool isLastPage )
            :base( parentForm, isLastPage )
        {
            InitializeComponent();
            // ArrayList.Repeat yields five copies of the newline, passed as the format arguments
            // {0} to {4} of the localized text.
            this.lblP3Description.Text = string.Format( Localizer.TemplatesConsist, System.Collections.ArrayList.Repeat( Environment.NewLine, 5 ).ToArray() );
        }
        #endregion //Constructor
        
        #region Overrides
        public override object GetPageValues(  )
        {
            #region get display values
            // Stored trimmed, while SetPageValues shows the loaded template untouched, so leading
            // and trailing spaces are lost after one round trip.
            m_htFieldInfo["ExtraInfo"] = this.txtP3Template.Text.Trim();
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

            // The key must exist because it is read back by direct cast.
            if( !m_htFieldInfo.ContainsKey( "ExtraInfo" ) )
                throw new InvalidOperationException( "Invalid 'fieldInfo'." );

            //------------------
            //data inside
            //------------------
            this.txtP3Template.Text = (string)m_htFieldInfo["ExtraInfo"];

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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CWizardPage3_UserInput));
            this.lblP3Description = new System.Windows.Forms.Label();
            this.lblP3Template = new System.Windows.Forms.Label();
            this.txtP3Template = new System.Windows.Forms.TextBox();
            this.SuspendLayout();
            // 
            // lblP3Description
            // 
            resources.ApplyResources( this.lblP3Description, "lblP3Description" );
            this.lblP3Description.BackColor = System.Drawing.SystemColors.Control;
            this.lblP3Description.MaximumSize = new System.Drawing.Size( 409, 90 );
            this.lblP3Description.Name = "lblP3Description";
            // 
            // lblP3Template
            // 
            resources.ApplyResources( this.lblP3Template, "lblP3Template" );
            this.lblP3Template.Name = "lblP3Template";
            // 
            // txtP3Template
            // 
            resources.ApplyResources( this.txtP3Template, "txtP3Template" );
            this.txtP3Template.Name = "txtP3Template";
            // 
            // CWizardPage3_UserInput
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.lblP3Description);
            this.Controls.Add(this.lblP3Template);
            this.Controls.Add(this.txtP3Template);
            this.Name = "CWizardPage3_UserInput";
            this.Controls.SetChildIndex(this.txtP3Template, 0);
            this.Controls.SetChildIndex(this.lblP3Template, 0);
            this.Controls.SetChildIndex(this.lblP3Description, 0);
            this.Controls.SetChildIndex(this.txtP3Name, 0);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion
    }
}
