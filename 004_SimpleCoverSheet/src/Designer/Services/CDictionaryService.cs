/*
 * An IDictionaryService kept in a Hashtable. GetKey scans linearly, compares values by reference,
 * and returns the first match in hashtable order, or null if none matches. GetValue returns null
 * for an unknown key, and SetValue overwrites a key that already exists.
 */
using System;
using System.Collections;
using System.ComponentModel.Design;

namespace SimpleCoverSheet.Designer.Services
{
    /// <summary>
    /// Summary description for CDictionaryService.
    /// </summary>
    public class CDictionaryService : IDictionaryService
    {
        public object GetKey(object value)
        {
            foreach(DictionaryEntry de in m_htHastable)
            {
                if(de.Value == value) return de.Key;
            }

            return null;
            
        }

        public object GetValue(object key)
        {
            return m_htHastable[key];            
        }

        public void SetValue(object key, object value)
        {
            if(m_htHastable.Contains(key))
            {
                m_htHastable[key] = value;
                return;
            }

            m_htHastable.Add(key, value);
        }

        private Hashtable m_htHastable = new Hashtable();
    }
}
