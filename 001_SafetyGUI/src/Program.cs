using Microsoft.Win32;
using SafetyGUI.Properties;
using System;
using System.Globalization;
using System.IO;
using System.Threading;
using System.Windows.Forms;

namespace SafetyGUI {
    static class Program {
        /// <summary>
        /// Runs one instance at a time, in the language chosen in LanguageForm. The instance holds
        /// a lock on a file in the temp folder; unlike a named Mutex, the lock is also seen by
        /// other processes under Mono.
        /// </summary>
        [STAThread]
        static void Main(string[] args) {
            using (var lockFile = new FileStream(Path.Combine(Path.GetTempPath(), Resources.strAppName + ".lock"),
                FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)) {
                try {
                    lockFile.Lock(0, 1);
                }
                catch (IOException) {
                    MessageBox.Show(Resources.msgAppAlreadyRunning, Resources.strAppName, MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }

                using (RegistryKey key = Registry.CurrentUser.OpenSubKey(Resources.strRegistryRootKey)) {
                    var language = key?.GetValue(LanguageForm.LANGUAGE_VALUE) as string;
                    if (!string.IsNullOrEmpty(language)) {
                        Thread.CurrentThread.CurrentUICulture = new CultureInfo(language);
                    }
                }

                Application.EnableVisualStyles();
                Application.SetCompatibleTextRenderingDefault(false);

                MainForm mainForm;
                try {
                    mainForm = new MainForm(args);
                }
                catch (ArgumentException) {
                    // The catalog folder is missing; Catalog has already told the user.
                    return;
                }
                Application.Run(mainForm);
            }
        }
    }
}
