using System;
using System.IO;
using System.Windows.Forms;

namespace SimpleCoverSheetShared
{
    /// <summary>
    /// The names and contact details the program shows. Initialize reads OEM overrides from
    /// oem.txt in the program's folder: lines of Key=Value with the keys ApplicationName,
    /// ApplicationCaption, OrderURL, SupportURL, MailSupport and PhoneSupport; lines starting with
    /// # and unknown keys are skipped.
    /// </summary>
    public static class COEMLocalizer
    {
        public const string OEM_FILE_NAME = "oem.txt";

        public static string ApplicationName { get; private set; } = "SimpleCoverSheet";
        public static string ApplicationCaption { get; private set; } = "SimpleCoverSheet";
        public static string OrderURL { get; private set; } = "https://www.example.com/order";
        public static string SupportURL { get; private set; } = "https://www.example.com/support";
        public static string MailSupport { get; private set; } = "support@example.com";
        public static string PhoneSupport { get; private set; } = String.Empty;

        public static void Initialize()
        {
            Initialize(Path.Combine(Application.StartupPath, OEM_FILE_NAME));
        }

        public static void Initialize(string oemFile)
        {
            if (!File.Exists(oemFile)) return;
            foreach (string raw in File.ReadAllLines(oemFile))
            {
                string line = raw.Trim();
                int eq = line.IndexOf('=');
                if (line.StartsWith("#") || eq <= 0) continue;
                string value = line.Substring(eq + 1).Trim();
                switch (line.Substring(0, eq).Trim())
                {
                    case "ApplicationName": ApplicationName = value; break;
                    case "ApplicationCaption": ApplicationCaption = value; break;
                    case "OrderURL": OrderURL = value; break;
                    case "SupportURL": SupportURL = value; break;
                    case "MailSupport": MailSupport = value; break;
                    case "PhoneSupport": PhoneSupport = value; break;
                }
            }
        }
    }
}
