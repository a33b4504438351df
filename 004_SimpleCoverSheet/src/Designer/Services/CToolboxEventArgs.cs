/*
 * Carries the toolbox item, its category and the designer host together as a single event payload.
 * The values are set once in the constructor and then exposed through read-only properties.
 */
using System;
using System.ComponentModel.Design;
using System.Drawing.Design;

namespace SimpleCoverSheet.Designer.Services
{
    public class CToolboxEventArgs : EventArgs
    {
        ToolboxItem m_item;
        string m_category;
        IDesignerHost m_host;

        /// <summary>
        /// Arguments are stored as given, without null checks, so any of the properties may return
        /// null.
        /// </summary>
        public CToolboxEventArgs(ToolboxItem item, string category, IDesignerHost host)
        {
            m_item = item;
            m_category = category;
            m_host = host;
        }

        public ToolboxItem Item
        {
            get
            {
                return m_item;
            }
        }
        public string Category
        {
            get
            {
                return m_category;
            }
        }
        public IDesignerHost Host
        {
            get
            {
                return m_host;
            }
        }
    }
}
