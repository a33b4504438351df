using System;
using System.Drawing;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using System.IO;

using SimpleCoverSheet.Localization;
using SimpleCoverSheet.Utils;

namespace SimpleCoverSheet
{
	/// <summary>
	/// Base class for different variants of page 4 (wizard pages).
	/// Page's values.
	/// Input parameters for SetPageValues();
	///		.["LabelType"] = ESCSLabelType;
	///		.["ExtraInfo"] = ESCSStaticLabelText.Text;
	/// </summary>
	public class CWizardPage4Base : CWizardPage3Base
	{
		#region Fields
		private Hashtable m_htFieldInfo;
		#endregion Fields

		#region Controls declararions
		// Controls
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;

		private System.Windows.Forms.Button btnP4Browse;
        private System.Windows.Forms.Label lblP4TextFileName;

		public System.Windows.Forms.TextBox txtP4File;
		#endregion

		#region Override properties
		/// <summary>
		/// Include this page into template configuration.
		/// </summary>
		public override bool IncludeIntoTemplateConfiguration { get { return true; } }
		#endregion

		#region Constructors
			/// <summary>
			/// Default constructor.
			/// </summary>
			public CWizardPage4Base() 
			{
				//
				// Required for Windows Form Designer support
				//
				this.MainCaption = Localizer.CompleteInsertion;
				// This page has no subtitle, only the main caption.
				this.DescriptionCaption = string.Empty;
				InitializeComponent();
			}

			/// <summary>
			/// Enhanced constructor.
			/// </summary>
			/// <param name="parentForm">Parent form.</param>
			/// <param name="isLastPage">The information about whether it's the last page or not.</param>
			public CWizardPage4Base(frmAddItemWizard parentForm, bool isLastPage) : base(parentForm, isLastPage)
			{
				InitializeComponent();
			}
		#endregion

		#region Overrides of CWizardPageBase
		/// <summary>
		/// Determine wether the page is valid.
		/// </summary>
		/// <returns>True if it is valid; otherwise - false.</returns>
		public override bool IsPageValid()
		{
			bool isValid = false;

			try
			{
				if(base.IsPageValid())
				{
					// A name made only of spaces counts as empty. The trimmed text checked here is
					// the same text that GetPageValues stores.
					if(txtP4File.Text.Trim() == string.Empty)
					{
						ShowInvalidContol(txtP4File, Localizer.CWizardPage4_EnterFileName);
					}
					else if(!File.Exists(txtP4File.Text.Trim()))
					{
						ShowInvalidContol(txtP4File, Localizer.CWizardPage4_SpecifiedFileDoesNotExist);
					}
					else
						isValid = true;
				}
			}
			catch(Exception ex)
			{
				// Any failure while validating is reported and leaves the page invalid, so the
				// wizard cannot move on.
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
			}
			return isValid;
		}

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
				throw new ArgumentNullException(String.Format(Localizer.Error_InputParameterCouldNotBeNull, "fieldInfo"));

			m_htFieldInfo = (fieldInfo as Hashtable);
			if(m_htFieldInfo == null)
				throw new ArgumentException(String.Format(Localizer.Error_ExpectedObjectOfType, "Hashtable"));

			if(!m_htFieldInfo.ContainsKey("ExtraInfo"))
				throw new InvalidOperationException("Invalid 'fieldInfo'.");
			//
			// Populate controls with data.
			//
			txtP4File.Text = (string)m_htFieldInfo["ExtraInfo"];
			// The base page fills its own controls from the same table after ExtraInfo has been
			// read.
			base.SetPageValues(m_htFieldInfo);

			FitControlSize();
		}

		/// <summary>
		/// Gets the page values.
		/// </summary>
		/// <returns>Page's values.</returns>
		public override object GetPageValues()
		{
			// ExtraInfo goes into the table kept by SetPageValues, and the base result is
			// returned. ExtraInfo reaches the caller only when the base returns that same table.
			m_htFieldInfo["ExtraInfo"] = this.txtP4File.Text.Trim();
			return base.GetPageValues();
		}
		#endregion

		#region Events listeners
		/// <summary>
		/// Handles the Click event of the btnP4Browse button.
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void btnP4Browse_Click(object sender, EventArgs e)
		{
			// The current text is passed in as the starting file. A cancelled dialog returns
			// nothing and leaves the box unchanged.
			string fileName = GetFileName(CWizardPageBase.ESCSFileTypes.scsTextFile, this.txtP4File.Text);
			if(!string.IsNullOrEmpty(fileName))
				this.txtP4File.Text = fileName;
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

		#region Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CWizardPage4Base));
			this.btnP4Browse = new System.Windows.Forms.Button();
			this.lblP4TextFileName = new System.Windows.Forms.Label();
			this.txtP4File = new System.Windows.Forms.TextBox();
			this.SuspendLayout();
			// 
			// btnP4Browse
			// 
			resources.ApplyResources(this.btnP4Browse, "btnP4Browse");
			this.btnP4Browse.Name = "btnP4Browse";
			this.btnP4Browse.UseVisualStyleBackColor = true;
			this.btnP4Browse.Click += new System.EventHandler(this.btnP4Browse_Click);
			// 
			// lblP4TextFileName
			// 
			resources.ApplyResources(this.lblP4TextFileName, "lblP4TextFileName");
			this.lblP4TextFileName.Name = "lblP4TextFileName";
			// 
			// txtP4File
			// 
            resources.ApplyResources(this.txtP4File, "txtP4File");
            this.txtP4File.Name = "txtP4File";
			// 
			// CWizardPage4Base
			// 
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.lblP4TextFileName);
			this.Controls.Add(this.txtP4File);
			this.Controls.Add(this.btnP4Browse);
			this.Name = "CWizardPage4Base";
			this.Controls.SetChildIndex(this.btnP4Browse, 0);
			this.Controls.SetChildIndex(this.txtP4File, 0);
			this.Controls.SetChildIndex(this.lblP4TextFileName, 0);
			this.Controls.SetChildIndex(this.txtP3Name, 0);
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion Designer generated code
	}
}
