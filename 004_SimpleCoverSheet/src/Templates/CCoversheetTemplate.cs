/*
 * Builds a tree of template elements that mirrors a coversheet's components and controls, and
 * keeps an index from element name to element over the whole tree. Building from a coversheet
 * drains a work list of components and controls. Each one goes under the element of the component
 * it takes data from (a binding source's connection, a user control's data source), or under the
 * root when it has none, and missing parent elements are created first. Swapping and grouping edit
 * the tree in place and renumber the moved elements. After XML loading, ReadXml rebuilds the name
 * index from the loaded root, so lookups by name work only after that step.
 */
using System;
using System.Collections.Generic;

using BarcodeConfigurator;
using SimpleCoversheet.Controls;

namespace SimpleCoverSheet.Templates
{
    [Serializable]
    public sealed class CCoversheetTemplate : System.Xml.Serialization.IXmlSerializable, IConfigurableObject
    {
        /// <summary>
        /// Looks up any element in the tree by name, the root and groups included. Dictionary
        /// indexing throws KeyNotFoundException for an unknown name, so TryGetValue is the
        /// non-throwing route.
        /// </summary>
        public CTemplateElement this[string elementName]
        {
            get
            {
                return m_dicTemplateElements[elementName];
            }
        }
        #region Properties

        public string Name
        {
            get
            {
                return m_sTemplateName;
            }
            set
            {
                m_sTemplateName = value;
            }
        }

        public string TemplateDescription
        {
            get
            {
                return m_sTemplateDescription;
            }
            set
            {
                m_sTemplateDescription = value;
            }
        }

        public CTemplateElement CoversheetTemplateElement
        {
            get
            {
                return m_teltRootTemplateElement;
            }
            private set
            {
                m_teltRootTemplateElement = value;
            }
        }

        /// <summary>
        /// Assigned by the building constructor after the tree is made; the default constructor
        /// leaves it null.
        /// </summary>
        public CCoversheet Coversheet
        {
            get
            {
                return m_csCoversheet;
            }
            private set
            {
                m_csCoversheet = value;
            }
        }

        #endregion

        #region Members

        private string m_sTemplateName;
        private string m_sTemplateDescription;

        private CTemplateElement m_teltRootTemplateElement;
        /// <summary>
        /// Spans every level of the tree, so names must be unique across the whole template:
        /// Dictionary.Add throws ArgumentException on a repeat. It is filled while building from a
        /// coversheet, by GetNodesData after XML loading, and by GroupTemplateElements for each new
        /// group.
        /// </summary>
        private Dictionary<string, CTemplateElement> m_dicTemplateElements = new Dictionary<string, CTemplateElement>();

        private CCoversheet m_csCoversheet;

        #endregion

        #region Constructor

        /// <summary>
        /// Default constructor.
        /// </summary>
        public CCoversheetTemplate()
        {
        }

        /// <summary>
        /// Builds a template with a null name and description.
        /// </summary>
        public CCoversheetTemplate(CCoversheet coversheet) : this(null, null, coversheet)
        {
        }

        public CCoversheetTemplate(string templateName, string templateDescription, CCoversheet coversheet) : this()
        {
            // A null coversheet throws before any state changes; the element tree is built before
            // the coversheet is stored.
            if (coversheet == null)
            {
                throw new ArgumentNullException("coversheet");
            }

            CreateTemplateElementsCollection(coversheet);
            m_csCoversheet = coversheet;

            Name = templateName;
            TemplateDescription = templateDescription;
        }

        #endregion

        /// <summary>
        /// Loads Template from file and creates template object.
        /// </summary>
        /// <param name="sFileName">File name of template to load.</param>
        /// <returns>Template object instance.</returns>
        public static CCoversheetTemplate LoadTemplate(string sFileName)
        {
            // Deserialization ends in ReadXml, which rebuilds the name index, so the returned
            // template supports lookups by name.
            return SimpleCoverSheet.Utils.SerializeUtility.DeserializeXML<CCoversheetTemplate>(sFileName);
        }

        public bool TryGetValue(string key, out CTemplateElement element)
        {
            return m_dicTemplateElements.TryGetValue(key, out element);
        }

        /// <summary>
        /// Exchanges the positions of two children of one parent and gives each the 1-based
        /// ConfigurationOrder of the slot it lands in; the other siblings keep their orders.
        /// Passing the same element twice does nothing.
        /// </summary>
        public void SwapTemplateElements(CTemplateElement element1, CTemplateElement element2)
        {
            if (element1 == element2)
            {
                return;
            }

            // A root or detached element, or two elements under different parents, is rejected
            // before anything moves.
            if (element1.ParentElement == null)
            {
                throw new ArgumentException("element1.ParentElement");
            }

            if (element2.ParentElement == null)
            {
                throw new ArgumentException("element2.ParentElement");
            }

            if (element1.ParentElement != element2.ParentElement)
            {
                throw new NotSupportedException();
            }

            CTemplateElementCollection parentCollection1 = element1.ParentElement.ChildElements;
            CTemplateElementCollection parentCollection2 = element2.ParentElement.ChildElements;
            int index1 = parentCollection1.IndexOf(element1);
            int index2 = parentCollection2.IndexOf(element2);
            // A negative index means an element's parent link and the parent's child list
            // disagree; nothing has been moved yet.
            if (index1 < 0 || index2 < 0)
            {
                throw new InvalidOperationException(SimpleCoverSheet.Localization.Localizer.Error_UnexpectedErrorOccured);
            }

            if (parentCollection1 != parentCollection2)
            {
                parentCollection1[index1] = element2;
                element2.ConfigurationOrder = index1 + 1;
                parentCollection2[index2] = element1;
                element1.ConfigurationOrder = index2 + 1;
            }
            else
            {
                // Remove clears each ParentElement and Insert sets it back to the owner. The lower
                // index is inserted first so that the second insert lands correctly. Example: in
                // [A,B,C,D,E], swapping B (index 1) with D (index 3) leaves [A,C,E], D at 1 gives
                // [A,D,C,E], then B at 3 gives [A,D,C,B,E].
                parentCollection1.Remove(element1);
                parentCollection1.Remove(element2);
                if (index1 > index2)
                {
                    parentCollection1.Insert(index2, element1);
                    parentCollection1.Insert(index1, element2);
                }
                else
                {
                    parentCollection1.Insert(index1, element2);
                    parentCollection1.Insert(index2, element1);
                }
                element2.ConfigurationOrder = index1 + 1;
                element1.ConfigurationOrder = index2 + 1;
            }
        }

        /// <summary>
        /// Moves sibling elements, in the given order, into a new group element appended to their
        /// parent, as the template editor shows it. The group has no component; its name is
        /// "ConfigurationGroup", numbered when taken. Returns the group.
        /// </summary>
        public CTemplateElement GroupTemplateElements(CTemplateElementCollection ungroupedCollection)
        {
            if (ungroupedCollection == null || ungroupedCollection.Count == 0)
            {
                throw new ArgumentException("ungroupedCollection");
            }

            // The caller's collection is not the elements' owner, so the parent is found by search.
            CTemplateElement parent = null;
            // Only elements in the name index are searched, so a parent that is not indexed leaves
            // parent null and the call throws below.
            foreach (CTemplateElement element in m_dicTemplateElements.Values)
            {
                if (element.ChildElements.Contains(ungroupedCollection[0]))
                {
                    parent = element;
                }
            }
            foreach (CTemplateElement element in ungroupedCollection)
            {
                // Only siblings are grouped, so nothing moves when one of them is elsewhere.
                if (parent == null || !parent.ChildElements.Contains(element))
                {
                    throw new ArgumentException("ungroupedCollection");
                }
            }

            // Takes the first free name. With "ConfigurationGroup" and "ConfigurationGroup1"
            // taken, i reaches 2 and the group becomes "ConfigurationGroup2".
            string sGroupName = "ConfigurationGroup";
            for (int i = 1; m_dicTemplateElements.ContainsKey(sGroupName); i++)
            {
                sGroupName = "ConfigurationGroup" + i.ToString();
            }
            CTemplateElement group = new CTemplateElement(sGroupName, 0);
            // The loop runs over a copy, so it still works when the caller passes the parent's own
            // child collection, which the removals change. Moved elements are renumbered 1, 2, …
            // in the given order, and the group's collection makes the group their parent.
            foreach (CTemplateElement element in new List<CTemplateElement>(ungroupedCollection))
            {
                parent.ChildElements.Remove(element);
                element.ConfigurationOrder = group.ChildElements.Count + 1;
                group.ChildElements.Add(element);
            }
            // The group goes last among the remaining siblings. A parent with 5 children that
            // groups 2 keeps 3, so the group gets order 4. Indexing the group's name reserves it
            // for the next grouping.
            group.ConfigurationOrder = parent.ChildElements.Count + 1;
            parent.ChildElements.Add(group);
            m_dicTemplateElements.Add(group.Name, group);
            return group;
        }

        private void CreateTemplateElementsCollection(CCoversheet coversheet)
        {
            // The root wraps the coversheet itself, is named "Coversheet" and has order 1; every
            // element without a data parent hangs under it.
            m_teltRootTemplateElement = new CTemplateElement(coversheet, "Coversheet", 1);
            m_dicTemplateElements.Add(m_teltRootTemplateElement.Name, m_teltRootTemplateElement);

            // Components and controls go into one work list, which AddTemplateElements empties.
            List<System.ComponentModel.IComponent> components = new List<System.ComponentModel.IComponent>();
            foreach (System.ComponentModel.IComponent component in coversheet.Components)
            {
                components.Add(component);
            }
            foreach (System.ComponentModel.IComponent component in coversheet.Controls)
            {
                components.Add(component);
            }

            AddTemplateElements(components);
        }

        private void AddTemplateElements(List<System.ComponentModel.IComponent> components)
        {
            // Each call removes its own component from the list, together with any parent it
            // places first, so the loop ends once every component is handled.
            while (components.Count > 0)
            {
                AddTemplateElement(components, components[0]);
            }
        }

        /// <summary>
        /// Places one component under its parent's element. When the parent's element does not
        /// exist yet, it is created first by recursion, so a parent is always in the tree and the
        /// index before its children.
        /// </summary>
        private CTemplateElement AddTemplateElement(List<System.ComponentModel.IComponent> components, System.ComponentModel.IComponent component)
        {
            if (components == null)
            {
                throw new ArgumentNullException("components");
            }
            if (component == null)
            {
                throw new ArgumentNullException("component");
            }

            string sParentComponentName = GetParentComponentName(component);
            CTemplateElement teltParentElement = null;

            if (sParentComponentName != null)
            {
                // A named parent that is not yet indexed is looked for among the waiting
                // components. If it is not there, Find returns null and the recursive call throws
                // ArgumentNullException.
                if (!m_dicTemplateElements.TryGetValue(sParentComponentName, out teltParentElement))
                {
                    System.ComponentModel.IComponent componentToSearchFrom = components.Find(
                        delegate(System.ComponentModel.IComponent tmpComponent)
                        {
                            return this.GetComponentName(tmpComponent) == sParentComponentName;
                        }
                        );

                    teltParentElement = AddTemplateElement(components, componentToSearchFrom);
                }
            }
            else
            {
                teltParentElement = m_teltRootTemplateElement;
            }

            CTemplateElement teltThisElement = null;
            string sComponentName = GetComponentName(component);
            // A component without a name gets no element and the method returns null, but the
            // component still leaves the work list.
            if (sComponentName != null)
            {
                // The order is the parent's child count plus one, so children are numbered 1, 2, …
                // in placement order.
                teltThisElement = new CTemplateElement(component, sComponentName, teltParentElement.ChildElements.Count + 1);
                if (teltThisElement != null)
                {
                    teltParentElement.ChildElements.Add(teltThisElement);
                    m_dicTemplateElements.Add(teltThisElement.Name, teltThisElement);
                }
            }
            components.Remove(component);

            return teltThisElement;
        }

        /// <summary>
        /// Walks depth-first from the given element and indexes each node by name, rebuilding the
        /// index for a tree read from XML. A repeated name throws ArgumentException.
        /// </summary>
        private void GetNodesData(CTemplateElement templateElement)
        {
            if (templateElement != null)
            {
                m_dicTemplateElements.Add(templateElement.Name, templateElement);

                foreach (CTemplateElement childElement in templateElement.ChildElements)
                {
                    GetNodesData(childElement);
                }
            }
        }

        /// <summary>
        /// Prefers the component's own Name and falls back to its site name; returns null when
        /// there is neither.
        /// </summary>
        private string GetComponentName(System.ComponentModel.IComponent component)
        {
            if (component != null)
            {
                SimpleCoversheet.Controls.INameableComponent nameableComponent = component as SimpleCoversheet.Controls.INameableComponent;
                if (nameableComponent != null)
                {
                    return nameableComponent.Name;
                }
                else
                {
                    if (component.Site != null)
                    {
                        return component.Site.Name;
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// The data parent is a binding source's connection, or a customized user control's data
        /// source when that is a component. Any other component, or a parent without a name, gives
        /// null, which places the element under the root.
        /// </summary>
        private string GetParentComponentName(System.ComponentModel.IComponent component)
        {
            string sParentComponentName = null;
            System.ComponentModel.IComponent parentComponent = null;

            if (component is SimpleCoversheet.Controls.CBindingSource)
            {
                parentComponent = ((SimpleCoversheet.Controls.CBindingSource)component).Connection;
            }
            else if (component is SimpleCoversheet.Controls.CCustomizedUserControl)
            {
                parentComponent = ((SimpleCoversheet.Controls.CCustomizedUserControl)component).DataSource as System.ComponentModel.IComponent;
            }

            if (parentComponent != null)
            {
                sParentComponentName = GetComponentName(parentComponent);
            }

            return sParentComponentName;
        }

        private void NameChanged(object sender, EventArgs e)
        {
            // Keeps Name in step with the first text box handed out by
            // GetListOfControlsToConfigure.
            System.Windows.Forms.Control ctNameControl = sender as System.Windows.Forms.Control;
            if (ctNameControl != null)
            {
                Name = ctNameControl.Text;
            }
        }

        private void DescriptionChanged(object sender, EventArgs e)
        {
            System.Windows.Forms.Control ctDescriptionControl = sender as System.Windows.Forms.Control;
            if (ctDescriptionControl != null)
            {
                TemplateDescription = ctDescriptionControl.Text;
            }
        }

        #region IXmlSerializable implementation

        public System.Xml.Schema.XmlSchema GetSchema()
        {
            return null;
        }

        /// <summary>
        /// Properties are read first and the closing tag consumed. Only then is the index rebuilt
        /// from CoversheetTemplateElement, which the property read must already have set.
        /// </summary>
        public void ReadXml(System.Xml.XmlReader reader)
        {
            SimpleCoversheet.Controls.Utils.SerializeHelper.DeserializeProperties(reader, this);

            // read end element
            reader.ReadEndElement();

            GetNodesData(CoversheetTemplateElement);
        }

        public void WriteXml(System.Xml.XmlWriter writer)
        {
            SimpleCoversheet.Controls.Utils.SerializeHelper.SerializeProperties(writer, this);
        }

        #endregion

        public System.Windows.Forms.Control[] GetListOfControlsToConfigure()
        {
            // The first box edits the name and the second the description; the handlers wired
            // below copy every text change into the template at once.
            System.Windows.Forms.Control[] ctControlsList =
                 new System.Windows.Forms.Control[]
                 {
                     new BarcodeConfigurator.CBaseTextboxControl(SimpleCoverSheet.Localization.Localizer.TemplateName, Name, new System.Drawing.Size(88, 30)),
                     new BarcodeConfigurator.CBaseTextboxControl(SimpleCoverSheet.Localization.Localizer.Description, TemplateDescription, new System.Drawing.Size(88, 30))
                 };
            ctControlsList[0].TextChanged += NameChanged;
            ctControlsList[1].TextChanged += DescriptionChanged;
            return ctControlsList;
        }

        #region IConfigurableObject Members

        [System.Xml.Serialization.XmlIgnore]
        public string Caption
        {
            get { return "Template Params"; }
        }

        #endregion
    }
}
