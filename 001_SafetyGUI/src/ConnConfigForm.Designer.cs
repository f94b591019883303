namespace SafetyGUI {
    partial class ConnConfigForm {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private void InitializeComponent() {
            this.timeoutLabel = new System.Windows.Forms.Label();
            this.timeoutUpDown = new System.Windows.Forms.NumericUpDown();
            this.canAddrLabel = new System.Windows.Forms.Label();
            this.canAddrUpDown = new System.Windows.Forms.NumericUpDown();
            this.userLabel = new System.Windows.Forms.Label();
            this.userTextBox = new System.Windows.Forms.TextBox();
            this.passwordLabel = new System.Windows.Forms.Label();
            this.passwordTextBox = new System.Windows.Forms.TextBox();
            this.tcpRadioButton = new System.Windows.Forms.RadioButton();
            this.hostLabel = new System.Windows.Forms.Label();
            this.hostTextBox = new System.Windows.Forms.TextBox();
            this.connTimeoutLabel = new System.Windows.Forms.Label();
            this.connTimeoutUpDown = new System.Windows.Forms.NumericUpDown();
            this.sslCheckBox = new System.Windows.Forms.CheckBox();
            this.comRadioButton = new System.Windows.Forms.RadioButton();
            this.portLabel = new System.Windows.Forms.Label();
            this.portComboBox = new System.Windows.Forms.ComboBox();
            this.okButton = new System.Windows.Forms.Button();
            this.cancelButton = new System.Windows.Forms.Button();
            ((System.ComponentModel.ISupportInitialize)(this.timeoutUpDown)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.canAddrUpDown)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.connTimeoutUpDown)).BeginInit();
            this.SuspendLayout();
            // 
            // timeoutLabel
            // 
            this.timeoutLabel.Location = new System.Drawing.Point(12, 15);
            this.timeoutLabel.Name = "timeoutLabel";
            this.timeoutLabel.Size = new System.Drawing.Size(150, 20);
            this.timeoutLabel.Text = "Answer timeout (ms)";
            // 
            // timeoutUpDown
            // 
            this.timeoutUpDown.Location = new System.Drawing.Point(170, 12);
            this.timeoutUpDown.Maximum = new decimal(new int[] { 60000, 0, 0, 0 });
            this.timeoutUpDown.Minimum = new decimal(new int[] { 100, 0, 0, 0 });
            this.timeoutUpDown.Name = "timeoutUpDown";
            this.timeoutUpDown.Size = new System.Drawing.Size(200, 20);
            this.timeoutUpDown.TabIndex = 0;
            this.timeoutUpDown.Value = new decimal(new int[] { 3000, 0, 0, 0 });
            // 
            // canAddrLabel
            // 
            this.canAddrLabel.Location = new System.Drawing.Point(12, 41);
            this.canAddrLabel.Name = "canAddrLabel";
            this.canAddrLabel.Size = new System.Drawing.Size(150, 20);
            this.canAddrLabel.Text = "CAN address";
            // 
            // canAddrUpDown
            // 
            this.canAddrUpDown.Location = new System.Drawing.Point(170, 38);
            this.canAddrUpDown.Maximum = new decimal(new int[] { 255, 0, 0, 0 });
            this.canAddrUpDown.Name = "canAddrUpDown";
            this.canAddrUpDown.Size = new System.Drawing.Size(200, 20);
            this.canAddrUpDown.TabIndex = 1;
            this.canAddrUpDown.Value = new decimal(new int[] { 1, 0, 0, 0 });
            // 
            // userLabel
            // 
            this.userLabel.Location = new System.Drawing.Point(12, 67);
            this.userLabel.Name = "userLabel";
            this.userLabel.Size = new System.Drawing.Size(150, 20);
            this.userLabel.Text = "User";
            // 
            // userTextBox
            // 
            this.userTextBox.Location = new System.Drawing.Point(170, 64);
            this.userTextBox.Name = "userTextBox";
            this.userTextBox.Size = new System.Drawing.Size(200, 20);
            this.userTextBox.TabIndex = 2;
            // 
            // passwordLabel
            // 
            this.passwordLabel.Location = new System.Drawing.Point(12, 93);
            this.passwordLabel.Name = "passwordLabel";
            this.passwordLabel.Size = new System.Drawing.Size(150, 20);
            this.passwordLabel.Text = "Password";
            // 
            // passwordTextBox
            // 
            this.passwordTextBox.Location = new System.Drawing.Point(170, 90);
            this.passwordTextBox.Name = "passwordTextBox";
            this.passwordTextBox.PasswordChar = '*';
            this.passwordTextBox.Size = new System.Drawing.Size(200, 20);
            this.passwordTextBox.TabIndex = 3;
            // 
            // tcpRadioButton
            // 
            this.tcpRadioButton.Checked = true;
            this.tcpRadioButton.Location = new System.Drawing.Point(12, 122);
            this.tcpRadioButton.Name = "tcpRadioButton";
            this.tcpRadioButton.Size = new System.Drawing.Size(358, 20);
            this.tcpRadioButton.TabIndex = 4;
            this.tcpRadioButton.TabStop = true;
            this.tcpRadioButton.Text = "Ethernet (TCP/IP)";
            this.tcpRadioButton.CheckedChanged += new System.EventHandler(this.modeRadioButton_CheckedChanged);
            // 
            // hostLabel
            // 
            this.hostLabel.Location = new System.Drawing.Point(30, 148);
            this.hostLabel.Name = "hostLabel";
            this.hostLabel.Size = new System.Drawing.Size(132, 20);
            this.hostLabel.Text = "Host";
            // 
            // hostTextBox
            // 
            this.hostTextBox.Location = new System.Drawing.Point(170, 145);
            this.hostTextBox.Name = "hostTextBox";
            this.hostTextBox.Size = new System.Drawing.Size(200, 20);
            this.hostTextBox.TabIndex = 5;
            // 
            // connTimeoutLabel
            // 
            this.connTimeoutLabel.Location = new System.Drawing.Point(30, 174);
            this.connTimeoutLabel.Name = "connTimeoutLabel";
            this.connTimeoutLabel.Size = new System.Drawing.Size(132, 20);
            this.connTimeoutLabel.Text = "Connect timeout (ms)";
            // 
            // connTimeoutUpDown
            // 
            this.connTimeoutUpDown.Location = new System.Drawing.Point(170, 171);
            this.connTimeoutUpDown.Maximum = new decimal(new int[] { 60000, 0, 0, 0 });
            this.connTimeoutUpDown.Minimum = new decimal(new int[] { 100, 0, 0, 0 });
            this.connTimeoutUpDown.Name = "connTimeoutUpDown";
            this.connTimeoutUpDown.Size = new System.Drawing.Size(200, 20);
            this.connTimeoutUpDown.TabIndex = 6;
            this.connTimeoutUpDown.Value = new decimal(new int[] { 3000, 0, 0, 0 });
            // 
            // sslCheckBox
            // 
            this.sslCheckBox.Location = new System.Drawing.Point(170, 197);
            this.sslCheckBox.Name = "sslCheckBox";
            this.sslCheckBox.Size = new System.Drawing.Size(200, 20);
            this.sslCheckBox.TabIndex = 7;
            this.sslCheckBox.Text = "SSL";
            // 
            // comRadioButton
            // 
            this.comRadioButton.Location = new System.Drawing.Point(12, 227);
            this.comRadioButton.Name = "comRadioButton";
            this.comRadioButton.Size = new System.Drawing.Size(358, 20);
            this.comRadioButton.TabIndex = 8;
            this.comRadioButton.Text = "Serial port";
            this.comRadioButton.CheckedChanged += new System.EventHandler(this.modeRadioButton_CheckedChanged);
            // 
            // portLabel
            // 
            this.portLabel.Location = new System.Drawing.Point(30, 253);
            this.portLabel.Name = "portLabel";
            this.portLabel.Size = new System.Drawing.Size(132, 20);
            this.portLabel.Text = "Port";
            // 
            // portComboBox
            // 
            this.portComboBox.Enabled = false;
            this.portComboBox.Location = new System.Drawing.Point(170, 250);
            this.portComboBox.Name = "portComboBox";
            this.portComboBox.Size = new System.Drawing.Size(200, 21);
            this.portComboBox.TabIndex = 9;
            // 
            // okButton
            // 
            this.okButton.Location = new System.Drawing.Point(214, 285);
            this.okButton.Name = "okButton";
            this.okButton.Size = new System.Drawing.Size(75, 23);
            this.okButton.TabIndex = 10;
            this.okButton.Text = "OK";
            this.okButton.Click += new System.EventHandler(this.okButton_Click);
            // 
            // cancelButton
            // 
            this.cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cancelButton.Location = new System.Drawing.Point(295, 285);
            this.cancelButton.Name = "cancelButton";
            this.cancelButton.Size = new System.Drawing.Size(75, 23);
            this.cancelButton.TabIndex = 11;
            this.cancelButton.Text = "Cancel";
            // 
            // ConnConfigForm
            // 
            this.AcceptButton = this.okButton;
            this.CancelButton = this.cancelButton;
            this.ClientSize = new System.Drawing.Size(384, 320);
            this.Controls.AddRange(new System.Windows.Forms.Control[] {
            this.timeoutLabel, this.timeoutUpDown, this.canAddrLabel, this.canAddrUpDown, this.userLabel, this.userTextBox,
            this.passwordLabel, this.passwordTextBox, this.tcpRadioButton, this.hostLabel, this.hostTextBox,
            this.connTimeoutLabel, this.connTimeoutUpDown, this.sslCheckBox, this.comRadioButton, this.portLabel,
            this.portComboBox, this.okButton, this.cancelButton});
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "ConnConfigForm";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Connection";
            ((System.ComponentModel.ISupportInitialize)(this.timeoutUpDown)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.canAddrUpDown)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.connTimeoutUpDown)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        private System.Windows.Forms.Label timeoutLabel;
        private System.Windows.Forms.NumericUpDown timeoutUpDown;
        private System.Windows.Forms.Label canAddrLabel;
        private System.Windows.Forms.NumericUpDown canAddrUpDown;
        private System.Windows.Forms.Label userLabel;
        private System.Windows.Forms.TextBox userTextBox;
        private System.Windows.Forms.Label passwordLabel;
        private System.Windows.Forms.TextBox passwordTextBox;
        private System.Windows.Forms.RadioButton tcpRadioButton;
        private System.Windows.Forms.Label hostLabel;
        private System.Windows.Forms.TextBox hostTextBox;
        private System.Windows.Forms.Label connTimeoutLabel;
        private System.Windows.Forms.NumericUpDown connTimeoutUpDown;
        private System.Windows.Forms.CheckBox sslCheckBox;
        private System.Windows.Forms.RadioButton comRadioButton;
        private System.Windows.Forms.Label portLabel;
        private System.Windows.Forms.ComboBox portComboBox;
        private System.Windows.Forms.Button okButton;
        private System.Windows.Forms.Button cancelButton;
    }
}
