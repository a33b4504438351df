using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Design;
using System.Globalization;
using System.Reflection;
using System.Resources;

namespace SimpleCoversheet.Controls.TypeConverters
{
    /// <summary>
    /// Shows enum values by their localized texts: the resource "PG_Enum&lt;Type&gt;&lt;Value&gt;"
    /// (e.g. PG_EnumContentAlignmentTopLeft), or the value name when there is no such text.
    /// A derived class supplies the resources.
    /// </summary>
    public class EnumTypeConverter : EnumConverter
    {
        public EnumTypeConverter(Type type) : base(type)
        {
        }

        protected virtual ResourceManager ResourceManager
        {
            get { return null; }
        }

        /// <summary>Resource key of one enum value.</summary>
        protected virtual string GetResourceKey(string valueName)
        {
            return "PG_Enum" + EnumType.Name + valueName;
        }

        private string GetText(string valueName)
        {
            string key = GetResourceKey(valueName);
            string text = null;
            if (key != null && ResourceManager != null)
            {
                try { text = ResourceManager.GetString(key); }
                catch (MissingManifestResourceException) { }
            }
            return string.IsNullOrEmpty(text) ? valueName : text;
        }

        public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
        {
            if (destinationType == typeof(string) && value != null && value.GetType() == EnumType && Enum.IsDefined(EnumType, value))
                return GetText(Enum.GetName(EnumType, value));
            return base.ConvertTo(context, culture, value, destinationType);
        }

        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            string text = value as string;
            if (text != null)
            {
                foreach (string name in Enum.GetNames(EnumType))
                {
                    if (GetText(name) == text)
                        return Enum.Parse(EnumType, name);
                }
            }
            return base.ConvertFrom(context, culture, value);
        }
    }

    /// <summary>
    /// Like EnumTypeConverter, but the resource key of each value is the text of the
    /// DescriptionAttribute on it (e.g. EEnumerations_LabelTypeUserInput).
    /// </summary>
    public class DescriptionEnumTypeConverter : EnumTypeConverter
    {
        public DescriptionEnumTypeConverter(Type type) : base(type)
        {
        }

        protected override string GetResourceKey(string valueName)
        {
            FieldInfo fi = EnumType.GetField(valueName);
            if (fi != null)
            {
                object[] attrs = fi.GetCustomAttributes(typeof(DescriptionAttribute), false);
                if (attrs.Length > 0)
                    return ((DescriptionAttribute)attrs[0]).Description;
            }
            return null;
        }
    }

    /// <summary>Property-grid converter of booleans.</summary>
    public class BooleanTypeConverter : BooleanConverter
    {
    }

    /// <summary>Property-grid converter of images.</summary>
    public class ImageTypeConverter : ImageConverter
    {
    }

    /// <summary>Property-grid converter of SizeF values ("width; height", expandable).</summary>
    public class SizeFTypeConverter : SizeFConverter
    {
    }

    /// <summary>Property-grid converter of colours.</summary>
    public class ColorTypeConverter : ColorConverter
    {
    }

    /// <summary>Property-grid converter of fonts.</summary>
    public class FontTypeConverter : FontConverter
    {
    }

    /// <summary>Drop-down colour picker of the property grid.</summary>
    public class ColorUITypeEditor : ColorEditor
    {
    }
}
