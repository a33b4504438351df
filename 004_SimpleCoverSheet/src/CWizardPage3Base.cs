/*
 * Builds the shared wizard page that gathers a field's name and free text, and checks that the
 * name is acceptable to the owning wizard form. The page must be loaded through SetPageValues
 * before anything else. That call stores the caller's Hashtable and the parent form, which
 * IsPageValid, GetPageValues and the TextChanged handler all rely on. Subclasses keep their own
 * reference to the same table, put their keys in it, and then chain to these methods, so "Name"
 * and "Text" always sit beside their keys. Validation runs twice: live while typing, and again
 * when the page is checked.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using SimpleCoverSheet.Localization;
using SimpleCoverSheet.Utils;

namespace SimpleCoverSheet
{
    public class CWizardPage3Base : CWizardPageBase
    {
        #region Data Members
        /// <summary>
        /// The table passed to SetPageValues; it is the same object the subclasses hold, so writes
        /// from either level end up in one dictionary.
        /// </summary>
        Hashtable       m_htFieldInfo;
        /// <summary>
        /// Null until SetPageValues runs; while null, IsPageValid throws and live name checking is
        /// skipped.
        /// </summary>
        frmAddItemWizard m_frmParentForm;

        #region static
        [DllImport( "User32.dll", EntryPoint = "MoveWindow", ExactSpelling = true, CharSet = CharSet.Auto )]
        static extern bool MoveWindow( IntPtr hWnd,int x,int y,int cx,int cy,bool repaint );
        #endregion //static

        private System.Windows.Forms.Label lblP3Name;
        public System.Windows.Forms.TextBox txtP3Name;
        private System.Windows.Forms.TextBox txtText;
        private System.Windows.Forms.Label lblText;
        private System.Windows.Forms.ErrorProvider epErrorProvider;
        System.ComponentModel.IContainer  components;
        #endregion //Data Members
        #region Constructor

        public CWizardPage3Base()
        {
            this.MainCaption        = Localizer.CompleteInsertion;
            this.DescriptionCaption = string.Empty;

            InitializeComponent();
        }

        public CWizardPage3Base( frmAddItemWizard parentForm, bool isLastPage )
            :base( parentForm, isLastPage )
        {
            InitializeComponent();

            frmWizardBase wizardBase = this.ParentForm as frmWizardBase;
            // When the owning wizard edits an existing item, the user cannot change the name or
            // the text; a parent that is not a frmWizardBase leaves both boxes enabled.
            if( wizardBase != null && wizardBase.WizardMode == ESCSWizardMode.smEditExisting )
            {
                //only edit mode
                this.txtP3Name.Enabled = false;
                this.txtText.Enabled = false;
            }
        }
        #endregion //Constructor

        #region Properties
        public override System.Windows.Forms.Control FirstPageControl
        {
            get
            {
                return this.txtP3Name;
            }
        }
        #endregion //Properties

        #region Overrides
        public override bool IsPageValid()
        {
            bool bRetVal = false;
            // Precondition: SetPageValues must have run, since that is the only place this field
            // is assigned.
            if( m_frmParentForm == null )
                throw new InvalidOperationException( string.Format( Localizer.Error_ExpectedObjectOfType, "frmAddItemWizard" ) );
             
            try
            {
                if( base.IsPageValid() )
                {
                    string description = string.Empty;
                    #region check label name
                    // The base checks run first; the name is trimmed, so "   " is rejected as
                    // empty, and a non-empty name still has to pass the parent form's
                    // ValidateControlName, whose message is shown.
                    if( string.IsNullOrEmpty( this.txtP3Name.Text.Trim() ) )
                        ShowInvalidContol( this.txtP3Name, Localizer.CWizardPage3_LabelNameCouldNotBeEmpty );
                    else if( !m_frmParentForm.ValidateControlName( this.txtP3Name.Text.Trim(), out description ) ) 
                        ShowInvalidContol( this.txtP3Name, description );
                    else
                        bRetVal = true;
                        #endregion
                }
            }
            catch( Exception exc )
            {
                // Any failure is reported through ExceptionProcessor rather than thrown, and the
                // page then counts as invalid because bRetVal is still false.
                ExceptionProcessor.Process( new ApplicationException( Localizer.Error_UnexpectedErrorOccured, exc ) );
            }
            return bRetVal;
        }

        public override object GetPageValues(  )
        {
            #region check values
            // The name is stored trimmed, but the text is kept exactly as typed.
            m_htFieldInfo["Name"] = this.txtP3Name.Text.Trim();
            m_htFieldInfo["Text"] = this.txtText.Text;
            #endregion

            //--return to base----------
            return base.GetPageValues();
        }

        public override void SetPageValues( object fieldInfo )
        {
            if( fieldInfo == null )
                throw new ArgumentNullException( string.Format( Localizer.Error_InputParameterCouldNotBeNull, "fieldInfo" ) );

            m_htFieldInfo = fieldInfo as Hashtable;
            if( m_htFieldInfo == null )
                throw new ArgumentException( string.Format( Localizer.Error_ExpectedObjectOfType, "Hashtable" ) );

            // Both keys must exist, because they are read back by direct cast just below.
            if( !m_htFieldInfo.ContainsKey( "Name" ) || !m_htFieldInfo.ContainsKey( "Text" ) )
                throw new InvalidOperationException( "Invalid 'fieldInfo'." );

            if( this.ParentForm == null )
                throw new ArgumentNullException( Localizer.Error_ParentFormCouldNotBeNull );

            // The parent is stored before the text boxes are filled, so setting txtP3Name.Text
            // fires TextChanged with the parent available and the loaded name is validated at
            // once; a parent of another type leaves this null.
            m_frmParentForm = this.ParentForm as frmAddItemWizard;

            //------------------
            //data inside
            //------------------
            this.txtP3Name.Text     = (string)m_htFieldInfo["Name"];
            this.txtText.Text       = (string)m_htFieldInfo["Text"];

            //--return to base----------
            base.SetPageValues( fieldInfo );

            // Runs after the base has applied its values, so sizing sees the final content.
            this.FitControlSize();
            return;
        }
        #endregion //Overrides

        #region UI
        private void txtP3Name_TextChanged(object sender, EventArgs e)
        {
            string description = string.Empty;
            if( m_frmParentForm != null )
            {
                // Live check on every keystroke: a rejected name shows the parent's description on
                // the error icon, and an accepted one clears every error this provider shows.
                if( !m_frmParentForm.ValidateControlName( this.txtP3Name.Text.Trim(), out description ) )
                {
                    this.epErrorProvider.SetError( this.txtP3Name, description );
                    return;
                }
                else
                    this.epErrorProvider.Clear();
            }
        }
        #endregion //UI

        protected override void Dispose( bool disposing )
        {
            // components owns the ErrorProvider created in InitializeComponent, so the provider is
            // disposed with it.
            if( disposing && components != null )
                components.Dispose();

            base.Dispose( disposing );
        }

        #region Designer Support
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CWizardPage3Base));
            this.lblP3Name = new System.Windows.Forms.Label();
            this.txtP3Name = new System.Windows.Forms.TextBox();
            this.txtText = new System.Windows.Forms.TextBox();
            this.lblText = new System.Windows.Forms.Label();
            this.epErrorProvider = new System.Windows.Forms.ErrorProvider(this.components);
            ((System.ComponentModel.ISupportInitialize)(this.epErrorProvider)).BeginInit();
            this.SuspendLayout();
            // 
            // lblP3Name
            // 
            resources.ApplyResources(this.lblP3Name, "lblP3Name");
            this.lblP3Name.Name = "lblP3Name";
            // 
            // txtP3Name
            // 
            resources.ApplyResources(this.txtP3Name, "txtP3Name");
            this.txtP3Name.Name = "txtP3Name";
            this.txtP3Name.TextChanged += new System.EventHandler(this.txtP3Name_TextChanged);
            // 
            // txtText
            // 
            resources.ApplyResources(this.txtText, "txtText");
            this.txtText.Name = "txtText";
            // 
            // lblText
            // 
            resources.ApplyResources(this.lblText, "lblText");
            this.lblText.Name = "lblText";
            // 
            // epErrorProvider
            // 
            this.epErrorProvider.ContainerControl = this;
            // 
            // CWizardPage3Base
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.lblText);
            this.Controls.Add(this.txtText);
            this.Controls.Add(this.lblP3Name);
            this.Controls.Add(this.txtP3Name);
            this.Name = "CWizardPage3Base";
            ((System.ComponentModel.ISupportInitialize)(this.epErrorProvider)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion
    }
}
