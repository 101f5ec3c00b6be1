/*
 * Tests Form1 in the test output folder, where the service, the updater test exe and server.py
 * lie. Some tests build the window in this process. Others run this assembly as a separate mono
 * process: its Main clicks the update button, answers every box Yes and prints each caption, which
 * Clicca reads back. Those tests share the service that Installazione starts in the same folder.
 * The update test serves version.txt and update.zip from a python3 HTTP server on a free local
 * port. Dispose stops the service and deletes the files the tests leave behind.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net.Sockets;
using System.Windows.Forms;
using BusinessLogService.Tests;
using BusinessLogUpdater.CsWinFormsBlackApp;
using Xunit;

namespace BusinessLogUpdater.Tests
{
    public class Form1Tests : IDisposable
    {
        /// <summary>
        /// The service exe, BusinessLogUpdater.Tests.exe, processo.c and server.py are all read
        /// from this folder.
        /// </summary>
        static readonly string Cartella = AppDomain.CurrentDomain.BaseDirectory;

        /// <summary>
        /// Form1 looks for the other programs in Application.StartupPath, the folder of the process's own
        /// executable, so the click runs in a process started from this folder: this assembly's Main shows
        /// Form1, clicks its button, answers Yes to every message box and prints each box's caption.
        /// </summary>
        [STAThread]
        static void Main()
        {
            Form1 form = new Form1();
            // The main window is in the list from the start, so the timer never answers or prints
            // it.
            List<Form> viste = new List<Form> { form };
            // A WinForms timer ticks on the UI thread, which keeps pumping messages while a modal
            // box is open. So every 200 ms it finds the boxes the click opened.
            Timer timer = new Timer { Interval = 200 };
            timer.Tick += delegate
            {
                // ToList takes a snapshot of the new windows before viste changes inside the loop.
                foreach (Form finestra in Application.OpenForms.Cast<Form>().Except(viste).ToList())
                {
                    Console.WriteLine(finestra.Text);
                    viste.Add(finestra);
                    // Setting DialogResult on a modal window closes it with that answer.
                    finestra.DialogResult = DialogResult.Yes;
                }
            };
            // There is no Application.Run: PerformClick runs the handler to its end, and then Main
            // returns and the process exits.
            form.Show();
            timer.Start();
            ((Button)form.Controls["BtnUpdate"]).PerformClick();
        }

        /// <summary>
        /// An empty http_proxy is the default and still overrides any proxy this process inherited.
        /// </summary>
        static string[] Clicca(string http_proxy = "")
        {
            ProcessStartInfo avvio = new ProcessStartInfo("mono", Path.Combine(Cartella, "BusinessLogUpdater.Tests.exe")) { UseShellExecute = false, RedirectStandardOutput = true };
            avvio.EnvironmentVariables["http_proxy"] = http_proxy;
            Process clic = Process.Start(avvio);
            // Standard output is read to its end before WaitForExit, so a full pipe cannot block
            // the child. Splitting on '\n' and dropping empty entries gives one caption per
            // element.
            string uscita = clic.StandardOutput.ReadToEnd();
            clic.WaitForExit();
            return uscita.Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries);
        }

        [Fact]
        public void LaFinestraSiApreConIlPulsanteNellaLinguaAttiva()
        {
            using (Form1 form = new Form1())
            {
                form.Show();
                // The caption must come from the active language's text, not from the button's
                // name.
                Assert.Equal("Check for updates", form.Controls["BtnUpdate"].Text);
                Assert.Equal(Color.White, form.BackColor);
            }
        }

        [Fact]
        public void LaConfigurazioneCriptataSiRiapre()
        {
            // A unique temp path keeps this file apart from the config.xml of the other tests.
            string config = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".xml");
            Environment.SetEnvironmentVariable("BLOG_CHIAVE", "chiave della macchina");
            new ConfigManager(config, false, true).SalvaConfig("Lingua", "it");
            // A second ConfigManager on the same path must read back the saved value.
            Assert.Equal("it", new ConfigManager(config, false, true).LeggiValoreConfig("Lingua"));
            File.Delete(config);
        }

        [Fact]
        public void SenzaProgrammaPrincipaleAvvisaSoltanto()
        {
            int servizio = Installazione.Avvia(Cartella);
            // " - " appears in any log line, so this waits until the service has written at least
            // once.
            Installazione.Attendi(() => Installazione.Registrati(Cartella, " - ") > 0);
            Assert.Equal(new[] { "Program missing" }, Clicca());
            // An empty file is enough, because ServiceController only checks that <name>.exe
            // exists.
            File.WriteAllText(Path.Combine(Cartella, "blogservice.exe"), "");
            Assert.Equal(new[] { "Old service found", "Program missing" }, Clicca());
            // The same pid shows that neither click stopped or restarted the service.
            Assert.Equal(servizio, Installazione.Servizio());
        }

        [Fact]
        public void FermaIlServizio_ScompattaLaVersioneNuova_LoRiavvia()
        {
            Installazione.ProgrammaFinto(Cartella, "businesslogcloud.exe");
            string server = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName;
            string pubblicati = Directory.CreateDirectory(Path.Combine(server, "download", "BusinessLogUpdater", "Updates")).FullName;
            File.WriteAllText(Path.Combine(pubblicati, "version.txt"), "9.0.0.0");
            using (ZipArchive zip = ZipFile.Open(Path.Combine(pubblicati, "update.zip"), ZipArchiveMode.Create))
            using (StreamWriter voce = new StreamWriter(zip.CreateEntry("novita.txt").Open()))
            {
                voce.Write("versione 9");
            }
            // Port 0 lets the system choose a free port. The listener is stopped at once so that
            // python3 can bind that port.
            TcpListener libera = new TcpListener(System.Net.IPAddress.Loopback, 0);
            libera.Start();
            int porta = ((System.Net.IPEndPoint)libera.LocalEndpoint).Port;
            libera.Stop();
            Process http = Process.Start("python3", Path.Combine(Cartella, "server.py") + " " + porta + " " + server);
            try
            {
                int prima = Installazione.Avvia(Cartella);
                Installazione.Attendi(() => Installazione.Registrati(Cartella, "BusinessLogCloud avviato") == 1);
                Assert.Equal(new[] { "Update", "Update" }, Clicca("http://127.0.0.1:" + porta));
                Assert.Equal("versione 9", File.ReadAllText(Path.Combine(Cartella, "novita.txt")));
                // A second start message and a new pid show that the service was stopped and
                // started again around the unpacking.
                Installazione.Attendi(() => Installazione.Registrati(Cartella, "BusinessLogCloud avviato") == 2);
                Assert.NotEqual(prima, Installazione.Servizio());
            }
            finally
            {
                // Runs even when an assertion fails, so the HTTP server and its folder are not
                // left behind.
                http.Kill();
                Directory.Delete(server, true);
            }
        }

        public void Dispose()
        {
            Installazione.Ferma();
            // File.Delete does not throw for a missing file, so the list can name files that only
            // some tests create.
            foreach (string file in new[] { "businesslogcloud.exe", "blogservice.exe", "novita.txt", "RegService.log" })
            {
                File.Delete(Path.Combine(Cartella, file));
            }
        }
    }
}
