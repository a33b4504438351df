using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

using SimpleCoverSheet.Localization;

using SimpleCoversheet.Controls.Utils;

using DataService;

namespace SimpleCoverSheet
{
	/// <summary>
	/// Base page for the wizards. It is hidden from the toolbox, and its captions start as
	/// placeholder texts until they are set.
	/// </summary>
	[ToolboxItem(false)]
	public class CWizardPageBase : System.Windows.Forms.UserControl
	{
		#region Constants
		public enum ESCSFileTypes
		{
			scsAny,
			scsTextFile,
			scsAccessFile,
			scsFileDSN
		}
		const string STR_PAGE_MAINCAPTION = "Main Caption";
		const string STR_PAGE_DESCRIPTIONCAPTION = "Description Caption";
		#endregion

		#region Members
		string m_sMainCaption = STR_PAGE_MAINCAPTION;
		string m_sDescriptionCaption = STR_PAGE_DESCRIPTIONCAPTION;
		Form m_frmParentForm;
		bool m_bIsLastPage;
		object m_oPageValues;
		private System.ComponentModel.Container components = null;
		#endregion

		#region Construction/destruction
		public CWizardPageBase()
			: base()
		{
		}

		/// <summary>
		/// Constuctor.
		/// </summary>
		/// <param name="parentForm">Parent wizard form.</param>
		/// <param name="isLastPage">
		/// Indication whether page is the last page; if it is the page control shouzld show "Finish" but not "Next" button.
		/// </param>
		public CWizardPageBase(Form parentForm, bool isLastPage)
			: this()
		{
			m_frmParentForm = parentForm;
			m_bIsLastPage = isLastPage;
		} 
		#endregion

		#region Overridable properties
		public string MainCaption
		{
			get { return m_sMainCaption; }
			set { m_sMainCaption = value; }
		}

		public virtual bool IncludeIntoTemplateConfiguration
		{
			get
			{
				return false;
			}
		}

		/// <summary>
		/// Indicates whether the page is a key page. If the page is a key one and the condition isn't true - user shouldn't be allowed to leave the property editing until conditions will be met.
		/// </summary>
		public virtual bool IsKeyPage
		{
			get { return false; }
		}

		public string DescriptionCaption
		{
			get { return m_sDescriptionCaption; }
			set { m_sDescriptionCaption = value; }
		}

		/// <summary>
		/// Returns expected user page position relates to its container.
		/// </summary>
		public virtual ContentAlignment PageAlignment
		{
			get { return ContentAlignment.TopCenter; }
		}

		/// <summary>
		/// Control of the page which should have the focus.
		/// </summary>
		public virtual Control FirstPageControl
		{
			get { return null; }
		}

		public Form ParentForm
		{
			get { return m_frmParentForm; }
		}

		public bool IsLastPage
		{
			get { return m_bIsLastPage; }
			// Only this assembly can change the flag, so the wizard can mark a page as last after
			// the page is built.
			internal set { m_bIsLastPage = value; }
		}
		#endregion

		#region Methods definition
		/// <summary>
		/// Indicates whether the page data is valid.
		/// </summary>
		/// <returns><see langword="true"/> is data is valid, <see langword="false"/> otherwise.</returns>
		public virtual bool IsPageValid() { return true; }

		/// <summary>
		/// Returns the chosen path, or an empty string on cancel or error. A relative fileName is
		/// resolved against the current directory.
		/// </summary>
		public virtual string GetFileName(ESCSFileTypes fileType, string fileName)
		{
			string sRes = string.Empty;
			try
			{
				OpenFileDialog dlg = new OpenFileDialog();
				//Check whether we can get path for this filename.
				string sDir = string.Empty;
				string sFile = fileName;
				try
				{
					// GetFullPath throws on empty or malformed paths. The error is ignored so the
					// dialog still opens, just without an initial folder.
					sDir = Path.GetDirectoryName(Path.GetFullPath(fileName));
				}
				catch
				{
				}

				if (!string.IsNullOrEmpty(sDir))
				{
					sFile = Path.GetFileName(fileName);
				}
				else if (sFile.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0)
				{
					// A name with invalid characters is not used to seed the dialog.
					sFile = string.Empty;
				}

				//Now we can setup dialog initial folder if directory is available.
				if (!string.IsNullOrEmpty(sDir))
					dlg.InitialDirectory = sDir;

				dlg.AddExtension = true;
				dlg.CheckFileExists = true;
				dlg.CheckPathExists = true;
				dlg.Filter = GetFilterString(fileType);
				dlg.FilterIndex = 1;
				// Restores the process current directory after the dialog closes, so later
				// relative paths resolve the same way.
				dlg.RestoreDirectory = true;
				dlg.Title = Localizer.Common_CaptionOpen;
				dlg.FileName = sFile;
				// Any result other than Cancel is accepted.
				if (dlg.ShowDialog() != DialogResult.Cancel)
				{
					if (!string.IsNullOrEmpty(dlg.FileName))
						sRes = dlg.FileName;
				}
			}
			catch (Exception ex)
			{
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
			}
			return sRes;
		}

		/// <summary>
		/// Sets the values shown on the page.
		/// </summary>
		public virtual void SetPageValues(object fieldInfo)
		{
			m_oPageValues = fieldInfo;
		}

		/// <summary>
		/// Returns the values currently shown on the page.
		/// </summary>
		public virtual object GetPageValues()
		{
			return m_oPageValues;
		}

		/// <summary>
		/// Fit the size of the page control to it's controls.
		/// </summary>
		public virtual void FitControlSize()
		{
			// Hidden controls are ignored. With no visible controls, the size is only the right
			// and bottom padding.
			int rightMost = 0;
			int bottomMost = 0;
			foreach (Control ctrl in Controls)
			{
				if (ctrl.Visible)
				{
					if (ctrl.Right > rightMost)
						rightMost = ctrl.Right;
					if (ctrl.Bottom > bottomMost)
						bottomMost = ctrl.Bottom;
				}
			}
			// Right and Bottom already include each control's offset, so only right and bottom
			// padding are added. For example, Right 300 with padding 10 gives width 310.
			Size = new Size(rightMost + Padding.Right, bottomMost + Padding.Bottom);
		}
		#endregion
		#region Helper Methods

		/// <summary>
		/// Tries the string as ODBC first, then (on Windows) as OLE DB, and returns true if either one opens.
		/// The connection is closed at once, and failure details are discarded.
		/// </summary>
		protected bool TestConnection(string connectionString)
		{
			bool bRes = false;

			using (System.Data.Odbc.OdbcConnection cn = new System.Data.Odbc.OdbcConnection())
			{
				try
				{
					cn.ConnectionString = connectionString;
					cn.Open();
					cn.Close();
					bRes = true;
				}
				catch
				{
					// Mono has no OLE DB: its OleDbConnection throws, and its finalizer then ends the process.
					if (Type.GetType("Mono.Runtime") == null)
					using (System.Data.OleDb.OleDbConnection ocn = new System.Data.OleDb.OleDbConnection())
					{
						try
						{
							ocn.ConnectionString = connectionString;
							ocn.Open();
							ocn.Close();
							bRes = true;
						}
						catch
						{
						}
					}
				}
			}
			return bRes;
		}
		#endregion
		#region Methods

		protected void ShowInvalidContol(Control invalidControl, string ErrorMessage)
		{
			// Focus and selection apply only to visible controls, but the message is always shown.
			// An unsupported control type throws before the message appears.
			if (invalidControl.Visible)
			{
				invalidControl.Focus();
				if (invalidControl is ComboBox)
					((ComboBox)invalidControl).SelectAll();
				else if (invalidControl is TextBox)
					((TextBox)invalidControl).SelectAll();
				else if (invalidControl is DataGridView)
					((DataGridView)invalidControl).SelectAll();
				else
					throw new ArgumentException(Localizer.UnsupportedControlType);
			}
			MessageBox.Show(ErrorMessage, Localizer.ApplicationCaption, MessageBoxButtons.OK, MessageBoxIcon.Warning);
		}
		#endregion
		#region Helper methods
		private string GetFilterString(ESCSFileTypes fileType)
		{
			if (fileType == ESCSFileTypes.scsTextFile)
				return Localizer.CWizardPageBase_FilterTextFiles;
			else if (fileType == ESCSFileTypes.scsAccessFile)
				if(Odbc.HasACCDB_Access2007Support)
					return Localizer.CWizardPageBase_FilterAccess2007Files;
				else
					return Localizer.CWizardPageBase_FilterAccessFiles;
			else if (fileType == ESCSFileTypes.scsFileDSN)
				return Localizer.CWizardPageBase_FilterODBCFiles;
			else
				return Localizer.CWizardPageBase_FilterAllFiles;
		}
		#endregion

		#region COMPONENT DESIGNER GENERATED CODE
		/// <summary>
		/// Dispose the component and onw resources.
		/// </summary>
		/// <param name="disposing">
		/// <see langword="true"/> if disposing managed resources, <see langword="false"/> otherwise.
		/// </param>
		protected override void Dispose(bool disposing)
		{
			if (disposing)
				if (components != null)
					components.Dispose();
			base.Dispose(disposing);
		}

		/// <summary>
		/// Initializes the component.
		/// </summary>
		public virtual void InitializeComponent()
		{
			this.SuspendLayout();
			// 
			// CPageBase
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Name = "CPageBase";
			this.ResumeLayout(false);
		}
		#endregion
	}
}
