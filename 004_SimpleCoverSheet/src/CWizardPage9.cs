/*
 * Lets the user pick a data source connection, a table from it and the columns to use, shown in a
 * preview grid, and keeps these choices in a Hashtable under the keys "Connection", "TableName"
 * and "DataSourceColumns". SetPageValues must run first: it takes that Hashtable, fills the
 * connection list from the parent frmAddDataSource's DataSourceProviderService, then restores the
 * saved selections. Changing the connection reloads the table names, and choosing or typing a
 * table loads a row preview whose columns can be selected. GetPageValues writes the choices back
 * into the same Hashtable instance, and IsPageValid checks connection, table, columns and column
 * names, in that order. The event handlers share m_dscSelectedConnection and m_sTableName as the
 * current connection and table.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using System.Windows.Forms;
using System.Xml.Schema;

namespace SimpleCoverSheet
{
    public class CWizardPage9 : CWizardPageBase
    {
        /// <summary>
        /// Passed as the row count to GetTableDataPreview, so the grid shows a limited sample of
        /// the table rather than all its rows.
        /// </summary>
        private const int INT_NUMBER_OF_ROWS_TO_RETURN = 10;
        /// <summary>
        /// Set only by SetPageValues; GetPageValues writes into and returns this same instance, so
        /// until SetPageValues has run, writing to it throws and that error goes to
        /// ExceptionProcessor.
        /// </summary>
        private System.Collections.Hashtable m_htConnectionData;
        /// <summary>
        /// Current connection, set from the saved data and again on every connection selection
        /// change; when it is null, InitializeTablesCombo leaves the table list empty and
        /// GetTableData returns no preview.
        /// </summary>
        private SimpleCoversheet.Controls.CDataSourceConnection m_dscSelectedConnection;
        /// <summary>
        /// Last table chosen or typed; the Leave handler compares the combo text with it to avoid
        /// reloading a preview that is already shown.
        /// </summary>
        private string m_sTableName;
        /// <summary>
        /// Set after the first failed preview, so the retrieval error is reported once per page
        /// instance and later failures only leave the grid empty.
        /// </summary>
        private bool bExTableShown;
        
        private System.ComponentModel.IContainer components;
        public System.Windows.Forms.DataGridView grdTableColumns;
        private System.Windows.Forms.Label lblSelectTableColumn;
        public System.Windows.Forms.ComboBox cboTableNames;
        private System.Windows.Forms.Label lblTableName;
        public System.Windows.Forms.ComboBox cboConnections;
        private System.Windows.Forms.Label lblConnectionName;
        private System.Windows.Forms.Button btnAddConnection;
        private System.Windows.Forms.Button btnSelectAll;
        private System.Windows.Forms.Button btnSelectNone;
        private System.Windows.Forms.ErrorProvider erpErrorProvider;
        
        public override Control FirstPageControl
        {
            get { return cboConnections; }
        }

        public override bool IncludeIntoTemplateConfiguration
        {
            get { return true; }
        }
        /// <summary>
        /// When the parent is a frmWizardBase in Design mode, the connection combo and add button
        /// are disabled, so in that mode only the table and columns can be changed.
        /// </summary>
        public CWizardPage9(Form parentForm, bool isLastPage)
            : base(parentForm, isLastPage)
        {
            this.MainCaption = SimpleCoverSheet.Localization.Localizer.DataSourceConfiguration;
            this.DescriptionCaption = SimpleCoverSheet.Localization.Localizer.ConfigurePropertiesOfDataSource;
            InitializeComponent();
            //the below lines are added to fix SCSLAB-696
            this.erpErrorProvider.SetIconAlignment(this.cboConnections, ErrorIconAlignment.MiddleLeft);
            this.erpErrorProvider.SetIconPadding(this.cboConnections, 3);
            frmWizardBase frmWizardBase = this.ParentForm as frmWizardBase;
            if (frmWizardBase != null && frmWizardBase.WizardMode == ESCSWizardMode.Design)
            {
                this.btnAddConnection.Enabled = false;
                this.cboConnections.Enabled = false;
            }
        }
        /// <summary>
        /// Order matters here: the connection list must be bound before a connection is selected,
        /// and the table names must be loaded before a table is selected, since selecting the table
        /// loads the preview whose columns are then reselected. The null and missing-key checks
        /// throw before the try block, so they reach the caller unwrapped, unlike the errors raised
        /// inside it.
        /// </summary>
        public override void SetPageValues(object bindingSourceData)
        {
            if (bindingSourceData == null)
                throw new ArgumentNullException(String.Format(SimpleCoverSheet.Localization.Localizer.Error_InputParameterCouldNotBeNull, "bindingSourceData"));
            
            m_htConnectionData = bindingSourceData as Hashtable;

            if (m_htConnectionData == null 
                || !m_htConnectionData.Contains("Connection")
                || !m_htConnectionData.Contains("TableName")
                || !m_htConnectionData.Contains("DataSourceColumns"))
            {
                throw new ArgumentException("Invalid parameter value supplied.");
            }

            InitializeConnectionsList();
            try
            {
                m_dscSelectedConnection = m_htConnectionData["Connection"] as SimpleCoversheet.Controls.CDataSourceConnection;
                // Setting the selection raises cboConnections_SelectedIndexChanged, which tests
                // the connection and refills the table list.
                this.cboConnections.SelectedItem = m_dscSelectedConnection;

                m_sTableName = m_htConnectionData["TableName"] as string;
                this.InitializeTablesCombo();
                // Selecting a listed table raises cboP9TableNames_SelectedIndexChanged, which
                // loads the preview grid that the column loop below depends on.
                this.cboTableNames.SelectedItem = m_sTableName;
                // A saved name that is not in the list, for example because the table names could
                // not be read, is kept as typed text so GetPageValues still returns it; no preview
                // is loaded until the combo loses focus.
                if (this.cboTableNames.SelectedIndex == -1)
                {
                   this.cboTableNames.Text= m_sTableName; 
                }


                string[] saDataSourceColumns = m_htConnectionData["DataSourceColumns"] as string[];
                // Saved names that the grid does not contain are skipped: with saved {"Id","Name"}
                // and a grid holding only Id, only Id becomes selected.
                if (this.grdTableColumns.Columns.Count > 0 && saDataSourceColumns != null)
                {
                    for (int i = 0; i < saDataSourceColumns.Length; i++)
                    {
                        if (this.grdTableColumns.Columns.Contains(saDataSourceColumns[i]))
                            this.grdTableColumns.Columns[saDataSourceColumns[i]].Selected = true;
                    }
                }
            }
            catch (Exception ex)
            {
                SimpleCoversheet.Controls.Utils.ExceptionProcessor.Process(
                    new ApplicationException(SimpleCoverSheet.Localization.Localizer.Error_ConnectionError, ex));
            }
        }

        /// <summary>
        /// A table name typed by hand wins when nothing is selected in the list: typing "Orders",
        /// which is not listed, leaves SelectedIndex at -1, so "Orders" is stored.
        /// </summary>
        public override object GetPageValues()
        {
            try
            {
                m_htConnectionData["Connection"] = this.cboConnections.SelectedItem;
                if (this.cboTableNames.SelectedIndex == -1)
                {//not selected from the list hence get the text
                    m_htConnectionData["TableName"] = cboTableNames.Text;
                }
                else
                {
                    m_htConnectionData["TableName"] = cboTableNames.SelectedItem;
                }
                m_htConnectionData["DataSourceColumns"] = GetSelectedColumnNames();
            }
            catch (Exception ex)
            {
                SimpleCoversheet.Controls.Utils.ExceptionProcessor.Process(
                    new ApplicationException(SimpleCoverSheet.Localization.Localizer.Error_UnexpectedErrorOccured, ex));
            }
            return m_htConnectionData;
        }

        /// <summary>
        /// Names follow the order of the SelectedColumns collection, not the display order; with
        /// nothing selected a zero-length array is returned.
        /// </summary>
        public string[] GetSelectedColumnNames()
        {
            string[] saColumns = new string[grdTableColumns.SelectedColumns.Count];
            int j = 0;
            foreach (DataGridViewColumn dgvc in grdTableColumns.SelectedColumns)
            {
                saColumns[j] = dgvc.Name;
                j++;
            }
            return saColumns;
        }

        /// <summary>
        /// The else-if chain reports only the first failure, so one error marker is shown at a
        /// time, and columns are only checked once both a connection and a table name are present.
        /// </summary>
        public override bool IsPageValid()
        {
            bool valid = true;
            string sErrorString = string.Empty;

            try
            {
                //If connection is selected, table must be selected too.
                if (this.cboConnections.SelectedItem == null)
                {
                    ShowInvalidContol(this.cboConnections, SimpleCoverSheet.Localization.Localizer.PleaseSelectDataConnection);
                    valid = false;
                }
                else if (this.cboTableNames.SelectedIndex == -1 && this.cboTableNames.Text.Length == 0)
                {
                    if (this.cboTableNames.Text.Length == 0)//if empty string entered by user then only show the error message
                    {
                        ShowInvalidContol(this.cboTableNames, SimpleCoverSheet.Localization.Localizer.PleaseSelectTableName);
                        valid = false;
                    }
                }
                else if (grdTableColumns.SelectedColumns.Count < 1)
                {
                    ShowInvalidContol(this.grdTableColumns, SimpleCoverSheet.Localization.Localizer.PleaseSelectAccessibleColumns);
                    valid = false;
                }
                else if (!ValidateColumnNames(GetSelectedColumnNames(), out sErrorString))
                {
                    ShowInvalidContol(this.grdTableColumns, sErrorString);
                    valid = false;
                }
            }
            catch (Exception ex)
            {
                SimpleCoversheet.Controls.Utils.ExceptionProcessor.Process(
                    new ApplicationException(SimpleCoverSheet.Localization.Localizer.Error_UnexpectedErrorWhileValidating, ex));
            }
            return valid;
        }


        /// <summary>
        /// Rejects any name containing "--" and stops at the first match; a null array throws
        /// instead of returning false.
        /// </summary>
        private bool ValidateColumnNames(string[] saColumnNames, out string errorString)
        {
            errorString = string.Empty;

            if (saColumnNames == null)
            {
                throw new ArgumentNullException(String.Format(SimpleCoverSheet.Localization.Localizer.Error_InputParameterCouldNotBeNull,"saColumnNames"));
            }

            for (int i = 0; i < saColumnNames.Length; i++)
            {
                if (saColumnNames[i].IndexOf("--", 0) >= 0)
                {
                    errorString = String.Format(SimpleCoverSheet.Localization.Localizer.ColumnNameContainsProhibitedSymbolSequence, "--");
                    return false;
                }
            }
            return true;
        }
     
        /// <summary>
        /// Runs whenever the combo's data source or selection changes. A connection whose string
        /// fails TestConnection gets an error icon and an emptied table list; a valid connection,
        /// or no selection at all, reloads the table list and clears all error icons.
        /// </summary>
        private void cboConnections_SelectedIndexChanged(object sender, EventArgs e)
        {
            try
            {
                m_dscSelectedConnection = cboConnections.SelectedItem as SimpleCoversheet.Controls.CDataSourceConnection;

                if (m_dscSelectedConnection != null && !TestConnection(m_dscSelectedConnection.ConnectionString))
                {
                    //Binding error provider redordering fix for the SimpleLabel-543 issue
                    this.erpErrorProvider.SetIconAlignment(this.cboConnections, ErrorIconAlignment.MiddleLeft);
                    this.erpErrorProvider.SetIconPadding(this.cboConnections, 3);
                    this.erpErrorProvider.SetError(this.cboConnections, SimpleCoverSheet.Localization.Localizer.InvalidConnection);
                    //end binding error provider redordering fix
                    cboTableNames.Items.Clear();
                }
                else
                {
                    InitializeTablesCombo();
                    erpErrorProvider.Clear();
                }
            }
            catch (Exception ex)
            {
                SimpleCoversheet.Controls.Utils.ExceptionProcessor.Process(
                    new ApplicationException(SimpleCoverSheet.Localization.Localizer.Error_ErrorWhileRetrievingDataFromSource, ex));
            }
        }

        /// <summary>
        /// Requires the parent form to be a frmAddDataSource; binding the array with DisplayMember
        /// "Name" shows each connection's name and resets the selection, which raises the
        /// selection-changed handler. If the service is null the list is left as it was.
        /// </summary>
        private void InitializeConnectionsList()
        {
            if (ParentForm == null)
                throw new InvalidOperationException(SimpleCoverSheet.Localization.Localizer.Error_ParentFormCouldNotBeNull);

            frmAddDataSource parent = this.ParentForm as frmAddDataSource;
            if (parent == null)
                throw new InvalidOperationException(String.Format(SimpleCoverSheet.Localization.Localizer.Error_ExpectedObjectOfType, "frmAddDataSource"));
            if (parent.DataSourceProviderService != null)
            {
                SimpleCoversheet.Controls.CDataSourceConnection[] connections = parent.DataSourceProviderService.GetConnectionsList();

                cboConnections.DisplayMember = "Name";
                cboConnections.DataSource = connections;
            }
        }

        /// <summary>
        /// Clears the preview columns as well as the table list, so a stale preview from the
        /// previous connection never stays visible.
        /// </summary>
        private void InitializeTablesCombo()
        {
            try
            {
                grdTableColumns.Columns.Clear();
                cboTableNames.Items.Clear();

                if (m_dscSelectedConnection != null)
                {
                    string[] connTableNames = new string[] { };

                    // A failure while reading table names is ignored and leaves the list empty;
                    // the user can still type a table name by hand.
                    try
                    {
                        connTableNames = m_dscSelectedConnection.GetConnectionTableNames();
                    }
                    catch (Exception) { }

                    cboTableNames.Items.AddRange(connTableNames);
                }
            }
            catch (Exception ex)
            {
                SimpleCoversheet.Controls.Utils.ExceptionProcessor.Process(
                    new ApplicationException("Could not initialize combobox with table names.", ex));
            }
        }

        /// <summary>
        /// Unbinds the preview first, so a failed load leaves an empty grid rather than the
        /// previous table's columns.
        /// </summary>
        private void cboP9TableNames_SelectedIndexChanged(object sender, EventArgs e)
        {
            try
            {
                grdTableColumns.DataSource = null;
                if (this.cboTableNames.SelectedIndex != -1)
                {
                    m_sTableName = (string)this.cboTableNames.SelectedItem;
                    GetTableColumns(m_sTableName);
                }
                else//combo selection is null
                {
                    // Clearing the stored name makes the Leave handler treat any text typed next
                    // as a new table.
                    m_sTableName = null;//reset the property - issue fixed for the mantis qa issue 490
                    btnSelectAll.Enabled = btnSelectNone.Enabled = false;
                }
            }
            catch (Exception ex)
            {
                SimpleCoversheet.Controls.Utils.ExceptionProcessor.Process(
                    new ApplicationException(
                        SimpleCoverSheet.Localization.Localizer.Error_CouldNotRetrieveListOfTableColumns, ex));
            }
        }

        /// <summary>
        /// The grid starts in FullRowSelect because the DataGridView rejects FullColumnSelect while
        /// any column has Automatic sort mode, which bound columns get by default; sort modes are
        /// set to Programmatic before switching to column selection.
        /// </summary>
        private void GetTableColumns(string tableName)
        {
            this.grdTableColumns.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            grdTableColumns.DataSource = GetTableData(tableName);
            if (grdTableColumns.DataSource != null && grdTableColumns.Columns.Count > 0)
            {
                btnSelectAll.Enabled = btnSelectNone.Enabled = true;

                for (int i = 0; i < grdTableColumns.Columns.Count; i++)
                {
                    grdTableColumns.Columns[i].SortMode = DataGridViewColumnSortMode.Programmatic;
                }
                this.grdTableColumns.SelectionMode = DataGridViewSelectionMode.FullColumnSelect;
            }
            else
            {
                btnSelectAll.Enabled = btnSelectNone.Enabled = false;
            }
        }

        /// <summary>
        /// Returns null without a connection or when the preview cannot be read; GetTableColumns
        /// then disables the select-all and select-none buttons.
        /// </summary>
        private System.Data.DataTable GetTableData(string tableName)
        {
            if (m_dscSelectedConnection == null)
                return null;

            System.Data.DataTable table = SimpleCoversheet.Controls.CBindingSource.GetTableDataPreview(m_dscSelectedConnection, tableName, INT_NUMBER_OF_ROWS_TO_RETURN);
            if (table == null && this.bExTableShown == false)
            {
                SimpleCoversheet.Controls.Utils.ExceptionProcessor.Process(
                    new ApplicationException(SimpleCoverSheet.Localization.Localizer.Error_ErrorWhileRetrievingDataFromConnection, null));
                this.bExTableShown = true;
            }
            return table;
        }

        /// <summary>
        /// Clearing the selection raises cboP9TableNames_SelectedIndexChanged with index -1, which
        /// empties the preview and resets the stored table name.
        /// </summary>
        private void cboP9TableNames_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Delete)
            {//if user presses delete key then clear the combobox
                this.cboTableNames.SelectedItem = null;
            }
        }

        /// <summary>
        /// Opens the add-connection dialog through the parent's service; a null result means no
        /// connection was created and the list is left unchanged.
        /// </summary>
        private void btnP9AddConnection_Click(object sender, EventArgs e)
        {
            try
            {
                if (this.ParentForm == null)
                    throw new InvalidOperationException(SimpleCoverSheet.Localization.Localizer.Error_ParentFormCouldNotBeNull);

                frmAddDataSource parent = this.ParentForm as frmAddDataSource;
                if (parent == null)
                    throw new InvalidOperationException(String.Format(SimpleCoverSheet.Localization.Localizer.Error_ExpectedObjectOfType, "frmAddDataSource"));

                if (parent.DataSourceProviderService != null)
                {
                    SimpleCoversheet.Controls.CDataSourceConnection newConnection = parent.DataSourceProviderService.InvokeAddNewDataConnection(parent, FormStartPosition.CenterScreen);
                    if (newConnection != null)
                    {//The below line is required to fix the mantis issue "490 User cannot select newly created datatables",For more details refer the above said mantis issue.
                        // The list is rebuilt first because selecting an object that is not in the
                        // bound array would not select anything; selecting the new connection then
                        // loads its tables.
                        InitializeConnectionsList();

                        this.cboConnections.SelectedItem = newConnection;
                    }

                    Application.DoEvents();
                }
            }
            catch (Exception ex)
            {
                SimpleCoversheet.Controls.Utils.ExceptionProcessor.Process(
                    new ApplicationException(SimpleCoverSheet.Localization.Localizer.Error_UnexpectedErrorOccured, ex));
            }
        }

        private void btnSelectNone_Click(object sender, EventArgs e)
        {
            this.grdTableColumns.ClearSelection();
        }

        private void btnSelectAll_Click(object sender, EventArgs e)
        {
            this.grdTableColumns.SelectAll();
        }


        /// <summary>
        /// Reloads columns from non-empty combo text on focus loss when the table changed or no
        /// preview is shown, so a table name typed by hand also gets a preview.
        /// </summary>
        private void cboP9TableNames_Leave(object sender, EventArgs e)
        {
            try
            {
                // With text "Orders" equal to m_sTableName and a preview already bound, nothing is
                // reloaded; the same text with no bound preview triggers a reload.
                if (this.cboTableNames.Text.Length > 0
                    && (this.cboTableNames.Text != m_sTableName || grdTableColumns.DataSource == null))
                {
                    m_sTableName = this.cboTableNames.Text;
                    GetTableColumns(m_sTableName);
                }
            }
            catch (Exception ex)
            {
                SimpleCoversheet.Controls.Utils.ExceptionProcessor.Process(
                    new ApplicationException(
                        SimpleCoverSheet.Localization.Localizer.Error_CouldNotRetrieveListOfTableColumns, ex));
            }
        }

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
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CWizardPage9));
            this.grdTableColumns = new System.Windows.Forms.DataGridView();
            this.lblSelectTableColumn = new System.Windows.Forms.Label();
            this.cboTableNames = new System.Windows.Forms.ComboBox();
            this.lblTableName = new System.Windows.Forms.Label();
            this.cboConnections = new System.Windows.Forms.ComboBox();
            this.lblConnectionName = new System.Windows.Forms.Label();
            this.btnAddConnection = new System.Windows.Forms.Button();
            this.btnSelectAll = new System.Windows.Forms.Button();
            this.btnSelectNone = new System.Windows.Forms.Button();
            this.erpErrorProvider = new System.Windows.Forms.ErrorProvider(this.components);
            ((System.ComponentModel.ISupportInitialize)(this.grdTableColumns)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.erpErrorProvider)).BeginInit();
            this.SuspendLayout();
            // 
            // grdTableColumns
            // 
            this.grdTableColumns.AllowUserToAddRows = false;
            this.grdTableColumns.AllowUserToResizeRows = false;
            this.grdTableColumns.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.grdTableColumns.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.grdTableColumns.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically;
            resources.ApplyResources(this.grdTableColumns, "grdTableColumns");
            this.grdTableColumns.Name = "grdTableColumns";
            this.grdTableColumns.ReadOnly = true;
            this.grdTableColumns.RowHeadersVisible = false;
            this.grdTableColumns.VirtualMode = true;
            // 
            // lblSelectTableColumn
            // 
            resources.ApplyResources(this.lblSelectTableColumn, "lblSelectTableColumn");
            this.lblSelectTableColumn.Name = "lblSelectTableColumn";
            // 
            // cboTableNames
            // 
            this.cboTableNames.FormattingEnabled = true;
            resources.ApplyResources(this.cboTableNames, "cboTableNames");
            this.cboTableNames.MinimumSize = new System.Drawing.Size(150, 0);
            this.cboTableNames.Name = "cboTableNames";
            this.cboTableNames.SelectedIndexChanged += new System.EventHandler(this.cboP9TableNames_SelectedIndexChanged);
            this.cboTableNames.Leave += new System.EventHandler(this.cboP9TableNames_Leave);
            this.cboTableNames.KeyDown += new System.Windows.Forms.KeyEventHandler(this.cboP9TableNames_KeyDown);
            // 
            // lblTableName
            // 
            resources.ApplyResources(this.lblTableName, "lblTableName");
            this.lblTableName.Name = "lblTableName";

            //============================
            // cboConnections
            //============================	
            this.cboConnections.DropDownStyle = ComboBoxStyle.DropDownList;
            this.cboConnections.FormattingEnabled = true;
            resources.ApplyResources(this.cboConnections, "cboConnections");
            this.cboConnections.MinimumSize = new System.Drawing.Size(150, 0);//this size is used to show atleast 15 chars in the combo box. 
            this.cboConnections.Name = "cboConnections";
            this.cboConnections.SelectedIndexChanged += new System.EventHandler(this.cboConnections_SelectedIndexChanged);

            // 
            // lblConnectionName
            // 
            resources.ApplyResources(this.lblConnectionName, "lblConnectionName");
            this.lblConnectionName.Name = "lblConnectionName";

            // 
            // btnAddConnection
            // 
            resources.ApplyResources(this.btnAddConnection, "btnAddConnection");
            this.btnAddConnection.Name = "btnAddConnection";
            this.btnAddConnection.UseVisualStyleBackColor = true;
            this.btnAddConnection.Click += new System.EventHandler(this.btnP9AddConnection_Click);
            //
            //btnSelectAll
            //
            resources.ApplyResources(this.btnSelectAll, "btnSelectAll");
            this.btnSelectAll.Name = "btnSelectAll";
            this.btnSelectAll.UseVisualStyleBackColor = true;
            this.btnSelectAll.Click += new System.EventHandler(this.btnSelectAll_Click);
            //
            //btnSelectNone
            //
            resources.ApplyResources(this.btnSelectNone, "btnSelectNone");
            this.btnSelectNone.Name = "btnSelectNone";
            this.btnSelectNone.UseVisualStyleBackColor = true;
            this.btnSelectNone.Click += new System.EventHandler(this.btnSelectNone_Click);
            // 
            // erpErrorProvider
            // 
            this.erpErrorProvider.ContainerControl = this;
            // 
            // CWizardPage9
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.btnSelectNone);
            this.Controls.Add(this.btnSelectAll);
            this.Controls.Add(this.btnAddConnection);
            this.Controls.Add(this.lblConnectionName);
            this.Controls.Add(this.cboConnections);
            this.Controls.Add(this.grdTableColumns);
            this.Controls.Add(this.lblSelectTableColumn);
            this.Controls.Add(this.cboTableNames);
            this.Controls.Add(this.lblTableName);
            this.Name = "CWizardPage9";
            ((System.ComponentModel.ISupportInitialize)(this.grdTableColumns)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.erpErrorProvider)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion
        #endregion
    }
}
