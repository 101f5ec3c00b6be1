/*
 * Runs Form1 in a message loop on an STA thread.
 */
using System;
using System.Windows.Forms;

namespace BusinessLogUpdater
{
    static class Program
    {
        [STAThread]
        static void Main()
        {
            Application.Run(new CsWinFormsBlackApp.Form1());
        }
    }
}
