namespace SimpleCoverSheet.Forms
{
  using System;
  using System.Collections.Generic;
  using System.ComponentModel;
  using System.Drawing;
  using System.Threading;
  using System.Windows.Forms;

  using SimpleCoverSheet.Localization;
  using SimpleCoverSheet.Templates;
  using SimpleCoverSheet.Utils;

  using SimpleCoverSheetShared;

  /// <summary>
  /// Form for managing the coversheet templates.
  /// </summary>
  [ToolboxItem(false)]
  public class frmTemplatesManager : Form
  {
    private delegate void SetListviewItemErrorDelegate(ListViewItem item, Exception ex);
    private delegate void SetSubitemTextDelegate(ListViewItem.ListViewSubItem subitem, string text);
    /// <summary>
    /// Constant for the coversheet template Name column name.
    /// </summary>
    public const string STR_TEMPLATENAME_COLUMNNAME = @"Name";
    /// <summary>
    /// Constant for the coversheet template Description column name.
    /// </summary>
    public const string STR_DESCRIPTION_COLUMNNAME = @"TemplateDescription";
    /// <summary>
    /// Constant for the coversheet template File name column name.
    /// </summary>
    public const string STR_FILENAME_COLUMNNAME = @"FileName";
    /// <summary>
    /// Column titles array.
    /// </summary>
    private static string[] ms_saColumnNames = new string[]
      {
        STR_TEMPLATENAME_COLUMNNAME,
        STR_DESCRIPTION_COLUMNNAME,
        STR_FILENAME_COLUMNNAME
      };
    /// <summary>
    /// Index of the column containing the file names.
    /// </summary>
    private static int ms_iFileNameColumn = -1;
    /// <summary>
    /// Finds where the file-name column sits in ms_saColumnNames. With the current array it is 2.
    /// If the name is missing from the array, it stays -1.
    /// </summary>
    static frmTemplatesManager()
    {
      for (int i = 0; i < ms_saColumnNames.Length; i++)
      {
        if (ms_saColumnNames[i] == STR_FILENAME_COLUMNNAME)
        {
          ms_iFileNameColumn = i;
          break;
        }
      }
    }
    /// <summary>
    /// Name of the "Main" column.
    /// </summary>
    private string m_sMainColumnContent = STR_TEMPLATENAME_COLUMNNAME;
    /// <summary>
    /// Column percentages of the width of the column area - from all columns width
    /// </summary>
    private float[] m_iaDefaultColumnWidthPercentage = new float[] { 20, 70, 10 };
    /// <summary>
    /// Container for the listview items to add to the control.
    /// </summary>
    private List<ListViewItem> m_lstListViewItemsToAdd;
    /// <summary>
    /// Required designer variable.
    /// </summary>
    private System.ComponentModel.IContainer components = null;
    private ListView lvTemplatesList;
    private Button btnCreateNew;
    private Button btnEdit;
    private Button btnDelete;
    private ImageList imgSmallImages;
    /// <summary>
    /// The form prefers logocs.ico from the startup folder, then Logo.ico. If neither file exists,
    /// the icon set by the designer stays.
    /// </summary>
    public frmTemplatesManager()
    {
      //
      // Required for Windows Form Designer support
      //
      this.InitializeComponent();
      // Ensure that proper icon gets loaded.
      if (System.IO.File.Exists(Application.StartupPath + @"\logocs.ico"))
      {
        this.Icon = new Icon(Application.StartupPath + @"\logocs.ico");
      }
      else if (System.IO.File.Exists(Application.StartupPath + @"\Logo.ico"))
      {
        this.Icon = new Icon(Application.StartupPath + @"\Logo.ico");
      }
    }
    #region Private Methods
    /// <summary>
    /// When the form is loading this subroutine is called.
    /// </summary>
    /// <param name="sender">Sender object.</param>
    /// <param name="e">Events argument.</param>
    private void frmTemplatesManager_Load(object sender, EventArgs e)
    {
      // Columns are created before templates load. Any failure is reported through
      // ExceptionProcessor rather than escaping the Load event.
      try
      {
        this.InitializeListView();
        this.LoadTemplatesList();
      }
      catch (Exception ex)
      {
        ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
      }
    }
    /// <summary>
    /// When the create new is clicked this subroutine is called.
    /// </summary>
    /// <param name="sender">Sender object.</param>
    /// <param name="e">Events argument.</param>
    private void btnCreateNew_Click(object sender, EventArgs e)
    {
      CCoversheet template = null;
      CCoversheetTemplate coversheet = null;
      try
      {
        /* We allow user to create a new template based on selected template.
         */

        string sFilename = null;

        OpenFileDialog pofd = new OpenFileDialog();
        pofd.CheckFileExists = true;
        pofd.Multiselect = false;
        pofd.RestoreDirectory = true;
        pofd.Title = Localizer.Common_CaptionOpen;
        // This builds two filter entries, "All files (*.*)" and "(*.xcs)". FilterIndex is 1-based,
        // so 2 preselects the .xcs entry.
        pofd.Filter = string.Format(@"{0}(*.*)|*.*|{1}(*{2})|*{2}", Localizer.Common_Message_AllFiles, Localizer.Common_Message_XMLFiles, @".xcs");
        pofd.FilterIndex = 2;

        // Show open file dilaog
        if (DialogResult.OK == pofd.ShowDialog())
        {
          // Get file name
          sFilename = pofd.FileName;
          try
          {
            template = SerializeUtility.DeserializeXML<CCoversheet>(sFilename);
          }
          catch (Exception ex)
          {
            ExceptionProcessor.Process(new ApplicationException(string.Format(Localizer.Error_CouldNotOpenFile, sFilename), ex));
          }
          try
          {
            coversheet = new CCoversheetTemplate(template);
          }
          catch (Exception ex)
          {
            ExceptionProcessor.Process(new ApplicationException(Localizer.Error_CouldNotCreateCoversheetFromTemplate, ex));
          }
          sFilename = null;

          // The editor gets no FileName here, so the file it reports afterwards is the one used
          // for reselection.
          frmTemplateEditor editorForm = new frmTemplateEditor();
          editorForm.Template = coversheet;
          // Any result other than Cancel counts as a change: the list is reloaded and the editor's
          // file is selected.
          if (editorForm.ShowDialog() != DialogResult.Cancel)
          {
            this.LoadTemplatesList();
            this.SelectItemWithFileName(editorForm.FileName);
          }
        }
      }
      catch (Exception ex)
      {
        ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
      }
    }
    /// <summary>
    /// When the delete is clicked this subroutine is called.
    /// </summary>
    /// <param name="sender">Sender object.</param>
    /// <param name="e">Events argument.</param>
    private void btnDelete_Click(object sender, EventArgs e)
    {
      string sFileName = null;
      int iSelectedIndex = -1;
      try
      {
        // Retrieve selected items.
        if (this.lvTemplatesList.SelectedItems != null && this.lvTemplatesList.SelectedItems.Count == 1)
        {
          string sTemplateTitle = string.Empty;
          ListViewItem item = this.lvTemplatesList.SelectedItems[0];
          if (item.SubItems.ContainsKey(STR_TEMPLATENAME_COLUMNNAME))
          {
            sTemplateTitle = item.SubItems[STR_TEMPLATENAME_COLUMNNAME].Text;
          }
          // Button2 (Cancel) is the default, so pressing Enter does not delete the file.
          if (MessageBox.Show(
            string.Format(Localizer.AreYouSureYouWantToDeleteTemplatePermanently, sTemplateTitle, Environment.NewLine),
            Localizer.ApplicationCaption,
            MessageBoxButtons.OKCancel,
            MessageBoxIcon.Error,
            MessageBoxDefaultButton.Button2)
            == DialogResult.OK)
          {
            sFileName = this.lvTemplatesList.SelectedItems[0].SubItems[STR_FILENAME_COLUMNNAME].Text;
            // Delete the file.
            System.IO.File.Delete(sFileName);
            // The index must be taken before Remove, because a removed item reports Index -1. It
            // targets the previous neighbour.
            iSelectedIndex = item.Index - 1;
            this.lvTemplatesList.Items.Remove(item);
          }
        }
      }
      catch (Exception ex)
      {
        ExceptionProcessor.Process(new ApplicationException(string.Format(Localizer.Error_CouldNotDeleteFile, sFileName), ex));
      }
      // This runs even when the delete failed. It selects a neighbour clamped to 0..Count-1.
      // Example: deleting item 0 gives -1, which becomes 0. With an empty list nothing is
      // selected.
      try
      {
        if (this.lvTemplatesList.Items.Count > 0)
        {
          if (iSelectedIndex < 0) iSelectedIndex = 0;
          if (iSelectedIndex >= this.lvTemplatesList.Items.Count)
          {
            iSelectedIndex = this.lvTemplatesList.Items.Count - 1;
          }
          // Select current item
          this.lvTemplatesList.Items[iSelectedIndex].Selected = true;
        }
      }
      catch (Exception ex)
      {
        ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
      }
    }
    /// <summary>
    /// When the edit is clicked this subroutine is called.
    /// </summary>
    /// <param name="sender">Sender object.</param>
    /// <param name="e">Events argument.</param>
    private void btnEdit_Click(object sender, EventArgs e)
    {
      string sFileName = null;
      try
      {
        // Rows whose Tag holds an Exception cannot be edited.
        if (this.lvTemplatesList.SelectedItems != null && this.lvTemplatesList.SelectedItems.Count == 1 && this.CheckNoError(this.lvTemplatesList.SelectedItems[0]))
        {
          sFileName = this.lvTemplatesList.SelectedItems[0].SubItems[STR_FILENAME_COLUMNNAME].Text;
          // Retrieve template.
          frmTemplateEditor editorForm = null;
          // If loading fails, editorForm stays null and the editor dialog is skipped below.
          try
          {
            CCoversheetTemplate coversheet = CCoversheetTemplate.LoadTemplate(sFileName);
            editorForm = new frmTemplateEditor();
            editorForm.FileName = sFileName;
            editorForm.Template = coversheet;
          }
          catch (Exception ex)
          {
            ExceptionProcessor.Process(new ApplicationException(string.Format(Localizer.Error_CouldNotOpenFile, sFileName), ex));
          }
          if (editorForm != null && editorForm.ShowDialog() != DialogResult.Cancel)
          {
            this.LoadTemplatesList();
            this.SelectItemWithFileName(sFileName);
          }
        }
      }
      catch (Exception ex)
      {
        ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
      }
    }
    /// <summary>
    /// Initializes the list view and creates its columns.
    /// </summary>
    private void InitializeListView()
    {
      this.lvTemplatesList.HeaderStyle = ColumnHeaderStyle.Nonclickable;
      this.lvTemplatesList.ShowItemToolTips = true;
      this.lvTemplatesList.View = View.Details;
      this.lvTemplatesList.FullRowSelect = true;
      this.lvTemplatesList.GridLines = true;
      this.lvTemplatesList.AllowColumnReorder = true;
      this.lvTemplatesList.HideSelection = false;
      this.CreateViewColumns();
    }
    /// <summary>
    /// Loads the templates list.
    /// </summary>
    private void LoadTemplatesList()
    {
      // Items are built on a worker thread into m_lstListViewItemsToAdd, one callback per file.
      // They reach the control in a single batch once the folder callback runs.
      this.lvTemplatesList.Items.Clear();
      this.m_lstListViewItemsToAdd = new List<ListViewItem>();
      CTemplateFolderProcessor folderProcessor = new CTemplateFolderProcessor();
      folderProcessor.CheckTempltesFolder();
      CTemplateFolderProcessor.ExecutionParams executionParams = new CTemplateFolderProcessor.ExecutionParams(ms_saColumnNames,ms_iFileNameColumn);
      folderProcessor.OneFileProcessedHandler = new CTemplateFolderProcessor.OneFileProcessedDelegate(AddListViewItem);
      folderProcessor.FolderProcessedHandler = new CTemplateFolderProcessor.FolderProcessedDelegate(AddListViewItems);
      // Folder scanning runs off the UI thread so the form stays responsive.
      Thread t = new Thread(new ParameterizedThreadStart(folderProcessor.LoadTemplateDetails));
      t.Start(executionParams);
    }
    /// <summary>
    /// Selects item in the list view, which has the given file name.
    /// </summary>
    /// <param name="fileName">The file name.</param>
    private void SelectItemWithFileName(string fileName)
    {
      // Matching is an exact, case-sensitive path comparison. The selection is cleared on each
      // match, so if paths repeat, the last match ends up selected.
      foreach (ListViewItem item in this.lvTemplatesList.Items)
      {
        if (item.SubItems.ContainsKey(STR_FILENAME_COLUMNNAME) &&
            item.SubItems[STR_FILENAME_COLUMNNAME].Text == fileName)
        {
          this.lvTemplatesList.SelectedItems.Clear();
          item.Selected = true;
          this.lvTemplatesList.EnsureVisible(item.Index);
        }
      }
    }
    /// <summary>
    /// Creates the view columns of the list view using percentages defined in the m_iaDefaultColumnWidthPercentage array.
    /// </summary>
    private void CreateViewColumns()
    {
      string sName = null;
      // 22 pixels are held back before splitting the width. Example: a width of 522 leaves 500,
      // giving columns of 100, 350 and 50 for 20/70/10 percent.
      int iClientEffectiveWidthForColumns = this.lvTemplatesList.Width - 22/*some reserve*/;
      this.lvTemplatesList.Columns.Clear();
      for (int i = 0; i < ms_saColumnNames.Length; i++)
      {
        // Columns beyond the percentage array get 30 percent.
        float fPercentage = 0.30f;
        if (i < this.m_iaDefaultColumnWidthPercentage.Length)
        {
          fPercentage = this.m_iaDefaultColumnWidthPercentage[i] / 100;
        }
        int iColumnWidth = Convert.ToInt32(iClientEffectiveWidthForColumns * fPercentage);
        // Obtain localized column name
        System.Reflection.PropertyInfo pi= typeof(Localizer).GetProperty(ms_saColumnNames[i], System.Reflection.BindingFlags.DeclaredOnly | System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.NonPublic);
        if (pi == null)
        {
          sName = ms_saColumnNames[i];
        }
        else
        {
          sName = pi.GetValue(null, null) as string;
        }
        this.lvTemplatesList.Columns.Add(ms_saColumnNames[i], sName, iColumnWidth, HorizontalAlignment.Left, null);
      }
    }
    /// <summary>
    /// Checks whether the items in the list view can be used.
    /// </summary>
    /// <param name="item">The item to evaluate.</param>
    /// <returns>True - if the item is ready for the use, False - otherwise.</returns>
    private bool CheckNoError(ListViewItem item)
    {
      // An Exception stored in Tag marks an item whose template failed to load.
      return !(item.Tag is Exception);
    }
    /// <summary>
    /// Item callback.
    /// </summary>
    /// <param name="columnsNames">The names of the columns the file data belongs to.</param>
    /// <param name="fileData">The data of the processed file.</param>
    /// <param name="fileNameColumn">Index of the file name column.</param>
    private void AddListViewItem(string[] columnsNames, object[] fileData, int fileNameColumn)
    {
      // Add new to collection
      int i = 0;
      // This runs on the worker thread and only builds the item, never touching the control.
      // fileData must be at least as long as columnsNames.
      ListViewItem lvItem = new ListViewItem();
      // Add the main column item
      lvItem.SubItems[0].Name = m_sMainColumnContent;
      // Add the other columns
      for (i = 0; i < ms_saColumnNames.Length; i++)
      {
        // Other subitems follow ms_saColumnNames order, minus the main column, so they line up
        // with the created columns.
        if (ms_saColumnNames[i] != m_sMainColumnContent)
        {
          ListViewItem.ListViewSubItem subItem = new ListViewItem.ListViewSubItem();
          subItem.Name = ms_saColumnNames[i];
          lvItem.SubItems.Add(subItem);
        }
      }
      // Set data of the columns
      for (i = 0; i < columnsNames.Length; i++)
      {
        // Names with no matching subitem are ignored.
        if (lvItem.SubItems.ContainsKey(columnsNames[i]))
        {
          // A failed value shows "#" plus the localized error text and colours the whole row red.
          if (fileData[i] is Exception)
          {
            lvItem.SubItems[columnsNames[i]].Text = @"#" + Localizer.Error;
            lvItem.ForeColor = Color.Red;
          }
          else
          {
            // Values that are not strings end up as null text.
            lvItem.SubItems[columnsNames[i]].Text = fileData[i] as string;
          }
        }
      }
      // Add new item
      this.m_lstListViewItemsToAdd.Add(lvItem);
    }
    /// <summary>
    /// Folder process complete callback.
    /// </summary>
    /// <param name="columnsNames">The names of the columns.</param>
    /// <param name="filesData">The data of the processed files.</param>
    /// <param name="fileNameColumn">Index of the file name column.</param>
    private void AddListViewItems(string[] columnsNames, object[] filesData, int fileNameColumn)
    {
      // Called from the worker thread, this re-enters itself through a synchronous Invoke. On the
      // UI thread it replaces all items in one BeginUpdate/EndUpdate batch.
      if (!this.lvTemplatesList.InvokeRequired)
      {
        this.lvTemplatesList.BeginUpdate();
        this.lvTemplatesList.Items.Clear();
        lvTemplatesList.Items.AddRange(this.m_lstListViewItemsToAdd.ToArray());
        this.lvTemplatesList.EndUpdate();
      }
      else
      {
        CTemplateFolderProcessor.FolderProcessedDelegate dlg= new CTemplateFolderProcessor.FolderProcessedDelegate(AddListViewItems);
        this.lvTemplatesList.Invoke(dlg, new object[] { columnsNames, filesData, fileNameColumn });
      }
    }
    #endregion
    #region Dispose
    /// <summary>
    /// Clean up any resources being used.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
      if (disposing)
      {
        if (components != null)
        {
          components.Dispose();
        }
      }
      base.Dispose(disposing);
    }
    #endregion
    #region Windows Form Designer generated code
    /// <summary>
    /// Required method for Designer support - do not modify
    /// the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
      this.components = new System.ComponentModel.Container();
      System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmTemplatesManager));
      this.lvTemplatesList = new System.Windows.Forms.ListView();
      this.btnCreateNew = new System.Windows.Forms.Button();
      this.btnEdit = new System.Windows.Forms.Button();
      this.btnDelete = new System.Windows.Forms.Button();
      this.imgSmallImages = new System.Windows.Forms.ImageList(this.components);
      this.SuspendLayout();
      resources.ApplyResources(this.lvTemplatesList, "lvTemplatesList");
      this.lvTemplatesList.Name = "lvTemplatesList";
      this.lvTemplatesList.UseCompatibleStateImageBehavior = false;
      resources.ApplyResources(this.btnCreateNew, "btnCreateNew");
      this.btnCreateNew.Name = "btnCreateNew";
      this.btnCreateNew.UseVisualStyleBackColor = true;
      this.btnCreateNew.Click += new System.EventHandler(this.btnCreateNew_Click);
      resources.ApplyResources(this.btnEdit, "btnEdit");
      this.btnEdit.Name = "btnEdit";
      this.btnEdit.UseVisualStyleBackColor = true;
      this.btnEdit.Click += new System.EventHandler(this.btnEdit_Click);
      resources.ApplyResources(this.btnDelete, "btnDelete");
      this.btnDelete.Name = "btnDelete";
      this.btnDelete.UseVisualStyleBackColor = true;
      this.btnDelete.Click += new System.EventHandler(this.btnDelete_Click);
      // 
      // imgSmallImages
      // 
      this.imgSmallImages.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
      resources.ApplyResources(this.imgSmallImages, "imgSmallImages");
      this.imgSmallImages.TransparentColor = System.Drawing.Color.Transparent;
      resources.ApplyResources(this, "$this");
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.Controls.Add(this.btnDelete);
      this.Controls.Add(this.btnEdit);
      this.Controls.Add(this.btnCreateNew);
      this.Controls.Add(this.lvTemplatesList);
      this.Name = "frmTemplatesManager";
      this.ShowInTaskbar = false;
      this.Load += new System.EventHandler(this.frmTemplatesManager_Load);
      this.ResumeLayout(false);
    }
    #endregion
  }
}
