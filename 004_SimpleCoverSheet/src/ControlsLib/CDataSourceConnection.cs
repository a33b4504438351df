/*
 * Describes one ODBC connection of a sheet and saves it in the sheet file through
 * IXmlSerializable. WriteXml writes the stored fields as child elements, and ReadXml reads them
 * back in any order. OdbcConnectionString builds the driver string from the stored string and the
 * credentials, and OpenConnection opens it. GetConnectionTableNames lists the tables over such a
 * connection by trying catalogue queries in turn.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.Odbc;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using DataService;

namespace SimpleCoversheet.Controls
{
    /// <summary>
    /// An ODBC connection of the sheet, named so that its data sources can refer to it. The
    /// connection string keeps the wizard's CNType/Type marks; they are stripped, and UserId and
    /// Password added, when the connection is opened.
    /// </summary>
    [Designer(typeof(SimpleCoversheet.ControlsDesigners.CDatasourceConnectionDesigner))]
    public class CDataSourceConnection : Component, INameableComponent, IXmlSerializable
    {
        private string m_sName;

        /// <summary>The name chosen in the wizard; on a sheet it is also the component's site name.</summary>
        public string Name
        {
            get { return m_sName; }
            set
            {
                // The name is stored before the site is touched. The site name is written only
                // when it differs, and is left alone when the component is not sited.
                m_sName = value;
                if (Site != null && Site.Name != value)
                    Site.Name = value;
            }
        }
        public ESCSDSNType DSNType { get; set; }
        public string DSN { get; set; }
        public string ConnectionString { get; set; }
        public string DatabaseType { get; set; }
        /// <summary>
        /// UserId and Password reach the driver only when they are non-empty; empty ones leave any
        /// UID or PWD in ConnectionString as it is.
        /// </summary>
        public string UserId { get; set; }
        public string Password { get; set; }

        /// <summary>
        /// Lists and editors that show the object as text display its name.
        /// </summary>
        public override string ToString()
        {
            return Name;
        }

        /// <summary>The string given to the ODBC driver.</summary>
        public string OdbcConnectionString
        {
            get
            {
                // A null ConnectionString is parsed as empty, which gives a string holding only
                // the credentials.
                OdbcConnectionStringBuilder builder = new OdbcConnectionStringBuilder(ConnectionString ?? String.Empty);
                // Removing a key that isn't there does nothing, so strings without the marks pass
                // through unchanged.
                builder.Remove("CNType");
                builder.Remove("Type");
                // The indexer overwrites a UID or PWD already in the string, so these properties
                // win over the stored string.
                if (!String.IsNullOrEmpty(UserId)) builder["UID"] = UserId;
                if (!String.IsNullOrEmpty(Password)) builder["PWD"] = Password;
                return builder.ConnectionString;
            }
        }

        /// <summary>
        /// The caller owns the open connection and must dispose it.
        /// </summary>
        public OdbcConnection OpenConnection()
        {
            OdbcConnection connection = new OdbcConnection(OdbcConnectionString);
            connection.Open();
            return connection;
        }

        /// <summary>
        /// The tables and views of the data source. Mono's OdbcConnection.GetSchema fails, so the
        /// catalogue is asked in SQL: information_schema where the database has it, else SQLite's
        /// sqlite_master.
        /// </summary>
        public string[] GetConnectionTableNames()
        {
            // The queries are tried in this order. The first one that runs gives the answer, even
            // if it returns no rows, in which case the result is an empty array.
            string[] queries =
            {
                "SELECT name FROM sqlite_master WHERE type IN ('table','view') AND name NOT LIKE 'sqlite_%' ORDER BY name",
                "SELECT table_name FROM information_schema.tables WHERE table_schema NOT IN ('information_schema','pg_catalog','mysql','performance_schema','sys') ORDER BY table_name"
            };
            using (OdbcConnection connection = OpenConnection())
            {
                Exception last = null;
                foreach (string sql in queries)
                {
                    // Only an OdbcException moves on to the next query, on the same open
                    // connection. Any other exception leaves the method.
                    try
                    {
                        List<string> names = new List<string>();
                        using (OdbcCommand command = new OdbcCommand(sql, connection))
                        using (OdbcDataReader reader = command.ExecuteReader())
                            while (reader.Read()) names.Add(reader.GetString(0));
                        return names.ToArray();
                    }
                    catch (OdbcException e)
                    {
                        last = e;
                    }
                }
                // Reached only when every query failed; the last ODBC error is kept as the inner
                // exception.
                throw new ApplicationException("The data source lists no tables.", last);
            }
        }

        #region IXmlSerializable
        public XmlSchema GetSchema()
        {
            return null;
        }

        public void ReadXml(XmlReader reader)
        {
            // An empty element has no end tag, so after its start tag is read there is nothing
            // more to consume.
            bool empty = reader.IsEmptyElement;
            reader.ReadStartElement();
            if (empty) return;
            // Each child element is read whole, which moves the reader to the next one. Elements
            // with unknown names are read and dropped.
            while (reader.MoveToContent() == XmlNodeType.Element)
            {
                string name = reader.LocalName;
                string value = reader.ReadElementContentAsString();
                switch (name)
                {
                    case "Name": Name = value; break;
                    // Enum.Parse throws on a name that ESCSDSNType doesn't have.
                    case "DSNType": DSNType = (ESCSDSNType)Enum.Parse(typeof(ESCSDSNType), value); break;
                    case "DSN": DSN = value; break;
                    case "ConnectionString": ConnectionString = value; break;
                    case "DatabaseType": DatabaseType = value; break;
                    case "UserId": UserId = value; break;
                    case "Password": Password = value; break;
                }
            }
            // Consumes the end tag of the connection's own element.
            reader.ReadEndElement();
        }

        public void WriteXml(XmlWriter writer)
        {
            // Null strings are written as empty elements, so they come back as empty strings
            // rather than null.
            writer.WriteElementString("Name", Name ?? String.Empty);
            writer.WriteElementString("DSNType", DSNType.ToString());
            writer.WriteElementString("DSN", DSN ?? String.Empty);
            writer.WriteElementString("ConnectionString", ConnectionString ?? String.Empty);
            writer.WriteElementString("DatabaseType", DatabaseType ?? String.Empty);
            writer.WriteElementString("UserId", UserId ?? String.Empty);
            writer.WriteElementString("Password", Password ?? String.Empty);
        }
        #endregion
    }
}
