/*
 * Hosts the coversheet editor window. It builds a CDesignerHostControl into the left split panel
 * and wires that designer's selection, component-change and property events to the property grid
 * and the component combo. It then switches menus and toolbars between three states: empty, design
 * mode and user mode. Opening and saving go through LoadCoversheet and SaveToFile, which choose
 * XML or binary format from the ".xcs" extension. ShowUserPanel enters user mode and creates the
 * CUserModeBinder that printing, PDF export and file indexing all need; leaving user mode disposes
 * the panel and closes the binder. The m_bHandleEvents flag is shared: handlers clear it while
 * they change the grid or combo themselves, so those changes don't loop back into the selection
 * service.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Data;
using System.Drawing;
using System.Drawing.Design;
using System.IO;
using System.Net;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using Neodynamic.WinControls.BarcodeProfessional;
using SimpleCoverSheet.Configuration;
using SimpleCoverSheet.Designer;
using SimpleCoverSheet.Forms;
using SimpleCoverSheet.Localization;
using SimpleCoverSheet.Properties;
using SimpleCoverSheet.Templates;
using SimpleCoverSheet.UserMode;
using SimpleCoverSheet.UserMode.Controls;
using SimpleCoverSheet.Utils;
using SimpleCoverSheetShared;
using SimpleCoverSheetShared.Log;
using SimpleCoversheet.Controls;
using Simple.FileFunctions.Core;
using System.Diagnostics;

namespace SimpleCoverSheet
{
	public sealed partial class MainForm : Form, IMessageFilter
	{
		/// <summary>
		/// Guard read by CoversheetChanged and cboControls_SelectedIndexChanged. Code that changes
		/// the grid, the combo or the mode saves it, clears it and restores it in a finally block,
		/// so changes made by code are not treated as user edits.
		/// </summary>
		private bool m_bHandleEvents = true;
		/// <summary>
		/// Set by SetChangedState and cleared by SetUnchangedState. While it is true, creating a
		/// sheet, closing the form or closing the sheet first asks whether to save.
		/// </summary>
		private bool m_bCoversheetChanged;
		/// <summary>
		/// True while no coversheet is open. SetEmptyState sets it and SetCoverSheetState clears
		/// it. While it is true, LoadCoversheet() skips the save prompt and
		/// SetFormatPanelVisibility hides the format toolbar.
		/// </summary>
		private bool m_bIsEmpty = true;
		private string m_sFileName;
		/// <summary>
		/// SetMode writes this together with SharedProps.WorkMode. SetFormatPanelVisibility reads
		/// this copy, while SetModeState reads the shared one.
		/// </summary>
		private WorkMode m_wmWorkMode = WorkMode.Design;
		/// <summary>
		/// Created by ShowUserPanel and set to null by RemoveUserPanel, so null means no user panel
		/// is active; the print, PDF and index actions check it before doing anything.
		/// </summary>
		private CUserModeBinder m_userBinder;
		CEditMenuGroup m_emgEditMenu;
		/// <summary>
		/// Result of loading the file passed to the constructor; MainForm_Load reads it to decide
		/// whether to rebuild user mode once the form is shown.
		/// </summary>
		private bool m_bSwitchToUserMode;
		/// <summary>
		/// Compared with Path.GetExtension using ordinal string equality, so "sheet.XCS" fails the
		/// match and goes to the binary reader and writer.
		/// </summary>
		internal const string XML_FILE_EXTENSION = ".xcs";
		/// <summary>
		/// m_print and m_pdf are set by ShowForm and read once in MainForm_Load, which prints
		/// instead of waiting for the user.
		/// </summary>
		private bool m_print;
		private bool m_pdf;
		/// <summary>
		/// sourceDialog and destDialog are created on first use by CreateDialogs and reused by
		/// later IndexFile calls; CreateDialogs resets their start folders and file names each
		/// time.
		/// </summary>
		private OpenFileDialog sourceDialog;
		private SaveFileDialog destDialog;
		private CDesignerHostControl csdCoverSheetDesigner;
		/// <summary>
		/// Last toolbox item handed to the designer by InsertCoversheetField; RemoveDesignerControl
		/// clears it.
		/// </summary>
		private ToolboxItem tbiToolboxItem;

		public MainForm()
		{
			// The configured culture is set on the thread before InitializeComponent, because
			// ComponentResourceManager.ApplyResources uses CurrentUICulture to load the menu and
			// toolbar strings. If it were set afterwards, the form would open in the default
			// language.
			System.Globalization.CultureInfo new_culture = System.Globalization.CultureInfo.GetCultureInfo(
				CConfiguration.Instance.CurrentCulture);
			System.Threading.Thread.CurrentThread.CurrentCulture = new_culture;
			System.Threading.Thread.CurrentThread.CurrentUICulture = new_culture;

			COEMLocalizer.Initialize();
			InitializeComponent();

			// Built after InitializeComponent because it takes the form's edit buttons and menu
			// items. It stays hidden until LinkCoversheet gives it a designer host.
			m_emgEditMenu = new CEditMenuGroup(this);
			m_emgEditMenu.Visible = false;

			this.splitContainer1.SplitterMoved += new System.Windows.Forms.SplitterEventHandler(this.splitContainer1_SplitterMoved);
			SetLanguageTicks();
			// Icons are tried in the startup folder in this order: logocs.ico, then
			// "<ApplicationName>.ico", then Logo.ico. If none of them exists, the icon from the
			// resources stays.
			if (File.Exists(Application.StartupPath + @"\logocs.ico"))
			{
				this.Icon = new Icon(Application.StartupPath + @"\logocs.ico");
			}
			else if (File.Exists(Application.StartupPath + @"\" + COEMLocalizer.ApplicationName + ".ico"))
			{
				this.Icon = new Icon(Application.StartupPath + @"\" + COEMLocalizer.ApplicationName + ".ico");
			}
			else if (File.Exists(Application.StartupPath + @"\Logo.ico"))
			{
				this.Icon = new Icon(Application.StartupPath + @"\Logo.ico");
			}

			SetToolboxVisibility(false);
			SetEmptyState();

			// SetEmptyState has already set the caption through FileName; this line replaces it
			// with the caption plus a freeware suffix when that license applies.
			this.Text = COEMLocalizer.ApplicationCaption;
			if (License.IsFreeware)
				this.Text += " - Freeware";
			tsmiAbout.Text = tsmiAbout.Text.Replace("SimpleCoverSheet", COEMLocalizer.ApplicationCaption);
			// Registers the form as an application message filter, so PreFilterMessage sees key
			// messages meant for any control and Escape can cancel a pending insert anywhere in
			// the window.
			Application.AddMessageFilter(this);
		}

		public MainForm(String fileName)
			: this()
		{
			if (fileName != null)
			{
				try
				{
					if (fileName.Contains("http://"))
					{
						WebClient client = new WebClient();
						string tempFile = Path.GetTempFileName() + XML_FILE_EXTENSION;
						client.DownloadFile(fileName, tempFile);
						m_bSwitchToUserMode = LoadCoversheet(tempFile);
					}
					else
					{
						m_bSwitchToUserMode = LoadCoversheet(fileName);
					}
				}
				catch (Exception ex)
				{
					ExceptionProcessor.Process(new ApplicationException(string.Format(Localizer.Error_CouldNotOpenFile, fileName), ex));
				}
			}
			else
				m_bSwitchToUserMode = false;
		}

		public CDesignerHostControl CsdCoverSheetDesigner
		{
			get
			{
				return csdCoverSheetDesigner;
			}
			set
			{
				this.csdCoverSheetDesigner = value;
			}
		}

		/// <summary>
		/// Setting the name also rewrites the window caption: a path such as "C:\a\b.xcs" gives
		/// "&lt;caption&gt; - b.xcs", while null or empty gives just the caption. If
		/// Path.GetFileName throws, the error is reported and the caption is shown without a name.
		/// </summary>
		public string FileName
		{
			get { return m_sFileName; }
			private set
			{
				m_sFileName = value;
				string sFileName = string.Empty;
				if (!string.IsNullOrEmpty(m_sFileName))
				{
					try
					{
						sFileName = " - " + Path.GetFileName(m_sFileName);
					}
					catch (Exception ex)
					{
						ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
					}
				}
				Text = COEMLocalizer.ApplicationCaption + sFileName;
			}
		}

		public bool EditMenuVisible
		{
			set { m_emgEditMenu.Visible = value; }
			get { return m_emgEditMenu.Visible; }
		}

		public CUserModeBinder UserBinder
		{
			get { return m_userBinder; }
		}

		/// <summary>
		/// Checks run in this order: freeware warning, required fields, then a switch to user mode,
		/// which builds the binder. If the switch throws, the error is reported and printing is
		/// still attempted. When no binder exists, an error message is shown instead. The method
		/// needs a loaded coversheet, because CheckRequiredFields reads the designer's CoverSheet.
		/// </summary>
		public void PrintAllCoversheets()
		{
			if (License.FreewareWarning()) return;
			if (!CheckRequiredFields()) return;
			
			try
			{
				if (SharedProps.WorkMode != WorkMode.User)
				{
					SetMode(WorkMode.User);
				}
			}
			catch (Exception e)
			{
                ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, e));
			}
			try
			{
                if (m_userBinder == null)
                {
                    SCSLog.ShowError(Localizer.PrintingIsAvailableOnlyInUserMode);
                    return;
                }

				CPrintCoverSheet cPrintCoverSheet = new CPrintCoverSheet(m_userBinder);
               
				    cPrintCoverSheet.PrintAll();
				
			}
			catch (Exception e)
			{
				ExceptionProcessor.Process(new ApplicationException(Localizer.PrintError, e));
			}
		}

		/// <summary>
		/// Like PrintAllCoversheets, but the required-field check runs after the binder check, and
		/// the PDF goes to the path taken from CommandLine.Instance.PdfOutput.
		/// </summary>
		public void PrintPDF()
		{
			try
			{
				if (SharedProps.WorkMode != WorkMode.User)
				{
					SetMode(WorkMode.User);
				}
			}
			catch (Exception e)
			{
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, e));
			}
			try
			{
                if (m_userBinder == null)
                {
                    SCSLog.ShowError(Localizer.PrintingIsAvailableOnlyInUserMode);
                    return;
                }
				if (!CheckRequiredFields()) return;
				CPrintPDF cPrintPDF = new CPrintPDF(m_userBinder, CommandLine.Instance.PdfOutput);
				cPrintPDF.Print();
			}
			catch (Exception e)
			{
				ExceptionProcessor.Process(new ApplicationException(Localizer.PrintError, e));
			}
		}

		/// <summary>
		/// When both filters are left at scsNotSet, every CCoversheetFieldControl on the sheet is
		/// returned. Otherwise barcodes are matched on BarcodeType and labels on LabelType. For
		/// example, with FieldType X and LabelType scsNotSet, the result holds barcodes of type X
		/// plus labels whose LabelType is scsNotSet. Any exception, a null designer included,
		/// returns the list built up to that point.
		/// </summary>
		public List<CCoversheetFieldControl> ListFields(ESCSBarcodeType FieldType = ESCSBarcodeType.scsNotSet,
			ESCSLabelType LabelType = ESCSLabelType.scsNotSet)
		{
			List<CCoversheetFieldControl> cCoversheetFieldControls = new List<CCoversheetFieldControl>();
			try
			{
				foreach (Control cntrl in csdCoverSheetDesigner.CoverSheet.Controls)
				{
					CCoversheetFieldControl cCoverSheetFieldControl = cntrl as CCoversheetFieldControl;
					if (cCoverSheetFieldControl != null)
					{
						if (FieldType == ESCSBarcodeType.scsNotSet && LabelType == ESCSLabelType.scsNotSet)
						{
							cCoversheetFieldControls.Add(cCoverSheetFieldControl);
						}
						else if (cCoverSheetFieldControl is CBarcodeControl)
						{
							if (((CBarcodeControl) cCoverSheetFieldControl).BarcodeType == FieldType)
							{
								cCoversheetFieldControls.Add(cCoverSheetFieldControl);
							}
						}
						else if (cCoverSheetFieldControl is CLabelControl)
						{
							if (((CLabelControl) cCoverSheetFieldControl).LabelType == LabelType)
							{
								cCoversheetFieldControls.Add(cCoverSheetFieldControl);
							}
						}
					}
				}
			}
			catch
			{ }
			return cCoversheetFieldControls;
		}

		/// <summary>
		/// Stores the print flags before ShowDialog, because MainForm_Load reads them when the
		/// dialog loads and prints straight away.
		/// </summary>
		public void ShowForm(bool to_print, bool to_pdf = false)
		{
			m_print = to_print;
			m_pdf = to_pdf;

			ShowDialog();
		}

		/// <summary>
		/// Returns true without a prompt when the sheet is already logged in or has a null or empty
		/// password. Otherwise it shows frmDesignPassword, and only DialogResult.OK grants access.
		/// </summary>
		private bool DesignModeCheck()
		{
			CCoversheet c = csdCoverSheetDesigner.CoverSheet;
			bool rightPassword = false;
			if (c.LoggedIn)
			{
				rightPassword = true;
			}
			else if (c.Password == "" || c.Password == null)
			{
				rightPassword = true;
			}
			else if (c.Password != "" || c.Password != null)
			{
				frmDesignPassword frmDesignPassword = new frmDesignPassword(c);
				if (DialogResult.OK == frmDesignPassword.ShowDialog())
				{
					rightPassword = true;
				}
			}
			return rightPassword;
		}

		/// <summary>
		/// The wait cursor appears only when leaving another mode. SetMode(Design) still runs after
		/// a passed password check even if design mode is already active, which links the designer
		/// events again.
		/// </summary>
		private void DesignMode_Click(object sender, EventArgs e)
		{
			try
			{
				if (SharedProps.WorkMode != WorkMode.Design)
				{
					Cursor.Current = Cursors.WaitCursor;
				}
				if (DesignModeCheck() == true)
				{
					SetMode(WorkMode.Design);
				}
			}
			catch (Exception ex)
			{
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
			}
			finally
			{
				Cursor.Current = Cursors.Default;
			}
		}

		/// <summary>
		/// No password is asked when going to user mode; SetMode runs only when the mode actually
		/// changes.
		/// </summary>
		private void UserMode_Click(object sender, EventArgs e)
		{
			try
			{
				Cursor.Current = Cursors.WaitCursor;
				if (SharedProps.WorkMode != WorkMode.User)
				{
					SetMode(WorkMode.User);
				}
			}
			catch (Exception ex)
			{
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
			}
			finally
			{
				Cursor.Current = Cursors.Default;
			}
		}

		private void tsmiAbout_Click(object sender, EventArgs e)
		{
			try
			{
				frmAbout frmAbout = new frmAbout();
				frmAbout.ShowDialog();
				frmAbout.Close();
			}
			catch (Exception exception)
			{
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, exception));
			}
		}

		/// <summary>
		/// Passes true so that a sheet made from a template stays in design mode after the template
		/// wizard.
		/// </summary>
		private void tbtnNew_Click(object sender, EventArgs e)
		{
			try
			{
				AddNewCoversheet(true);
			}
			catch (Exception ex)
			{
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_CouldNotCreateCoversheet, ex));
			}
		}

		private void tsmiNew_Click(object sender, EventArgs e)
		{
			try
			{
				AddNewCoversheet(true);
			}
			catch (Exception ex)
			{
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_CouldNotCreateCoversheet, ex));
			}
		}

		/// <summary>
		/// The toolbar button and the menu item both call InsertCoversheetField with the same type;
		/// only the error text differs between label and barcode.
		/// </summary>
		private void tbtnInsertLabel_Click(object sender, EventArgs e)
		{
			try
			{
				InsertCoversheetField(typeof(CLabelControl));
			}
			catch (Exception exception)
			{
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_ErrorWhileInsertingLabel, exception));
			}
		}

		private void tsmiInsertLabel_Click(object sender, EventArgs e)
		{
			try
			{
				InsertCoversheetField(typeof(CLabelControl));
			}
			catch (Exception exception)
			{
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_ErrorWhileInsertingLabel, exception));
			}
		}

		private void tbtnInsertBarcode_Click(object sender, EventArgs e)
		{
			try
			{
				InsertCoversheetField(typeof(CBarcodeControl));
			}
			catch (Exception exception)
			{
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_ErrorWhileInsertingBarcode, exception));
			}
		}

		private void tsmiInsertBarcode_Click(object sender, EventArgs e)
		{
			try
			{
				InsertCoversheetField(typeof(CBarcodeControl));
			}
			catch (Exception exception)
			{
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_ErrorWhileInsertingBarcode, exception));
			}
		}

		private void tsmiClose_Click(object sender, EventArgs e)
		{
			try
			{
				CloseCoversheet();
			}
			catch (Exception exception)
			{
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, exception));
			}
		}

		/// <summary>
		/// Saves to the current FileName, or falls back to Save As when there is none.
		/// </summary>
		private void tsmiSave_Click(object sender, EventArgs e)
		{
			try
			{
				SaveCoversheetToDefaultFile();
			}
			catch (Exception exception)
			{
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_ErrorWhileSavingCoversheetToFile, exception));
			}
		}

		/// <summary>
		/// The current name is only a starting value for the dialog; the file is written under
		/// whatever name the user confirms.
		/// </summary>
		private void tsmiSaveToFile_Click(object sender, EventArgs e)
		{
			try
			{
				SaveCoversheetToFileAs(FileName);
			}
			catch (Exception exception)
			{
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_ErrorWhileSavingCoversheetToFile, exception));
			}
		}

		/// <summary>
		/// Handler for the toolbar Save button; it behaves like the menu Save but shows a wait
		/// cursor.
		/// </summary>
		private void toFileToolStripMenuItem_Click(object sender, EventArgs e)
		{
			try
			{
				Cursor.Current = Cursors.WaitCursor;
				SaveCoversheetToDefaultFile();
			}
			catch (Exception ex)
			{
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_ErrorWhileSavingCoversheetToFile, ex));
			}
			finally
			{
				Cursor.Current = Cursors.Default;
			}
		}

		/// <summary>
		/// Close raises FormClosing, where unsaved changes can still cancel the exit.
		/// </summary>
		private void tsmiExit_Click(object sender, EventArgs e)
		{
			Close();
		}

		private void tsmiOpenFromFile_Click(object sender, EventArgs e)
		{
			try
			{
				LoadCoversheet();
			}
			catch (Exception exception)
			{
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, exception));
			}
		}

		private void tbtnOpenFromFile_Click(object sender, EventArgs e)
		{
			try
			{
				LoadCoversheet();
			}
			catch (Exception exception)
			{
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, exception));
			}
		}

		private void tsmiTemplatesManager_Click(object sender, EventArgs e)
		{
			try
			{
				frmTemplatesManager frmTemplatesManager = new frmTemplatesManager();
				frmTemplatesManager.ShowDialog();
			}
			catch (Exception exception)
			{
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, exception));
			}
		}

		/// <summary>
		/// The format buttons do nothing when no designer exists; SetFormatButtonsState controls
		/// which of them are enabled.
		/// </summary>
		private void tbtnBringToFront_Click(object sender, EventArgs e)
		{
			if (csdCoverSheetDesigner != null)
			{
				csdCoverSheetDesigner.BringControlToFront();
			}
		}

		private void tbtnSendToBack_Click(object sender, EventArgs e)
		{
			if (csdCoverSheetDesigner != null)
			{
				csdCoverSheetDesigner.SendControlToBack();
			}
		}

		private void tbtnAlignHorizontal_Click(object sender, EventArgs e)
		{
			if (csdCoverSheetDesigner != null)
			{
				csdCoverSheetDesigner.CenterControlsHorizontaly();
			}
		}

		private void tbtnAlignVertical_Click(object sender, EventArgs e)
		{
			if (csdCoverSheetDesigner != null)
			{
				csdCoverSheetDesigner.CenterControlsVerticaly();
			}
		}

		private void tbtnAlignTop_Click(object sender, EventArgs e)
		{
			if (csdCoverSheetDesigner != null)
			{
				csdCoverSheetDesigner.AlignControlsTop();
			}
		}

		private void tbtnAlignLeft_Click(object sender, EventArgs e)
		{
			if (csdCoverSheetDesigner != null)
			{
				csdCoverSheetDesigner.AlignControlsLeft();
			}
		}

		private void tbtnAlignRight_Click(object sender, EventArgs e)
		{
			if (csdCoverSheetDesigner != null)
			{
				csdCoverSheetDesigner.AlignControlsRight();
			}
		}

		private void tbtnAlignBottom_Click(object sender, EventArgs e)
		{
			if (csdCoverSheetDesigner != null)
			{
				csdCoverSheetDesigner.AlignControlsBottom();
			}
		}

		/// <summary>
		/// A click on any toolbar strip, or on the main menu strip, calls UndoAdding, so a chosen
		/// barcode or label tool is disarmed when the user turns to another command.
		/// </summary>
		private void tsOpenSave_Click(object sender, EventArgs e)
		{
			UndoAdding();
		}

		private void tsMain_Click(object sender, EventArgs e)
		{
			UndoAdding();
		}

		private void tsFormat_Click(object sender, EventArgs e)
		{
			UndoAdding();
		}

		private void msMainMenu_Click(object sender, EventArgs e)
		{
			UndoAdding();
		}


		/// <summary>
		/// Stores SplitterDistance as PropertyGridAreaWidth only while Panel2 is shown, and
		/// MainForm_Load restores the stored value. The user panel is repainted so it follows the
		/// new width.
		/// </summary>
		private void splitContainer1_SplitterMoved(object sender, SplitterEventArgs e)
		{
			if (!splitContainer1.Panel2Collapsed)
			{
				CConfiguration.Instance.PropertyGridAreaWidth = splitContainer1.SplitterDistance;
			}
			if (m_userBinder != null)
			{
				m_userBinder.Panel.Refresh();
			}
		}

		#region Form Events

		/// <summary>
		/// Window bounds are read from the "SimpleCoverSheet2\Window" settings. The defaults are
		/// 90% of the primary screen, centred: on 1920x1080 that gives width 1728, height 972, left
		/// 96 and top 54. The left and top defaults use the width and height already read, so a
		/// stored width of 1000 gives a default left of 460.
		/// </summary>
		private void MainForm_Load(object sender, EventArgs e)
		{
			if (WindowState != FormWindowState.Maximized)
			{
				var width = Convert.ToInt32(RegSettings.Instance.CUGetStringSetting("SimpleCoverSheet2", "Window", "width",
					((int)(Screen.PrimaryScreen.Bounds.Width * 0.9)).ToString()));
				var height = Convert.ToInt32(RegSettings.Instance.CUGetStringSetting("SimpleCoverSheet2", "Window", "height",
					((int)(Screen.PrimaryScreen.Bounds.Height * 0.9)).ToString()));
				var left = Convert.ToInt32(RegSettings.Instance.CUGetStringSetting("SimpleCoverSheet2", "Window", "left",
					((Screen.PrimaryScreen.Bounds.Width - width) / 2).ToString()));
				var top = Convert.ToInt32(RegSettings.Instance.CUGetStringSetting("SimpleCoverSheet2", "Window", "top",
					((Screen.PrimaryScreen.Bounds.Height - height) / 2).ToString()));

				// Stored bounds can be out of date when screens change; GetUsableWindowBounds
				// enforces a minimum size and keeps the title bar reachable.
				Bounds = GetUsableWindowBounds(new Rectangle(left, top, width, height));
			}

			splitContainer1.SplitterDistance = CConfiguration.Instance.PropertyGridAreaWidth;

			// Requests to print or export start here, while the form loads, and return before the
			// user-mode rebuild below.
			if (m_print && m_pdf)
			{
				this.PrintPDF();
				return;
			}

			if (m_print)
			{
				this.PrintAllCoversheets();
				return;
			}

			// LoadCoversheet has already built a user panel during construction. Switching to
			// design removes that panel and closes its binder, and switching back builds a new one
			// now that the form is loading.
			if (m_bSwitchToUserMode)
			{
				SetMode(WorkMode.Design);
				SetMode(WorkMode.User);
			}
		}

		/// <summary>
		/// The close is cancelled unless CheckBeforeCloseCoversheet returns true. If that call
		/// throws, the flag stays false, so the close is cancelled after the error is reported.
		/// </summary>
		private void MainForm_FormClosing(object sender, FormClosingEventArgs e)
		{
			var dialogResult = false;
			try
			{
				dialogResult = CheckBeforeCloseCoversheet();
			}
			catch (Exception ex)
			{
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
			}
			e.Cancel = (dialogResult == false);
		}

		#endregion

		#region CSD events

		/// <summary>
		/// Ignored while m_bHandleEvents is cleared, for example during SetMode, loading or grid
		/// updates. Otherwise it marks the sheet changed and refreshes the grid so it shows the new
		/// values.
		/// </summary>
		private void CoversheetChanged(object sender, PropertyChangedEventArgs e)
		{
			if (m_bHandleEvents && csdCoverSheetDesigner != null && csdCoverSheetDesigner.CoverSheet != null)
			{
				SetChangedState();
				pgProperties.Refresh();
			}
		}

		/// <summary>
		/// Copies the designer's selection into the grid and the combo with the guard cleared, so
		/// cboControls_SelectedIndexChanged doesn't push the same selection back. The combo shows
		/// the primary selection only when exactly one component is selected. SetFormatButtonsState
		/// runs even when the service is null, and in that case it hides the format toolbar.
		/// </summary>
		private void SelectionService_SelectionChanged(object sender, EventArgs e)
		{
			if (csdCoverSheetDesigner == null)
			{
				return;
			}
			var service = csdCoverSheetDesigner.GetService(typeof(ISelectionService)) as ISelectionService;

			if (service != null)
			{
				var handleEvents = m_bHandleEvents;

				try
				{
					m_bHandleEvents = false;

					pgProperties.SelectedObjects = (object[])service.GetSelectedComponents();
					if (service.SelectionCount == 1)
					{
						cboControls.SelectedItem = service.PrimarySelection;
					}
					else
					{
						cboControls.SelectedItem = null;
					}
					if (pgProperties.SelectedObject != null && pgProperties.SelectedGridItem != null &&
							pgProperties.SelectedGridItem.Parent != null)
					{
						// Looks for the selected object's Font property among the siblings of the
						// current grid item and expands it when it can be expanded, so font
						// details show without an extra click.
						PropertyDescriptor descriptor = TypeDescriptor.GetProperties(pgProperties.SelectedObject)["Font"];
						foreach (GridItem gridItem in pgProperties.SelectedGridItem.Parent.GridItems)
						{
							if (gridItem.PropertyDescriptor == descriptor && gridItem.Expandable)
							{
								gridItem.Expanded = true;
							}
						}
					}
				}
				catch (Exception ex)
				{
                    ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
				}
				finally
				{
					m_bHandleEvents = handleEvents;
				}
			}
			SetFormatButtonsState(service);
		}

		/// <summary>
		/// Detaches the designer events, then disposes the designer, which returns the form to the
		/// empty state.
		/// </summary>
		private void csdCoverSheetDesigner_CoversheetClosed(object sender, EventArgs e)
		{
			RemoveCoversheetLink();
			RemoveDesignerControl();
		}

		/// <summary>
		/// Keeps the insert buttons' check marks in step with the designer's chosen tool, comparing
		/// by full type name "Namespace.Name". When no tool is chosen, both buttons are unchecked.
		/// </summary>
		private void csdCoverSheetDesigner_SelectedToolboxItemChanged(object sender, EventArgs e)
		{
			if (csdCoverSheetDesigner!=null)
			{
				tbtnInsertLabel.Checked = false;
				tbtnInsertBarcode.Checked = false;
				if (csdCoverSheetDesigner.SelectedToolboxItem != null)
				{
					if (csdCoverSheetDesigner.SelectedToolboxItem.TypeName == typeof(CBarcodeControl).Namespace + "." + typeof(CBarcodeControl).Name)
					{
						tbtnInsertBarcode.Checked = true;
					}
					else if (csdCoverSheetDesigner.SelectedToolboxItem.TypeName == typeof(CLabelControl).Namespace + "." + typeof(CLabelControl).Name)
					{
						tbtnInsertLabel.Checked = true;
					}
				}
			}
		}
		
		#endregion

		#region State control

		/// <summary>
		/// Hides every command that needs a sheet and collapses the property panel, leaving only
		/// the empty designer area. Setting FileName to empty also resets the caption.
		/// </summary>
		private void SetEmptyState()
		{
			FileName = string.Empty;

			tsMain.Visible = false;
			tbtnSave.Enabled =
				tbtnSavePdf.Enabled =
				tbtnPrint.Enabled =
				tbtnIndexFile.Enabled = false;
			tsmiMode.Visible = false;
			tsmiInsert.Visible = false;
			tsmiSave.Visible = false;
			tsmiSaveAs.Visible = false;
			tsmiSaveAsPdf.Visible = false;
			tsmiIndexFile.Visible = false;
			tsmiPrint.Visible = false;
			tsmiClose.Visible = false;
			tsmiFirstSplitter.Visible = false;
			tsmiSecondSplitter.Visible = false;
			EditMenuVisible = false;
			SetToolboxVisibility(false);

			splitContainer1.Visible = true;
			splitContainer1.Panel1Collapsed = false;
			splitContainer1.Panel2Collapsed = true;
			m_bIsEmpty = true;
			SetFormatPanelVisibility();
		}

		/// <summary>
		/// LockWindowUpdate with the form handle stops repainting while many items change, and the
		/// finally block releases it with IntPtr.Zero even if an exception occurs. The splitter is
		/// pushed to at least three quarters of the form width; with a width of 1200, a distance
		/// below 900 becomes 900.
		/// </summary>
		private void SetCoverSheetState()
		{
			try
			{
				CUtils.LockWindowUpdate(this.Handle);
				tsMain.Visible = true;
				tsmiMode.Visible = true;
				tsmiInsert.Visible = true;
				tsmiSave.Visible = true;
				tsmiSaveAs.Visible = true;
				tsmiSaveAsPdf.Visible = true;
				tsmiIndexFile.Visible = true;
				tsmiPrint.Visible = true;
				tsmiClose.Visible = true;
				tsmiFirstSplitter.Visible = true;
				tsmiSecondSplitter.Visible = true;

				if (splitContainer1.SplitterDistance < this.Width * 3 / 4)
				{
					splitContainer1.SplitterDistance = this.Width * 3 / 4;
				}

				splitContainer1.Panel2Collapsed = false;
				m_bIsEmpty = false;
				// Print, PDF and index are disabled here; SetModeState enables them again when
				// user mode is entered, which is why callers run SetMode after this method.
				tsmiPrint.Enabled = false;
				tbtnPrint.Enabled = false;
				tsmiSaveAsPdf.Enabled = false;
				tbtnSavePdf.Enabled = false;
				tbtnIndexFile.Enabled = false;
				SetFormatPanelVisibility();
			}
			finally 
			{
				CUtils.LockWindowUpdate(IntPtr.Zero);
			}
		}

		/// <summary>
		/// Only Save is disabled; Save As and the output commands keep their state.
		/// </summary>
		private void SetUnchangedState()
		{
			tsmiSave.Enabled = false;
			tbtnSave.Enabled = false;
			m_bCoversheetChanged = false;
		}

		/// <summary>
		/// Enables saving and the output commands, and sets the flag that triggers the save prompt.
		/// </summary>
		private void SetChangedState()
		{
			tsmiSave.Enabled = true;
			tbtnSave.Enabled = true;
			tsmiSaveAs.Enabled = true;
			tsmiSaveAsPdf.Enabled = true;
			tbtnSavePdf.Enabled = true;
			tbtnIndexFile.Enabled = true;
			tsmiIndexFile.Enabled = true;
			m_bCoversheetChanged = true;
		}

		/// <summary>
		/// In design mode the designer switches before LinkCoversheet attaches the handlers, and
		/// then the user panel is removed. In user mode the handlers are detached first, so user
		/// input doesn't mark the sheet changed, and ShowUserPanel then builds the binder. Event
		/// handling is off for the whole switch. csdCoverSheetDesigner must exist.
		/// </summary>
		private void SetMode(WorkMode workMode)
		{
			var oldHandleEvents = m_bHandleEvents;
			CUtils.LockWindowUpdate(this.Handle);
			try
			{
				m_bHandleEvents = false;
				SharedProps.WorkMode = workMode;
				m_wmWorkMode = workMode;
				if (workMode == WorkMode.Design)
				{
					tsmiUserMode.Checked = tbtnUserMode.Checked = false;
					tsmiDesignMode.Checked = tbtnDesignMode.Checked = true;
					fillOrderToolStripMenuItem.Visible = true;

					csdCoverSheetDesigner.SetMode(workMode);
					LinkCoversheet();
					RemoveUserPanel();
				}
				else
				{
					tsmiDesignMode.Checked = tbtnDesignMode.Checked = false;
					tsmiUserMode.Checked = tbtnUserMode.Checked = true;
					fillOrderToolStripMenuItem.Visible = false;

					RemoveCoversheetLink();
					csdCoverSheetDesigner.SetMode(workMode);
					ShowUserPanel();
				}
				SetModeState();
			}
			finally
			{
				CUtils.LockWindowUpdate(IntPtr.Zero);
				m_bHandleEvents = oldHandleEvents;
			}
		}

		/// <summary>
		/// Insert commands are enabled only in design mode, and print, PDF and index only in user
		/// mode.
		/// </summary>
		private void SetModeState()
		{
			bool designStates = SharedProps.WorkMode == WorkMode.Design;
			//Barcode button state
			tsmiInsertBarcode.Enabled = designStates;
			tsmiInsertLabel.Enabled = designStates;
			SetFormatPanelVisibility();
			tbtnInsertBarcode.Enabled = designStates;
			//Label button state
			tbtnInsertLabel.Enabled = designStates;
			//Save pdf
			tsmiPrint.Enabled = tbtnPrint.Enabled = !designStates;
			tsmiSaveAsPdf.Enabled = tbtnSavePdf.Enabled = !designStates;
			tsmiIndexFile.Enabled = tbtnIndexFile.Enabled = !designStates;
		}

		/// <summary>
		/// The format toolbar is shown only in design mode with a sheet open, and only when the
		/// designer holds at least one Control component other than the sheet itself. In that case
		/// the button states are refreshed from the current selection.
		/// </summary>
		private void SetFormatPanelVisibility()
		{
			if (m_wmWorkMode == WorkMode.Design && !m_bIsEmpty)
			{
				if (csdCoverSheetDesigner != null)
				{
					var hasControl = false;
					foreach (IComponent component in csdCoverSheetDesigner.Components)
					{
						if (csdCoverSheetDesigner.CoverSheet != component && component is Control)
						{
							hasControl = true;
							break;
						}
					}
					this.tsFormat.Visible = hasControl;
					if (hasControl)
					{
						var selectionService = csdCoverSheetDesigner.GetService(typeof(ISelectionService)) as ISelectionService;
						SetFormatButtonsState(selectionService);
					}
				}
			}					
			else
			{
				tsFormat.Visible = false;
			}
		}

		/// <summary>
		/// Checks exactly one of the three fill-order items. Any value other than PerPage or
		/// PerElement checks Manual.
		/// </summary>
		public void SetFillOrder()
		{
			switch (csdCoverSheetDesigner.FillOrder)
			{
			    case FillOrder.PerPage:
				    oneRecordPerElementToolStripMenuItem.Checked = false;
				    oneRecordPerPageToolStripMenuItem.Checked = true;
				    manualToolStripMenuItem.Checked = false;
				    break;
			    case FillOrder.PerElement:
				    oneRecordPerElementToolStripMenuItem.Checked = true;
				    oneRecordPerPageToolStripMenuItem.Checked = false;
				    manualToolStripMenuItem.Checked = false;
				    break;
			    default:
				    oneRecordPerElementToolStripMenuItem.Checked = false;
				    oneRecordPerPageToolStripMenuItem.Checked = false;
				    manualToolStripMenuItem.Checked = true;
				    break;
			}
		}

		/// <summary>
		/// Hides the property grid and puts a new CUserModePanel in the navigation area. If
		/// building it throws OperationCanceledException, the form returns to design mode without a
		/// message; other exceptions are reported first. When this runs inside SetMode(User), the
		/// nested SetMode(Design) sets the shared mode, and the outer SetModeState then reads that
		/// mode.
		/// </summary>
		public void ShowUserPanel(bool showResetBinding = false)
		{
			try
			{
				this.pnlProperties.Visible = false;
				CUserModePanel panel = new CUserModePanel(showResetBinding);
				panel.Dock = DockStyle.Fill;
				// The panel replaces whatever is in the navigation area. The binder is built last,
				// against the sorted controls. The panel it replaces is disposed here, on the UI thread.
				while (this.pnlNavigation.Controls.Count > 0)
					this.pnlNavigation.Controls[0].Dispose();
				this.pnlNavigation.Controls.Add(panel);
				CCoversheet coversheet = csdCoverSheetDesigner.CoverSheet;
				coversheet.SortControls();
				m_userBinder = new CUserModeBinder(coversheet, panel);
			}
			catch (OperationCanceledException) { SetMode(WorkMode.Design); }
			catch (Exception ex)
			{
				ExceptionProcessor.Process(ex);
				SetMode(WorkMode.Design);
			}
		}

		/// <summary>
		/// Acts only when the navigation panel holds exactly one control and it is a
		/// CUserModePanel. It disposes the panel, closes the binder, sets it to null and shows the
		/// property grid again.
		/// </summary>
		public void RemoveUserPanel()
		{
			if (this.pnlNavigation.Controls.Count == 1
					&& this.pnlNavigation.Controls[0] is CUserModePanel)
			{
				this.pnlNavigation.Controls[0].Dispose();
				if (m_userBinder != null)
				{
					m_userBinder.Close();
					m_userBinder = null;
				}
				this.pnlProperties.Visible = true;
			}
		}

		/// <summary>
		/// When the sheet itself or any non-Control component is selected, every format button is
		/// disabled. One selected control enables bring-to-front, send-to-back and centring. Two or
		/// more enable centring and the four edge alignments. A null service hides the toolbar.
		/// </summary>
		private void SetFormatButtonsState(ISelectionService selectionService)
		{
			if (tsFormat.Visible)
			{
				if (selectionService == null)
				{
					tsFormat.Visible = false;
					return;
				}
				var hasOtherComponet = false;
				var anyComponentsSelected = false;
				var moreThanOneComponentsSelected = false;
				var singleComponentSelected = false;

				if (selectionService.SelectionCount != 0 && !selectionService.GetComponentSelected(csdCoverSheetDesigner.CoverSheet))
				{
					foreach (object selectedObject in selectionService.GetSelectedComponents())
					{
						if (!(selectedObject is Control))
						{
							hasOtherComponet = true;
							break;
						}
					}
					if (!hasOtherComponet)
					{
						anyComponentsSelected = true;
						if (selectionService.SelectionCount > 1)
							moreThanOneComponentsSelected = true;
						else
							singleComponentSelected = true;
					}
				}
				tbtnAlignLeft.Enabled = tbtnAlignTop.Enabled 
																= tbtnAlignRight.Enabled 
																= tbtnAlignBottom.Enabled = moreThanOneComponentsSelected;
				tbtnAlignVertical.Enabled = tbtnAlignHorizontal.Enabled = anyComponentsSelected;
				tbtnSendToBack.Enabled = tbtnBringToFront.Enabled = singleComponentSelected;
			}
		}
		#endregion

		#region Coversheet's actions
		
		/// <summary>
		/// With unsaved changes, the save prompt runs first, and Cancel or a failed save stops
		/// here. A blank sheet is marked changed so it can be saved at once. A template with no
		/// coversheet shows an error. Cancelling a wizard that has pages leaves the template's
		/// sheet open but marks it unchanged. DesignMode chooses the final mode. Any exception
		/// removes the designer and returns to the empty state.
		/// </summary>
		private void AddNewCoversheet(bool DesignMode = false)
		{
			if (csdCoverSheetDesigner != null && csdCoverSheetDesigner.CoverSheet != null)
			{
				if (m_bCoversheetChanged)
				{
					if (!SaveChangesBeforeProceeding(Localizer.Common_CaptionNew))
					{
						return;
					}
				}
			}

			try
			{
				frmNewCoversheetOptions frmNewCoversheetOptions = new frmNewCoversheetOptions();
				if (DialogResult.OK == frmNewCoversheetOptions.ShowDialog())
				{
					if (frmNewCoversheetOptions.CreateOption == NewCoverSheetCreateOption.CreateNew)
					{
						CCoversheetOptions options = frmNewCoversheetOptions.CoversheetOptions;
						InitializeCoversheetDesigner();
						csdCoverSheetDesigner.CreateNewCoversheet(options);
						SetCoverSheetState();
						SetMode(WorkMode.Design);
						SetChangedState();
						SetFillOrder();
					}
					else 
					{
						CCoversheetTemplate template = frmNewCoversheetOptions.Template;
						if (template == null || template.Coversheet == null)
						{
							MessageBox.Show(Localizer.MainForm_WrongTemplate, Localizer.ApplicationCaption,
								MessageBoxButtons.OK, MessageBoxIcon.Error);
							return;
						}
						InitializeCoversheetDesigner();
						csdCoverSheetDesigner.SetCoversheetData(template.Coversheet, true);
						SetCoverSheetState();
						SetMode(WorkMode.Design);
						SetFillOrder();
						CTemplateWizard cTemplateWizard = new CTemplateWizard(template);
						if (cTemplateWizard.Pages.Count > 0)
						{
							if (cTemplateWizard.ShowDialog() == DialogResult.Cancel)
							{
								SetUnchangedState();
								return;
							}
						}
						if (DesignMode)
						{
							SetMode(WorkMode.Design);
						}
						else
						{
							SetMode(WorkMode.User);
						}
					}
					// A null name clears the caption suffix, so the next Save asks for a file
					// name.
					FileName = null;
				}
			}
			catch (Exception ex)
			{
				RemoveDesignerControl();
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
			}
		}

		/// <summary>
		/// Returns true when there is nothing to save, when the user answers No, or when the save
		/// succeeds. It returns false on Cancel or a failed save.
		/// </summary>
		private bool CheckBeforeCloseCoversheet()
		{
			if (csdCoverSheetDesigner != null && csdCoverSheetDesigner.CoverSheet != null && m_bCoversheetChanged)
			{
				if (!SaveChangesBeforeProceeding(Localizer.Common_CaptionClosing))
				{
					return false;
				}
			}
			return true;
		}

		/// <summary>
		/// Returns false only when the user cancels or the save fails. With no sheet open, it
		/// returns true without doing anything.
		/// </summary>
		public bool CloseCoversheet()
		{
			if (csdCoverSheetDesigner != null && csdCoverSheetDesigner.CoverSheet != null)
			{
				if (CheckBeforeCloseCoversheet())
				{
					csdCoverSheetDesigner.CloseCoversheet();
					SetUnchangedState();
					return true;
				}
				else return false;
			}
			return true;
		}

		/// <summary>
		/// Yes saves through SaveCoversheetToDefaultFile, where cancelling the file dialog counts
		/// as failure. No lets the caller go on without saving, and Cancel stops it.
		/// </summary>
		private bool SaveChangesBeforeProceeding(String dialogCaption)
		{
			bool allowToProceed = false;
			DialogResult result = MessageBox.Show(Localizer.Message_DoYouWantToSaveChanges,
				COEMLocalizer.ApplicationCaption, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question);
			if (result == DialogResult.Yes)
			{
				allowToProceed = SaveCoversheetToDefaultFile();
				if (allowToProceed)
				{
					SetUnchangedState();
				}
			}
			else if (result == DialogResult.No)
			{
				allowToProceed = true;
			}
			return allowToProceed;
		}

		/// <summary>
		/// Finds the toolbox item whose TypeName equals fieldType.ToString() and hands it to the
		/// designer as the chosen tool. The guard is set back to true in the finally block rather
		/// than to its earlier value.
		/// </summary>
		private void InsertCoversheetField(Type fieldType)
		{
			try
			{
				if (fieldType == null)
				{
					throw new ArgumentNullException("Field type could not be 'Null' value.");
				}
				var toolboxService = csdCoverSheetDesigner.GetService(typeof(IToolboxService))
														 as IToolboxService;
				if (toolboxService == null)
				{
					throw new InvalidOperationException("Could not get toolbox service.");
				}

				tbiToolboxItem = GetToolboxItem(fieldType, toolboxService);

				if (tbiToolboxItem == null)
				{
					throw new InvalidOperationException("Could not get toolbox item");
				}

				m_bHandleEvents = false;
				csdCoverSheetDesigner.SetSelectedToolboxItem(tbiToolboxItem);
			}
			catch (Exception ex)
			{
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
			}
			finally
			{
				m_bHandleEvents = true;
			}
		}

		/// <summary>
		/// For these non-generic types, Type.ToString gives "Namespace.Name", the same form
		/// compared in csdCoverSheetDesigner_SelectedToolboxItemChanged. The first match is
		/// returned, or null when none matches.
		/// </summary>
		private ToolboxItem GetToolboxItem(Type itemType, IToolboxService toolboxService)
		{
			foreach (ToolboxItem cntrl in toolboxService.GetToolboxItems())
			{
				if (cntrl != null && cntrl.TypeName == itemType.ToString())
				{
					return cntrl;
				}
			}
			return null;
		}
		#endregion

		#region Designer\CDesignerHostControl control

		/// <summary>
		/// Attaches the edit menu, the designer's closed and tool events, the sheet's
		/// PropertyChanged and the selection and component-change services, then fills the combo.
		/// The selection service is assumed to exist, because its PrimarySelection is read without
		/// a null check while the guard is down.
		/// </summary>
		private void LinkCoversheet()
		{
			if (csdCoverSheetDesigner == null)
			{
				return;
			}
			var host = csdCoverSheetDesigner.GetService(typeof(IDesignerHost)) as IDesignerHost;
			m_emgEditMenu.DesignerHost = host;
			m_emgEditMenu.Visible = true;
			csdCoverSheetDesigner.CoversheetClosed += csdCoverSheetDesigner_CoversheetClosed;
			csdCoverSheetDesigner.SelectedToolboxItemChanged += csdCoverSheetDesigner_SelectedToolboxItemChanged;
			var coversheet = csdCoverSheetDesigner.CoverSheet;
			if (coversheet != null)
			{
				coversheet.PropertyChanged += CoversheetChanged;
			}
			var service1 = csdCoverSheetDesigner.GetService(typeof(ISelectionService)) as ISelectionService;
			var service2 = csdCoverSheetDesigner.GetService(typeof(IComponentChangeService)) as IComponentChangeService;

			if (service1 != null)
			{
				service1.SelectionChanged += SelectionService_SelectionChanged;
			}

			if (service2 != null)
			{
				service2.ComponentAdded += ComponentChangedService_ComponentAdded;
				service2.ComponentRemoved += ComponentChangedService_ComponentRemoved;
				service2.ComponentRename += ComponentChangedService_ComponentRename;
			}
			InitializeControlsCombo();
			var handleEvents = m_bHandleEvents;
			m_bHandleEvents = false;
			try
			{
				cboControls.SelectedItem = service1.PrimarySelection;
				pgProperties.SelectedObject = service1.PrimarySelection;
			}
			finally
			{
				m_bHandleEvents = handleEvents;
			}
		}

		/// <summary>
		/// Detaches the edit menu and the sheet and service handlers so that user-mode activity
		/// doesn't reach the grid or mark the sheet changed. Errors during detaching are reported
		/// and not passed on.
		/// </summary>
		private void RemoveCoversheetLink()
		{
			if (csdCoverSheetDesigner == null)
			{
				return;
			}
			var service1 = csdCoverSheetDesigner.GetService(typeof(ISelectionService)) as ISelectionService;
			var service2 = csdCoverSheetDesigner.GetService(typeof(IComponentChangeService)) as IComponentChangeService;
			m_emgEditMenu.DesignerHost = null;
			try
			{
				var coversheet = csdCoverSheetDesigner.CoverSheet;
				if (coversheet != null)
				{
					coversheet.PropertyChanged -= CoversheetChanged;
				}
				if (service1 != null)
				{
					service1.SelectionChanged -= SelectionService_SelectionChanged;
				}
				if (service2 != null)
				{
					service2.ComponentAdded -= ComponentChangedService_ComponentAdded;
					service2.ComponentRemoved -= ComponentChangedService_ComponentRemoved;
					service2.ComponentRename -= ComponentChangedService_ComponentRename;
				}
			}
			catch (Exception ex)
			{
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
			}
		}

		/// <summary>
		/// The data source is set to null first so the list binds again from scratch. The Format
		/// handler is removed before it is added so repeated calls keep a single subscription.
		/// SelectedIndex -1 starts with no component shown as selected.
		/// </summary>
		private void InitializeControlsCombo()
		{
			try
			{
				cboControls.DataSource = null;
				// Mono reads DisplayMember through the first item's type, which fails on the other
				// component types (a data source before a label), so each item formats its own Name.
				cboControls.FormattingEnabled = true;
				cboControls.Format -= cboControls_Format;
				cboControls.Format += cboControls_Format;
				cboControls.DataSource = csdCoverSheetDesigner.Components;
				cboControls.SelectedIndex = -1;
				cboControls.SelectedIndexChanged += cboControls_SelectedIndexChanged;
			}
			catch (Exception ex)
			{
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_CouldNotInitializeControlsCombo, ex));
			}
		}

		/// <summary>
		/// Shows each component by its Name property read through TypeDescriptor. Items without a
		/// Name property keep the text the list control would normally show.
		/// </summary>
		private void cboControls_Format(object sender, ListControlConvertEventArgs e)
		{
			PropertyDescriptor name = TypeDescriptor.GetProperties(e.ListItem)["Name"];
			if (name != null)
				e.Value = Convert.ToString(name.GetValue(e.ListItem));
		}

		/// <summary>
		/// Sends the combo choice to the selection service only while the guard is set and an item
		/// is chosen; a null selection is ignored.
		/// </summary>
		private void cboControls_SelectedIndexChanged(object sender, EventArgs e)
		{
			if (m_bHandleEvents && csdCoverSheetDesigner != null)
			{
				var selectionService = csdCoverSheetDesigner.GetService(typeof(ISelectionService)) 
																		as ISelectionService;
				if (selectionService != null && cboControls.SelectedItem != null)
				{
					selectionService.SetSelectedComponents(new[] { cboControls.SelectedItem });
				}
			}
		}

		/// <summary>
		/// Binding the data source again refreshes the shown names. The earlier selected item is
		/// put back and the grid is refreshed to show the new name. A null component throws before
		/// any change is made.
		/// </summary>
		private void ComponentChangedService_ComponentRename(object sender, ComponentRenameEventArgs e)
		{
			if (e.Component == null)
			{
				throw new ArgumentNullException("Invalid ComponentRenameArgs were passed to MainForm.ComponentRename.");
			}
			if (csdCoverSheetDesigner != null)
			{
				try
				{
					m_bHandleEvents = false;
					object selectedItem = cboControls.SelectedItem;
					cboControls.DataSource = csdCoverSheetDesigner.Components;
					cboControls.SelectedItem = selectedItem;
					pgProperties.Refresh();
				}
				catch (Exception ex)
				{
					ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
				}
				finally
				{
					m_bHandleEvents = true;
				}
			}
		}

		/// <summary>
		/// Binds the list again without the selection guard, re-checks whether the format toolbar
		/// still has controls to act on, and marks the sheet changed.
		/// </summary>
		private void ComponentChangedService_ComponentRemoved(object sender, ComponentEventArgs e)
		{
			if (e.Component == null)
			{
				throw new ArgumentNullException("Invalid ComponentEventArgs were passed to MainForm.Componentremoved.");
			}
			if (csdCoverSheetDesigner != null)
			{
				cboControls.DataSource = csdCoverSheetDesigner.Components;
				SetFormatPanelVisibility();
				SetChangedState();
			}
		}

		/// <summary>
		/// The list is bound again under the guard so the index changes during binding don't alter
		/// the designer selection. Setting SelectedItem afterwards, with the guard back on, passes
		/// the new component to the selection service.
		/// </summary>
		private void ComponentChangedService_ComponentAdded(object sender, ComponentEventArgs e)
		{
			if (e.Component == null)
			{
				throw new ArgumentNullException("Invalid ComponentEventArgs were passed to MainForm.ComponentAdded.");
			}
			try
			{
				if (csdCoverSheetDesigner != null)
				{
					m_bHandleEvents = false;
					try
					{
						cboControls.DataSource = csdCoverSheetDesigner.Components;
					}
					finally
					{
						m_bHandleEvents = true;
					}
					cboControls.SelectedItem = e.Component;
					SetFormatPanelVisibility();
				}
			}
			catch (Exception ex)
			{
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_CouldNotInitializeControlsCombo, ex));
			}
		}

		/// <summary>
		/// Clears the designer area, unhooks and disposes the designer, and forgets the chosen
		/// tool, then returns the window to the empty state. With no designer present it does
		/// nothing.
		/// </summary>
		private void RemoveDesignerControl()
		{
			if (csdCoverSheetDesigner == null)
			{
				return;
			}
			splitContainer1.Panel1.Controls.Clear();
			csdCoverSheetDesigner.PropertyChanged -= CoversheetChanged;
			csdCoverSheetDesigner.Dispose();
			csdCoverSheetDesigner = null;
			tbiToolboxItem = null;
			SetEmptyState();
		}

		private void SetToolboxVisibility(bool visible)
		{
			if (csdCoverSheetDesigner != null)
			{
				csdCoverSheetDesigner.SetToolboxVisibility(visible);
			}
		}

		/// <summary>
		/// Only acts while the designer is in its adding state; clearing the chosen toolbox item
		/// disarms the pending insert.
		/// </summary>
		private void UndoAdding()
		{
			if (csdCoverSheetDesigner != null && csdCoverSheetDesigner.ControlAddingState)
			{
				csdCoverSheetDesigner.SetSelectedToolboxItem(null);
			}
		}

		/// <summary>
		/// Replaces the designer area with a new CDesignerHostControl. Because Dock is Fill, the
		/// panel's layout sets the final size. PropertyChanged is hooked here and unhooked in
		/// RemoveDesignerControl.
		/// </summary>
		private void InitializeCoversheetDesigner()
		{
			splitContainer1.Panel1.Controls.Clear();
			csdCoverSheetDesigner = new CDesignerHostControl();
			splitContainer1.Panel1.Controls.Add(csdCoverSheetDesigner);
			csdCoverSheetDesigner.Dock = DockStyle.Fill;
			csdCoverSheetDesigner.Location = new Point(0, 0);
			csdCoverSheetDesigner.Name = "csdCoverSheetDesigner";
			csdCoverSheetDesigner.Size = new Size(558, 472);
			csdCoverSheetDesigner.TabIndex = 0;
			csdCoverSheetDesigner.PropertyChanged += CoversheetChanged;
		}
		#endregion

		#region Other stuff

		/// <summary>
		/// Checks run in this order: binder present, required fields, then the binder's own
		/// CanPrint. After a successful print, the user panel is reset.
		/// </summary>
		private void PrintClick(object sender, EventArgs e)
		{
			try
			{
				if (m_userBinder == null)
				{
					SCSLog.ShowError(Localizer.PrintingIsAvailableOnlyInUserMode);
					return;
				}
				// A required field left empty stops printing, as it stops every other output.
				if (!CheckRequiredFields()) return;
				CPrintCoverSheet cPrintCoverSheet = new CPrintCoverSheet(m_userBinder);
				if (m_userBinder.CanPrint())
				{
					cPrintCoverSheet.Print();
					m_userBinder.Panel.Reset();
				}
				else
				{
					MessageBox.Show("The proper values have not been entered or selected for the coversheet.  Please correct these values before printing.", "Invalid Coversheet Values");
				}
			}
			catch (Exception ex)
			{
				ExceptionProcessor.Process(new ApplicationException(Localizer.PrintError, ex));
			}
		}

		/// <summary>
		/// Saves the configuration, then the window bounds under the same keys that MainForm_Load
		/// reads. When the window is maximised or minimised, RestoreBounds stores its normal size
		/// instead. A zero or negative size is not saved.
		/// </summary>
		private void MainFormClosed(object sender, FormClosedEventArgs e)
		{
			try
			{
				CConfiguration.Instance.Save();
			}
			catch (Exception ex)
			{
				ExceptionProcessor.Process(ex);
			}
			Rectangle windowBounds = WindowState == FormWindowState.Normal ? Bounds : RestoreBounds;
			if (windowBounds.Width > 0 && windowBounds.Height > 0)
			{
				RegSettings.Instance.CUSetStringSetting("SimpleCoverSheet2", "Window", "width", windowBounds.Width.ToString());
				RegSettings.Instance.CUSetStringSetting("SimpleCoverSheet2", "Window", "height", windowBounds.Height.ToString());
				RegSettings.Instance.CUSetStringSetting("SimpleCoverSheet2", "Window", "left", windowBounds.Left.ToString());
				RegSettings.Instance.CUSetStringSetting("SimpleCoverSheet2", "Window", "top", windowBounds.Top.ToString());
			}
		}

		/// <summary>
		/// Bounds of at least 640x480 with a reachable title bar are kept as they are. Other bounds
		/// are limited to the nearest screen's working area. Example: 500x300 at (-2000, 50) on a
		/// 1920x1040 area becomes 640x480, X = max(0, min(-2000, 1280)) = 0 and Y = max(0, min(50,
		/// 560)) = 50.
		/// </summary>
		private static Rectangle GetUsableWindowBounds(Rectangle bounds)
		{
			if (bounds.Width >= 640 && bounds.Height >= 480 && IsTitleBarReachable(bounds))
			{
				return bounds;
			}
			Rectangle workingArea = Screen.FromRectangle(bounds).WorkingArea;
			bounds.Width = Math.Min(Math.Max(bounds.Width, 640), workingArea.Width);
			bounds.Height = Math.Min(Math.Max(bounds.Height, 480), workingArea.Height);
			bounds.X = Math.Max(workingArea.Left, Math.Min(bounds.X, workingArea.Right - bounds.Width));
			bounds.Y = Math.Max(workingArea.Top, Math.Min(bounds.Y, workingArea.Bottom - bounds.Height));
			return bounds;
		}

		/// <summary>
		/// Takes the top strip of the window, at most 30 px high. It counts as reachable when one
		/// screen's working area shows the full strip height and at least min(width, 120) px of its
		/// width. An 800 px wide window with only 100 px on screen gives false.
		/// </summary>
		private static bool IsTitleBarReachable(Rectangle bounds)
		{
			Rectangle titleBar = new Rectangle(bounds.X, bounds.Y, bounds.Width, Math.Min(bounds.Height, 30));
			foreach (Screen screen in Screen.AllScreens)
			{
				Rectangle visiblePart = Rectangle.Intersect(screen.WorkingArea, titleBar);
				if (visiblePart.Width >= Math.Min(titleBar.Width, 120) && visiblePart.Height >= titleBar.Height)
				{
					return true;
				}
			}
			return false;
		}

		/// <summary>
		/// FilterIndex 2 (the index is 1-based) selects the ".xcs" filter. DefaultExt is used only
		/// when the given name has an extension. The dialog shows the name without its extension.
		/// Cancel returns null, so callers skip the save.
		/// </summary>
		private string GetSaveFileName(string fileName)
		{
			string result = null;
			string fullFileName = Path.GetFullPath(fileName);
			var fileExtension = Path.GetExtension(fileName);

			var sfd = new SaveFileDialog();
			sfd.CheckFileExists = false;
			sfd.OverwritePrompt = true;
			sfd.RestoreDirectory = true;
			sfd.Title = Localizer.Common_CaptionSave;
			sfd.Filter = string.Format("{0}(*.*)|*.*|{1}(*{2})|*{2}",
				Localizer.Common_Message_AllFiles, 
				Localizer.Common_Message_XMLFiles, XML_FILE_EXTENSION);

			if (!string.IsNullOrEmpty(fullFileName))
			{
				sfd.InitialDirectory = fullFileName;
			}
			if (!string.IsNullOrEmpty(fileExtension)) 
			{
				sfd.DefaultExt = fileExtension;
			}
			sfd.FileName = Path.GetFileNameWithoutExtension(fileName);
			sfd.FilterIndex = 2;

			if (sfd.ShowDialog() == DialogResult.OK)
			{
				result = sfd.FileName;
			}
			return result;
		}

		/// <summary>
		/// Cancel returns null, which LoadCoversheet(string) treats as nothing to open.
		/// </summary>
		private string GetLoadFileName()
		{
			string result = null;
			var fd = new OpenFileDialog();
			fd.CheckFileExists = true;
			fd.Multiselect = false;
			fd.RestoreDirectory = true;
			fd.Title = Localizer.Common_CaptionOpen;
			fd.Filter = string.Format("{0}(*.*)|*.*|{1}(*{2})|*{2}",
				Localizer.Common_Message_AllFiles, 
				Localizer.Common_Message_XMLFiles, XML_FILE_EXTENSION);
			fd.FilterIndex = 2;

			if (fd.ShowDialog() == DialogResult.OK)
			{
				result = fd.FileName;
			}
			return result;
		}

		/// <summary>
		/// Each dialog starts in the sheet's InputFolder or OutputFolder when set, or else in the
		/// folder of the current file. The file names are cleared each time, and a loaded
		/// coversheet is needed.
		/// </summary>
		private void CreateDialogs ()
		{
			if (sourceDialog == null)
			{
				sourceDialog = new OpenFileDialog();
				sourceDialog.Filter = "All files (*.*)|*.*";
				sourceDialog.Title = "Select a File to Index";
			}

			if (destDialog == null)
			{
				destDialog = new SaveFileDialog();
				destDialog.Filter = "All files (*.*)|*.*";
				destDialog.Title = "Save Indexed File";
			}

			if (!String.IsNullOrEmpty(csdCoverSheetDesigner.CoverSheet.InputFolder))
			{
				sourceDialog.InitialDirectory = csdCoverSheetDesigner.CoverSheet.InputFolder;
			}
			else if (!String.IsNullOrEmpty(FileName))
			{
				sourceDialog.InitialDirectory = Path.GetDirectoryName(FileName);
			}

			if (!String.IsNullOrEmpty(csdCoverSheetDesigner.CoverSheet.OutputFolder))
			{
				destDialog.InitialDirectory = csdCoverSheetDesigner.CoverSheet.OutputFolder;
			}
			else if (!String.IsNullOrEmpty(FileName))
			{
				destDialog.InitialDirectory = Path.GetDirectoryName(FileName);
			}

			sourceDialog.FileName = "";
			destDialog.FileName = "";
		}

		/// <summary>
		/// The save prompt runs before the file dialog, so Cancel there leaves the current sheet
		/// open. Cancelling the file dialog also leaves it open.
		/// </summary>
		private void LoadCoversheet()
		{
			if (!m_bIsEmpty)
			{
				if (!CheckBeforeCloseCoversheet())
				{
					return;
				}
			}
			string fileName = GetLoadFileName();
			LoadCoversheet(fileName);
		}

		/// <summary>
		/// On success, the form enters design mode, shows the sheet, sets the caption and the
		/// fill-order checks, then enters user mode. A CBindingSource with rows is copied into
		/// SharedProps.BindingSnapShot, and the last such source wins. On failure, the sheet is
		/// closed and the window goes back to empty. Either way Save ends up disabled, and the
		/// guard, window lock and cursor are restored in finally.
		/// </summary>
		private bool LoadCoversheet(string fileName)
		{
			bool result = false;
			var handleEvents = m_bHandleEvents;
			Cursor.Current = Cursors.WaitCursor;
			try
			{
				CUtils.LockWindowUpdate(this.Handle);
				if (!string.IsNullOrEmpty(fileName))
				{
					InitializeCoversheetDesigner();
					result = Path.GetExtension(fileName) == XML_FILE_EXTENSION ? csdCoverSheetDesigner.LoadFromXMLFile(fileName)
						: csdCoverSheetDesigner.LoadFromBinaryFile(fileName);
					if (result)
					{
						SetMode(WorkMode.Design);
						SetCoverSheetState();
						FileName = fileName;
						SetFillOrder();

						if (SharedProps.WorkMode != WorkMode.User)
						{
							SetMode(WorkMode.User);
						}

						foreach (var component in csdCoverSheetDesigner.Components)
						{
							if (component.GetType() == typeof(CBindingSource))
							{
								CBindingSource bs = (CBindingSource)component;
								if (bs != null)
								{
									DataTable data = new DataTable();
									data = bs.BindingSource.DefaultView.ToTable().Copy();
									if (data.Rows.Count > 0)
									{
										SharedProps.BindingSnapShot = data.Copy();
									}
								}	
							}
						}
					}
					else
					{ 
						csdCoverSheetDesigner.CloseCoversheet();						
						SetUnchangedState();
						SetEmptyState();
					}
					SetUnchangedState();
				}
			}
			catch (Exception ex)
			{
				ExceptionProcessor.Process(new ApplicationException(
					string.Format(Localizer.Error_CouldNotOpenFile, fileName), ex));
			}
			finally
			{
				m_bHandleEvents = handleEvents;
				CUtils.LockWindowUpdate(IntPtr.Zero);
				Cursor.Current = Cursors.Default;
			}
			return result;
		}

		/// <summary>
		/// With no current name, Save As runs with an empty name, which SaveCoversheetToFileAs
		/// replaces with the localized default name.
		/// </summary>
		private bool SaveCoversheetToDefaultFile()
		{
			if (string.IsNullOrEmpty(FileName))
			{
				return SaveCoversheetToFileAs(string.Empty);
			}
			return SaveToFile(FileName);
		}

		/// <summary>
		/// The current FileName and the caption change only after a successful save, so a cancelled
		/// or failed Save As keeps the old name.
		/// </summary>
		private bool SaveCoversheetToFileAs(String fileName)
		{
			bool result = false;
			if (string.IsNullOrEmpty(fileName))
			{
				fileName = Localizer.Coversheet;
			}
			fileName = GetSaveFileName(fileName);
			if (fileName != null)
			{
				result = SaveToFile(fileName);
				if (result)
				{
					FileName = fileName;
				}
			}
			return result;
		}

		/// <summary>
		/// Sorts the sheet's controls before writing, so the file keeps the order that
		/// ShowUserPanel sorts into. A successful save disables Save. Errors are reported and give
		/// false.
		/// </summary>
		private bool SaveToFile(string fileName)
		{
			bool result = false;
			try
			{
				CsdCoverSheetDesigner.CoverSheet.SortControls();
				Cursor.Current = Cursors.WaitCursor;
				if (Path.GetExtension(fileName) == XML_FILE_EXTENSION)
				{
					result = csdCoverSheetDesigner.SaveCoversheetInXMLFormat(fileName);
				}
				else
				{
					result = csdCoverSheetDesigner.SaveCoversheetInBinaryFormat(fileName);
				}
				if (result)
					SetUnchangedState();
			}
			catch (Exception e)
			{
				ExceptionProcessor.Process(e);
			}
			finally
			{
				Cursor.Current = Cursors.Default;
			}
			return result;
		}
		#endregion

		#region Localization events

		/// <summary>
		/// When the registration dialog returns false, the form is closed and the application
		/// exits. Closing still runs FormClosing, where unsaved changes can be saved.
		/// </summary>
		private void LicenseClick(object sender, EventArgs e)
		{
		    if(!License.ShowRegister(true))
		    {
		        Close();
                Application.Exit();
                return;
            }
		}

		/// <summary>
		/// The manual is "&lt;ApplicationName&gt; Help.chm" in the startup folder and opens through
		/// Process.Start with its shell association. A missing file names the path in the error,
		/// and any other failure shows a general message.
		/// </summary>
		private void HelpClick(object sender, EventArgs e)
		{
			try
			{
			    String chmFileName = Path.Combine(Application.StartupPath, 
                    COEMLocalizer.ApplicationName + " Help.chm");
				if (!File.Exists(chmFileName))
				{
                    SCSLog.ShowError(Localizer.FormMain_CannotFindManualFile + Environment.NewLine + chmFileName);
					return;
				}
				System.Diagnostics.Process.Start(chmFileName);
			}
			catch
			{
                SCSLog.ShowError(Localizer.FormMain_UnableToStartProgramToDisplayManual);
			}
		}

		/// <summary>
		/// Does nothing when the item is already checked. The culture is only stored; the
		/// constructor applies it, so it takes effect at the next start, and the notice says so in
		/// both languages with the chosen one first.
		/// </summary>
		private void LanguageClick(object sender, EventArgs e)
		{
            Trace.Assert(sender is ToolStripMenuItem);
            ToolStripMenuItem item = sender as ToolStripMenuItem;
            if (item.Checked)
            {
                return;
            }
			string culture = null;
            if (item.Equals(tsmiOptionsLanguageEnglish))
            {
				culture = "en-US";
            }
            else if (item.Equals(tsmiOptionsLanguageRussian))
            {
				culture = "ru-RU";
            }
            else
            {
                Trace.Assert(false);
            }
			CConfiguration.Instance.CurrentCulture = culture;
            SetLanguageTicks();

			string english_text = Localizer.ResourceManager.GetString(
                "FormMain_ChangesWillTakeEffectAfterProgramRestart", 
                System.Globalization.CultureInfo.GetCultureInfo("en-US"));
			string russian_text = Localizer.ResourceManager.GetString(
                "FormMain_ChangesWillTakeEffectAfterProgramRestart", 
                System.Globalization.CultureInfo.GetCultureInfo("ru-RU"));
			string text;
            if (culture == "en-US")
            {
				text = english_text + "\r\n\r\n" + russian_text;
            }
            else
            {
				text = russian_text + "\r\n\r\n" + english_text;
            }

            SCSLog.ShowInfo(text);
		}

        /// <summary>
        /// Unchecks every language item, then checks the one for the stored culture. "en-GB" also
        /// checks English, and any other culture trips Trace.Assert.
        /// </summary>
        private void SetLanguageTicks()
        {
			foreach (ToolStripMenuItem item in tsmiOptionsLanguage.DropDownItems)
			{
				item.Checked = false;
			}

			switch (CConfiguration.Instance.CurrentCulture)
			{
				case "en-US":
				case "en-GB":
					tsmiOptionsLanguageEnglish.Checked = true;
					break;
				case "ru-RU":
					tsmiOptionsLanguageRussian.Checked = true;
					break;
				default:
					Trace.Assert(false);
					break;
			}
        }        

		#endregion

        [DebuggerStepThrough]
        public bool PreFilterMessage(ref Message m)
        {
            // A message with number 0x100 whose WParam is the Escape key code disarms a pending
            // insert. The method always returns false, so no message is consumed and Escape still
            // reaches its target.
            if (m.Msg == 0x100 && (int)m.WParam == (int)Keys.Escape)
            {
                UndoAdding();
            }
            return false;
        }

		/// <summary>
		/// The coversheet is closed in the designer before the container's components are disposed,
		/// and only when disposing with a non-null container.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				if (csdCoverSheetDesigner != null)
				{
					csdCoverSheetDesigner.CloseCoversheet();
				}
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void tscMain_LeftToolStripPanel_Click(object sender, EventArgs e)
		{
		}

		/// <summary>
		/// Each fill-order item stores its value on the designer, then re-syncs all three check
		/// marks through SetFillOrder; csdCoverSheetDesigner must exist.
		/// </summary>
		private void oneRecordPerElementToolStripMenuItem_Click(object sender, EventArgs e)
		{
			csdCoverSheetDesigner.FillOrder = FillOrder.PerElement;
			SetFillOrder();
		}

		private void oneRecordPerPageToolStripMenuItem_Click(object sender, EventArgs e)
		{
			csdCoverSheetDesigner.FillOrder = FillOrder.PerPage;
			SetFillOrder();
		}

		private void manualToolStripMenuItem_Click(object sender, EventArgs e)
		{
			csdCoverSheetDesigner.FillOrder = FillOrder.Manual;
			SetFillOrder();
		}

		private void templateManagerToolStripMenuItem_Click(object sender, EventArgs e)
		{
			frmTemplatesManager tm = new frmTemplatesManager();
			tm.ShowDialog();
		}

		/// <summary>
		/// Opens the password dialog for the current sheet; with no designer it does nothing.
		/// </summary>
		private void designPasswordToolStripMenuItem_Click(object sender, EventArgs e)
		{
			if (csdCoverSheetDesigner != null)
			{
				frmDesignPassword frmDesignPassword = new frmDesignPassword(csdCoverSheetDesigner.CoverSheet);
				frmDesignPassword.ShowDialog(); 
			}
		}
		
		/// <summary>
		/// Joins each field's Value with OutputSeparator and strips the leading separator. With
		/// separator "_" and values "A" and "B", the string builds as "_A_B" and returns "A_B".
		/// With no fields and a non-empty separator, Substring throws, and the exception reaches
		/// the catch in IndexFile.
		/// </summary>
		private string GetIndexFilename()
		{
			string ret = String.Empty;

			var cs = csdCoverSheetDesigner.CoverSheet;
			var fields = ListFields();
			foreach (var field in fields)
			{
				ret += cs.OutputSeparator + field.Value;
			}

			return ret.Substring(cs.OutputSeparator.Length).Trim();
		}

		/// <summary>
		/// Checked only when the sheet sets RequireAllFields. The first field with a null or empty
		/// Value shows a message and stops the action.
		/// </summary>
		private bool CheckRequiredFields()
		{
            if (csdCoverSheetDesigner.CoverSheet.RequireAllFields)
            {
                var fields = ListFields();
                foreach (var field in fields)
                {
                    if (String.IsNullOrEmpty(field.Value))
                    {
                        MessageBox.Show("Please enter a value for each field to continue.", "All Fields are Required");
                        return false;
                    }
                }
            }

			return true;
		}

		/// <summary>
		/// Flow: freeware and required-field checks, source dialog, then a destination name built
		/// from the field values. With KeepFilename, source "scan.pdf", separator "_" and values
		/// "A_B" give "scan_A_B". The save dialog filter is limited to the source extension, for
		/// example "*.pdf|*.pdf". An empty name falls back to the source file name. RemoveOriginal
		/// moves the file; otherwise it is copied and any existing file is overwritten. Without a
		/// binder, nothing happens after the source is chosen.
		/// </summary>
		private void IndexFile(object sender, EventArgs e)
		{
            if (License.FreewareWarning())
                return;

            if (!this.CheckRequiredFields()) return;
			this.CreateDialogs();

			if (sourceDialog.ShowDialog() == DialogResult.OK)
			{
				if (this.m_userBinder != null)
				{
					try
					{
						String sourceFile = sourceDialog.FileName;
						String destinationFile = String.Empty;

						this.destDialog.Filter = "*" + Path.GetExtension(sourceFile) + "|*" + Path.GetExtension(sourceFile);
						destinationFile = this.GetIndexFilename();

						if (csdCoverSheetDesigner.CoverSheet.KeepFilename)
						{
							destinationFile = Path.GetFileNameWithoutExtension(sourceFile) + csdCoverSheetDesigner.CoverSheet.OutputSeparator + destinationFile;
						}

						this.destDialog.FileName = destinationFile;
						this.destDialog.InitialDirectory = csdCoverSheetDesigner.CoverSheet.OutputFolder;

						if (String.IsNullOrEmpty(this.destDialog.FileName))
						{
							this.destDialog.FileName = Path.GetFileName(sourceFile);
						}

						if (this.destDialog.ShowDialog() == DialogResult.OK)
						{
							destinationFile = this.destDialog.FileName;
							Cursor.Current = Cursors.WaitCursor;

							if (csdCoverSheetDesigner.CoverSheet.RemoveOriginal)
							{
								// The dialog has confirmed the overwrite; the source itself is never deleted.
								if (File.Exists(destinationFile) && Path.GetFullPath(destinationFile) != Path.GetFullPath(sourceFile))
									File.Delete(destinationFile);
								File.Move(sourceFile, destinationFile);
							}
							else
							{
								File.Copy(sourceFile, destinationFile, true);
							}
						}
					}
					catch (Exception ex)
					{
						ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
					}
					finally
					{
						Cursor.Current = Cursors.Default;
					}
				}
			}
		}

		private void SaveAsPDF(object sender, EventArgs e)
		{
            if (License.FreewareWarning())
                return;
            if (!this.CheckRequiredFields()) return;

			// This local dialog hides the destDialog field. With no current file, the title reads
			// "Save '' as PDF".
			SaveFileDialog destDialog = new SaveFileDialog();
			destDialog.Filter = "PDF file|*.pdf|All files|*.*";
			destDialog.Title = "Save '" + Path.GetFileName(this.FileName) + "' as PDF";

			if (destDialog.ShowDialog() == DialogResult.OK)
			{
				if (this.m_userBinder != null)
				{
					try
					{
						Cursor.Current = Cursors.WaitCursor;

						CPrintPDF cPrintPDF = new CPrintPDF(
							this.m_userBinder, destDialog.FileName);
						cPrintPDF.Print();
					}
					catch (Exception ex)
					{
						ExceptionProcessor.Process(new ApplicationException(Localizer.PrintError, ex));
					}
					finally
					{
						Cursor.Current = Cursors.Default;
					}
				}
			}
		}

		/// <summary>
		/// Ties the edit toolbar buttons and Edit menu items to StandardCommands IDs through
		/// CMenuGroup. The menu entries also pass MenuCommands IDs, the toolbar buttons pass null,
		/// and the separators and the Edit menu itself pass no command.
		/// </summary>
		private class CEditMenuGroup : CMenuGroup
		{
			internal CEditMenuGroup(Form hostingForm)
				: base(hostingForm)
			{
			}

			internal override void CreateGroup()
			{
				MainForm mainForm = HostingForm as MainForm;
				if (mainForm != null)
				{
					AddMenuItem(mainForm.tbtnCopyToolStripButton, StandardCommands.Copy, null);
					AddMenuItem(mainForm.tsmiCopyToolStripMenuItem, StandardCommands.Copy, new CommandID[] { MenuCommands.SelectionMenu });
					AddMenuItem(mainForm.tsmiCutToolStripMenuItem, StandardCommands.Cut, new CommandID[] { MenuCommands.SelectionMenu });
					AddMenuItem(mainForm.tbtnCutToolStripButton, StandardCommands.Cut, null);
					AddMenuItem(mainForm.tsmiPasteToolStripMenuItem, StandardCommands.Paste, new CommandID[] { MenuCommands.SelectionMenu, MenuCommands.ContainerMenu });
					AddMenuItem(mainForm.tbtnPasteToolStripButton, StandardCommands.Paste, null);
					AddMenuItem(mainForm.tsmiDelete, StandardCommands.Delete, new CommandID[] { MenuCommands.SelectionMenu });
					AddMenuItem(mainForm.tbtnDelete, StandardCommands.Delete, null);
					AddMenuItem(mainForm.tsmiSelectAllToolStripMenuItem, StandardCommands.SelectAll, new CommandID[] { MenuCommands.ContainerMenu });
					AddMenuItem(mainForm.toolStripSeparator12, null, null);
					AddMenuItem(mainForm.tsmiEditToolStripMenuItem, null, null);
					AddMenuItem(mainForm.toolStripSeparator13, null, null);
				}
			}
		}
	}
}
