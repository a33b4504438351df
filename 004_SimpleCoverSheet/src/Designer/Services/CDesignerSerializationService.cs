/*
 * Turns designer components into XML strings and back. Serialize writes each object, plus the
 * associated components its designer reports, as one XmlSerializer string. Deserialize rebuilds an
 * object from each string by resolving the root element name to a type, so it expects data shaped
 * as Serialize writes it. Errors go to ExceptionProcessor and are not thrown: an object that fails
 * is left out of Serialize's result, and a failing Deserialize returns null.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.ComponentModel.Design.Serialization;
using System.IO;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using System.Text;
using System.Collections.Generic;

namespace SimpleCoverSheet.Designer.Services
{
	/// <summary>
	/// Summary description for CDesignerSerializationService.
	/// </summary>
	public class CDesignerSerializationService : IDesignerSerializationService
	{
		public CDesignerSerializationService(IDesignerHost host)
		{
			m_Host = host;
		}

		public ICollection Deserialize(object serializationData)
		{
			try
			{
				// Anything other than a string array makes this cast throw, which lands in the
				// catch, so the method returns null.
				string[] ss = (string[])serializationData;
				if (ss != null)
				{
					object[] os = new object[ss.Length];
					XmlReaderSettings s = new XmlReaderSettings();
					s.IgnoreComments = true;
					s.IgnoreWhitespace = true;

					for(int i = 0;i<ss.Length;i++)
					{						
						XmlReader r = XmlReader.Create(new StringReader(ss[i]), s);
						os[i] = DeserializeObject(r);
					}

					return os;
				}
			}
			catch(Exception ex)
			{
				SimpleCoversheet.Controls.Utils.ExceptionProcessor.Process(new ApplicationException(Localization.Localizer.Error_DesiarializationError, ex));
			}

			return null;
		}

		/// <summary>
		/// Returns an empty array when there is no host or no input. Each associated component is
		/// appended only once, so a child that is already among the objects is not written twice.
		/// </summary>
		public object Serialize(ICollection objects)
		{
			if (m_Host == null || objects == null)
			{
				return new string[0];
			}			
				
			IComponent c = null;
			List<string> ls = new List<string>();			
			
			ArrayList ar = new ArrayList(objects); 

			//Get associated components as well
			foreach(object obj in objects)
			{
				c = obj as IComponent;
				if(c != null)
				{
					ComponentDesigner cd = m_Host.GetDesigner(c) as ComponentDesigner;
					foreach(object o in cd.AssociatedComponents)
					{
						if(!ar.Contains(o)) 
							ar.Add(o);
					}
				}
			}
						
			foreach(object obj in ar)
			{				
				StringWriter sw = new StringWriter(new StringBuilder(1000));
				
				try
				{			
					// The serializer is built from the runtime type, so the root element carries
					// that type's name unless the type renames it; DeserializeObject resolves that
					// name.
					XmlSerializer xs = new XmlSerializer(obj.GetType());					
					xs.Serialize(sw,obj);
					ls.Add(sw.GetStringBuilder().ToString());

				}
				catch(Exception ex)
				{
					SimpleCoversheet.Controls.Utils.ExceptionProcessor.Process(new ApplicationException(Localization.Localizer.Error_SerializationError, ex));
					continue;
				}
				finally
				{
					sw.Close();
				}


			}			
			return ls.ToArray();
			
			
		}
		
		#region Private Methods
        /// <summary>
        /// Reads up to the first element and picks the serializer by its local name. ArrayOfString,
        /// the name XmlSerializer gives a string[], maps to string[]; any other name is resolved as
        /// a type name through CTypeLocator. Returns null if no element is found.
        /// </summary>
        private object DeserializeObject(XmlReader reader)
        {
            if (!reader.IsEmptyElement)
            {
				while(reader.Read()) 
				{					
					if (reader.NodeType == XmlNodeType.Element) 
					{
						XmlSerializer xs;
						if(reader.LocalName == "ArrayOfString")
						{
							xs = new XmlSerializer(typeof(string[]));
						}
						else
						{
							xs = new XmlSerializer(SimpleCoversheet.Controls.Utils.CTypeLocator.GetInstance().GetTypeFromLoadedAssembly(reader.LocalName, null));
						}						
						return xs.Deserialize(reader);						
					}				
				}
            }			
			return null;
		}

		private void WriteToDisk(string[] serializationData)
		{
			using(StreamWriter sw = new StreamWriter(Path.GetTempFileName(),false))
			{
				for(int i = 0;i<serializationData.Length; i++)
				{
					sw.Write(serializationData[i]);					
				}
				sw.Close();
			}
		}
		#endregion

		#region Instance Variables
		private IDesignerHost m_Host;
		#endregion
	}
}
