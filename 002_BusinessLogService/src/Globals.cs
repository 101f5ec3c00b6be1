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
			Globals.FileConfigurazione = My.MyProject.Application.Info.DirectoryPath + "\\" + "config.xml";
			Globals.CR = new ConfigManager(Globals.FileConfigurazione, true);
			// The key of the encrypted settings is the machine's own, in its environment, not in the program.
			string chiave = Environment.GetEnvironmentVariable("BLOG_CHIAVE");
			if (chiave != null)
			{
				Globals.Cry = new Crypto(chiave);
			}
		}

		public static string CercaInMessaggio(string messaggio, string voce, string chiave)
		{
			string stringaLeft = string.Empty;
			string str;
			if (messaggio.ToLower().Contains(voce))
			{
				int num = messaggio.ToLower().IndexOf(voce);
				checked
				{
					str = messaggio.ToLower().Substring(num);
				}
				stringaLeft = Globals.GetStringaLeft(Globals.GetStringa(str, "\r"), chiave);
				if (Operators.CompareString(stringaLeft, "", false) == 0)
				{
					stringaLeft = str;
				}
			}
			return stringaLeft;
		}

		public static string GetStringa(string testo, string FinoA)
		{
			string stringa;
			string str;
			if (Operators.CompareString(testo, "", false) != 0)
			{
				if (Operators.CompareString(FinoA, "", false) != 0)
				{
					stringa = "";
					checked
					{
						int num = Strings.Len(testo);
						for (int i = 1; i <= num; i++)
						{
							str = Strings.Mid(testo, i, 1);
							if (Operators.CompareString(str, FinoA, false) == 0)
							{
								break;
							}
							stringa = string.Concat(stringa, str);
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

		public static string GetStringaLeft(string testo, string FinoA)
		{
			string stringa;
			string str;
			if (Operators.CompareString(testo, "", false) != 0)
			{
				if (Operators.CompareString(FinoA, "", false) != 0)
				{
					stringa = "";
					checked
					{
						for (int i = Strings.Len(testo); i >= 1; i--)
						{
							str = Strings.Mid(testo, i, 1);
							if (Operators.CompareString(str, FinoA, false) == 0)
							{
								break;
							}
							stringa = string.Concat(str, stringa);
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
			string str;
			if (valore != null && valore != DBNull.Value && Operators.CompareString(valore.ToString(), string.Empty, false) != 0)
			{
				str = valore.ToString();
			}
			else
			{
				str = valorenull;
			}
			return str;
		}

		public static void ScriviTxt(string Testo)
		{
			StreamWriter streamWriter;
			string directoryPath = My.MyProject.Application.Info.DirectoryPath + "\\RegService.log";
			if (!System.IO.File.Exists(directoryPath))
			{
				streamWriter = System.IO.File.CreateText(directoryPath);
			}
			else
			{
				streamWriter = System.IO.File.AppendText(directoryPath);
			}
			streamWriter.WriteLine(string.Concat(DateTime.Now.ToString(), " - ", Testo));
			streamWriter.Flush();
			streamWriter.Close();
		}
	}
}
