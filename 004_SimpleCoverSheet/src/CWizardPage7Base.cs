/*
 * Wizard page that extends CWizardPage6Base with a text-file name box and a browse button, storing
 * the path under "ExtraInfo" in the field Hashtable. SetPageValues fills the box from that entry
 * before handing the same table to the base page. GetPageValues lets the base build the table
 * first and then writes the trimmed path into it. IsPageValid requires an add-item wizard parent,
 * the base page's approval, a non-empty path and an existing file.
 */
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
	/// Summary description for CWizardPage7Base.
	/// </summary>
	public class CWizardPage7Base : CWizardPage6Base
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

		protected System.Windows.Forms.Button btnP7Browse;
		protected System.Windows.Forms.Label lblP7TextFileName;
		protected System.Windows.Forms.TextBox txtP7TextFileName;
		#endregion Controls declararions

		#region Override properties
		/// <summary>
		/// Include this page into template configuration.
		/// </summary>
		public override bool IncludeIntoTemplateConfiguration { get { return true; } }
		#endregion

		#region Constructors
		/// <summary>
		/// Sets no captions, unlike the parent-form constructor below.
		/// </summary>
		public CWizardPage7Base() 
		{
			InitializeComponent();
		}

		public CWizardPage7Base(frmAddItemWizard parentForm, bool isLastPage) : base(parentForm, isLastPage)
		{
			//
			// Required for Windows Form Designer support
			//
			this.MainCaption = Localizer.CompleteInsertion;
			this.DescriptionCaption = string.Empty;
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

			// Only the key is checked; the value is cast to string, so a non-string value throws,
			// while null leaves the box empty.
			if(!m_htFieldInfo.ContainsKey("ExtraInfo"))
				throw new InvalidOperationException("Invalid 'fieldInfo'.");
			//
			// Populate controls with data.
			//
			this.txtP7TextFileName.Text = (string)m_htFieldInfo["ExtraInfo"];
			// Runs after the text box is filled, passing the same table down so the base page
			// reads its own entries from it.
			base.SetPageValues(m_htFieldInfo);

			FitControlSize();
		}

		/// <summary>
		/// Gets the page values.
		/// </summary>
		/// <returns>Page's values.</returns>
		public override object GetPageValues()
		{
			// The base result must be a Hashtable or the cast throws; it replaces the reference
			// kept from SetPageValues.
			m_htFieldInfo = (Hashtable)base.GetPageValues();
			m_htFieldInfo["ExtraInfo"] = this.txtP7TextFileName.Text.Trim();
			return m_htFieldInfo;
		}

		/// <summary>
		/// Determine wether the page is valid.
		/// </summary>
		/// <returns>True if it is valid; otherwise - false.</returns>
		public override bool IsPageValid()
		{
			// These parent checks sit outside the try block, so their exceptions reach the caller
			// instead of being processed below.
			if(ParentForm == null)
				throw new ArgumentNullException(Localizer.Error_ParentFormCouldNotBeNull);
			if(!(ParentForm is frmAddItemWizard))
				throw new InvalidOperationException(String.Format(Localizer.Error_ExpectedObjectOfType, "frmAddItemWizard"));

			bool isValid = false;

			try
			{
				if(base.IsPageValid())
				{
					// Text is trimmed before both checks, so a path of only spaces counts as
					// empty.
					if(txtP7TextFileName.Text.Trim() == string.Empty)
					{
						ShowInvalidContol(txtP7TextFileName, Localizer.PleaseEnterFileName);
					}
					else if(!File.Exists(txtP7TextFileName.Text.Trim()))
					{
						// Reached when File.Exists is false for the trimmed path, which also
						// covers paths it cannot resolve.
						ShowInvalidContol(txtP7TextFileName, Localizer.FileDoesNotExist);
					}
					else
						isValid = true;
				}
			}
			catch(Exception ex)
			{
				// Any exception from the base check or the file test goes to ExceptionProcessor,
				// and the page reports invalid because isValid is still false.
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorWhileValidating, ex));
			}
			return isValid;
		}
		#endregion Overrides of CWizardPageBase

		#region Events listeners
		/// <summary>
		/// Handles the Click event of the btnP7Browse button.
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void btnP7Browse_Click(object sender, EventArgs e)
		{
			// The current text is passed as the starting value; an empty or null result leaves the
			// box unchanged.
			string fileName = GetFileName(CWizardPageBase.ESCSFileTypes.scsTextFile, this.txtP7TextFileName.Text);
			if(!string.IsNullOrEmpty(fileName))
				this.txtP7TextFileName.Text = fileName;
		}
		#endregion Events listeners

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

		#region Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CWizardPage7Base));
			this.btnP7Browse = new System.Windows.Forms.Button();
			this.lblP7TextFileName = new System.Windows.Forms.Label();
			this.txtP7TextFileName = new System.Windows.Forms.TextBox();
			this.SuspendLayout();
			// 
			// btnP7Browse
			// 
			resources.ApplyResources(this.btnP7Browse, "btnP7Browse");
			this.btnP7Browse.Name = "btnP7Browse";
			this.btnP7Browse.UseVisualStyleBackColor = true;
			this.btnP7Browse.Click += new System.EventHandler(this.btnP7Browse_Click);
			// 
			// lblP7TextFileName
			// 
			resources.ApplyResources(this.lblP7TextFileName, "lblP7TextFileName");
			this.lblP7TextFileName.Name = "lblP7TextFileName";
			// 
			// txtP7TextFileName
			// 
			resources.ApplyResources(this.txtP7TextFileName, "txtP7TextFileName");
			this.txtP7TextFileName.Name = "txtP7TextFileName";
			// 
			// CWizardPage7Base
			// 
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.btnP7Browse);
			this.Controls.Add(this.txtP7TextFileName);
			this.Controls.Add(this.lblP7TextFileName);
			this.Name = "CWizardPage7Base";
			this.Controls.SetChildIndex(this.lblP7TextFileName, 0);
			this.Controls.SetChildIndex(this.txtP7TextFileName, 0);
			this.Controls.SetChildIndex(this.btnP7Browse, 0);
			this.Controls.SetChildIndex(this.txtP6Name, 0);
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion Designer generated code
	}
}
