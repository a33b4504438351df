using System;
using System.Diagnostics;
using Simple.FileFunctions.Core;

namespace Simple.FileFunctions
{
    /// <summary>
    /// Diagnostic output of the programs. Warnings always go to the trace listeners; verbose lines
    /// only after the command line asked for them with /verbose (to standard error) or
    /// /verbose:&lt;file&gt; (appended to that file).
    /// </summary>
    public static class Diag
    {
        private static string s_tag = String.Empty;

        public static bool VerboseOn { get; set; }

        public static string LogFile { get; set; }

        /// <summary>
        /// Reads the /verbose switch from the program's arguments; Tag marks every line written.
        /// Other arguments are left for the program.
        /// </summary>
        public static void ApplyCommandLine(string[] args, string Tag)
        {
            s_tag = Tag ?? String.Empty;
            if (args == null) return;
            foreach (string arg in args)
            {
                if (arg == null || arg.Length < 2 || (arg[0] != '/' && arg[0] != '-')) continue;
                string sw = arg.Substring(1);
                if (sw.Equals("verbose", StringComparison.OrdinalIgnoreCase))
                    VerboseOn = true;
                else if (sw.StartsWith("verbose:", StringComparison.OrdinalIgnoreCase))
                {
                    VerboseOn = true;
                    LogFile = sw.Substring(8);
                }
            }
        }

        public static void Verbose(string Message)
        {
            if (VerboseOn) DiagLog.Write(LogFile, s_tag, "verbose", Message);
        }

        public static void Warn(string Message)
        {
            Trace.TraceWarning("{0}: {1}", s_tag, Message);
            if (VerboseOn) DiagLog.Write(LogFile, s_tag, "warning", Message);
        }
    }
}

namespace Simple.FileFunctions.Core
{
    /// <summary>Writes one diagnostic line to a file, or to standard error when no file is named.</summary>
    public static class DiagLog
    {
        private static readonly object s_lock = new object();

        public static void Write(string File, string Tag, string Level, string Message)
        {
            string line = String.Format("{0:yyyy-MM-dd HH:mm:ss} {1} {2}: {3}", DateTime.Now, Tag, Level, Message);
            lock (s_lock)
            {
                try
                {
                    if (String.IsNullOrEmpty(File))
                        Console.Error.WriteLine(line);
                    else
                        System.IO.File.AppendAllText(File, line + Environment.NewLine);
                }
                catch (Exception)
                {
                    // Diagnostics never stop the program.
                }
            }
        }
    }
}
