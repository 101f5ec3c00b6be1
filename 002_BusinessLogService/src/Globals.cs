/*
 * Exposes the service's settings as static properties backed by config.xml beside the program,
 * plus text helpers and a log writer. The static constructor opens the file through a
 * ConfigManager with backups on, and creates the Crypto instance only when BLOG_CHIAVE is set.
 * Getters read the stored string, use IfNull to substitute a default when it is empty, and convert
 * it with Visual Basic rules. Setters save at once, rewriting the file.
 */
using BusinessLogService.My;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.IO;

namespace BusinessLogService
{
	public class Globals
	{
		public static string FileConfigurazione;

		private static ConfigManager CR;

		private static Crypto Cry;

		public static string CodiceAttivazione
		{
			get
			{
				return Globals.IfNull(Globals.CR.LeggiValoreConfig("CodiceAttivazione"), "");
			}
			set
			{
			}
		}

		public static bool AzzeraLog
		{
			get
			{
				// A missing key becomes "True", so AzzeraLog defaults to true.
				return Conversions.ToBoolean(Globals.IfNull(Globals.CR.LeggiValoreConfig("AzzeraLog"), Conversions.ToString(true)));
			}
			set
			{
				Globals.CR.SalvaConfig("AzzeraLog", Conversions.ToString(value));
			}
		}

		public static bool ServerSysLog
		{
			get
			{
				return Conversions.ToBoolean(Globals.IfNull(Globals.CR.LeggiValoreConfig("ServerSysLog"), Conversions.ToString(false)));
			}
		}

		public static int TempoCiclo
		{
			get
			{
				return Conversions.ToInteger(Globals.IfNull(Globals.CR.LeggiValoreConfig("TempoCiclo"), Conversions.ToString(5)));
			}
			set
			{
				Globals.CR.SalvaConfig("TempoCiclo", Conversions.ToString(value));
			}
		}

		public static string UtenteBlog
		{
			get
			{
				// Without the environment key, the decrypting property fails here with a clear
				// message.
				if (Globals.Cry == null)
				{
					throw new InvalidOperationException("Chiave di cifratura mancante (variabile d'ambiente BLOG_CHIAVE)");
				}
				return Globals.IfNull(Globals.Cry.DecryptData(Globals.CR.LeggiValoreConfig("UtenteBlog")), "");
			}
		}

		public static bool WizFinito
		{
			get
			{
				return Conversions.ToBoolean(Globals.IfNull(Globals.CR.LeggiValoreConfig("WizFinito"), Conversions.ToString(false)));
			}
			set
			{
				Globals.CR.SalvaConfig("WizFinito", Conversions.ToString(value));
			}
		}

		static Globals()
		{
			Globals.FileConfigurazione = My.MyProject.Application.Info.DirectoryPath + "\\config.xml";
			Globals.CR = new ConfigManager(Globals.FileConfigurazione, true);
			// The key of the encrypted settings is the machine's own, in its environment, not in the program.
			string chiave = Environment.GetEnvironmentVariable("BLOG_CHIAVE");
			if (chiave != null)
			{
				Globals.Cry = new Crypto(chiave);
			}
		}

		/// <summary>
		/// Lowercases the message before searching, so voce must be lowercase to match. The code
		/// takes the line from voce up to the carriage return, then the text after the last chiave
		/// in it. For example, "Host: A=B\r..." with "host" and "=" gives "b". When nothing follows
		/// chiave, it returns the whole lowercase tail from voce.
		/// </summary>
		public static string CercaInMessaggio(string messaggio, string voce, string chiave)
		{
			string stringaLeft = string.Empty;
			string testoVoce;
			if (messaggio.ToLower().Contains(voce))
			{
				int posVoce = messaggio.ToLower().IndexOf(voce);
				testoVoce = messaggio.ToLower().Substring(posVoce);
				stringaLeft = Globals.GetStringaLeft(Globals.GetStringa(testoVoce, "\r"), chiave);
				if (Operators.CompareString(stringaLeft, "", false) == 0)
				{
					stringaLeft = testoVoce;
				}
			}
			return stringaLeft;
		}

		/// <summary>
		/// Returns the text before the first occurrence of the one-character FinoA, or all of testo
		/// if FinoA is absent. An empty testo or FinoA gives "".
		/// </summary>
		public static string GetStringa(string testo, string FinoA)
		{
			string stringa;
			string carattere;
			if (Operators.CompareString(testo, "", false) != 0)
			{
				if (Operators.CompareString(FinoA, "", false) != 0)
				{
					stringa = "";
					checked
					{
						int lunghezza = Strings.Len(testo);
						for (int i = 1; i <= lunghezza; i++)
						{
							carattere = Strings.Mid(testo, i, 1);
							if (Operators.CompareString(carattere, FinoA, false) == 0)
							{
								break;
							}
							stringa = string.Concat(stringa, carattere);
						}
					}
				}
				else
				{
					stringa = "";
				}
			}
			else
			{
				stringa = "";
			}
			return stringa;
		}

		/// <summary>
		/// Returns the text after the last occurrence of FinoA, so "a=b=c" with "=" gives "c".
		/// </summary>
		public static string GetStringaLeft(string testo, string FinoA)
		{
			string stringa;
			string carattere;
			if (Operators.CompareString(testo, "", false) != 0)
			{
				if (Operators.CompareString(FinoA, "", false) != 0)
				{
					stringa = "";
					checked
					{
						for (int i = Strings.Len(testo); i >= 1; i--)
						{
							carattere = Strings.Mid(testo, i, 1);
							if (Operators.CompareString(carattere, FinoA, false) == 0)
							{
								break;
							}
							stringa = string.Concat(carattere, stringa);
						}
					}
				}
				else
				{
					stringa = "";
				}
			}
			else
			{
				stringa = "";
			}
			return stringa;
		}

		public static string IfNull(object valore, string valorenull = "")
		{
			string risultato;
			// Null, DBNull and any value whose string form is empty all map to valorenull.
			if (valore != null && valore != DBNull.Value && Operators.CompareString(valore.ToString(), string.Empty, false) != 0)
			{
				risultato = valore.ToString();
			}
			else
			{
				risultato = valorenull;
			}
			return risultato;
		}

		public static void ScriviTxt(string Testo)
		{
			StreamWriter streamWriter;
			string fileLog = My.MyProject.Application.Info.DirectoryPath + "\\RegService.log";
			// Creates the log on first use and appends afterwards, opening and closing the file on
			// every call.
			if (!System.IO.File.Exists(fileLog))
			{
				streamWriter = System.IO.File.CreateText(fileLog);
			}
			else
			{
				streamWriter = System.IO.File.AppendText(fileLog);
			}
			streamWriter.WriteLine(string.Concat(DateTime.Now.ToString(), " - ", Testo));
			streamWriter.Flush();
			streamWriter.Close();
		}
	}
}
