using System;
using System.Collections;
using System.Windows.Forms;
using System.ComponentModel;
using SimpleCoversheet.Controls;
using SimpleCoverSheet.Localization;
using System.Diagnostics;
using Microsoft.Win32;
using System.Reflection;
using System.Runtime.Serialization;
using System.Xml.Serialization;
using SimpleCoverSheetShared.Log;

namespace SimpleCoverSheet.Utils
{
    /// <summary>
    /// Provides helper functions for serialization.
    /// </summary>
    public static class CBinarySerializeHelper
    {
        /// <summary>
        /// Writes the selected properties into info as three entries: "ItemsCount", plus parallel
        /// "Keys" and "Values" arrays. DeserializeObjectProperties reads them back under the same
        /// names.
        /// </summary>
        public static void GetObjectData(object objectToSerialize, System.Runtime.Serialization.SerializationInfo info)
        {
            PropertyDescriptorCollection properties = TypeDescriptor.GetProperties(objectToSerialize);
            XmlIgnoreAttribute ignorable = new XmlIgnoreAttribute();
            BrowsableAttribute browsable = new BrowsableAttribute(true);
            CIncludeIntoSerializationAttribute includable = new CIncludeIntoSerializationAttribute();
            Hashtable propertiesTable = new Hashtable();

            //retrieve serializable properties
            foreach (PropertyDescriptor property in properties)
            {
                // A property is kept when it is browsable and not marked XmlIgnore. A property
                // marked CIncludeIntoSerialization is always kept, which overrides both checks.
                if ((!property.Attributes.Contains(ignorable) && property.Attributes.Contains(browsable)) 
                    || property.Attributes.Contains(includable))
                {
                    object value = property.GetValue(objectToSerialize);
                    // Only what can be set back and written: no read-only collections (DataBindings),
                    // no value the formatter refuses (Mono's Cursor throws in its GetObjectData).
                    PropertyInfo pi = objectToSerialize.GetType().GetProperty(property.Name, property.PropertyType);
                    if (pi == null || pi.GetSetMethod(true) == null || !CanWrite(value))
                        continue;
                    // Hashtable.Add throws if the same property name is added twice.
                    propertiesTable.Add(property.Name, value);
                }
            }

            //put the propertiesTable into the "info" so it can be serialized
            object[] Keys = new object[propertiesTable.Count];
            object[] Values = new object[propertiesTable.Count];
            int i = 0;
            // Hashtable order is unspecified, but keys and values are copied in the same pass, so
            // Keys[i] always pairs with Values[i].
            foreach (System.Collections.DictionaryEntry entry in propertiesTable)
            {
                //store each dictionary entry in the arrays defined above
                Keys[i] = entry.Key;
                Values[i] = entry.Value;
                i++;
            }
            //now just add the arrays to the "info" via AddValue
            info.AddValue("ItemsCount", propertiesTable.Count);
            info.AddValue("Keys", Keys);
            info.AddValue("Values", Values);
        }

        private static bool CanWrite(object value)
        {
            if (value == null)
                return true;
            try
            {
                new System.Runtime.Serialization.Formatters.Binary.BinaryFormatter().Serialize(System.IO.Stream.Null, value);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Sets the properties written by GetObjectData back onto sender, matching them by name.
        /// itemsCount must not exceed the length of either array.
        /// </summary>
        public static void DeserializeObjectProperties(object sender, System.Runtime.Serialization.SerializationInfo si)
        {
            Type baseObjectType = sender.GetType();
            PropertyDescriptorCollection properties = TypeDescriptor.GetProperties(sender);
            
            //get the item count value from the "si"
            int itemsCount = si.GetInt32("ItemsCount");
            //get the Keys we stored as an object array
            object[] Keys = (object[])si.GetValue("Keys", typeof(object[]));
            //get the Values we stored as an object array
            object[] Values = (object[])si.GetValue("Values", typeof(object[]));

            //now make another hashtable that contains the Keys/Values
            Hashtable propertiesTable = new Hashtable();
            for (int i = 0; i < itemsCount; i++)
            {
                // Pairs are rebuilt by index, and a duplicate key throws here.
                propertiesTable.Add(Keys[i], Values[i]);
            }
            //now iterate through the hashtable and set each "objectToSerialize"
            //properties using the Keys as the property names
            if (propertiesTable.Count > 0 & propertiesTable != null)
            {
                foreach (DictionaryEntry entry in propertiesTable)
                {
                    // get the name of the property   
                    string propertyName = entry.Key as String;
                    // and its value
                    object propertyValue = entry.Value;

                    // A key that is not a string, or is empty, aborts the whole deserialization
                    // with SerializationException.
                    if (String.IsNullOrEmpty(propertyName))
                        throw new SerializationException(Localizer.CouldNotGetPropertyNameToDeserialize);


                    // The name lookup is case-sensitive, because ignoreCase is false.
                    PropertyDescriptor property = properties.Find(propertyName, false);

                    // obtain the property info
                    // note that IgnoreCase is set to false, since we know for sure
                    // that we set the property with matching letter case.
                    PropertyInfo pi = baseObjectType.GetProperty(propertyName, property.PropertyType);
                    // The property is looked up by both name and the descriptor's type. If either
                    // does not match, pi is null and deserialization stops.
                    if (pi == null)
                        throw new SerializationException(Localizer.CouldNotGetPropertyNameToDeserialize);

                    // set the property value
                    pi.SetValue(sender, propertyValue, null);

                }

            }
        }

    }




    /// <summary>
    /// Used for logging etc.
    /// </summary>
    public static class ExceptionProcessor
    {
        /// <summary>
        /// An ApplicationException counts as an expected error, so only its message is shown. Any
        /// other exception is shown with its message and stack trace, then logged.
        /// </summary>
        public static void Process(Exception exception)
        {            
            if (exception is ApplicationException)
            {
                ProcessApplicationException((ApplicationException)exception);
                return;
            }
            SCSLog.ShowError(string.Format("{0}\r\n\r\n{1}\r\n\r\n{2}", Localizer.App_UnhandledException, exception.Message, exception.StackTrace));
            WriteException(exception);
        }

        private static void ProcessApplicationException(ApplicationException exception)
        {
            SCSLog.ShowError(exception.Message);
            // Only the inner exception is logged. An ApplicationException without one is shown but
            // never written to the log.
            if (exception.InnerException != null){ WriteException(exception.InnerException);}
        }

        /// <summary>
        /// A failure while writing the log is shown to the user instead of being propagated out of
        /// the error handler.
        /// </summary>
        private static void WriteException(Exception exception)
        {
            try
            {
                SCSLog.WriteError(exception);
            }
            catch (ApplicationException e)
            {
                SCSLog.ShowError(e.Message);
            }
            catch
            {
                SCSLog.ShowError(Localizer.Common_UnableToWriteToLog);
            }
        }
    }

    /// <summary>
    /// Used for saving and reading simple values (such as user index or history) to the registry.
    /// </summary>
    public class RegSettings
    {

        #region "Constructors"

        private static volatile RegSettings instance;
        private static object syncRoot = new object();

        /// <summary>
        /// Double-checked locking. The volatile field lets the unlocked check see a fully built
        /// instance, and the second check under the lock stops two threads from each creating one.
        /// </summary>
        public static RegSettings Instance
        {
            get
            {
                if (instance == null)
                {
                    lock (syncRoot)
                    {
                        if (instance == null) instance = new RegSettings();
                    }
                }

                return instance;
            }
        }


        #endregion

        #region "Current User Methods"

        /// <summary>
        /// Gets a setting in CurrentUser section, "" if not exist.
        /// </summary>
        /// <param name="sAppName"></param>
        /// <param name="sSection"></param>
        /// <param name="sKey"></param>
        /// <returns></returns>
        public string CUGetStringSetting(string sAppName, string sSection, string sKey)
        {
            // Settings live under HKEY_CURRENT_USER\Software\<app>\<section>. A missing key or a
            // missing value both yield "".
            RegistryKey rk = Registry.CurrentUser.OpenSubKey("Software\\" + sAppName + "\\" + sSection);
            if (rk == null) return "";
            // Non-string values come back through ToString, so a DWORD value of 5 is returned as
            // "5".
            return rk.GetValue(sKey, "").ToString();
        }
        public string CUGetStringSetting(string sAppName, string sSection, string sKey, string sDefault)
        {
            RegistryKey rk = Registry.CurrentUser.OpenSubKey("Software\\" + sAppName + "\\" + sSection);
            if (rk == null) return sDefault;
            return rk.GetValue(sKey, sDefault).ToString();
        }

        public void CUSetStringSetting(string sAppName, string sSection, string sKey, string sValue)
        {
            RegistryKey rk = Registry.CurrentUser.OpenSubKey("Software\\" + sAppName + "\\" + sSection, true);
            // Opens the key for writing, or creates it together with any missing parent keys.
            if (rk == null) rk = Registry.CurrentUser.CreateSubKey("Software\\" + sAppName + "\\" + sSection);
            rk.SetValue(sKey, sValue);            
        }

        #endregion

        /// <summary>The folder that output files go to by default ("" when unset).</summary>
        public string DefaultOutputFolder
        {
            get { return CUGetStringSetting("SimpleCoverSheet2", "Folders", "DefaultOutputFolder", ""); }
        }

        /// <summary>The folder that input files are taken from by default ("" when unset).</summary>
        public string DefaultInputFolder
        {
            get { return CUGetStringSetting("SimpleCoverSheet2", "Folders", "DefaultInputFolder", ""); }
        }

    }
}
