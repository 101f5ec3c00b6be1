/*
 * Each test runs the built service under mono-service in a new temp folder that holds the service
 * exe and two programs compiled with cc. The test writes config.xml and starts the service through
 * Installazione. It then polls how often RegService.log contains a text, and counts the live child
 * processes by name. Dispose stops the service and deletes the folder. Installazione tracks the
 * service by one fixed lock-file path, so only one service instance can be followed at a time.
 */
using System;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace BusinessLogService.Tests
{
    /// <summary>The built service under mono-service, in a folder of its own.</summary>
    public class BlogTests : IDisposable
    {
        /// <summary>
        /// xUnit builds a new instance for each test, so each test gets its own folder, named by 32
        /// hex digits.
        /// </summary>
        readonly string cartella = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName;

        public BlogTests()
        {
            // The service exe is copied from the test output folder, so it runs from the new
            // folder and reads its config.xml there.
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BusinessLogService.exe"), Path.Combine(cartella, "BusinessLogService.exe"));
            // The two programs are compiled from processo.c with the names the service starts, so
            // Quanti can count them by process name.
            Installazione.ProgrammaFinto(cartella, "businesslogcloud.exe");
            Installazione.ProgrammaFinto(cartella, "businesssyslog.exe");
        }

        /// <summary>
        /// Replaces config.xml each time; an empty argument leaves an empty configuration element.
        /// </summary>
        void Configura(string chiavi)
        {
            File.WriteAllText(Path.Combine(cartella, "config.xml"), "<configuration>" + chiavi + "</configuration>");
        }

        /// <summary>
        /// The text is a regular expression and every match counts; a missing log counts as 0.
        /// </summary>
        int Registrati(string testo)
        {
            return Installazione.Registrati(cartella, testo);
        }

        [Fact]
        public void AvviaEntrambi_LiRiavviaAlCiclo_LiTerminaAlloStop()
        {
            Configura("<ServerSysLog valore=\"True\"/><TempoCiclo valore=\"1\"/>");
            Installazione.Avvia(cartella);
            // Polls every 100 ms for up to the default 20 seconds, until each start message
            // appears once.
            Installazione.Attendi(() => Registrati("Eseguibile BusinessLogCloud avviato") == 1 && Registrati("Eseguibile BusinessSysLog avviato") == 1);
            Assert.Equal(1, Installazione.Quanti("businesslogcloud"));
            Assert.Equal(1, Installazione.Quanti("businesssyslog"));

            Process.GetProcessesByName("businesslogcloud")[0].Kill();
            // Only the killed program must start again; the longer 90-second wait allows for the
            // service's cycle.
            Installazione.Attendi(() => Registrati("Eseguibile BusinessLogCloud avviato") == 2, 90);
            Assert.Equal(1, Installazione.Quanti("businesslogcloud"));
            Assert.Equal(1, Installazione.Quanti("businesssyslog"));
            Assert.Equal(1, Registrati("Eseguibile BusinessSysLog avviato"));

            Installazione.Ferma();
        }

        [Fact]
        public void SysLogSoloSeAttivoEPresente()
        {
            // Without a ServerSysLog key, only BusinessLogCloud may start. The pattern also
            // matches inside "Eseguibile BusinessLogCloud avviato".
            Configura("");
            Installazione.Avvia(cartella);
            Installazione.Attendi(() => Registrati("BusinessLogCloud avviato") == 1);
            Installazione.Ferma();

            Configura("<ServerSysLog valore=\"True\"/>");
            File.Delete(Path.Combine(cartella, "businesssyslog.exe"));
            Installazione.Avvia(cartella);
            // The log builds up across both runs in the same folder, so the second start makes the
            // count 2.
            Installazione.Attendi(() => Registrati("BusinessLogCloud avviato") == 2);
            Installazione.Ferma();
            // With the exe deleted, the true setting alone is not enough: across both runs, no
            // line names BusinessSysLog.
            Assert.Equal(0, Registrati("BusinessSysLog"));
        }

        [Fact]
        public void SenzaConfigurazioneNonAvviaNulla()
        {
            // No config.xml is written, so the service must log its absence once and start
            // nothing.
            Installazione.Avvia(cartella);
            Installazione.Attendi(() => Registrati("Configurazione mancante") == 1);
            Installazione.Ferma();
            Assert.Equal(0, Registrati("avviato"));
        }

        [Fact]
        public void UtenteBlogSiDecriptaConLaChiaveDellaMacchina()
        {
            // This config.xml goes beside the test assembly, not in the per-test folder. The value
            // is encrypted with the same key that is then put in BLOG_CHIAVE.
            File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "config.xml"), "<configuration><UtenteBlog valore=\"" + new Crypto("chiave della macchina").EncryptData("mario") + "\"/></configuration>");
            Environment.SetEnvironmentVariable("BLOG_CHIAVE", "chiave della macchina");
            Assert.Equal("mario", Globals.UtenteBlog);
        }

        public void Dispose()
        {
            // Ferma is safe to call after a test has already stopped the service: with no live pid
            // it only waits for the child processes to be gone.
            Installazione.Ferma();
            Directory.Delete(cartella, true);
        }
    }
}
