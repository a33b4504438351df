/*
 * Keeps user settings (culture name, panel widths, templates folder and a list of recent projects)
 * in one shared instance that is created the first time it is needed. The first read of Instance
 * calls Load. Load deserializes the XML file in the user's application-data folder when that file
 * exists, and otherwise returns an instance built from the field defaults. Save writes the current
 * instance back to the same path and wraps any failure in an ApplicationException with a localized
 * message. Reload only drops the cached instance, so the next read of Instance loads the file
 * again and unsaved changes on the old object are not picked up.
 */
using System;
using System.IO;
using System.Windows.Forms;
using System.Collections.Generic;
using SimpleCoverSheet.Localization;
using SimpleCoverSheet.Utils;

namespace SimpleCoverSheet.Configuration
{
    //********************************************************************************************
    public class CConfiguration
    {
        //****************************************************************************************
        private static object ms_LockFlag = new object();
        /// <summary>
        /// ConfigFileName combines this name with the application-data folder, and both Load and
        /// Save use the resulting path.
        /// </summary>
        private const string ConfigurationFileName = "config.xml";
        private const int RecentProjectNumber = 5;
        private static CConfiguration ms_Instance;
        private List<string> m_lstRecentProjects = new List<string>();
        private string m_CurrentCultureName = "en-US";
        private int m_iToolboxAreaWidth = 200;
        private int m_iPropertyGridAreaWidth = 300;
        /// <summary>
        /// The default is a Templates subfolder beside the executable, computed each time an
        /// instance is constructed.
        /// </summary>
        private String m_sTemplatesFolder = Path.Combine(Application.StartupPath, "Templates");


        //****************************************************************************************
        private CConfiguration()
        {
        }


        //****************************************************************************************
        public static CConfiguration Instance
        {
            get
            {
                // The lock makes the null check and the Load call one step, so two threads reading
                // Instance at the same time cannot each load their own copy.
                lock (ms_LockFlag)
                {
                    if (ms_Instance == null)
                    {
                        // Load reads the file that Save writes; without one, the defaults above stay.
                        ms_Instance = CConfiguration.Load();
                    }
                    return ms_Instance;
                }
            }
        }


        //****************************************************************************************
        public string CurrentCulture
        {
            get
            {
                return m_CurrentCultureName;
            }
            set
            {
                m_CurrentCultureName = value;
            }
        }


        //****************************************************************************************
        public int ToolboxAreaWidth
        {
            get
            {
                return m_iToolboxAreaWidth;
            }
            set
            {
                m_iToolboxAreaWidth = value;
            }
        }


        //****************************************************************************************
        public int PropertyGridAreaWidth
        {
            get
            {
                return m_iPropertyGridAreaWidth;
            }
            set
            {
                m_iPropertyGridAreaWidth = value;
            }
        }


        //*************************************************************************************
        public String TemplatesFolder
        {
            get { return m_sTemplatesFolder; }
            set { m_sTemplatesFolder = value; }
        }


        //****************************************************************************************
        public void Reload()
        {
            // Only the cached reference is cleared, and this object keeps its own values. The next
            // read of Instance returns a new object, so callers that still hold this one will not
            // see later changes.
            CConfiguration.ms_Instance = null;
        }


        //****************************************************************************************
        public void Save()
        {
            try
            {
                // Save writes to the path that Load reads, so whatever is saved here is what the
                // next Load returns.
                SerializeUtility.SerializeXML<CConfiguration>(CConfiguration.ConfigFileName, this);
            }
            catch (Exception e)
            {
                // The original exception is kept as the inner exception, and callers only see the
                // localized ApplicationException.
                throw new ApplicationException(Localizer.Error_UnableWriteToConfigFile, e);
            }
        }


        //****************************************************************************************
        private static String ConfigFileName
        {
            get
            {
                // The file sits directly in the current user's application-data folder, with no
                // subfolder, so each user keeps separate settings.
                return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ConfigurationFileName);
            }
        }


        //****************************************************************************************
        private static CConfiguration Load()
        {
            CConfiguration cCoversheet = new CConfiguration();
            // An unreadable file is logged and the defaults are used, so the program still starts.
            try
            {
                // A missing file is not an error: the default instance created above is returned
                // and nothing is logged.
                if (File.Exists(CConfiguration.ConfigFileName))
                    cCoversheet = SerializeUtility.DeserializeXML<CConfiguration>(CConfiguration.ConfigFileName);
            }
            catch (Exception e)
            {
                // When deserialization throws, cCoversheet still holds the default instance
                // created before the try, and that instance is what gets returned.
                SimpleCoverSheetShared.Log.SCSLog.WriteError(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, e));
            }
            return cCoversheet;
        }
    }
}
