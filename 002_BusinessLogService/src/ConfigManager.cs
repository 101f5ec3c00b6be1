/*
 * Keeps settings in an XML file as elements under a "configuration" root, and each element holds
 * its value in a "valore" attribute. The constructor loads the file, or creates its directory and
 * a file holding only the declaration and an empty root. Reads and writes find the root and then
 * the key element by exact name among direct children. A write updates the element or appends a
 * new one, then saves the whole document, first copying the old file to ".bak" when backups were
 * requested.
 */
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
				xmldoc.AppendChild(xmldoc.CreateElement(ConfigSectionName));
				xmldoc.Save(m_FileName);
			}
			else
			{
				xmldoc.Load(m_FileName);
			}
		}

		public string LeggiValoreConfig(string Chiave)
		{
			string valore = string.Empty;
			XmlElement sezione = TrovaNodo(ConfigSectionName, xmldoc);
			XmlElement nodo = TrovaNodo(Chiave, sezione);
			// A missing key returns the empty string, which Globals.IfNull then replaces with its
			// default.
			if (nodo != null)
			{
				valore = nodo.Attributes[ValueAttributeName].Value;
			}
			return valore;
		}

		public void SalvaConfig(string Chiave, string Valore)
		{
			XmlElement sezione = TrovaNodo(ConfigSectionName, xmldoc);
			XmlElement nodo = TrovaNodo(Chiave, sezione);
			if (nodo != null)
			{
				nodo.Attributes[ValueAttributeName].Value = Valore;
			}
			else
			{
				nodo = xmldoc.CreateElement(Chiave);
				nodo.SetAttribute(ValueAttributeName, Valore);
				sezione.AppendChild(nodo);
			}
			// The backup holds the file as it was before this change, because the save comes after
			// it.
			if (m_CreaBackup)
			{
				CreaBackup();
			}
			xmldoc.Save(m_FileName);
		}

		private void CreaBackup()
		{
			string fileBak = m_FileName + ".bak";
			try
			{
				// Any failure in the delete or the copy is swallowed, so the save below still
				// happens.
				System.IO.File.Delete(fileBak);
				System.IO.File.Copy(m_FileName, fileBak);
			}
			catch (Exception exception)
			{
				ProjectData.SetProjectError(exception);
				ProjectData.ClearProjectError();
			}
		}

		private XmlElement TrovaNodo(string NomeNodo, XmlNode nd)
		{
			XmlNode trovato = null;
			System.Collections.IEnumerator enumerator = nd.ChildNodes.GetEnumerator();
			while (enumerator.MoveNext())
			{
				XmlNode figlio = (XmlNode)enumerator.Current;
				// Uses a binary comparison, so "TempoCiclo" and "tempociclo" are different keys.
				// Returns the first match, or null if none matches.
				if (Operators.CompareString(figlio.Name, NomeNodo, false) == 0)
				{
					trovato = figlio;
					break;
				}
			}
			return (XmlElement)trovato;
		}
	}
}
