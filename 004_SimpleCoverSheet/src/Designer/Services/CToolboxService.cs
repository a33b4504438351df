/*
 * Holds the designer's toolbox items as category and item pairs in insertion order, starting with
 * a label item and a barcode item under the elements category. It also tracks one armed item for
 * the next rectangle: SetSelectedToolboxItem arms it and SelectedToolboxItemUsed clears it, and
 * each real change raises SelectedItemChanged. Every host argument is ignored, so all hosts share
 * the same items. An item serves as its own serialized form. CDesignerToolboxItem creates its
 * component through the host and then runs the component designer's initializer, destroying the
 * component if that fails.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing.Design;
using SimpleCoversheet.Controls;
using SimpleCoverSheet.Controls;
using SimpleCoverSheet.Localization;

namespace SimpleCoverSheet.Designer.Services
{
    /// <summary>
    /// The designer's toolbox: the items that can be drawn onto the sheet, by category, and the
    /// item that is armed for the next rectangle.
    /// </summary>
    public class CToolboxService : IToolboxService
    {
        private readonly IDesignerHost m_Host;
        /// <summary>
        /// A list of pairs rather than a dictionary, so one item may sit in several categories and
        /// even be added twice. The order of adding is kept for listing.
        /// </summary>
        private readonly List<KeyValuePair<string, ToolboxItem>> m_lstItems = new List<KeyValuePair<string, ToolboxItem>>();
        private ToolboxItem m_tbiSelected;
        /// <summary>
        /// The category used by AddToolboxItem when no category is given. Changing it does not
        /// filter GetToolboxItems.
        /// </summary>
        private string m_sSelectedCategory;

        public CToolboxService(IDesignerHost host)
        {
            m_Host = host;
            m_sSelectedCategory = Localizer.Category_Elements;
            AddToolboxItem(new CDesignerToolboxItem(typeof(CLabelControl)), Localizer.Category_Elements);
            AddToolboxItem(new CDesignerToolboxItem(typeof(CBarcodeControl)), Localizer.Category_Elements);
        }

        /// <summary>Raised when the armed item changes.</summary>
        public event EventHandler SelectedItemChanged;

        public CategoryNameCollection CategoryNames
        {
            get
            {
                // Each category appears once, in the order of its first item.
                List<string> names = new List<string>();
                foreach (KeyValuePair<string, ToolboxItem> pair in m_lstItems)
                    if (!names.Contains(pair.Key))
                        names.Add(pair.Key);
                return new CategoryNameCollection(names.ToArray());
            }
        }

        public string SelectedCategory
        {
            get { return m_sSelectedCategory; }
            set { m_sSelectedCategory = value; }
        }

        public ToolboxItem GetSelectedToolboxItem()
        {
            return m_tbiSelected;
        }

        public ToolboxItem GetSelectedToolboxItem(IDesignerHost host)
        {
            return m_tbiSelected;
        }

        public void SetSelectedToolboxItem(ToolboxItem toolboxItem)
        {
            // Compared by reference. Arming the same item again, or clearing when nothing is
            // armed, raises no event.
            if (m_tbiSelected == toolboxItem)
                return;
            m_tbiSelected = toolboxItem;
            if (SelectedItemChanged != null)
                SelectedItemChanged(this, EventArgs.Empty);
        }

        public void SelectedToolboxItemUsed()
        {
            // Disarms the toolbox after the armed item has been used, and notifies listeners
            // through SelectedItemChanged.
            SetSelectedToolboxItem(null);
        }

        public ToolboxItemCollection GetToolboxItems()
        {
            return GetToolboxItems((string)null);
        }

        public ToolboxItemCollection GetToolboxItems(string category)
        {
            List<ToolboxItem> items = new List<ToolboxItem>();
            // A null category returns every item. Otherwise the category names must match exactly
            // by ordinal string equality.
            foreach (KeyValuePair<string, ToolboxItem> pair in m_lstItems)
                if (category == null || pair.Key == category)
                    items.Add(pair.Value);
            return new ToolboxItemCollection(items.ToArray());
        }

        public ToolboxItemCollection GetToolboxItems(IDesignerHost host)
        {
            return GetToolboxItems();
        }

        public ToolboxItemCollection GetToolboxItems(string category, IDesignerHost host)
        {
            return GetToolboxItems(category);
        }

        public void AddToolboxItem(ToolboxItem toolboxItem)
        {
            // Files the item under whatever category is selected at the time of the call.
            AddToolboxItem(toolboxItem, m_sSelectedCategory);
        }

        public void AddToolboxItem(ToolboxItem toolboxItem, string category)
        {
            // There is no duplicate check, so an item added twice is returned twice by
            // GetToolboxItems.
            m_lstItems.Add(new KeyValuePair<string, ToolboxItem>(category, toolboxItem));
        }

        public void AddLinkedToolboxItem(ToolboxItem toolboxItem, IDesignerHost host)
        {
            AddToolboxItem(toolboxItem);
        }

        public void AddLinkedToolboxItem(ToolboxItem toolboxItem, string category, IDesignerHost host)
        {
            AddToolboxItem(toolboxItem, category);
        }

        public void RemoveToolboxItem(ToolboxItem toolboxItem)
        {
            // Removes the item from every category it was filed under.
            m_lstItems.RemoveAll(pair => pair.Value == toolboxItem);
        }

        public void RemoveToolboxItem(ToolboxItem toolboxItem, string category)
        {
            m_lstItems.RemoveAll(pair => pair.Value == toolboxItem && pair.Key == category);
        }

        public bool IsSupported(object serializedObject, IDesignerHost host)
        {
            // Only objects that already are ToolboxItem instances count as supported, to match the
            // identity serialization below.
            return serializedObject is ToolboxItem;
        }

        public bool IsSupported(object serializedObject, ICollection filterAttributes)
        {
            return serializedObject is ToolboxItem;
        }

        public bool IsToolboxItem(object serializedObject)
        {
            return serializedObject is ToolboxItem;
        }

        public bool IsToolboxItem(object serializedObject, IDesignerHost host)
        {
            return serializedObject is ToolboxItem;
        }

        public ToolboxItem DeserializeToolboxItem(object serializedObject)
        {
            // Anything that isn't a ToolboxItem gives null.
            return serializedObject as ToolboxItem;
        }

        public ToolboxItem DeserializeToolboxItem(object serializedObject, IDesignerHost host)
        {
            return serializedObject as ToolboxItem;
        }

        public object SerializeToolboxItem(ToolboxItem toolboxItem)
        {
            return toolboxItem;
        }

        public bool SetCursor()
        {
            // Returning false tells the caller the toolbox did not set the cursor.
            return false;
        }

        public void AddCreator(ToolboxItemCreatorCallback creator, string format)
        {
        }

        public void AddCreator(ToolboxItemCreatorCallback creator, string format, IDesignerHost host)
        {
        }

        public void RemoveCreator(string format)
        {
        }

        public void RemoveCreator(string format, IDesignerHost host)
        {
        }

        public void Refresh()
        {
        }
    }

    /// <summary>
    /// A toolbox item that creates its component through the host and then lets the component's
    /// designer initialize it (which opens the insert wizard). Mono's ToolboxItem skips that step.
    /// </summary>
    [Serializable]
    public class CDesignerToolboxItem : ToolboxItem
    {
        /// <summary>
        /// Kept so CreateComponentsCore knows which type to create.
        /// </summary>
        private readonly Type m_tComponentType;

        public CDesignerToolboxItem(Type componentType) : base(componentType)
        {
            m_tComponentType = componentType;
            // The DisplayName attribute of the component type, when present, replaces the display
            // name the base constructor set.
            DisplayNameAttribute name = (DisplayNameAttribute)Attribute.GetCustomAttribute(componentType, typeof(DisplayNameAttribute));
            if (name != null)
                DisplayName = name.DisplayName;
        }

        protected override IComponent[] CreateComponentsCore(IDesignerHost host, IDictionary defaultValues)
        {
            // Default values are ignored, so both overloads create the same component.
            return CreateComponentsCore(host);
        }

        protected override IComponent[] CreateComponentsCore(IDesignerHost host)
        {
            // Created through the host so that it lives in the host's container. The designer
            // looked up next belongs to that component.
            IComponent component = host.CreateComponent(m_tComponentType);
            IComponentInitializer initializer = host.GetDesigner(component) as IComponentInitializer;
            if (initializer != null)
            {
                try
                {
                    // Called with an empty dictionary, so the initializer gets no default values.
                    initializer.InitializeNewComponent(new Hashtable());
                }
                catch
                {
                    // On any failure the new component is taken out of the host again, so no
                    // half-initialized component stays on the sheet. The exception then goes on to
                    // the caller.
                    host.DestroyComponent(component);
                    throw;
                }
            }
            return new IComponent[] { component };
        }
    }
}
