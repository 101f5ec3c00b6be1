using System;
using System.Diagnostics;
using System.IO;
using System.Text.RegularExpressions;
using System.Threading;
using Xunit;

namespace BusinessLogService.Tests
{
    /// <summary>
    /// The service installed in a folder: the stand-ins of the programs it keeps running, built from
    /// stubs/processo.c, and the service run by mono-service with its lock file in the temp folder.
    /// </summary>
    public static class Installazione
    {
        public static readonly string FileLock = Path.Combine(Path.GetTempPath(), "BusinessLogService.exe.lock");

        public static void Esegui(string programma, string argomenti)
        {
            Process.Start(new ProcessStartInfo(programma, argomenti) { UseShellExecute = false }).WaitForExit();
        }

        public static void ProgrammaFinto(string cartella, string nome)
        {
            Esegui("cc", "-o " + Path.Combine(cartella, nome) + " " + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "processo.c"));
        }

        public static int Quanti(string nome)
        {
            return Process.GetProcessesByName(nome).Length;
        }

        /// <summary>How many times RegService.log in the folder says the text.</summary>
        public static int Registrati(string cartella, string testo)
        {
            string log = Path.Combine(cartella, "RegService.log");
            return File.Exists(log) ? Regex.Matches(File.ReadAllText(log), testo).Count : 0;
        }

        /// <summary>The process of the running service, or 0.</summary>
        public static int Servizio()
        {
            int pid;
            return File.Exists(FileLock) && int.TryParse(File.ReadAllText(FileLock).Trim(), out pid) && Directory.Exists("/proc/" + pid) ? pid : 0;
        }

        public static void Attendi(Func<bool> condizione, int secondi = 20)
        {
            for (int i = 0; i < secondi * 10 && !condizione(); i++)
            {
                Thread.Sleep(100);
            }
            Assert.True(condizione());
        }

        public static int Avvia(string cartella)
        {
            Esegui("mono-service", "-d:" + cartella + " " + Path.Combine(cartella, "BusinessLogService.exe"));
            Attendi(() => Servizio() != 0);
            return Servizio();
        }

        /// <summary>
        /// Whether the process is gone or catches SIGTERM. mono-service sets up its handler only after OnStart:
        /// a SIGTERM before that ends it without its stop, and the programs it ran are left behind.
        /// </summary>
        static bool CatturaTerm(int pid)
        {
            string stato = "/proc/" + pid + "/status";
            try
            {
                string riga = Array.Find(File.ReadAllLines(stato), r => r.StartsWith("SigCgt:"));
                return (Convert.ToUInt64(riga.Substring(7).Trim(), 16) & (1UL << 14)) != 0;
            }
            catch (IOException)
            {
                return true;
            }
        }

        /// <summary>Ends the service as its stop does, and waits until it and the programs it ran are gone.</summary>
        public static void Ferma()
        {
            int pid = Servizio();
            if (pid != 0)
            {
                Attendi(() => CatturaTerm(pid));
                Esegui("kill", "-TERM " + pid);
            }
            Attendi(() => Servizio() == 0 && Quanti("businesslogcloud") == 0 && Quanti("businesssyslog") == 0);
        }
    }
}
