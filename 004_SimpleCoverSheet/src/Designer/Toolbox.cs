/*
 * A plain data model for toolbox contents. A CToolbox holds categories in order, each category has
 * a Name and ordered items, and each item names a type and its assembly. Categories and Items
 * return array copies, so changes must go through Add and Clear.
 */
using System;
using System.Xml.Serialization;
using Simple.FileFunctions;
using System.Collections.Generic;
using System.Xml.Schema;

namespace SimpleCoverSheet.Designer
{
	/// <summary>
	/// Summary description for CToolbox.
	/// </summary>
    public class CToolbox
    {
        private List<CToolboxCategory>  m_lstCategories = new List<CToolboxCategory>();

        public CToolboxCategory[] Categories
        {
            get
            {
                return m_lstCategories.ToArray();
            }
        }


        public int Count
        {
            get
            {
                return m_lstCategories.Count;
            }
        }

        /// <summary>
        /// There is no null or duplicate check, so the same category can be added twice.
        /// </summary>
        public void Add(CToolboxCategory category)
        {
            m_lstCategories.Add(category);
        }

        public void Clear()
        {
            m_lstCategories.Clear();
        }

        
    }


    [Serializable()]
    public class CToolboxCategory
    {
        private List<CToolboxItem>  m_lstToolboxItems = new List<CToolboxItem>();
        
        public string Name;

        public CToolboxItem[] Items
        {
            get
            {
                return m_lstToolboxItems.ToArray();
            }
        }

        public int Count
        {
            get
            {
                return m_lstToolboxItems.Count;
            }
        }

        /// <summary>
        /// Items stay in insertion order, and duplicates or nulls are accepted as given.
        /// </summary>
        public void Add(CToolboxItem item)
        {
            m_lstToolboxItems.Add(item);
        }

        public void Clear()
        {
            m_lstToolboxItems.Clear();
        }


    }

    [Serializable()]
    public class CToolboxItem
    {
        /// <summary>
        /// Both are stored as plain strings with no checking here; the code that reads them
        /// resolves them.
        /// </summary>
        public string   AssemblyName;
        public string   Type;
    }
}
