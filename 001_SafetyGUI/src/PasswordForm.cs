using SafetyGUI.Properties;
using System;
using System.Windows.Forms;

namespace SafetyGUI {
    /// <summary>
    /// Asks for the target's serial number and the session password before an upload or a
    /// download; a download may also set a new password. Passwords are decimal numbers, the form
    /// in which the safety module takes them.
    /// </summary>
    public partial class PasswordForm : Form {
        /// <summary>
        /// The serial number shown is the target's; a warning tells when the project names another.
        /// </summary>
        public PasswordForm(uint prjSerialNo, string lastPassword, uint targetSerialNo, bool download) {
            InitializeComponent();
            serialNoUpDown.Value = targetSerialNo;
            noMatchLabel.Visible = prjSerialNo != 0 && prjSerialNo != targetSerialNo;
            passwordTextBox.Text = lastPassword;
            newPasswordLabel.Visible = download;
            newPasswordTextBox.Visible = download;
        }

        public uint SerialNo => (uint)serialNoUpDown.Value;

        public string Password => passwordTextBox.Text.Trim();

        /// <summary>
        /// null when no new password was entered.
        /// </summary>
        public string NewPassword => newPasswordTextBox.Text.Trim().Length > 0 ? newPasswordTextBox.Text.Trim() : null;

        private void okButton_Click(object sender, EventArgs e) {
            if (!uint.TryParse(Password, out _) || (NewPassword != null && !uint.TryParse(NewPassword, out _))) {
                MessageBox.Show(Resources.msgWrongPassword, null, MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }
            DialogResult = DialogResult.OK;
        }
    }
}
