/*
 * Shows a wrapped property in the property grid under texts looked up in a resource table. Value
 * reads and writes, resets, serialization checks, type queries, the converter, the editor and
 * change notifications all go straight to the wrapped descriptor. Each of the three texts builds a
 * key from a fixed prefix plus the property or category name. When no text is found, it falls back
 * to the wrapped descriptor's own text.
 */
using System;
using System.ComponentModel;
using System.Resources;

namespace SimpleCoversheet.Controls.PropertyDescriptors
{
    /// <summary>
    /// Wraps a property descriptor so the property grid shows localized texts: display name from
    /// "PG_DisplayName&lt;Property&gt;", description from "PG_Description&lt;Property&gt;" and category
    /// from "PG_Category&lt;Category&gt;"; the wrapped descriptor's own text where no resource exists.
    /// A derived class supplies the resources.
    /// </summary>
    public class DisplayNamePropertyDescriptor : PropertyDescriptor
    {
        /// <summary>
        /// Every override below delegates to this instance, not to the copy the base constructor
        /// makes.
        /// </summary>
        private readonly PropertyDescriptor m_pd;

        public DisplayNamePropertyDescriptor(PropertyDescriptor pd)
            : base(pd)
        {
            m_pd = pd;
        }

        /// <summary>
        /// Null here, so a plain instance always shows the wrapped descriptor's own texts; an
        /// override that returns a manager turns the lookups on.
        /// </summary>
        protected virtual ResourceManager ResourceManager
        {
            get { return null; }
        }

        private string GetText(string key, string fallback)
        {
            string text = null;
            // With no manager, text stays null and the fallback wins. A culture with no resources
            // at all throws MissingManifestResourceException, which is swallowed so the fallback
            // is used.
            if (ResourceManager != null)
            {
                try { text = ResourceManager.GetString(key); }
                catch (MissingManifestResourceException) { }
            }
            // An empty resource string counts as absent, so a blank entry cannot hide the wrapped
            // text.
            return string.IsNullOrEmpty(text) ? fallback : text;
        }

        public override string DisplayName
        {
            get { return GetText("PG_DisplayName" + m_pd.Name, m_pd.DisplayName); }
        }

        public override string Description
        {
            get { return GetText("PG_Description" + m_pd.Name, m_pd.Description); }
        }

        public override string Category
        {
            // The key is built from the category rather than the property name. For example,
            // category Layout gives PG_CategoryLayout for every property in it.
            get { return GetText("PG_Category" + m_pd.Category, m_pd.Category); }
        }

        public override Type ComponentType { get { return m_pd.ComponentType; } }
        public override bool IsReadOnly { get { return m_pd.IsReadOnly; } }
        public override Type PropertyType { get { return m_pd.PropertyType; } }
        public override TypeConverter Converter { get { return m_pd.Converter; } }
        public override bool CanResetValue(object component) { return m_pd.CanResetValue(component); }
        public override object GetValue(object component) { return m_pd.GetValue(component); }
        public override void ResetValue(object component) { m_pd.ResetValue(component); }
        public override void SetValue(object component, object value) { m_pd.SetValue(component, value); }
        public override bool ShouldSerializeValue(object component) { return m_pd.ShouldSerializeValue(component); }
        public override object GetEditor(Type editorBaseType) { return m_pd.GetEditor(editorBaseType); }
        public override void AddValueChanged(object component, EventHandler handler) { m_pd.AddValueChanged(component, handler); }
        public override void RemoveValueChanged(object component, EventHandler handler) { m_pd.RemoveValueChanged(component, handler); }
    }
}
