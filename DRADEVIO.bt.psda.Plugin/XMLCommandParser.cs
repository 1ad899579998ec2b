/*
 * Converts a command message between fields plus an argument dictionary and a small XML form. The
 * form is a Protocol element with name and version, a Command element inside it with a name and a
 * numeric id, and one child element per argument whose type attribute says how its text is read
 * back. WriteToXML produces that form and ReadFromXML accepts the same shape, so arguments of the
 * supported types round-trip with their type intact. Callers fill the properties and Arguments
 * before writing, and read them after ReadFromXML returns true.
 */
using System;
using System.IO;
using System.Xml;
using System.Xml.XPath;
using System.Collections;
using System.Collections.Specialized;

namespace DRADEVIO.bt.psda.Plugin
{
	/// <summary>
	/// パイプ通信用Xmlパーサのクラス
	/// </summary>
	public class XMLCommandParser
	{
		private string m_sProtocolName;
		private string m_sVersion;
		private string m_sCommandName;
		private int m_nSequenceID;
		/// <summary>
		/// Maps argument names to boxed values. WriteToXML writes only string keys with values of
		/// type String, Int32, Boolean, Double, DateTime or byte[], and skips anything else.
		/// </summary>
		private HybridDictionary m_Dic;

		public string ProtocolName
		{
			get
			{
				return m_sProtocolName;
			}
			set
			{
				m_sProtocolName = value;
			}
		}

		public string Version
		{
			get
			{
				return m_sVersion;
			}
			set
			{
				m_sVersion = value;
			}
		}

		public string CommandName
		{
			get
			{
				return m_sCommandName;
			}
			set
			{
				m_sCommandName = value;
			}
		}

		public int SequenceID
		{
			get
			{
				return m_nSequenceID;
			}
			set
			{
				m_nSequenceID = value;
			}
		}

		/// <summary>
		/// Returns the live dictionary, not a copy. Callers add and clear entries on it directly,
		/// and ReadFromXML refills it.
		/// </summary>
		public System.Collections.Specialized.HybridDictionary Arguments
		{
			get
			{
				return m_Dic;
			}
		}

		public XMLCommandParser()
		{
			m_Dic = new HybridDictionary();
		}

		public bool ReadFromXML(Stream xmlStream)
		{
			if(xmlStream == null)
			{
				throw new ArgumentNullException();
			}

			// All state is cleared first, so after a false return or an exception the parser holds
			// only what was read up to that point.
			m_sProtocolName = null;
			m_sVersion = null;
			m_sCommandName = null;
			m_nSequenceID = 0;
			m_Dic.Clear();

			// Default reader settings keep whitespace nodes, so each step skips Whitespace before
			// checking the node. With default settings, closing the reader leaves the stream open.
			XmlReader xmlTextReader = XmlReader.Create(xmlStream);

			while(xmlTextReader.Read())
			{
				if(xmlTextReader.NodeType != XmlNodeType.Whitespace)
				{
					break;
				}
			}
			// The document must open with an XML declaration, which WriteStartDocument emits; a
			// stream that starts directly with an element is rejected.
			if(xmlTextReader.NodeType != XmlNodeType.XmlDeclaration)
			{
				return false;
			}
			while(xmlTextReader.Read())
			{
				if(xmlTextReader.NodeType != XmlNodeType.Whitespace)
				{
					break;
				}
			}
			if(xmlTextReader.NodeType != XmlNodeType.Element)
			{
				return false;
			}
			if(xmlTextReader.Name != "Protocol")
			{
				return false;
			}
			m_sProtocolName = xmlTextReader.GetAttribute("name");
			if(m_sProtocolName == null)
			{
				return false;
			}
			m_sVersion = xmlTextReader.GetAttribute("version");
			if(m_sVersion == null)
			{
				return false;
			}
			while(xmlTextReader.Read())
			{
				if(xmlTextReader.NodeType != XmlNodeType.Whitespace)
				{
					break;
				}
			}
			if(xmlTextReader.NodeType != XmlNodeType.Element)
			{
				return false;
			}
			if(xmlTextReader.Name != "Command")
			{
				return false;
			}
			m_sCommandName = xmlTextReader.GetAttribute("name");
			if(m_sCommandName == null)
			{
				return false;
			}
			string sSequenceID = xmlTextReader.GetAttribute("id");
			if(sSequenceID == null)
			{
				return false;
			}
			// A non-numeric id throws FormatException instead of returning false.
			m_nSequenceID = Convert.ToInt32(sSequenceID);

			while(xmlTextReader.Read())
			{
				if(xmlTextReader.NodeType != XmlNodeType.Whitespace)
				{
					break;
				}
			}
			// Walks every node up to the Protocol end tag, stepping over the Command end tag and
			// other non-element nodes. Every element met is taken as an argument, whatever its
			// nesting. For example, an element Count with type Int32 and text 5 becomes the entry
			// Count mapped to a boxed int 5.
			while(xmlTextReader.NodeType != XmlNodeType.EndElement ||
				xmlTextReader.Name != "Protocol")
			{
				if(xmlTextReader.NodeType == XmlNodeType.Element)
				{
					string sKey = xmlTextReader.Name;
					string sType = xmlTextReader.GetAttribute("type");
					if(sType == null)
					{
						return false;
					}

					if(sType == "String")
					{
						string sValue = xmlTextReader.ReadElementContentAsString();
						// Add throws ArgumentException when the same argument name appears twice.
						m_Dic.Add(sKey, sValue);
					}
					else if(sType == "Int32")
					{
						int nValue = xmlTextReader.ReadElementContentAsInt();
						m_Dic.Add(sKey, nValue);
					}
					else if(sType == "Boolean")
					{
						bool bValue = xmlTextReader.ReadElementContentAsBoolean();
						m_Dic.Add(sKey, bValue);
					}
					else if(sType == "Double")
					{
						double dValue = xmlTextReader.ReadElementContentAsDouble();
						m_Dic.Add(sKey, dValue);
					}
					else if(sType == "DateTime")
					{
						DateTime dtValue = xmlTextReader.ReadElementContentAsDateTime();
						m_Dic.Add(sKey, dtValue);
					}
					else if(sType == "Base64")
					{
						// Base64 text is decoded to bytes; malformed text throws FormatException.
						byte[] bytes = Convert.FromBase64String(xmlTextReader.ReadElementContentAsString());
						m_Dic.Add(sKey, bytes);
					}
					else
					{
						// An unknown type name ends parsing with false, and the arguments read so
						// far stay in the dictionary.
						return false;
					}
					// ReadElementContentAs has already moved past the element, onto the next node.
					continue;
				}
				while(xmlTextReader.Read())
				{
					if(xmlTextReader.NodeType != XmlNodeType.Whitespace)
					{
						break;
					}
				}
			}
			xmlTextReader.Close();

			return true;
		}

		public bool WriteToXML(Stream xmlStream)
		{
			XmlWriter xmlTextWriter;

			if(xmlStream == null)
			{
				throw new ArgumentNullException();
			}

			XmlWriterSettings xmlWriterSettings = new XmlWriterSettings();
			// Indentation adds whitespace nodes between elements, which ReadFromXML skips.
			xmlWriterSettings.Indent = true;
			xmlTextWriter = XmlWriter.Create(xmlStream, xmlWriterSettings);
			xmlTextWriter.WriteStartDocument();
			xmlTextWriter.WriteStartElement("Protocol");
			xmlTextWriter.WriteStartAttribute("name", null);
			xmlTextWriter.WriteString(m_sProtocolName);
			xmlTextWriter.WriteEndAttribute();
			xmlTextWriter.WriteStartAttribute("version", null);
			xmlTextWriter.WriteString(m_sVersion);
			xmlTextWriter.WriteEndAttribute();
			xmlTextWriter.WriteStartElement("Command");
			xmlTextWriter.WriteStartAttribute("name", null);
			xmlTextWriter.WriteString(m_sCommandName);
			xmlTextWriter.WriteEndAttribute();
			xmlTextWriter.WriteStartAttribute("id", null);
			// The id is written as decimal text, which Convert.ToInt32 reads back.
			xmlTextWriter.WriteValue(m_nSequenceID);
			xmlTextWriter.WriteEndAttribute();
			foreach(DictionaryEntry entry in m_Dic)
			{
				// Entries with non-string keys are skipped. String keys become element names, so
				// each must be a valid XML name.
				string sKey = entry.Key as string;
				if(sKey == null)
				{
					continue;
				}

				string sValue = entry.Value as string;
				if(sValue != null)
				{
					xmlTextWriter.WriteStartElement(sKey);
					xmlTextWriter.WriteStartAttribute("type", null);
					xmlTextWriter.WriteString("String");
					xmlTextWriter.WriteEndAttribute();
					xmlTextWriter.WriteString(sValue);
					xmlTextWriter.WriteEndElement();
					continue;
				}

				// Non-string values are matched by exact full type name, so a boxed enum or an
				// Int64 matches no branch and is not written.
				if(entry.Value.GetType().FullName == "System.Int32")
				{
					xmlTextWriter.WriteStartElement(sKey);
					xmlTextWriter.WriteStartAttribute("type", null);
					xmlTextWriter.WriteString("Int32");
					xmlTextWriter.WriteEndAttribute();
					xmlTextWriter.WriteValue((int)entry.Value);
					xmlTextWriter.WriteEndElement();
				}
				else if(entry.Value.GetType().FullName == "System.Boolean")
				{
					xmlTextWriter.WriteStartElement(sKey);
					xmlTextWriter.WriteStartAttribute("type", null);
					xmlTextWriter.WriteString("Boolean");
					xmlTextWriter.WriteEndAttribute();
					xmlTextWriter.WriteValue((bool)entry.Value);
					xmlTextWriter.WriteEndElement();
				}
				else if(entry.Value.GetType().FullName == "System.Double")
				{
					xmlTextWriter.WriteStartElement(sKey);
					xmlTextWriter.WriteStartAttribute("type", null);
					xmlTextWriter.WriteString("Double");
					xmlTextWriter.WriteEndAttribute();
					xmlTextWriter.WriteValue((double)entry.Value);
					xmlTextWriter.WriteEndElement();
				}
				else if(entry.Value.GetType().FullName == "System.DateTime")
				{
					xmlTextWriter.WriteStartElement(sKey);
					xmlTextWriter.WriteStartAttribute("type", null);
					xmlTextWriter.WriteString("DateTime");
					xmlTextWriter.WriteEndAttribute();
					// WriteValue produces the XML Schema dateTime form that
					// ReadElementContentAsDateTime parses back.
					xmlTextWriter.WriteValue((DateTime)entry.Value);
					xmlTextWriter.WriteEndElement();
				}
				else
				{
					byte[] bytes = entry.Value as byte[];
					if(bytes != null)
					{
						xmlTextWriter.WriteStartElement(sKey);
						xmlTextWriter.WriteStartAttribute("type", null);
						xmlTextWriter.WriteString("Base64");
						xmlTextWriter.WriteEndAttribute();
						xmlTextWriter.WriteBase64(bytes, 0, bytes.Length);
						xmlTextWriter.WriteEndElement();
					}
				}
			}
			// Closes Command first, then Protocol.
			xmlTextWriter.WriteEndElement();
			xmlTextWriter.WriteEndElement();
			xmlTextWriter.WriteEndDocument();
			// Closing flushes the XML into the stream. With default settings the stream stays
			// open, so the zero byte can still follow.
			xmlTextWriter.Close();
			// A single zero byte follows the closing Protocol tag. ReadFromXML stops at that tag
			// and never parses the byte as a node.
			xmlStream.WriteByte(0);

			return true;
		}
	}
}
