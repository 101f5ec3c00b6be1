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
			string str = My.MyProject.Application.Info.DirectoryPath + "\\businesslogcloud.exe";
			string str1 = My.MyProject.Application.Info.DirectoryPath + "\\businesssyslog.exe";
			if (!BusinessLogService.Blog.ControllaAltreIstanze("businesslogcloud"))
			{
				Process.Start(str);
				Globals.ScriviTxt("Eseguibile BusinessLogCloud avviato");
			}
			if (System.IO.File.Exists(str1) & Globals.ServerSysLog)
			{
				if (!BusinessLogService.Blog.ControllaAltreIstanze("businesssyslog"))
				{
					Process.Start(str1);
					Globals.ScriviTxt("Eseguibile BusinessSysLog avviato");
				}
			}
		}

		private static bool ControllaAltreIstanze(string f)
		{
			bool length;
			if ((int)Process.GetProcessesByName(Strings.LCase(Path.GetFileNameWithoutExtension(Strings.LCase(f)))).Length <= 0)
			{
				length = false;
			}
			else
			{
				length = true;
			}
			return length;
		}

		[DebuggerNonUserCode]
		protected override void Dispose(bool disposing)
		{
			checked
			{
				try
				{
					if ((!disposing ? false : this.components != null))
					{
						this.components.Dispose();
					}
				}
				finally
				{
					base.Dispose(disposing);
				}
			}
		}

		private static void KillaIstanza(string NomeModulo)
		{
			checked
			{
				try
				{
					Process[] processesByName = Process.GetProcessesByName(Strings.LCase(Path.GetFileNameWithoutExtension(Strings.LCase(NomeModulo))));
					if ((int)processesByName.Length > 0)
					{
						Process process = processesByName[0];
						process.Kill();
						int num = 10000;
						int num1 = 500;
						int num2 = 0;
						while (!process.HasExited)
						{
							if (num2 >= num)
							{
								break;
							}
							Thread.Sleep(num1);
							num2 += num1;
						}
						if (!process.HasExited)
						{
							Globals.ScriviTxt(string.Concat("Process", NomeModulo, " not killed"));
						}
					}
				}
				catch (Exception exception)
				{
					ProjectData.SetProjectError(exception);
					Exception ex = exception;
					Globals.ScriviTxt(string.Concat("KillaIstanza: ", ex.Message));
					ProjectData.ClearProjectError();
				}
			}
		}

		[MTAThread]
		[DebuggerNonUserCode]
		public static void Main()
		{
			ServiceBase[] serviceBaseArray = new ServiceBase[] { new Blog() };
			ServiceBase.Run(serviceBaseArray);
		}

		private static void OnTimedEvent(object source, ElapsedEventArgs e)
		{
			try
			{
				BusinessLogService.Blog.AvviaProcessi();
			}
			catch (Exception exception)
			{
				ProjectData.SetProjectError(exception);
				Exception ex = exception;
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
					int tempoCiclo = checked(Globals.TempoCiclo * 60000);
					System.Timers.Timer timer = new System.Timers.Timer()
					{
						Interval = (double)tempoCiclo,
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
			catch (Exception exception)
			{
				ProjectData.SetProjectError(exception);
				Exception ex = exception;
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
			checked
			{
				this.ServiceName = "BlogService";
			}
		}
	}
}
