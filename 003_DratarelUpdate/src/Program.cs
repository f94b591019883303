using System;
using System.Windows.Forms;

namespace DratarelUpdate
{
    static class Program
    {
        /// <summary>
        /// frmMain reads the command line itself, through Environment.GetCommandLineArgs.
        /// </summary>
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Application.Run(new frmMain());
        }
    }
}
