/*
 * Runs as a Windows service that starts two helper executables from its own directory and keeps
 * restarting them on a timer. OnStart checks that config.xml exists beside the program, starts the
 * helpers once through AvviaProcessi, then sets a timer whose Elapsed handler repeats that start
 * every TempoCiclo minutes. AvviaProcessi starts a helper only when no process with its name is
 * running, and starts the syslog helper only when its file exists and the ServerSysLog setting is
 * true. OnStop ends a process for each helper name through KillaIstanza and waits for it to exit.
 */
using BusinessLogService.My;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Diagnostics;
using System.IO;
using System.ServiceProcess;
using System.Threading;
using System.Timers;

namespace BusinessLogService
{
	[DesignerGenerated]
	public class Blog : ServiceBase
	{
		private static Thread wrkThread;

		public static string FileConfigurazione = My.MyProject.Application.Info.DirectoryPath + "\\config.xml";

		private System.ComponentModel.IContainer components;

		public Blog()
		{
			this.InitializeComponent();
		}

		private static void AvviaProcessi()
		{
			string fileCloud = My.MyProject.Application.Info.DirectoryPath + "\\businesslogcloud.exe";
			string fileSysLog = My.MyProject.Application.Info.DirectoryPath + "\\businesssyslog.exe";
			// A running instance skips the launch, so each timer tick starts only the helpers that
			// are missing.
			if (!BusinessLogService.Blog.ControllaAltreIstanze("businesslogcloud"))
			{
				Process.Start(fileCloud);
				Globals.ScriviTxt("Eseguibile BusinessLogCloud avviato");
			}
			// The non-short-circuit & evaluates both operands, so the ServerSysLog setting is read
			// even when the file is missing.
			if (System.IO.File.Exists(fileSysLog) & Globals.ServerSysLog)
			{
				if (!BusinessLogService.Blog.ControllaAltreIstanze("businesssyslog"))
				{
					Process.Start(fileSysLog);
					Globals.ScriviTxt("Eseguibile BusinessSysLog avviato");
				}
			}
		}

		private static bool ControllaAltreIstanze(string NomeModulo)
		{
			// Lowercases the name and strips any extension, so "businesslogcloud.exe" and
			// "businesslogcloud" both look up "businesslogcloud". Returns true when at least one
			// process of that name exists.
			return Process.GetProcessesByName(Strings.LCase(Path.GetFileNameWithoutExtension(Strings.LCase(NomeModulo)))).Length > 0;
		}

		[DebuggerNonUserCode]
		protected override void Dispose(bool disposing)
		{
			try
			{
				if (disposing && this.components != null)
				{
					this.components.Dispose();
				}
			}
			finally
			{
				base.Dispose(disposing);
			}
		}

		private static void KillaIstanza(string NomeModulo)
		{
			checked
			{
				try
				{
					Process[] processesByName = Process.GetProcessesByName(Strings.LCase(Path.GetFileNameWithoutExtension(Strings.LCase(NomeModulo))));
					if (processesByName.Length > 0)
					{
						// Only the first matching process is killed, so further instances with the
						// same name keep running.
						Process process = processesByName[0];
						process.Kill();
						// Polls HasExited every 500 ms for at most 10000 ms, which is up to 20
						// sleeps, then logs if the process is still alive.
						int attesaMassima = 10000;
						int intervallo = 500;
						int attesa = 0;
						while (!process.HasExited)
						{
							if (attesa >= attesaMassima)
							{
								break;
							}
							Thread.Sleep(intervallo);
							attesa += intervallo;
						}
						if (!process.HasExited)
						{
							Globals.ScriviTxt(string.Concat("Process", NomeModulo, " not killed"));
						}
					}
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
					Globals.ScriviTxt(string.Concat("KillaIstanza: ", ex.Message));
					ProjectData.ClearProjectError();
				}
			}
		}

		[MTAThread]
		[DebuggerNonUserCode]
		public static void Main()
		{
			ServiceBase.Run(new ServiceBase[] { new Blog() });
		}

		private static void OnTimedEvent(object source, ElapsedEventArgs e)
		{
			try
			{
				BusinessLogService.Blog.AvviaProcessi();
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				Globals.ScriviTxt(ex.Message);
				ProjectData.ClearProjectError();
			}
		}

		protected override void OnStart(string[] args)
		{
			try
			{
				if (System.IO.File.Exists(BusinessLogService.Blog.FileConfigurazione))
				{
					BusinessLogService.Blog.AvviaProcessi();
					// Converts minutes to milliseconds, so the default of 5 gives 300000. Checked
					// arithmetic throws OverflowException above 35791 minutes, and the catch below
					// logs it.
					int tempoCiclo = checked(Globals.TempoCiclo * 60000);
					System.Timers.Timer timer = new System.Timers.Timer()
					{
						Interval = tempoCiclo,
						Enabled = true
					};
					timer.Elapsed += new ElapsedEventHandler(BusinessLogService.Blog.OnTimedEvent);
					timer.Start();
					GC.KeepAlive(timer);
				}
				else
				{
					Globals.ScriviTxt("Configurazione mancante");
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				Globals.ScriviTxt(ex.Message);
				ProjectData.ClearProjectError();
			}
		}

		protected override void OnStop()
		{
			BusinessLogService.Blog.KillaIstanza("businesslogcloud.exe");
			BusinessLogService.Blog.KillaIstanza("businesssyslog.exe");
		}

		[DebuggerStepThrough]
		private void InitializeComponent()
		{
			this.ServiceName = "BlogService";
		}
	}
}
