/*
 * Holds a set of wizard page headers keyed by page number and kept in ascending page order, with
 * at most one header per number. The wizard-pages constructor numbers headers from 1 in sequence,
 * and XML reading adds each header through Add, so the duplicate check applies there too.
 */
using System;
using System.Collections.Generic;
using SimpleCoversheet.Controls;

namespace SimpleCoverSheet.Templates
{
    [Serializable]
    public sealed class CWizardPageHeaderCollection : ICollection<CWizardPageHeader>, System.Xml.Serialization.IXmlSerializable
    {
        private const string STR_PAGEHEADERELEMENT_BASENAME = "PageHeader";

        /// <summary>
        /// The argument is a page number, not a position; with pages 1 to 3, this[0] throws
        /// KeyNotFoundException.
        /// </summary>
        public CWizardPageHeader this[int pageNumber]
        {
            get
            {
                return m_lstHeaders[pageNumber];
            }
        }

        SortedList<int, CWizardPageHeader> m_lstHeaders = new SortedList<int, CWizardPageHeader>();

        #region Constructors

        public CWizardPageHeaderCollection()
        {
        }

        public CWizardPageHeaderCollection(CWizardPageBase[] pages)
        {
            if (pages != null)
            {
                for (int i = 0;i < pages.Length;++i)
                {
                    // The page at array index i becomes page i + 1.
                    Add(new CWizardPageHeader(pages[i].MainCaption, pages[i].DescriptionCaption, i + 1));
                }
            }
        }

        #endregion

        #region ICollection<CWizardPageHeader> Members

        public void Add(CWizardPageHeader item)
        {
            // A second header for a page number throws ArgumentException, and the collection is
            // left unchanged.
            if (m_lstHeaders.ContainsKey(item.PageNumber))
            {
                throw new ArgumentException(string.Format("Header for the page {0} already set.", item.PageNumber));
            }
            m_lstHeaders.Add(item.PageNumber, item);
        }

        public void Clear()
        {
            m_lstHeaders.Clear();
        }

        /// <summary>
        /// Searches the values one by one rather than by key.
        /// </summary>
        public bool Contains(CWizardPageHeader item)
        {
            return m_lstHeaders.ContainsValue(item);
        }

        public void CopyTo(CWizardPageHeader[] array, int arrayIndex)
        {
            m_lstHeaders.Values.CopyTo(array, arrayIndex);
        }

        public int Count
        {
            get
            {
                return m_lstHeaders.Count;
            }
        }

        public bool IsReadOnly
        {
            get
            {
                return false;
            }
        }

        public bool Remove(CWizardPageHeader item)
        {
            // Removes whichever header is stored under this item's current page number.
            return m_lstHeaders.Remove(item.PageNumber);
        }

        public IEnumerator<CWizardPageHeader> GetEnumerator()
        {
            // Enumerates in ascending page-number order.
            return m_lstHeaders.Values.GetEnumerator();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return this.m_lstHeaders.Values.GetEnumerator();
        }

        #endregion

		#region IXmlSerializable Implementation

        public System.Xml.Schema.XmlSchema GetSchema()
        {
            return null;
        }

        public void ReadXml(System.Xml.XmlReader reader)
        {
            // An empty element has no children and no closing tag, so a single Read moves past it.
            if (reader.IsEmptyElement)
            {
                reader.Read();
                return;
            }

            reader.ReadStartElement();

            // Headers are read until the closing tag; a repeated page number throws through Add.
            while ((reader.NodeType != System.Xml.XmlNodeType.EndElement))
            {
                CWizardPageHeader header = SimpleCoversheet.Controls.Utils.SerializeHelper.Deserialize(reader, typeof(CWizardPageHeader)) as CWizardPageHeader;
                if (header != null)
                {
                    Add(header);
                }
            }

            reader.ReadEndElement();
        }

        public void WriteXml(System.Xml.XmlWriter writer)
        {
            // Headers are written in page-number order. Each header is written as "PageHeader"
            // followed by its number.
            foreach (CWizardPageHeader header in m_lstHeaders.Values)
            {
                SimpleCoversheet.Controls.Utils.SerializeHelper.Serialize(
                    writer,
                    STR_PAGEHEADERELEMENT_BASENAME + header.PageNumber.ToString(),
                    header);
            }
        }

        #endregion
    }
}
