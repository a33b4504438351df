using System;
using System.IO;
using System.Windows.Forms;
using Simple.FileFunctions;

namespace SimpleCoverSheetShared.Log
{
    /// <summary>
    /// Shows messages to the user and writes errors to SimpleCoverSheet.log in the program's
    /// app-data folder.
    /// </summary>
    public static class SCSLog
    {
        public static string LogFile
        {
            get { return Path.Combine(Folders.GetWritableAppDataPath("SimpleCoversheet"), "SimpleCoverSheet.log"); }
        }

        public static void ShowError(string message)
        {
            Diag.Verbose("error shown: " + message);
            MessageBox.Show(message, COEMLocalizer.ApplicationCaption, MessageBoxButtons.OK, MessageBoxIcon.Error);
        }

        public static void ShowInfo(string message)
        {
            MessageBox.Show(message, COEMLocalizer.ApplicationCaption, MessageBoxButtons.OK, MessageBoxIcon.Information);
        }

        /// <summary>Appends the exception with its time; a failure to write is an ApplicationException.</summary>
        public static void WriteError(Exception exception)
        {
            try
            {
                File.AppendAllText(LogFile, String.Format("{0:yyyy-MM-dd HH:mm:ss} {1}{2}{2}", DateTime.Now, exception, Environment.NewLine));
            }
            catch (Exception e)
            {
                throw new ApplicationException("Unable to write to the log file " + LogFile + ": " + e.Message, e);
            }
        }
    }
}
