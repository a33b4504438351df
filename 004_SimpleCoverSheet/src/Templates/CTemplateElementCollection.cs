/*
 * Holds an ordered list of child template elements, keyed by element name. Inserting or replacing
 * an item sets its ParentElement to the collection's owner, and removing or clearing an item sets
 * it to null. XML is read and written one element at a time through SerializeHelper, and each item
 * is written under "TemplateElement" plus its ConfigurationOrder.
 */
using System.Collections.ObjectModel;

namespace SimpleCoverSheet.Templates
{
    public class CTemplateElementCollection : KeyedCollection<string, CTemplateElement>, System.Xml.Serialization.IXmlSerializable
    {
        private const string STR_TEMPLATEELEMENT_BASENAME = "TemplateElement";

        [System.Xml.Serialization.XmlIgnore]
        public CTemplateElement Owner
        {
            get
            {
                return m_teltOwner;
            }
            internal set
            {
                m_teltOwner = value;
            }
        }

        private CTemplateElement m_teltOwner;

        #region Constructors

        /// <summary>
        /// A collection made this way has no owner, so items added to it get a null parent until a
        /// template element adopts the collection.
        /// </summary>
        public CTemplateElementCollection()
        {
        }

        public CTemplateElementCollection(CTemplateElement owner)
        {
            m_teltOwner = owner;
        }

        #endregion

        protected override void ClearItems()
        {
            for (int i = 0; i < Items.Count; ++i)
            {
                Items[i].ParentElement = null;
            }
            base.ClearItems();
        }

        protected override void InsertItem(int index, CTemplateElement item)
        {
            item.ParentElement = this.Owner;
            base.InsertItem(index, item);
        }

        protected override void RemoveItem(int index)
        {
            this[index].ParentElement = null;
            base.RemoveItem(index);
        }

        protected override void SetItem(int index, CTemplateElement item)
        {
            item.ParentElement = this.Owner;
            base.SetItem(index, item);
        }

        /// <summary>
        /// Names are the keys, so a second item with the same name throws ArgumentException on
        /// insert.
        /// </summary>
        protected override string GetKeyForItem(CTemplateElement item)
        {
            return item.Name;
        }

        #region IXmlSerializable Implementation

        public System.Xml.Schema.XmlSchema GetSchema()
        {
            return null;
        }

        public void ReadXml(System.Xml.XmlReader reader)
        {
            // The empty flag must be read before ReadStartElement moves the reader past the
            // element.
            bool isEmpty = reader.IsEmptyElement;
            reader.ReadStartElement();
            if (isEmpty)
            {
                return;
            }

            // Reads children until the closing tag. An empty collection element has no children
            // and no closing tag to read.
            while (reader.NodeType != System.Xml.XmlNodeType.EndElement)
            {
                CTemplateElement element = SimpleCoversheet.Controls.Utils.SerializeHelper.Deserialize(reader, typeof(CTemplateElement)) as CTemplateElement;
                if (element != null)
                {
                    Add(element);
                }
            }

            reader.ReadEndElement();
        }

        public void WriteXml(System.Xml.XmlWriter writer)
        {
            foreach (CTemplateElement item in Items)
            {
                // An item with ConfigurationOrder 3 is written as "TemplateElement3".
                SimpleCoversheet.Controls.Utils.SerializeHelper.Serialize(
                    writer,
                    STR_TEMPLATEELEMENT_BASENAME + item.ConfigurationOrder.ToString(),
                    item);
            }
        }

        #endregion
    }

}
