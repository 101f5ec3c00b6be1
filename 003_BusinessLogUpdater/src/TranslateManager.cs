/*
 * Reads translations from an XML file with a "translate" root. Each text is a child element named
 * by its key, and each language is an attribute on that element. The constructor loads the file
 * once, or creates it with an empty root and its folder when absent. Lookups then use only the
 * in-memory document.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using Microsoft.VisualBasic.CompilerServices;

namespace BusinessLogUpdater
{
    public class TranslateManager
    {
        private bool m_CreaBackup;
        private bool m_Cripta;
        private string m_FileName;
        private System.Xml.XmlDocument xmldoc;
        private const string ConfigSectionName = "translate";
        private const string ValueAttributeName = "valore";

        public TranslateManager(string FileName, bool CreaBackup)
            
        {
            m_FileName = FileName;
            m_CreaBackup = CreaBackup;            

            xmldoc = new System.Xml.XmlDocument();
            FileInfo fi = new FileInfo(FileName);
            if (!fi.Exists)
            {
                if (!fi.Directory.Exists)
                {
                    fi.Directory.Create();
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

        /// <summary>
        /// Example: with &lt;saluto it="Ciao" en="Hello"/&gt; under the root, LeggiValore("saluto",
        /// "en") returns "Hello". A missing key gives an empty string. A key without that language
        /// attribute throws NullReferenceException, as does a file with no "translate" root.
        /// </summary>
        public string LeggiValore(string Chiave, string lang)
        {
            string retValue = string.Empty;
            
            System.Xml.XmlElement sezione = this.TrovaNodo(ConfigSectionName, xmldoc);
            System.Xml.XmlElement nodo = this.TrovaNodo(Chiave, sezione);
            if (nodo != null)
            {
                retValue = nodo.Attributes[lang].Value;
            }
                        
            return retValue;
        }

        /// <summary>
        /// Deletes any existing .bak and copies the file to it. Every failure is swallowed.
        /// </summary>
        private void CreaBackup()
        {
            try
            {
                string fileBak = m_FileName + ".bak";
                File.Delete(fileBak);
                File.Copy(m_FileName, fileBak);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Searches only direct children, compares names case-sensitively, and returns the first
        /// match or null.
        /// </summary>
        private System.Xml.XmlElement TrovaNodo(string NomeNodo, System.Xml.XmlNode nd)
        {
            System.Xml.XmlNode trovato = null;
            IEnumerator enumerator = null;
            try
            {
                enumerator = nd.ChildNodes.GetEnumerator();
                while (enumerator.MoveNext())
                {
                    System.Xml.XmlNode figlio = (System.Xml.XmlNode)enumerator.Current;
                    if (Operators.CompareString(figlio.Name, NomeNodo, false) == 0)
                    {
                        trovato = figlio;
                        break;
                    }
                }
            }
            finally
            {
                if (enumerator is IDisposable)
                {
                    ((IDisposable)enumerator).Dispose();
                }
            }
            return (System.Xml.XmlElement)trovato;
        }
    }
}
