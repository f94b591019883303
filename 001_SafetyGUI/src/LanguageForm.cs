using Microsoft.Win32;
using SafetyGUI.Properties;
using System;
using System.Windows.Forms;

namespace SafetyGUI {
    /// <summary>
    /// Chooses the language of the user interface. The choice is kept under the application's
    /// registry key, and Program applies it at the next start.
    /// </summary>
    public partial class LanguageForm : Form {
        public const string LANGUAGE_VALUE = "Language";

        /// <summary>
        /// Culture names in the order of the combo box items; "" follows the system.
        /// </summary>
        private static readonly string[] s_cultures = { "", "en", "it" };

        public LanguageForm() {
            InitializeComponent();
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(Resources.strRegistryRootKey)) {
                languageComboBox.SelectedIndex = Math.Max(0, Array.IndexOf(s_cultures, key?.GetValue(LANGUAGE_VALUE) as string ?? ""));
            }
        }

        private void okButton_Click(object sender, EventArgs e) {
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(Resources.strRegistryRootKey)) {
                key.SetValue(LANGUAGE_VALUE, s_cultures[languageComboBox.SelectedIndex]);
            }
        }
    }
}
