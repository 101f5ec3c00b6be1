/*
 * Shows one button that stops the installed Windows services, runs an interactive update and
 * restarts the main service. On a click it checks the program folder for two executables and stops
 * whichever service is running. It then waits, calls the update controller, and starts
 * "BusinessLogService" again until it reports Running. Texts are translated into the language
 * stored under "Lingua" in config.xml next to the program, read through one static ConfigManager
 * shared by all instances.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Text;
using System.Windows.Forms;
using Kjs.AppLife.Update.Controller;
using System.ServiceProcess;
using System.Threading;
using DevExpress.XtraEditors;
using Blog.Localizer;
using Microsoft.VisualBasic.CompilerServices;


namespace BusinessLogUpdater.CsWinFormsBlackApp
{
    public class Form1 : DevExpress.XtraEditors.XtraForm
    {
        private System.ComponentModel.IContainer components;
        public static string FileConfigurazione = My.MyProject.Application.Info.DirectoryPath + "\\config.xml";
        /// <summary>
        /// Created on first use of Form1, with backup on and encryption off. It writes an empty
        /// config.xml if none exists, and a failure here surfaces as TypeInitializationException.
        /// </summary>
        static ConfigManager CR = new ConfigManager(FileConfigurazione, true, false);        

        public Form1()
        {
            this.components = null;
            this.InitializeComponent();
            // Overwrites the default text from InitializeComponent, so this must come after that
            // call.
            this.BtnUpdate.Text = Traduzioni.Traduci("form.btnupdate.text", LinguaAttiva);
        }

        /// <summary>
        /// Read again on every access. An empty or missing "Lingua" value, or any error while
        /// reading it, gives "en".
        /// </summary>
        public static string LinguaAttiva
        {
            get
            {
                string retValue;
                try
                {
                    retValue = IfNull(CR.LeggiValoreConfig("Lingua"), "en");
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    retValue = "en";
                    ProjectData.ClearProjectError();
                }
                return retValue;
            }
        }

        /// <summary>
        /// Example: null, DBNull.Value or an object whose ToString is "" gives valorenull; 5 gives
        /// "5".
        /// </summary>
        public static string IfNull(object valore, string valorenull = "")
        {
            string result;
            if (valore == null || valore == DBNull.Value || Operators.CompareString(valore.ToString(), string.Empty, false) == 0)
            {
                result = valorenull;
            }
            else
            {
                result = valore.ToString();
            }
            return result;
        }

        /// <summary>
        /// Service states are sampled once here and only decide which services to stop. If
        /// blogservice.exe is present, the user only gets a warning. If businesslogcloud.exe is
        /// absent, the click ends after its message.
        /// </summary>
        private void BtnUpdate_Click(object sender, EventArgs e)
        {
            try
            {
                bool esisteCloud = System.IO.File.Exists(Application.StartupPath + "\\businesslogcloud.exe");

                bool esisteVecchioServizio = System.IO.File.Exists(Application.StartupPath + "\\blogservice.exe");

                bool isRunning = this.StatoServizio("BusinessLogService", "");
                bool isRunningold = this.StatoServizio("BLogService", "");

                if (esisteVecchioServizio)
                {
                    MessageBox.Show(Traduzioni.Traduci("msg.blogupdater.uno", LinguaAttiva), Traduzioni.Traduci("msg.blogupdater.due", LinguaAttiva), MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }

                if (!esisteCloud)
                {
                    MessageBox.Show(Traduzioni.Traduci("msg.blogupdater.tre", LinguaAttiva), Traduzioni.Traduci("msg.blogupdater.quattro", LinguaAttiva), MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }                
                else
                {
                    if (isRunningold)
                    {
                        ServiceController servizio = new ServiceController("BLogService");
                        servizio.Refresh();
                        if (servizio.Status == ServiceControllerStatus.Running)
                        {
                            // Stop only requests the stop and returns. The fixed pause below is
                            // the only wait before the update.
                            servizio.Stop();
                        }
                        servizio.Dispose();
                    }

                    if (isRunning)
                    {
                        ServiceController servizio = new ServiceController("BusinessLogService");
                        servizio.Refresh();
                        if (servizio.Status == ServiceControllerStatus.Running)
                        {
                            servizio.Stop();
                        }
                        servizio.Dispose();
                    }

                    
                    Thread.Sleep(10000);

                    this.Update.UpdateInteractive(this, default(ErrorDisplayLevel));

                    // Loops until the main service reports Running, calling Start only while it is
                    // Stopped, half a second between checks. If the service is not installed,
                    // constructing the controller throws and the catch reports it; if it does not
                    // reach Running within a minute, the timeout is reported the same way.
                    int attesa = 0;
                    // With a check every 500 ms, the loop makes at most 120 passes (attesa from 0
                    // to 59,500). It throws at the next check, when attesa reaches 60,000. Time
                    // spent inside the calls is not counted.
                    while (!this.StatoServizio("BusinessLogService", ""))
                    {
                        if (attesa >= 60000)
                        {
                            throw new System.TimeoutException();
                        }
                        ServiceController servizio = new ServiceController("BusinessLogService");
                        servizio.Refresh();
                        // A service that is still StopPending or StartPending is left alone and
                        // checked again on the next pass.
                        if (servizio.Status == ServiceControllerStatus.Stopped)
                        {
                            servizio.Start();
                        }
                        servizio.Dispose();
                        Thread.Sleep(500);
                        attesa += 500;
                    }
                }
            }
            catch (Exception ex)
            {
                // Every failure, including the timeout, ends in this message box, and nothing is
                // rethrown.
                ProjectData.SetProjectError(ex);
                MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Returns true only when a service whose ServiceName equals nomeServizio exactly
        /// (case-sensitive) is Running. Any other state, or no match, gives false. An empty machine
        /// name lists local services.
        /// </summary>
        private bool StatoServizio(string nomeServizio, string macchina)
        {
            bool inEsecuzione = false;
            ServiceController[] servizi;
            if (Operators.CompareString(macchina, "", false) == 0)
            {
                servizi = ServiceController.GetServices();
            }
            else
            {
                servizi = ServiceController.GetServices(macchina);
            }
            foreach (ServiceController servizio in servizi)
            {
                if (Operators.CompareString(servizio.ServiceName, nomeServizio, false) == 0)
                {
                    if (servizio.Status == ServiceControllerStatus.Running)
                    {
                        inEsecuzione = true;
                    }
                    else
                    {
                        inEsecuzione = false;
                    }
                    servizio.Close();
                    break;
                }
            }
            // Closes every controller returned by GetServices, including the matched one already
            // closed above.
            foreach (ServiceController servizio in servizi)
            {
                servizio.Close();
            }
            return inEsecuzione;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && this.components != null)
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Assigning BtnUpdate here goes through its property setter, which attaches the Click
        /// handler.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Form1));
            this.Update = new Kjs.AppLife.Update.Controller.UpdateController(this.components);
            this.BtnUpdate = new DevExpress.XtraEditors.SimpleButton();
            this.SuspendLayout();
            this.Update.ApplicationId = new System.Guid("00000000-0000-0000-0000-000000000000");
            this.Update.BypassProxyOnLocal = true;
            this.Update.PublicKeyToken = resources.GetString("Update.PublicKeyToken");
            this.Update.UpdateLocation = "http://updates.example/download/BusinessLogUpdater/Updates/";
            this.Update.UseHostAssemblyVersion = true;
            this.BtnUpdate.ImageOptions.SvgImage = (DevExpress.Utils.Svg.SvgImage)resources.GetObject("BtnUpdate.ImageOptions.SvgImage");
            this.BtnUpdate.Location = new Point(12, 12);
            this.BtnUpdate.Name = "BtnUpdate";
            this.BtnUpdate.Size = new Size(238, 96);
            this.BtnUpdate.TabIndex = 0;
            this.BtnUpdate.Text = "Verifica aggiornamenti";
            this.BtnUpdate.ToolTip = "Clicca qui per avviare la procedura di aggiornamento";
            this.Appearance.BackColor = Color.White;
            this.Appearance.Options.UseBackColor = true;
            base.ClientSize = new Size(262, 130);
            base.Controls.Add(this.BtnUpdate);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            base.Name = "Form1";
            base.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "BusinessLog Cloud Updater";
            this.ResumeLayout(false);
        }

        internal virtual UpdateController Update
        {
            get
            {
                return this._Update;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                this._Update = value;
            }
        }

        [AccessedThroughProperty("Update")]
        private UpdateController _Update;

        internal virtual DevExpress.XtraEditors.SimpleButton BtnUpdate
        {
            get
            {
                return this._BtnUpdate;
            }
            // Detaches BtnUpdate_Click from the previous button and attaches it to the new one, so
            // the assigned button carries the handler once. The removal works because delegates on
            // the same target and method compare equal.
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                EventHandler gestore = new EventHandler(this.BtnUpdate_Click);
                SimpleButton btnUpdate = this._BtnUpdate;
                if (btnUpdate != null)
                {
                    btnUpdate.Click -= gestore;
                }
                this._BtnUpdate = value;
                btnUpdate = this._BtnUpdate;
                if (btnUpdate != null)
                {
                    btnUpdate.Click += gestore;
                }
            }
        }

        [AccessedThroughProperty("BtnUpdate")]
        private DevExpress.XtraEditors.SimpleButton _BtnUpdate;
    }
}
