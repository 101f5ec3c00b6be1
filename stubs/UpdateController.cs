// Stand-in for the AppLife update controller (Kjs.AppLife.Update.Controller), which no registry here serves.
// Its own plain format: UpdateLocation publishes version.txt (the newest version) and update.zip (that
// version's files). UpdateInteractive compares it with the host assembly's version, asks, and unpacks the
// files into the program's folder; every outcome and failure is shown to the user.
using System;
using System.ComponentModel;
using System.IO;
using System.IO.Compression;
using System.Net;
using System.Windows.Forms;

namespace Kjs.AppLife.Update.Controller
{
    public enum ErrorDisplayLevel { }

    public class UpdateController : Component
    {
        public UpdateController(IContainer container)
        {
            container.Add(this);
        }

        public Guid ApplicationId { get; set; }

        public bool BypassProxyOnLocal { get; set; }

        public string PublicKeyToken { get; set; }

        public string UpdateLocation { get; set; }

        public bool UseHostAssemblyVersion { get; set; }

        /// <summary>The host is the assembly of the owner window; its folder is the program's folder.</summary>
        public void UpdateInteractive(IWin32Window owner, ErrorDisplayLevel level)
        {
            try
            {
                Version attuale = owner.GetType().Assembly.GetName().Version;
                string cartella = Path.GetDirectoryName(owner.GetType().Assembly.Location);
                using (WebClient client = new WebClient())
                {
                    Version nuova = Version.Parse(client.DownloadString(UpdateLocation + "version.txt").Trim());
                    if (nuova <= attuale)
                    {
                        MessageBox.Show(owner, "No update available: version " + attuale + " is the newest.", "Update");
                        return;
                    }
                    if (MessageBox.Show(owner, "Version " + nuova + " is available. Download and install it?", "Update", MessageBoxButtons.YesNo, MessageBoxIcon.Question) != DialogResult.Yes)
                    {
                        return;
                    }
                    string zip = Path.GetTempFileName();
                    client.DownloadFile(UpdateLocation + "update.zip", zip);
                    using (ZipArchive archivio = ZipFile.OpenRead(zip))
                    {
                        foreach (ZipArchiveEntry voce in archivio.Entries)
                        {
                            string destinazione = Path.Combine(cartella, voce.FullName);
                            Directory.CreateDirectory(Path.GetDirectoryName(destinazione));
                            if (voce.Name != "")
                            {
                                // Deleted first, so a running program keeps its old file until it ends.
                                File.Delete(destinazione);
                                voce.ExtractToFile(destinazione);
                            }
                        }
                    }
                    File.Delete(zip);
                    MessageBox.Show(owner, "Version " + nuova + " installed.", "Update");
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(owner, ex.Message, "Update error", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }
    }
}
