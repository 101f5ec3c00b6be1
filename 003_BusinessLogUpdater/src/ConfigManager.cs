/*
 * Stores flat key/value settings as child elements of a "configuration" root in one XML file, each
 * value in a "valore" attribute. The constructor loads the file once into an in-memory
 * XmlDocument, creating the file and its folder when absent. Reads and writes then go through that
 * document, and every save rewrites the whole file from it. With encryption on, the file on disk
 * is kept as Base64 text from Crypto: it is decrypted before loading and after each read, and
 * encrypted again after loading and after every save. TrovaNodo does all element lookups.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using Microsoft.VisualBasic.CompilerServices;

namespace BusinessLogUpdater
{
    public class ConfigManager
    {
        private bool m_CreaBackup;
        private bool m_Cripta;
        private string m_FileName;
        private System.Xml.XmlDocument xmldoc;
        private const string ConfigSectionName = "configuration";
        private const string ValueAttributeName = "valore";
        /// <summary>
        /// Set only when encryption is requested and null otherwise, so CriptaFile and DeCriptaFile
        /// throw NullReferenceException on an instance built without it.
        /// </summary>
        Crypto cry;

        public ConfigManager(string FileName, bool CreaBackup)
            : this(FileName, CreaBackup, false)
        {
        }

        public ConfigManager(string FileName, bool CreaBackup, bool CriptaConfig)
        {
            m_FileName = FileName;
            m_CreaBackup = CreaBackup;
            m_Cripta = CriptaConfig;
            if (m_Cripta)
            {
                // The key is the machine's own, in its environment (BLOG_CHIAVE), not in the program.
                cry = new Crypto(Environment.GetEnvironmentVariable("BLOG_CHIAVE"));
            }

            xmldoc = new System.Xml.XmlDocument();
            FileInfo fi = new FileInfo(FileName);
            if (!fi.Exists)
            {
                if (!fi.Directory.Exists)
                {
                    fi.Directory.Create();
                }

                // A new file holds only the declaration and an empty root, so SalvaConfig always
                // finds a section to append to.
                xmldoc.AppendChild(xmldoc.CreateXmlDeclaration("1.0", "utf-8", ""));
                xmldoc.AppendChild(xmldoc.CreateElement(ConfigSectionName));
                xmldoc.Save(m_FileName);
            }
            else
            {
                // With encryption on, a file that an earlier run left encrypted (Base64, never
                // starting with "<") is decrypted before it is parsed; a plain one is parsed as it is.
                if (m_Cripta && !File.ReadAllText(m_FileName).TrimStart().StartsWith("<"))
                {
                    this.DeCriptaFile(m_FileName);
                }
                xmldoc.Load(m_FileName);
            }
            if (m_Cripta)
            {
                // With encryption on, the file, plain at this point, is encrypted right after loading.
                this.CriptaFile(m_FileName);
            }
        }

        /// <summary>
        /// Returns the "valore" attribute of the first root child named exactly Chiave, or an empty
        /// string when there is none. The value comes from the in-memory document, not from the
        /// file. An element without "valore" makes the indexer return null, so the read throws
        /// NullReferenceException.
        /// </summary>
        public string LeggiValoreConfig(string Chiave)
        {
            string retValue = string.Empty;
            if (m_Cripta)
            {
                this.DeCriptaFile(m_FileName);
            }
            System.Xml.XmlElement sezione = this.TrovaNodo(ConfigSectionName, xmldoc);
            System.Xml.XmlElement nodo = this.TrovaNodo(Chiave, sezione);
            if (nodo != null)
            {
                retValue = nodo.Attributes[ValueAttributeName].Value;
            }
            if (m_Cripta)
            {
                this.CriptaFile(m_FileName);
            }
            return retValue;
        }
                
        /// <summary>
        /// Updates the first matching element or appends a new one under the root. Chiave must be a
        /// valid XML name or CreateElement throws. An existing element without "valore" throws
        /// NullReferenceException.
        /// </summary>
        public void SalvaConfig(string Chiave, string Valore)
        {
            System.Xml.XmlElement sezione = TrovaNodo(ConfigSectionName, xmldoc);

            System.Xml.XmlElement nodo = TrovaNodo(Chiave, sezione);

            if (nodo == null)
            {
                nodo = xmldoc.CreateElement(Chiave);
                nodo.SetAttribute(ValueAttributeName, Valore);
                sezione.AppendChild(nodo);
            }
            else
            {
                nodo.Attributes[ValueAttributeName].Value = Valore;
            }

            // The copy is taken before the save, so the .bak holds the previous file as it was on
            // disk, encrypted when encryption is on.
            if (m_CreaBackup)
            {
                CreaBackup();
            }
            xmldoc.Save(m_FileName);
            if (m_Cripta)
            {
                this.CriptaFile(m_FileName);
            }
        }
                
        /// <summary>
        /// File.Delete ignores a missing .bak. Any failure, such as a locked file, is swallowed, so
        /// the save goes on without a backup.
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
        /// Searches only the direct children of nd and compares names ordinally and
        /// case-sensitively. Returns the first match or null. A null nd, as when the root is
        /// missing, throws NullReferenceException.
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

        /// <summary>
        /// Overwrites the file with the Base64 ciphertext of its whole text. Calling it twice in a
        /// row encrypts the ciphertext again.
        /// </summary>
        public void CriptaFile(string fn)
        {
            string strInput = string.Empty;
            StreamReader sr = new StreamReader(fn);
            strInput = sr.ReadToEnd();
            sr.Close();
            sr.Dispose();
            string outputString = cry.EncryptData(strInput);
            StreamWriter sw = new StreamWriter(fn);
            sw.Write(outputString);
            sw.Close();
            sw.Dispose();
        }

        /// <summary>
        /// The file must hold Base64 text produced with the same key. Otherwise Convert or the
        /// decryptor throws before the writer opens, and the file is left unchanged.
        /// </summary>
        public void DeCriptaFile(string fn)
        {
            string strInput = string.Empty;            
            StreamReader sr = new StreamReader(fn);
            strInput = sr.ReadToEnd();
            sr.Close();
            sr.Dispose();
            string outputString = cry.DecryptData(strInput);
            StreamWriter sw = new StreamWriter(fn);
            sw.Write(outputString);
            sw.Close();
            sw.Dispose();
        }
    }
}
