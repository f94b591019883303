/*
 * Edits a connection string through separate controls. The ConfString setter splits a string into
 * the controls, and the getter joins them back in the TCP or serial layout, chosen by the radio
 * buttons. Switching mode enables only that mode's controls. OK closes the dialog only when the
 * text fields pass validation.
 */
using SafetyGUI.Properties;
using System;
using System.IO.Ports;
using System.Linq;
using System.Windows.Forms;

namespace SafetyGUI {
    /// <summary>
    /// Edits the comm string in FileHandling's two forms:
    /// "Timeout,CANaddr,Username,Password,TCPIP,Host,ConnTimeout[,SSL]" and
    /// "Timeout,CANaddr,Username,Password,COM,Port". The connection splits it on ',', ':' and
    /// '#', so no field may hold them.
    /// </summary>
    public partial class ConnConfigForm : Form {
        private const string MODE_TCPIP = "TCPIP";
        private const string MODE_COM = "COM";
        /// <summary>
        /// These are the same characters ControlData.Connect splits on. They are used both to parse
        /// ConfString and to reject user text that would shift later fields.
        /// </summary>
        private static readonly char[] s_separators = { ',', ':', '#' };

        public ConnConfigForm() {
            InitializeComponent();
            // Only ports present when the dialog opens are listed, but the combo box is editable,
            // so a port name can also be typed.
            portComboBox.Items.AddRange(SerialPort.GetPortNames());
        }

        /// <summary>
        /// Fields that are missing or not numbers keep the dialog's defaults.
        /// </summary>
        public string ConfString {
            get {
                // With the default values, user "user", password "pw" and host "host", the TCP
                // form gives "3000,1,user,pw,TCPIP,host,3000", and checking SSL appends ",SSL".
                string head = string.Join(",", timeoutUpDown.Value, canAddrUpDown.Value, userTextBox.Text, passwordTextBox.Text);
                if (comRadioButton.Checked) {
                    // For example, "3000,1,user,pw,COM,COM3"; the TCP-only controls are left out.
                    return string.Join(",", head, MODE_COM, portComboBox.Text);
                }
                return string.Join(",", head, MODE_TCPIP, hostTextBox.Text, connTimeoutUpDown.Value) + (sslCheckBox.Checked ? ",SSL" : "");
            }
            set {
                string[] fields = value.Split(s_separators);
                SetNumber(timeoutUpDown, fields, 0);
                SetNumber(canAddrUpDown, fields, 1);
                // A missing field yields null, which the text box shows as empty.
                userTextBox.Text = fields.ElementAtOrDefault(2);
                passwordTextBox.Text = fields.ElementAtOrDefault(3);
                // Only an exact "COM" in field 4 selects serial mode; a missing or different value
                // selects TCP.
                comRadioButton.Checked = fields.ElementAtOrDefault(4) == MODE_COM;
                // Unchecking comRadioButton does not check tcpRadioButton by itself, so both are
                // set here, and each change runs modeRadioButton_CheckedChanged.
                tcpRadioButton.Checked = !comRadioButton.Checked;
                if (comRadioButton.Checked) {
                    portComboBox.Text = fields.ElementAtOrDefault(5);
                }
                else {
                    hostTextBox.Text = fields.ElementAtOrDefault(5);
                    SetNumber(connTimeoutUpDown, fields, 6);
                    sslCheckBox.Checked = fields.ElementAtOrDefault(7) == "SSL";
                }
            }
        }

        /// <summary>
        /// A value outside the control's range is ignored like a non-number, so "50" for
        /// timeoutUpDown (minimum 100) keeps the current value.
        /// </summary>
        private static void SetNumber(NumericUpDown upDown, string[] fields, int index) {
            decimal number;
            if (decimal.TryParse(fields.ElementAtOrDefault(index), out number) && number >= upDown.Minimum && number <= upDown.Maximum) {
                upDown.Value = number;
            }
        }

        private void modeRadioButton_CheckedChanged(object sender, EventArgs e) {
            // The handler reads both buttons' states, so the same result follows whether it fires
            // for the button being checked or the one being unchecked.
            hostTextBox.Enabled = connTimeoutUpDown.Enabled = sslCheckBox.Enabled = tcpRadioButton.Checked;
            portComboBox.Enabled = comRadioButton.Checked;
        }

        /// <summary>
        /// User, password and host or port must be given and hold no separator.
        /// </summary>
        private void okButton_Click(object sender, EventArgs e) {
            // Only the active mode's field is checked. Whitespace-only text fails, and so does
            // text such as "a:b", which would split into extra fields. Numbers need no check
            // because the up-downs keep them in range.
            string[] texts = { userTextBox.Text, passwordTextBox.Text, comRadioButton.Checked ? portComboBox.Text : hostTextBox.Text };
            if (texts.Any(text => text.Trim().Length == 0 || text.IndexOfAny(s_separators) >= 0)) {
                MessageBox.Show(string.Format(Resources.msgInvalidCommConfig, Resources.strAppName), null, MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }
            DialogResult = DialogResult.OK;
        }
    }
}
