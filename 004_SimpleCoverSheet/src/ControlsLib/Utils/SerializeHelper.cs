using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Reflection;
using System.Xml;
using System.Xml.Serialization;

using Neodynamic.WinControls.BarcodeProfessional;

namespace SimpleCoversheet.Controls.Utils
{
    /// <summary>
    /// Saves and loads the properties of sheets, fields and templates as XML: one child element
    /// per property, named after it.
    /// - Saved: the properties shown in the property grid (Browsable) that XmlSerializer does not
    ///   ignore (XmlIgnore), and every property marked CIncludeIntoSerialization; each needs a
    ///   setter of any visibility, or an IXmlSerializable value that is read in place.
    /// - Values: IXmlSerializable values as nested elements (their own WriteXml/ReadXml), images
    ///   as base64 PNG, types by full name, data sources and enums by name, everything else
    ///   through its TypeConverter in the invariant culture. A null value is an element with
    ///   null="true".
    /// - Reading: DeserializeProperties reads the object's start tag and its property elements,
    ///   and stops on (does not consume) the object's end tag or the given stop element. The
    ///   properties named in its string[] argument are applied first, in that order, before the
    ///   others in document order (units and field types must be in place before the sizes and
    ///   values that depend on them). Unknown elements are skipped.
    /// </summary>
    public static class SerializeHelper
    {
        private const string NULL_ATTRIBUTE = "null";

        #region Writing

        public static void SerializeProperties(XmlWriter writer, object obj)
        {
            SerializeProperties(writer, obj, null);
        }

        /// <summary>Writes the saved properties of obj, except excludedProperty, as child elements.</summary>
        public static void SerializeProperties(XmlWriter writer, object obj, string excludedProperty)
        {
            foreach (PropertyDescriptor pd in TypeDescriptor.GetProperties(obj))
            {
                if (pd.Name == excludedProperty || !IsSaved(pd))
                    continue;
                PropertyInfo pi = FindProperty(obj.GetType(), pd.Name);
                if (pi == null || pi.GetIndexParameters().Length > 0)
                    continue;
                object value = pi.GetValue(obj, null);
                if (pi.GetSetMethod(true) == null && !(value is IXmlSerializable))
                    continue;
                if (!CanWrite(pi.PropertyType, value))
                    continue;
                Serialize(writer, pd.Name, value);
            }
        }

        /// <summary>Writes value as the element elementName.</summary>
        public static void Serialize(XmlWriter writer, string elementName, object value)
        {
            writer.WriteStartElement(elementName);
            if (value == null)
            {
                writer.WriteAttributeString(NULL_ATTRIBUTE, "true");
            }
            else if (value is INameableComponent)
            {
                // A reference to a named component (a field's data source) is saved as the name;
                // the sheet joins it to the component when it is read.
                writer.WriteString(((INameableComponent)value).Name);
            }
            else if (value is IXmlSerializable)
            {
                ((IXmlSerializable)value).WriteXml(writer);
            }
            else if (value is Image)
            {
                using (MemoryStream ms = new MemoryStream())
                {
                    ((Image)value).Save(ms, ImageFormat.Png);
                    writer.WriteString(Convert.ToBase64String(ms.ToArray()));
                }
            }
            else if (value is Type)
            {
                writer.WriteString(((Type)value).FullName);
            }
            else if (value is Enum)
            {
                // By name, not through the property grid's localized converter.
                writer.WriteString(value.ToString());
            }
            else
            {
                writer.WriteString(TypeDescriptor.GetConverter(value.GetType()).ConvertToInvariantString(value));
            }
            // A full end tag even when empty, so a collection that reads its own start and end
            // tags never meets an empty element.
            writer.WriteFullEndElement();
        }

        #endregion

        #region Reading

        public static void DeserializeProperties(XmlReader reader, object obj)
        {
            DeserializeProperties(reader, obj, null, null);
        }

        public static void DeserializeProperties(XmlReader reader, object obj, string[] firstProperties)
        {
            DeserializeProperties(reader, obj, null, firstProperties);
        }

        /// <summary>
        /// Reads obj's start tag and property elements up to its end tag or to stopElement,
        /// whichever comes first; the reader is left on that node.
        /// </summary>
        public static void DeserializeProperties(XmlReader reader, object obj, string stopElement, string[] firstProperties)
        {
            reader.MoveToContent();
            bool isEmpty = reader.IsEmptyElement;
            reader.ReadStartElement();
            if (isEmpty)
                return;

            List<KeyValuePair<string, string>> elements = new List<KeyValuePair<string, string>>();
            reader.MoveToContent();
            while (reader.NodeType == XmlNodeType.Element && reader.LocalName != stopElement)
            {
                string name = reader.LocalName;
                elements.Add(new KeyValuePair<string, string>(name, reader.ReadOuterXml()));
                reader.MoveToContent();
            }

            if (firstProperties != null)
            {
                foreach (string first in firstProperties)
                {
                    int index = elements.FindIndex(delegate(KeyValuePair<string, string> e) { return e.Key == first; });
                    if (index >= 0)
                    {
                        ApplyProperty(obj, elements[index].Key, elements[index].Value);
                        elements.RemoveAt(index);
                    }
                }
            }
            foreach (KeyValuePair<string, string> element in elements)
                ApplyProperty(obj, element.Key, element.Value);
        }

        /// <summary>Reads the element at the reader as a value of type; the whole element is consumed.</summary>
        public static object Deserialize(XmlReader reader, Type type)
        {
            reader.MoveToContent();
            return ReadValue(type, null, reader.ReadOuterXml());
        }

        /// <summary>Reads the barcode control's own element, written by its WriteXml.</summary>
        public static void DeserializeBarcodeProfessional(XmlReader reader, BarcodeProfessional barcode)
        {
            barcode.ReadXml(reader);
        }

        private static void ApplyProperty(object obj, string name, string outerXml)
        {
            PropertyInfo pi = FindProperty(obj.GetType(), name);
            if (pi == null || pi.GetIndexParameters().Length > 0)
                return;
            object current = pi.GetValue(obj, null);
            object value = ReadValue(pi.PropertyType, current, outerXml);
            MethodInfo setter = pi.GetSetMethod(true);
            if (setter != null)
                setter.Invoke(obj, new object[] { value });
        }

        private static object ReadValue(Type type, object current, string outerXml)
        {
            XmlReaderSettings settings = new XmlReaderSettings();
            settings.IgnoreWhitespace = true;
            using (XmlReader reader = XmlReader.Create(new StringReader(outerXml), settings))
            {
                reader.MoveToContent();
                if (reader.GetAttribute(NULL_ATTRIBUTE) == "true")
                    return null;

                // An object-typed property holds a reference saved by name (see Serialize).
                if (type == typeof(object))
                    return reader.ReadElementContentAsString();

                if (typeof(IXmlSerializable).IsAssignableFrom(type) || current is IXmlSerializable)
                {
                    IXmlSerializable value = current as IXmlSerializable ?? (IXmlSerializable)Activator.CreateInstance(type, true);
                    value.ReadXml(reader);
                    return value;
                }

                string text = reader.ReadElementContentAsString();
                if (typeof(Image).IsAssignableFrom(type))
                {
                    if (text.Length == 0)
                        return null;
                    using (MemoryStream ms = new MemoryStream(Convert.FromBase64String(text)))
                    using (Image image = Image.FromStream(ms))
                        return new Bitmap(image);
                }
                if (type == typeof(Type))
                    return CTypeLocator.GetInstance().GetTypeFromLoadedAssembly(text, null);
                if (type == typeof(string))
                    return text;
                if (type.IsEnum)
                    return Enum.Parse(type, text);
                return TypeDescriptor.GetConverter(type).ConvertFromInvariantString(text);
            }
        }

        #endregion

        #region Helpers

        private static bool IsSaved(PropertyDescriptor pd)
        {
            // Control.Visible reads false while the sheet itself is hidden, so it is no saved state.
            if (pd.Name == "Visible")
                return false;
            if (pd.Attributes[typeof(CIncludeIntoSerializationAttribute)] != null)
                return true;
            return pd.IsBrowsable && pd.Attributes[typeof(XmlIgnoreAttribute)] == null;
        }

        /// <summary>Whether a value of this property can be written and read back.</summary>
        private static bool CanWrite(Type type, object value)
        {
            if (value is IXmlSerializable || typeof(IXmlSerializable).IsAssignableFrom(type))
                return true;
            if (typeof(Image).IsAssignableFrom(type) || type == typeof(Type) || type == typeof(string) || type == typeof(object) || type.IsEnum)
                return true;
            TypeConverter converter = TypeDescriptor.GetConverter(type);
            return converter.CanConvertFrom(typeof(string)) && converter.CanConvertTo(typeof(string))
                && !(converter is ReferenceConverter) && !(converter is CollectionConverter);
        }

        /// <summary>
        /// The most derived public instance property of that name; a property hidden with "new"
        /// is found once, not reported as ambiguous.
        /// </summary>
        private static PropertyInfo FindProperty(Type type, string name)
        {
            for (Type t = type; t != null; t = t.BaseType)
            {
                PropertyInfo pi = t.GetProperty(name, BindingFlags.Public | BindingFlags.Instance | BindingFlags.DeclaredOnly);
                if (pi != null)
                    return pi;
            }
            return null;
        }

        #endregion
    }
}
