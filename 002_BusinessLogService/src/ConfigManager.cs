using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Xml;

namespace BusinessLogService
{
	public class ConfigManager
	{
		private string m_FileName;

		private XmlDocument xmldoc;

		private bool m_CreaBackup;

		private const string ConfigSectionName = "configuration";

		private const string ValueAttributeName = "valore";

		public ConfigManager(string FileName, bool CreaBackup)
		{
			m_FileName = FileName;
			m_CreaBackup = CreaBackup;
			xmldoc = new XmlDocument();
			System.IO.FileInfo fileInfo = new System.IO.FileInfo(FileName);
			if (!fileInfo.Exists)
			{
				if (!fileInfo.Directory.Exists)
				{
					fileInfo.Directory.Create();
				}
				xmldoc.AppendChild(xmldoc.CreateXmlDeclaration("1.0", "utf-8", ""));
				xmldoc.AppendChild(xmldoc.CreateElement("configuration"));
				xmldoc.Save(m_FileName);
			}
			else
			{
				xmldoc.Load(m_FileName);
			}
		}

		public string LeggiValoreConfig(string Chiave)
		{
			string str = string.Empty;
			XmlElement xmlElement = TrovaNodo("configuration", xmldoc);
			XmlElement xmlElement1 = TrovaNodo(Chiave, xmlElement);
			if (xmlElement1 != null)
			{
				str = xmlElement1.Attributes["valore"].Value;
			}
			return str;
		}

		public void SalvaConfig(string Chiave, string Valore)
		{
			XmlElement xmlElement = TrovaNodo("configuration", xmldoc);
			XmlElement xmlElement1 = TrovaNodo(Chiave, xmlElement);
			if (xmlElement1 != null)
			{
				xmlElement1.Attributes["valore"].Value = Valore;
			}
			else
			{
				xmlElement1 = xmldoc.CreateElement(Chiave);
				xmlElement1.SetAttribute("valore", Valore);
				xmlElement.AppendChild(xmlElement1);
			}
			if (m_CreaBackup)
			{
				CreaBackup();
			}
			xmldoc.Save(m_FileName);
		}

		private void CreaBackup()
		{
			string str = m_FileName + ".bak";
			try
			{
				System.IO.File.Delete(str);
				System.IO.File.Copy(m_FileName, str);
			}
			catch (Exception exception)
			{
				ProjectData.SetProjectError(exception);
				ProjectData.ClearProjectError();
			}
		}

		private XmlElement TrovaNodo(string NomeNodo, XmlNode nd)
		{
			XmlNode item = null;
			System.Collections.IEnumerator enumerator = nd.ChildNodes.GetEnumerator();
			while (enumerator.MoveNext())
			{
				XmlNode current = (XmlNode)enumerator.Current;
				if (Operators.CompareString(current.Name, NomeNodo, false) == 0)
				{
					item = current;
					break;
				}
			}
			return (XmlElement)item;
		}
	}
}
