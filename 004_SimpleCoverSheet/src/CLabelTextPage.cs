using System;
using System.Collections;
using System.ComponentModel.Design;
using System.Windows.Forms;

namespace SimpleCoverSheet
{
    /// <summary>
    /// Wizard page that provides ability to enter the display text
    /// of a text label.
    /// </summary>
    public class CLabelTextPage : CWizardPageBase
    {
        #region Private variables -------------------------------------------
        /// <summary>
        /// Shared Hashtable from SetPageValues; GetPageValues writes the entered text back into it.
        /// </summary>
        private Hashtable m_htTextLabelData;
        #endregion

        #region Constructors ------------------------------------------------------
        private System.Windows.Forms.TextBox txtText;
        private System.Windows.Forms.Label lblText;
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// FirstPage tab stop control implementation
        /// </summary>
        public override Control FirstPageControl
        {
            get { return txtText; }
        }

        /// <summary>
        /// Marks this page as part of the template configuration.
        /// </summary>
        public override bool IncludeIntoTemplateConfiguration
        {
            get { return true; }
        }
        /// <summary>
        /// Overloaded constructor.
        /// </summary>
        /// <param name="parentForm">
        /// Parent wizard form reference
        /// </param>
        /// <param name="isLastPage">
        /// Specifies if the page is last one in the sequence of the wizard pages
        /// </param>
        public CLabelTextPage(Form parentForm, bool isLastPage)
            : base(parentForm, isLastPage)
        {
            this.MainCaption = SimpleCoverSheet.Localization.Localizer.CompleteInsertion;
            this.DescriptionCaption = SimpleCoverSheet.Localization.Localizer.EnterDisplayText;
            InitializeComponent();
        }
        #endregion
        #region Overriden abstract methods of CWizardPageBase ---------------------
        /// <summary>
        /// Called by FrameworkWizardForm to extract 
        /// necessary information to persist in WizardPop-up Form.
        /// </summary>
        /// <returns>
        /// Hashtable that represents all data entered to wizard pages.
        /// </returns>
        /// <exception cref="ApplicationException">
        /// Wrapping all errors occured during the method execution
        /// </exception>
        public override object GetPageValues()
        {
            try
            {
                // Fails with a null reference if SetPageValues has not stored a Hashtable; the
                // error is reported and null is returned.
                m_htTextLabelData["Text"] = txtText.Text;
            }
            catch (Exception ex)
            {
                SimpleCoversheet.Controls.Utils.ExceptionProcessor.Process(
                    new ApplicationException(SimpleCoverSheet.Localization.Localizer.Error_ErrorWhileRetrievingPageValues, ex));
            }
            return m_htTextLabelData;
        }

       
        /// <summary>
        /// Called by FrameworkWizardForm to configure the page and set 
        /// previously persisted data.
        /// </summary>
        /// <param name="textLabelData">
        /// Conformed to the pages usage of values persisted 
        /// in the pop-up wizard form
        /// </param>
        /// <exception cref="ApplicationException">
        /// Thrown wrapping all errors occured during the method execution
        /// </exception>
        public override void SetPageValues(object textLabelData)
        {
            try
            {
                if (textLabelData == null)
                    throw new ArgumentNullException(
                        String.Format(SimpleCoverSheet.Localization.Localizer.Error_InputParameterCouldNotBeNull, "textLabelData"));

                m_htTextLabelData = textLabelData as Hashtable;
                if (m_htTextLabelData == null)
                    throw new InvalidOperationException(
                        String.Format(SimpleCoverSheet.Localization.Localizer.Error_ExpectedObjectOfType, "Hashtable"));

                // The text box shows the "Text" key that GetPageValues writes; a missing key gives
                // an empty box.
                txtText.Text = (string)m_htTextLabelData["Text"];


            }
            catch (Exception ex)
            {
                SimpleCoversheet.Controls.Utils.ExceptionProcessor.Process(new ApplicationException(SimpleCoverSheet.Localization.Localizer.Error_ErrorWhileSettingPageValues, ex));
            }
        } 
        #endregion

        #region Component Designer generated code
        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            if( disposing && components != null )
            {
                components.Dispose();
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CLabelTextPage));
            this.txtText = new System.Windows.Forms.TextBox();
            this.lblText = new System.Windows.Forms.Label();
            this.SuspendLayout();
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
            // CLabelTextPage
            // 
            this.Controls.Add(this.lblText);
            this.Controls.Add(this.txtText);
            this.Name = "CLabelTextPage";
            resources.ApplyResources(this, "$this");
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion
        #endregion
    }
}
