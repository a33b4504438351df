using System;
using System.Collections.Generic;
using System.IO;

namespace DataService
{
    /// <summary>How a data connection names its ODBC source; the value is kept as CNType in the
    /// connection string.</summary>
    public enum ESCSDSNType
    {
        dtODBCConfigured = 0,
        dtODBCConfiguredForMsAccess = 1,
        dtFileDSN = 2,
        dtMsAccessFile = 3,
        dtCustom = 4
    }

    /// <summary>The ODBC data sources (unixODBC) known on this machine.</summary>
    public static class Odbc
    {
        /// <summary>An Access file opened through the MDB Tools ODBC driver; the file path follows.</summary>
        public const string CONNECTION_STRING_BASE_ACCESS_FILE = "Driver={MDBTools};DBQ=";

        /// <summary>True when an installed ODBC driver reads Access 2007 (.accdb) files.</summary>
        public static bool HasACCDB_Access2007Support
        {
            get
            {
                foreach (string file in new[] { Environment.GetEnvironmentVariable("ODBCSYSINI") == null ? null : Path.Combine(Environment.GetEnvironmentVariable("ODBCSYSINI"), "odbcinst.ini"), "/etc/odbcinst.ini" })
                    foreach (string section in ReadSections(file))
                        if (section.Equals("MDBTools", StringComparison.OrdinalIgnoreCase))
                            return true;
                return false;
            }
        }

        /// <summary>
        /// The names of the user and system DSNs: the sections of $ODBCINI (or ~/.odbc.ini) and of
        /// the system odbc.ini, each name once, sorted.
        /// </summary>
        public static string[] GetDSN()
        {
            string home = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile);
            string userIni = Environment.GetEnvironmentVariable("ODBCINI") ?? Path.Combine(home, ".odbc.ini");
            string sysDir = Environment.GetEnvironmentVariable("ODBCSYSINI") ?? "/etc";
            SortedSet<string> names = new SortedSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (string file in new[] { userIni, Path.Combine(sysDir, "odbc.ini") })
                foreach (string section in ReadSections(file))
                    if (!section.Equals("ODBC Data Sources", StringComparison.OrdinalIgnoreCase) &&
                        !section.Equals("ODBC", StringComparison.OrdinalIgnoreCase))
                        names.Add(section);
            string[] result = new string[names.Count];
            names.CopyTo(result);
            return result;
        }

        private static IEnumerable<string> ReadSections(string file)
        {
            if (file == null || !File.Exists(file)) yield break;
            foreach (string raw in File.ReadAllLines(file))
            {
                string line = raw.Trim();
                if (line.StartsWith("[") && line.EndsWith("]") && line.Length > 2)
                    yield return line.Substring(1, line.Length - 2).Trim();
            }
        }
    }
}
