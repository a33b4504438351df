using System;
using System.Windows.Forms;
using SimpleCoverSheet.Localization;

namespace SimpleCoverSheet
{
  /// <summary>
  /// CWizardPage8 contains data source selection.
  /// </summary>
  public partial class CWizardPage8 : CWizardPageBase
  {
    #region Properties
    /// <summary>
    /// Gets the first page control.
    /// </summary>
    /// <value>The first page control.</value>
    public override Control FirstPageControl
    {
      get { return this.cboDataSources; }
    }

    /// <summary>
    /// Gets the alignment of the page.
    /// </summary>
    /// <value>The alignment of the page.</value>
    /// <returns>Alignment of the page.</returns>
    public override System.Drawing.ContentAlignment PageAlignment
    {
      get { return System.Drawing.ContentAlignment.MiddleCenter; }
    }

    /// <summary>
    /// Gets a value indicating whether [include into template configuration].
    /// </summary>
    /// <value><c>true</c> if [include into template configuration]; otherwise, <c>false</c>.</value>
    public override bool IncludeIntoTemplateConfiguration
    {
      get { return true; }
    }
    #endregion

    #region Variables

    /// <summary>
    /// Required designer variable.
    /// </summary>
    private System.ComponentModel.IContainer components = null;

    /// <summary>
    /// Stores the restored field's info from page context, while normal page s showed.
    /// </summary>
    private System.Collections.Hashtable m_htFieldInfo;
    #endregion

    #region CWizardPage8
    /// <summary>
    /// Initializes a new instance of the <see cref="CWizardPage8"/> class.
    /// </summary>
    /// <param name="parentForm">The parent form.</param>
    /// <param name="isLastPage">if set to <see langword="true"/> [is last page].</param>
    public CWizardPage8( frmAddItemWizard parentForm, bool isLastPage ) : base( parentForm, isLastPage )
    {
      this.MainCaption = Localizer.DataSourceConfiguration;
      this.DescriptionCaption = Localizer.SetDataSourceConfigurationParameters;
      InitializeComponent();

      frmWizardBase f = this.ParentForm as frmWizardBase;

      this.chbEnableMultipleFields.Enabled = false;
      this.lvTableColumns.Enabled = false;
      this.btnRemoveSelectedColumns.Enabled = false;
      this.cboDelimiter.SelectedIndex = 0;
      this.cboDelimiter.Enabled = false;

      if ( f != null && f.WizardMode == ESCSWizardMode.wmEditActionMode )
      {
        this.btnAddDataSource.Enabled = false;
        this.cboDataSources.Enabled = false;
      }
    }

    /// <summary>
    /// Sets the page values.
    /// </summary>
    /// <param name="fieldInfo">The field info.</param>
    /// <exception cref="System.ArgumentNullException"></exception>
    /// <exception cref="System.ArgumentException"></exception>
    /// <exception cref="System.InvalidOperationException"></exception>
    public override void SetPageValues( object fieldInfo )
    {
      if ( fieldInfo == null )
      {
        throw new ArgumentNullException( String.Format( Localizer.Error_InputParameterCouldNotBeNull, "fieldInfo" ) );
      }

      m_htFieldInfo = fieldInfo as System.Collections.Hashtable;
      if ( m_htFieldInfo == null )
      {
        throw new ArgumentException( String.Format( Localizer.Error_ExpectedObjectOfType, "Hashtable" ) );
      }

      if ( !( m_htFieldInfo.ContainsKey( "DataSource" ) &&
        m_htFieldInfo.ContainsKey( "DisplayMember" ) ) )
      {
        throw new InvalidOperationException( "Invalid 'fieldInfo'." );
      }

      InitializeListOfDataSources();

      this.cboDataSources.SelectedItem = m_htFieldInfo[ "DataSource" ];
      this.cboDisplayMember.SelectedItem = m_htFieldInfo[ "DisplayMember" ];

      bool bEnableMultipleFields = false;
      if(this.m_htFieldInfo.ContainsKey( "MultipleFields" ) && this.m_htFieldInfo[ "MultipleFields" ] != null)
      {
        string[] tableColumnsSplitted = { };
        string tableColumns = ( string ) this.m_htFieldInfo[ "MultipleFields" ];
        string[] Delimiter = { "|" };

        if ( ( ( string ) m_htFieldInfo[ "Delimiter" ] ) != "" && ( ( string ) m_htFieldInfo[ "Delimiter" ] ) != null )
        {
          Delimiter = new string[] { ( string ) m_htFieldInfo[ "Delimiter" ] };
          this.cboDelimiter.Text = ( string ) m_htFieldInfo[ "Delimiter" ];
        }
        else this.cboDelimiter.Text = "|";
       
        if ( tableColumns.Length > 0 )
        {
          tableColumnsSplitted = tableColumns.Split( Delimiter, StringSplitOptions.RemoveEmptyEntries );
          if ( tableColumnsSplitted.Length > 1 )
          {
            foreach ( string tableColumn in tableColumnsSplitted )
            {
              AddTableColumn( tableColumn );
            }
            bEnableMultipleFields = true;
          }
        }
      }
      
      if(this.m_htFieldInfo[ "BarcodeType" ] != null && this.m_htFieldInfo[ "BarcodeType" ].ToString() != "scsPopDBBarcode")
      {
        bEnableMultipleFields = false;
        this.chbEnableMultipleFields.Enabled = false;

        this.cboDelimiter.Text = "|";

        if(this.lvTableColumns.Columns.Count > 0)
        {
          foreach ( System.Windows.Forms.ListViewItem  item in lvTableColumns.Items )
            this.lvTableColumns.Items.Remove( item ); 
        }
      }           
      if ( bEnableMultipleFields )
      {
        this.chbEnableMultipleFields.Enabled = true;
        this.chbEnableMultipleFields.Checked = true;
        this.lvTableColumns.Enabled = true;
        this.btnRemoveSelectedColumns.Enabled = true;
        this.cboDelimiter.Enabled = true;
      }
    }

    /// <summary>
    /// Gets the page values.
    /// </summary>
    /// <returns>Page values with stored into the context.</returns>
    public override object GetPageValues()
    {
      m_htFieldInfo[ "DataSource" ] = ( SimpleCoversheet.Controls.CBindingSource ) this.cboDataSources.SelectedItem;
      m_htFieldInfo[ "DisplayMember" ] = ( string ) this.cboDisplayMember.SelectedItem;

      string tableColumns = "";
      if (this.lvTableColumns.Items.Count > 0)
      {
        for ( int i = 0; i < this.lvTableColumns.Items.Count; i++ )
        {
          if ( ( this.lvTableColumns.Items.Count - 1 ) != i )
            tableColumns = tableColumns + this.lvTableColumns.Items[ i ].SubItems[ 0 ].Text + this.cboDelimiter.Text;
          else
            tableColumns += this.lvTableColumns.Items[ i ].SubItems[ 0 ].Text;
        }
      }
      if ( this.chbEnableMultipleFields.Checked )
      {
        m_htFieldInfo["MultipleFields"] =  tableColumns;
        m_htFieldInfo["Delimiter"] = this.cboDelimiter.Text;
      }
      else { 
        m_htFieldInfo["MultipleFields"] = string.Empty;
        m_htFieldInfo[ "Delimiter" ] = string.Empty;
      }
      return m_htFieldInfo;
    }     

    /// <summary>
    /// Determines whether page contains valid data.
    /// </summary>
    /// <returns>IsPageValid <see langword="true"/> if page is valid; otherwise, <see langword="false"/>.</returns>
    public override bool IsPageValid()
    {
      bool bIsPageValid = false;
      try
      {
        if ( this.cboDataSources.SelectedItem == null )
        {
          ShowInvalidContol( this.cboDataSources, Localizer.PleaseSelectTheDataSource );
        }
        else if ( this.cboDisplayMember.SelectedItem == null )
        {
          ShowInvalidContol( this.cboDisplayMember, Localizer.PleaseSelectSourceColumn );
        }
        else
        {
          bIsPageValid = true;
        }
      }
      catch ( Exception exc )
      {
        SimpleCoversheet.Controls.Utils.ExceptionProcessor.Process( new ApplicationException( Localizer.Error_UnexpectedErrorOccured, exc ) );
      }
      return bIsPageValid;
    }

    /// <summary>
    /// Initializes the list of data sources.
    /// </summary>
    /// <exception cref="System.InvalidOperationException"></exception>
    private void InitializeListOfDataSources()
    {
      if ( this.ParentForm == null )
      {
        throw new InvalidOperationException( Localizer.Error_ParentFormCouldNotBeNull );
      }

      frmAddItemWizard f = this.ParentForm as frmAddItemWizard;
      if ( f == null )
      {
        throw new InvalidOperationException( String.Format( Localizer.Error_ExpectedObjectOfType, "frmAddDataSource" ) );
      }

      if ( f.DataSourceProviderService != null )
      {
        SimpleCoversheet.Controls.CBindingSource[] dataSources = f.DataSourceProviderService.GetDataSourcesList();
        this.cboDataSources.DisplayMember = "Name";
        this.cboDataSources.DataSource = dataSources;
      }
    }

    /// <summary>
    /// Handles the Click event of the btnAddDataSource control.
    /// </summary>
    /// <param name="sender">The source of the event.</param>
    /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
    private void btnAddDataSource_Click( object sender, EventArgs e )
    {
      try
      {
        if ( this.ParentForm == null )
        {
          throw new InvalidOperationException( Localizer.Error_ParentFormCouldNotBeNull );
        }

        frmAddItemWizard f = this.ParentForm as frmAddItemWizard;
        if ( f == null )
        {
          throw new InvalidOperationException( String.Format( Localizer.Error_ExpectedObjectOfType, "frmAddDataSource" ) );
        }

        if ( f.DataSourceProviderService != null )
        {
          SimpleCoversheet.Controls.CBindingSource newDataSource = f.DataSourceProviderService.InvokeAddNewDataSource( f, FormStartPosition.CenterParent );
          if ( newDataSource != null )
          {
            // Do not just bind, because it can contain just added data source 
            InitializeListOfDataSources();
            this.cboDataSources.SelectedItem = newDataSource;
          }

          Application.DoEvents();
        }
      }
      catch ( Exception exc )
      {
        SimpleCoversheet.Controls.Utils.ExceptionProcessor.Process( new ApplicationException( Localizer.Error_UnexpectedErrorOccured, exc ) );
      }
    }

    #endregion

    /// <summary>
    /// Handles the SelectedIndexChanged event of the cboDataSources control.
    /// </summary>
    /// <param name="sender">The source of the event.</param>
    /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
    private void cboDataSources_SelectedIndexChanged( object sender, EventArgs e )
    {
      try
      {
        SimpleCoversheet.Controls.CBindingSource dataSource = this.cboDataSources.SelectedItem as SimpleCoversheet.Controls.CBindingSource;
        string[] columns = null;

        if ( dataSource != null && ( dataSource.Connection == null || !TestConnection( dataSource.Connection.ConnectionString ) ) )
        {
          this.erpErrorProvider.SetIconAlignment( cboDataSources, ErrorIconAlignment.MiddleLeft );
          this.erpErrorProvider.SetIconPadding( cboDataSources, 3 );
          this.erpErrorProvider.SetError( cboDataSources, Localizer.BindingSourceHasInvalidConnection );
        }
        else
        {
          erpErrorProvider.Clear();
        }

        if ( dataSource != null )
        {
          columns = dataSource.DataSourceColumns;
        }

        this.cboDisplayMember.DataSource = columns;

        if ( this.cboDisplayMember.Text != "" && this.cboDataSources.Text != "" &&
          this.m_htFieldInfo["BarcodeType"] != null &&
          this.m_htFieldInfo[ "BarcodeType" ].ToString() == "scsPopDBBarcode" )
        {
          this.chbEnableMultipleFields.Enabled = true;
        }
      }
      catch ( Exception exc )
      {
        SimpleCoversheet.Controls.Utils.ExceptionProcessor.Process( new ApplicationException( Localizer.Error_UnexpectedErrorOccured, exc ) );
      }
    }

    /// <summary>
    /// Handles the SelectedIndexChanged event of the cboDisplayMember control.
    /// </summary>
    /// <param name="sender">The source of the event.</param>
    /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
    private void cboDisplayMember_SelectedIndexChanged( object sender, EventArgs e )
    {
      if ( this.chbEnableMultipleFields.Checked && this.cboDisplayMember.Text != "" )
      {
        AddTableColumn( cboDisplayMember.Text ); 
      }
    }

    /// <summary>
    /// Adds to the table column.
    /// </summary>
    /// <param name="TableColumn">The table column.</param>
    private void AddTableColumn( string TableColumn )
    {
      if ( TableColumn != "" )
      {
        if ( lvTableColumns.Items.Count > 0)
          foreach ( ListViewItem item in lvTableColumns.Items )
          {
            if(item.SubItems[0].Text == TableColumn) 
              return;
          }

       lvTableColumns.View = System.Windows.Forms.View.Details;
      ListViewItem column = new ListViewItem( new string[] { TableColumn });
        lvTableColumns.Items.Add( column );
      }
    }

    /// <summary>
    /// Handles the Click event of the btnRemoveSelectedColumns control.
    /// </summary>
    /// <param name="sender">The source of the event.</param>
    /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
    private void btnRemoveSelectedColumns_Click( object sender, EventArgs e )
    {
      if ( lvTableColumns.SelectedItems.Count == 0 )
      {
        return;
      }

      if (this.cboDisplayMember.Text == lvTableColumns.SelectedItems[ 0 ].Text) 
      {
        return;
      }
      lvTableColumns.Items.RemoveAt( lvTableColumns.SelectedItems[ 0 ].Index );
    }        
   
    /// <summary>
    /// Handles the CheckedChanged event of the chbEnableMultipleFields control.
    /// </summary>
    /// <param name="sender">The source of the event.</param>
    /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
    private void chbEnableMultipleFields_CheckedChanged( object sender, EventArgs e )
    {
      if ( this.cboDataSources.Text == "" || this.cboDisplayMember.Text == "" )
      {
        this.chbEnableMultipleFields.Checked = false;
        return;
      }

      if ( chbEnableMultipleFields.Checked )
      {
        if ( this.cboDisplayMember.Text != "" && this.cboDisplayMember.SelectedIndex != -1 )
        {
          AddTableColumn( this.cboDisplayMember.Text );
        
          this.chbEnableMultipleFields.Checked = true;
          this.lvTableColumns.Enabled = true; 
          this.btnRemoveSelectedColumns.Enabled = true; 
          this.cboDelimiter.Enabled = true;        
        }
      }
      else
      {
        if ( this.lvTableColumns.Items.Count > 0 )
        {
          foreach ( System.Windows.Forms.ListViewItem item in this.lvTableColumns.Items )
            this.lvTableColumns.Items.Remove( item );
        }

        this.chbEnableMultipleFields.Checked = false;
        this.lvTableColumns.Enabled = false;
        this.btnRemoveSelectedColumns.Enabled = false;
        this.cboDelimiter.Enabled = false;   
      }
    }


    #region Component Designer generated code

    /// <summary>
    /// Clean up any resources being used.
    /// </summary>
    /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
    protected override void Dispose( bool disposing )
    {
      if ( disposing && ( components != null ) )
      {
        components.Dispose();
      }
      base.Dispose( disposing );
    }

    /// <summary>
    /// Required method for Designer support - do not modify 
    /// the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CWizardPage8));
            this.cboDataSources = new System.Windows.Forms.ComboBox();
            this.btnAddDataSource = new System.Windows.Forms.Button();
            this.lblDataSources = new System.Windows.Forms.Label();
            this.cboDisplayMember = new System.Windows.Forms.ComboBox();
            this.lblDisplayMember = new System.Windows.Forms.Label();
            this.erpErrorProvider = new System.Windows.Forms.ErrorProvider(this.components);
            this.lvTableColumns = new System.Windows.Forms.ListView();
            this.colSelectedColumns = new System.Windows.Forms.ColumnHeader();
            this.btnRemoveSelectedColumns = new System.Windows.Forms.Button();
            this.chbEnableMultipleFields = new System.Windows.Forms.CheckBox();
            this.cboDelimiter = new System.Windows.Forms.ComboBox();
            this.lblDelimiter = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.erpErrorProvider)).BeginInit();
            this.SuspendLayout();
            // 
            // cboDataSources
            // 
            this.cboDataSources.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboDataSources.FormattingEnabled = true;
            resources.ApplyResources(this.cboDataSources, "cboDataSources");
            this.cboDataSources.Name = "cboDataSources";
            this.cboDataSources.SelectedIndexChanged += new System.EventHandler(this.cboDataSources_SelectedIndexChanged);
            // 
            // btnAddDataSource
            // 
            resources.ApplyResources(this.btnAddDataSource, "btnAddDataSource");
            this.btnAddDataSource.Name = "btnAddDataSource";
            this.btnAddDataSource.UseVisualStyleBackColor = true;
            this.btnAddDataSource.Click += new System.EventHandler(this.btnAddDataSource_Click);
            // 
            // lblDataSources
            // 
            resources.ApplyResources(this.lblDataSources, "lblDataSources");
            this.lblDataSources.Name = "lblDataSources";
            // 
            // cboDisplayMember
            // 
            this.cboDisplayMember.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboDisplayMember.FormattingEnabled = true;
            resources.ApplyResources(this.cboDisplayMember, "cboDisplayMember");
            this.cboDisplayMember.Name = "cboDisplayMember";
            this.cboDisplayMember.SelectedIndexChanged += new System.EventHandler(this.cboDisplayMember_SelectedIndexChanged);
            // 
            // lblDisplayMember
            // 
            resources.ApplyResources(this.lblDisplayMember, "lblDisplayMember");
            this.lblDisplayMember.Name = "lblDisplayMember";
            // 
            // erpErrorProvider
            // 
            this.erpErrorProvider.ContainerControl = this;
            // 
            // lvTableColumns
            // 
            this.lvTableColumns.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.colSelectedColumns});
            this.lvTableColumns.FullRowSelect = true;
            this.lvTableColumns.GridLines = true;
            this.lvTableColumns.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable;
            this.lvTableColumns.HideSelection = false;
            resources.ApplyResources(this.lvTableColumns, "lvTableColumns");
            this.lvTableColumns.MultiSelect = false;
            this.lvTableColumns.Name = "lvTableColumns";
            this.lvTableColumns.UseCompatibleStateImageBehavior = false;
            this.lvTableColumns.View = System.Windows.Forms.View.Details;
            // 
            // colSelectedColumns
            // 
            resources.ApplyResources(this.colSelectedColumns, "colSelectedColumns");
            // 
            // btnRemoveSelectedColumns
            // 
            resources.ApplyResources(this.btnRemoveSelectedColumns, "btnRemoveSelectedColumns");
            this.btnRemoveSelectedColumns.Name = "btnRemoveSelectedColumns";
            this.btnRemoveSelectedColumns.UseVisualStyleBackColor = true;
            this.btnRemoveSelectedColumns.Click += new System.EventHandler(this.btnRemoveSelectedColumns_Click);
            // 
            // chbEnableMultipleFields
            // 
            resources.ApplyResources(this.chbEnableMultipleFields, "chbEnableMultipleFields");
            this.chbEnableMultipleFields.Name = "chbEnableMultipleFields";
            this.chbEnableMultipleFields.UseVisualStyleBackColor = true;
            this.chbEnableMultipleFields.CheckedChanged += new System.EventHandler(this.chbEnableMultipleFields_CheckedChanged);
            // 
            // cboDelimiter
            // 
            this.cboDelimiter.FormattingEnabled = true;
            this.cboDelimiter.Items.AddRange(new object[] {
            resources.GetString("cboDelimiter.Items"),
            resources.GetString("cboDelimiter.Items1"),
            resources.GetString("cboDelimiter.Items2"),
            resources.GetString("cboDelimiter.Items3"),
            resources.GetString("cboDelimiter.Items4"),
            resources.GetString("cboDelimiter.Items5"),
            resources.GetString("cboDelimiter.Items6"),
            resources.GetString("cboDelimiter.Items7"),
            resources.GetString("cboDelimiter.Items8"),
            resources.GetString("cboDelimiter.Items9")});
            resources.ApplyResources(this.cboDelimiter, "cboDelimiter");
            this.cboDelimiter.Name = "cboDelimiter";
            // 
            // lblDelimiter
            // 
            resources.ApplyResources(this.lblDelimiter, "lblDelimiter");
            this.lblDelimiter.Name = "lblDelimiter";
            // 
            // CWizardPage8
            // 
            this.Controls.Add(this.lblDelimiter);
            this.Controls.Add(this.cboDelimiter);
            this.Controls.Add(this.chbEnableMultipleFields);
            this.Controls.Add(this.btnRemoveSelectedColumns);
            this.Controls.Add(this.lvTableColumns);
            this.Controls.Add(this.lblDisplayMember);
            this.Controls.Add(this.cboDisplayMember);
            this.Controls.Add(this.lblDataSources);
            this.Controls.Add(this.btnAddDataSource);
            this.Controls.Add(this.cboDataSources);
            this.Name = "CWizardPage8";
            resources.ApplyResources(this, "$this");
            ((System.ComponentModel.ISupportInitialize)(this.erpErrorProvider)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        
    }

    #endregion

    private System.Windows.Forms.ComboBox cboDataSources;
    private System.Windows.Forms.Button btnAddDataSource;
    private System.Windows.Forms.Label lblDataSources;


    private System.Windows.Forms.ComboBox cboDisplayMember;
    private System.Windows.Forms.Label lblDisplayMember;
    private System.Windows.Forms.ErrorProvider erpErrorProvider;
    private System.Windows.Forms.ColumnHeader colSelectedColumns;
    internal System.Windows.Forms.ListView lvTableColumns;
    private System.Windows.Forms.Button btnRemoveSelectedColumns;
    private System.Windows.Forms.CheckBox chbEnableMultipleFields;
    private System.Windows.Forms.ComboBox cboDelimiter;
    private System.Windows.Forms.Label lblDelimiter;
  }
}
