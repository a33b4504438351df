using System.IO;
using System.Xml;
using System.Xml.Serialization;

namespace SimpleCoverSheet.Utils
{
    /// <summary>Saves and loads objects as XML with XmlSerializer.</summary>
    public static class SerializeUtility
    {
        private static XmlSerializerNamespaces NoNamespaces()
        {
            XmlSerializerNamespaces ns = new XmlSerializerNamespaces();
            ns.Add(string.Empty, string.Empty);
            return ns;
        }

        /// <summary>Writes obj to fileName (created or replaced) as an indented XML document.</summary>
        public static void SerializeXML<T>(string fileName, T obj)
        {
            XmlWriterSettings settings = new XmlWriterSettings();
            settings.Indent = true;
            using (XmlWriter writer = XmlWriter.Create(fileName, settings))
            {
                new XmlSerializer(typeof(T)).Serialize(writer, obj, NoNamespaces());
            }
        }

        /// <summary>Writes obj as one element at the writer's current position.</summary>
        public static void SerializeXML<T>(XmlWriter writer, T obj)
        {
            new XmlSerializer(typeof(T)).Serialize(writer, obj, NoNamespaces());
        }

        /// <summary>Reads a T from the XML document fileName; whitespace between elements is ignored.</summary>
        public static T DeserializeXML<T>(string fileName)
        {
            XmlReaderSettings settings = new XmlReaderSettings();
            settings.IgnoreWhitespace = true;
            settings.IgnoreComments = true;
            using (FileStream stream = File.OpenRead(fileName))
            using (XmlReader reader = XmlReader.Create(stream, settings))
            {
                return (T)new XmlSerializer(typeof(T)).Deserialize(reader);
            }
        }
    }
}
