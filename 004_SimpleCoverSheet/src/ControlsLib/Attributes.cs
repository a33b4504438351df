using System;

namespace SimpleCoversheet
{
    /// <summary>
    /// Names the base of the default names given to new instances of a class. The argument is a
    /// key of the form "ClassName_CLabelControl"; no text stands behind these keys, so the short
    /// name is taken from the key itself ("Label", "Barcode", "Coversheet").
    /// </summary>
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = false, Inherited = false)]
    public sealed class CCustomClassNameAttribute : Attribute
    {
        private const string KEY_PREFIX = "ClassName_";
        private readonly string m_sKey;

        public CCustomClassNameAttribute(string classNameKey)
        {
            m_sKey = classNameKey ?? string.Empty;
        }

        public string ClassNameKey
        {
            get { return m_sKey; }
        }

        public string ClassName
        {
            get
            {
                string name = m_sKey.StartsWith(KEY_PREFIX) ? m_sKey.Substring(KEY_PREFIX.Length) : m_sKey;
                if (name.Length > 1 && name[0] == 'C' && char.IsUpper(name[1]))
                    name = name.Substring(1);
                if (name.Length > "Control".Length && name.EndsWith("Control"))
                    name = name.Substring(0, name.Length - "Control".Length);
                return name;
            }
        }
    }
}

namespace SimpleCoversheet.Controls
{
    /// <summary>Name shown for a control class (toolbox, lists).</summary>
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = false, Inherited = false)]
    public sealed class CDisplayNameAttribute : System.ComponentModel.DisplayNameAttribute
    {
        public CDisplayNameAttribute(string displayName)
            : base(displayName)
        {
        }
    }

    /// <summary>
    /// Marks a property to be saved even though it is hidden from the property grid or ignored by
    /// XmlSerializer.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property, AllowMultiple = false)]
    public sealed class CIncludeIntoSerializationAttribute : Attribute
    {
    }
}
