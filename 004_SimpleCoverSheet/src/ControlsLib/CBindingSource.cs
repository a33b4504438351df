/*
 * Holds the rows of one table of a CDataSourceConnection, read over ODBC into a DataTable, and
 * offers that table's DefaultView through IListSource, so field controls can read the rows like
 * any list. The source is saved as XML with its connection stored only by name: after ReadXml,
 * Connection stays null and LoadData throws until a connection object is assigned. Until LoadData
 * succeeds, the table is empty, so lists read from the source have no rows.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.Odbc;
using System.Linq;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;

namespace SimpleCoversheet.Controls
{
    /// <summary>
    /// A table (or some columns of it) of a data connection that feeds the sheet's fields. The
    /// connection is saved by name; the sheet joins the two again when it is read.
    /// </summary>
    [Designer(typeof(SimpleCoversheet.ControlsDesigners.CBindingSourceDesigner))]
    public class CBindingSource : Component, INameableComponent, IListSource, IXmlSerializable
    {
        private CDataSourceConnection m_Connection;
        /// <summary>
        /// Keeps the connection's name while no connection object is set; setting Connection to
        /// null leaves the last name here.
        /// </summary>
        private string m_sConnectionName;
        /// <summary>
        /// Starts as an empty table so ContainsColumn and GetList work before any load; LoadData
        /// swaps in a new table and does not refill this one.
        /// </summary>
        private DataTable m_dtData = new DataTable();

        private string m_sName;

        /// <summary>The name chosen in the wizard; on a sheet it is also the component's site name.</summary>
        public string Name
        {
            get { return m_sName; }
            set
            {
                m_sName = value;
                // Renames the site only when the component is sited and the name really differs.
                if (Site != null && Site.Name != value)
                    Site.Name = value;
            }
        }

        public CDataSourceConnection Connection
        {
            get { return m_Connection; }
            set
            {
                m_Connection = value;
                if (value != null) m_sConnectionName = value.Name;
            }
        }

        /// <summary>The name of the connection, also before the connection itself is joined.</summary>
        public string ConnectionName
        {
            // A joined connection's own name wins over the stored one.
            get { return m_Connection != null ? m_Connection.Name : m_sConnectionName; }
            set { m_sConnectionName = value; }
        }

        public string TableName { get; set; }

        /// <summary>
        /// Empty means every column: LoadData then selects "*".
        /// </summary>
        public string[] DataSourceColumns { get; set; } = new string[0];

        /// <summary>The rows read by LoadData.</summary>
        [Browsable(false)]
        public DataTable BindingSource
        {
            get { return m_dtData; }
        }

        /// <summary>User mode: the first source with populated fields; others join it on GroupBy.</summary>
        [Browsable(false)]
        public bool PrimaryBindingSource { get; set; }

        [Browsable(false)]
        public bool ChildBindingSource { get; set; }

        /// <summary>User mode: the binder helper of the primary source, for a child source.</summary>
        [Browsable(false)]
        public object PrimaryBinderHelper { get; set; }

        public void SetDataSourceConfiguration(CDataSourceConnection connection, string tableName, string[] columns)
        {
            Connection = connection;
            TableName = tableName;
            // A null column list becomes empty, so the next load selects all columns.
            DataSourceColumns = columns ?? new string[0];
        }

        public bool ContainsColumn(string column)
        {
            // Null or empty names never match; configured columns match regardless of case.
            return !String.IsNullOrEmpty(column) &&
                (m_dtData.Columns.Contains(column) || DataSourceColumns.Contains(column, StringComparer.OrdinalIgnoreCase));
        }

        /// <summary>Reads the chosen columns of the table from the connection.</summary>
        public void LoadData()
        {
            if (m_Connection == null)
                throw new InvalidOperationException("The data source " + Name + " has no connection.");
            // Example: columns Id and Name of table Orders give SELECT "Id", "Name" FROM "Orders".
            string columns = DataSourceColumns.Length == 0 ? "*" : String.Join(", ", DataSourceColumns.Select(QuoteName));
            DataTable table = new DataTable(TableName);
            using (OdbcConnection connection = m_Connection.OpenConnection())
            using (OdbcDataAdapter adapter = new OdbcDataAdapter("SELECT " + columns + " FROM " + QuoteName(TableName), connection))
                adapter.Fill(table);
            // Assigned only after Fill returns, so a failing query leaves the earlier rows in
            // place.
            m_dtData = table;
        }

        public void Refresh()
        {
            LoadData();
        }

        /// <summary>The first rows of a table, for the wizard's preview.</summary>
        public static DataTable GetTableDataPreview(CDataSourceConnection connection, string tableName, int rows)
        {
            DataTable table = new DataTable(tableName);
            using (OdbcConnection conn = connection.OpenConnection())
            using (OdbcDataAdapter adapter = new OdbcDataAdapter("SELECT * FROM " + QuoteName(tableName), conn))
                adapter.Fill(0, rows, table);
            return table;
        }

        /// <summary>A table or column name as an SQL identifier.</summary>
        private static string QuoteName(string name)
        {
            // Doubles inner quotes: a"b becomes "a""b", and null becomes "".
            return "\"" + (name ?? String.Empty).Replace("\"", "\"\"") + "\"";
        }

        public override string ToString()
        {
            return Name;
        }

        #region IListSource
        bool IListSource.ContainsListCollection
        {
            get { return false; }
        }

        IList IListSource.GetList()
        {
            // The DataView's rows are DataRowView objects whose columns TypeDescriptor exposes as
            // properties, which is how FillFromDatabase finds a column by name.
            return m_dtData.DefaultView;
        }
        #endregion

        #region IXmlSerializable
        public XmlSchema GetSchema()
        {
            return null;
        }

        public void ReadXml(XmlReader reader)
        {
            // Must be read before ReadStartElement, which consumes an empty element.
            bool empty = reader.IsEmptyElement;
            reader.ReadStartElement();
            if (empty) return;
            List<string> columns = new List<string>();
            while (reader.MoveToContent() == XmlNodeType.Element)
            {
                switch (reader.LocalName)
                {
                    case "Name": Name = reader.ReadElementContentAsString(); break;
                    // Sets only the name; the connection object is joined later.
                    case "ConnectionName": m_sConnectionName = reader.ReadElementContentAsString(); break;
                    case "TableName": TableName = reader.ReadElementContentAsString(); break;
                    case "DataSourceColumns":
                        // An empty element has no end tag to read, so it is skipped whole.
                        if (reader.IsEmptyElement) { reader.Skip(); break; }
                        reader.ReadStartElement();
                        while (reader.MoveToContent() == XmlNodeType.Element)
                            columns.Add(reader.ReadElementContentAsString());
                        reader.ReadEndElement();
                        break;
                    default: reader.Skip(); break;
                }
            }
            // Without a DataSourceColumns element the list is empty and all columns are read.
            DataSourceColumns = columns.ToArray();
            reader.ReadEndElement();
        }

        public void WriteXml(XmlWriter writer)
        {
            // Null values are written as empty strings, so a read-back name is "" rather than
            // null.
            writer.WriteElementString("Name", Name ?? String.Empty);
            writer.WriteElementString("ConnectionName", ConnectionName ?? String.Empty);
            writer.WriteElementString("TableName", TableName ?? String.Empty);
            writer.WriteStartElement("DataSourceColumns");
            foreach (string column in DataSourceColumns)
                writer.WriteElementString("Column", column);
            // Writes a full end tag even with no columns; ReadXml then reads start and end tags
            // and finds no items.
            writer.WriteFullEndElement();
        }
        #endregion
    }
}
