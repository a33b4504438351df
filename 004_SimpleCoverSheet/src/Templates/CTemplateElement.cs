/*
 * Represents one node of a template tree. A node holds a name, a 1-based position among its
 * siblings, the wrapped component's type, page headers copied from the wizard that edits that
 * component, its child nodes and a link back to its parent. ChildElements and WizardHeaders are
 * created on first read, so callers never get null from them. The parent link is maintained by
 * CTemplateElementCollection as children are added and removed, and by the ChildElements setter.
 * Static helpers load toolbox or embedded images for a component type, and toolbox images are
 * cached per type.
 */
using System;

using SimpleCoversheet.Controls;

namespace SimpleCoverSheet.Templates
{
    [Serializable]
    public sealed class CTemplateElement : System.Xml.Serialization.IXmlSerializable
    {
        #region Properties

        public string Name
        {
            get
            {
                return m_sElementName;
            }
            private set
            {
                m_sElementName = value;
            }
        }

        /// <summary>
        /// This is the 1-based position among siblings; CTemplateElementCollection also writes the
        /// element under "TemplateElement" plus this number. Only this assembly can change it.
        /// </summary>
        public int ConfigurationOrder
        {
            get
            {
                return m_iConfigurationOrder;
            }
            internal set
            {
                m_iConfigurationOrder = value;
            }
        }

        /// <summary>
        /// Created empty on first read when no wizard supplied headers.
        /// </summary>
        public CWizardPageHeaderCollection WizardHeaders
        {
            get
            {
                if (m_wphWizardHeaders == null)
                {
                    m_wphWizardHeaders = new CWizardPageHeaderCollection();
                }
                return m_wphWizardHeaders;
            }
            private set
            {
                m_wphWizardHeaders = value;
            }
        }

        public CTemplateElementCollection ChildElements
        {
            get
            {
                if (m_tecChildElements == null)
                {
                    m_tecChildElements = new CTemplateElementCollection(this);
                }
                return m_tecChildElements;
            }
            // Assigning a collection makes this element its owner and the parent of every item,
            // which also fixes items added while the collection had no owner.
            private set
            {
                if (m_tecChildElements != value)
                {
                    m_tecChildElements = value;
                    if (m_tecChildElements != null)
                    {
                        m_tecChildElements.Owner = this;
                        for (int index = 0;index < m_tecChildElements.Count;index++)
                        {
                            m_tecChildElements[index].ParentElement = this;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// The runtime type of the wrapped component; it is null for group elements, which wrap no
        /// component.
        /// </summary>
        public Type ComponentType
        {
            get
            {
                return m_tpComponentType;
            }
            private set
            {
                m_tpComponentType = value;
            }
        }

        [System.Xml.Serialization.XmlIgnore]
        public CTemplateElement ParentElement
        {
            get
            {
                return m_teltParentElement;
            }
            internal set
            {
                m_teltParentElement = value;
            }
        }

        /// <summary>
        /// Toolbox images cached per component type and shared by all elements; only types that
        /// carry a ToolboxBitmap attribute get an entry.
        /// </summary>
        private static System.Collections.Hashtable m_htImagesForTypes = new System.Collections.Hashtable();
        /// <summary>
        /// A blank 16×16 image, used when a type has no toolbox image or the element has no
        /// component type.
        /// </summary>
        private static System.Drawing.Image m_imgDefault = new System.Drawing.Bitmap(16, 16);

        [System.Xml.Serialization.XmlIgnore]
        public System.Drawing.Image TypeImage
        {
            get
            {
                if (m_tpComponentType != null)
                {
                    return GetIconForType(m_tpComponentType);
                }

                return m_imgDefault;
            }
        }

        #endregion

        #region Members

        private string m_sElementName;
        private int m_iConfigurationOrder;
        private Type m_tpComponentType;

        private CWizardPageHeaderCollection m_wphWizardHeaders;
        private CTemplateElementCollection m_tecChildElements;

        private CTemplateElement m_teltParentElement;

        #endregion

        #region Constructor

        /// <summary>
        /// Default
        /// </summary>
        public CTemplateElement()
        {
        }

        /// <summary>
        /// The component must not be null, since its runtime type is read. Page headers come from
        /// the wizard for this kind of component, numbered from 1.
        /// </summary>
        public CTemplateElement(System.ComponentModel.IComponent component, string elementName, int configurationOrder)
        {
            Name = elementName;
            ConfigurationOrder = configurationOrder;
            ComponentType = component.GetType();

            frmWizardBase wizard = GetWizardForComponent(component);
            if (wizard != null)
            {
                WizardHeaders = new CWizardPageHeaderCollection(wizard.PagesInSequence);
            }
        }

        /// <summary>
        /// An element of no component, that groups the elements under it.
        /// </summary>
        internal CTemplateElement(string elementName, int configurationOrder)
        {
            Name = elementName;
            ConfigurationOrder = configurationOrder;
        }

        #endregion
        

        #region Static Members
        
        /// <summary>
        /// Loads a bitmap embedded next to type t. With no imageName, the resource name is the
        /// type's short name plus ".bmp", so "A.B.CTextLabel" gives "CTextLabel.bmp". A name such
        /// as "logo" is tried as "logo" and then as "logo.bmp". Extension checks ignore case, and
        /// any exception gives null.
        /// </summary>
        public static System.Drawing.Image GetImageFromResource(Type t, string imageName, bool large)
        {
            System.Drawing.Image image = null;
            try
            {
                string imagename = imageName;
                /*
                 * Without an imageName the resource name is formed from the type
                 * name plus ".bmp".
                 */
                string bitmapname = null;
                string iconname = null;
                if (imagename == null)
                {
                    imagename = t.FullName;
                    int dot = imagename.LastIndexOf('.');
                    if (dot != -1)
                    {
                        imagename = imagename.Substring(dot + 1);
                    }
                    bitmapname = imagename + ".bmp";
                }
                else if (string.Compare(System.IO.Path.GetExtension(imageName), ".ico", true, System.Globalization.CultureInfo.CurrentCulture) != 0)
                {
                    // A name ending in .bmp is used as it is; any other name is
                    // tried as given and with ".bmp" appended.
                    if (string.Compare(System.IO.Path.GetExtension(imageName), ".bmp", true, System.Globalization.CultureInfo.CurrentCulture) == 0)
                    {
                        bitmapname = imagename;
                    }
                    else
                    {
                        iconname = imagename;
                        bitmapname = imagename + ".bmp";
                    }
                }
                image = GetBitmapFromResource(t, iconname, large);
                if (image == null)
                {
                    image = GetBitmapFromResource(t, bitmapname, large);
                }
            }
            catch (Exception)
            {
            }
            return image;
        }

        private static System.Drawing.Image GetBitmapFromResource(Type t, string bitmapname, bool large)
        {
            if (bitmapname == null)
            {
                return null;
            }
            System.Drawing.Image img = null;
            // The resource name is taken relative to the namespace of t, so "x.bmp" for type A.B.T
            // is looked up as "A.B.x.bmp".
            System.IO.Stream manifestResourceStream = t.Module.Assembly.GetManifestResourceStream(t, bitmapname);
            if (manifestResourceStream != null)
            {
                img = new System.Drawing.Bitmap(manifestResourceStream);
            }
            return img;
        }

        private static System.Drawing.Image GetIconForType(Type type)
        {
            // A type without a ToolboxBitmap attribute is never cached, so the attribute lookup
            // repeats on each call and the default image is returned.
            if (!m_htImagesForTypes.ContainsKey(type))
            {
                System.Drawing.ToolboxBitmapAttribute[] attrs = type.GetCustomAttributes(typeof(System.Drawing.ToolboxBitmapAttribute), false) as System.Drawing.ToolboxBitmapAttribute[];
                if (attrs != null && attrs.Length > 0)
                {
                    m_htImagesForTypes.Add(type, attrs[0].GetImage(type));
                }
            }

            System.Drawing.Image img = m_htImagesForTypes[type] as System.Drawing.Image;
            if (img != null)
            {
                return img;
            }

            return m_imgDefault;
        }

        /// <summary>
        /// Picks the wizard form by component type; the checks run in this order and the first
        /// match wins. The wizard is used only for its page sequence, and any other component type
        /// gives null.
        /// </summary>
        private frmWizardBase GetWizardForComponent(System.ComponentModel.IComponent component)
        {
            frmWizardBase wizard = null;
            if (component is CCoversheetFieldControl)
            {
                wizard = new frmAddItemWizard(null, (CCoversheetFieldControl)component, ESCSWizardMode.FinishAfterLastPage);
            }
            else if (component is CBindingSource)
            {
                wizard = new frmAddDataSource(null, (CBindingSource)component, ESCSWizardMode.FinishAfterLastPage);
            }
            else if (component is CDataSourceConnection)
            {
                wizard = new frmAddDataConnection(null, (CDataSourceConnection)component, ESCSWizardMode.FinishAfterLastPage);
            }
            else if (component is CTextLabel)
            {
                wizard = new frmAddTextLabelWizard(null, (CTextLabel)component, ESCSWizardMode.FinishAfterLastPage);
            }

            return wizard;
        }

        #endregion

        #region IXmlSerializable Members

        public System.Xml.Schema.XmlSchema GetSchema()
        {
            return null;
        }

        public void ReadXml(System.Xml.XmlReader reader)
        {
            // Reads the properties and then consumes this element's closing tag, so the reader
            // stops after it for the enclosing collection.
            SimpleCoversheet.Controls.Utils.SerializeHelper.DeserializeProperties(reader, this);

            //read end element
            reader.ReadEndElement();
        }

        public void WriteXml(System.Xml.XmlWriter writer)
        {
            SimpleCoversheet.Controls.Utils.SerializeHelper.SerializeProperties(writer, this);
        }

        #endregion

    }
}
