using System;
using System.Collections.Generic;

namespace SimpleCoverSheetShared
{
    /// <summary>
    /// The program's command line:
    ///   SimpleCoverSheet.exe [file.xcs | http://url] [/print] [/pdf:out.pdf] [/hide]
    ///                        [/field:value]... [/groupby:column] [/verbose[:log]]
    /// The one argument that is not a switch names the cover sheet to open. /print prints all sheets
    /// when the form opens; /pdf:&lt;file&gt; writes them to that PDF file instead (it implies /print);
    /// /hide runs without showing the window (with /print or /pdf, otherwise it just exits);
    /// the n-th /field:&lt;value&gt; fills the n-th of the sheet's fields from the top, counting every
    /// field (a value at the place of a field the user does not fill is ignored);
    /// /groupby:&lt;column&gt; joins further data sources to the first on that column.
    /// Switches start with / or - and are not case-sensitive; /verbose belongs to Diag.
    /// </summary>
    public sealed class CommandLine
    {
        private static CommandLine s_instance;
        private readonly List<string> m_userFields = new List<string>();

        public static CommandLine Instance
        {
            get
            {
                if (s_instance == null)
                {
                    string[] all = Environment.GetCommandLineArgs();
                    string[] args = new string[Math.Max(0, all.Length - 1)];
                    Array.Copy(all, 1, args, 0, args.Length);
                    s_instance = Parse(args);
                }
                return s_instance;
            }
            set { s_instance = value; }
        }

        public string ConfigName { get; private set; }
        public bool PrintCoversheet { get; private set; }
        public bool PrintPDF { get; private set; }
        public string PdfOutput { get; private set; }
        public bool HideGUI { get; private set; }
        public string GroupBy { get; private set; } = String.Empty;

        public List<string> GetUserFields
        {
            get { return m_userFields; }
        }

        public static CommandLine Parse(string[] args)
        {
            CommandLine cl = new CommandLine();
            foreach (string arg in args ?? new string[0])
            {
                if (String.IsNullOrEmpty(arg)) continue;
                string name, value;
                if (!SplitSwitch(arg, out name, out value))
                {
                    cl.ConfigName = arg;
                    continue;
                }
                switch (name)
                {
                    case "print": cl.PrintCoversheet = true; break;
                    case "pdf": cl.PrintCoversheet = true; cl.PrintPDF = true; cl.PdfOutput = value; break;
                    case "hide": cl.HideGUI = true; break;
                    case "field": cl.m_userFields.Add(value ?? String.Empty); break;
                    case "groupby": cl.GroupBy = value ?? String.Empty; break;
                }
            }
            return cl;
        }

        private static readonly string[] s_switches = { "print", "pdf", "hide", "field", "groupby", "verbose" };

        /// <summary>
        /// True when arg is one of the known switches; a path such as /home/x.xcs is not a switch.
        /// </summary>
        private static bool SplitSwitch(string arg, out string name, out string value)
        {
            name = null;
            value = null;
            if (arg.Length < 2 || (arg[0] != '/' && arg[0] != '-')) return false;
            string body = arg.Substring(1);
            int colon = body.IndexOf(':');
            string n = (colon < 0 ? body : body.Substring(0, colon)).ToLowerInvariant();
            if (Array.IndexOf(s_switches, n) < 0) return false;
            name = n;
            value = colon < 0 ? null : body.Substring(colon + 1);
            return true;
        }
    }
}
