namespace SafetyGUI {
    partial class PasswordForm {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private void InitializeComponent() {
            this.serialNoLabel = new System.Windows.Forms.Label();
            this.serialNoUpDown = new System.Windows.Forms.NumericUpDown();
            this.noMatchLabel = new System.Windows.Forms.Label();
            this.passwordLabel = new System.Windows.Forms.Label();
            this.passwordTextBox = new System.Windows.Forms.TextBox();
            this.newPasswordLabel = new System.Windows.Forms.Label();
            this.newPasswordTextBox = new System.Windows.Forms.TextBox();
            this.okButton = new System.Windows.Forms.Button();
            this.cancelButton = new System.Windows.Forms.Button();
            ((System.ComponentModel.ISupportInitialize)(this.serialNoUpDown)).BeginInit();
            this.SuspendLayout();
            // 
            // serialNoLabel
            // 
            this.serialNoLabel.Location = new System.Drawing.Point(12, 15);
            this.serialNoLabel.Name = "serialNoLabel";
            this.serialNoLabel.Size = new System.Drawing.Size(150, 20);
            this.serialNoLabel.Text = "Serial number";
            // 
            // serialNoUpDown
            // 
            this.serialNoUpDown.Location = new System.Drawing.Point(170, 12);
            this.serialNoUpDown.Maximum = new decimal(new int[] { -1, 0, 0, 0 });
            this.serialNoUpDown.Name = "serialNoUpDown";
            this.serialNoUpDown.Size = new System.Drawing.Size(200, 20);
            this.serialNoUpDown.TabIndex = 0;
            // 
            // noMatchLabel
            // 
            this.noMatchLabel.ForeColor = System.Drawing.Color.Red;
            this.noMatchLabel.Location = new System.Drawing.Point(12, 40);
            this.noMatchLabel.Name = "noMatchLabel";
            this.noMatchLabel.Size = new System.Drawing.Size(358, 20);
            this.noMatchLabel.Text = "Defined serial number does not match target device";
            // 
            // passwordLabel
            // 
            this.passwordLabel.Location = new System.Drawing.Point(12, 68);
            this.passwordLabel.Name = "passwordLabel";
            this.passwordLabel.Size = new System.Drawing.Size(150, 20);
            this.passwordLabel.Text = "Password";
            // 
            // passwordTextBox
            // 
            this.passwordTextBox.Location = new System.Drawing.Point(170, 65);
            this.passwordTextBox.Name = "passwordTextBox";
            this.passwordTextBox.PasswordChar = '*';
            this.passwordTextBox.Size = new System.Drawing.Size(200, 20);
            this.passwordTextBox.TabIndex = 1;
            // 
            // newPasswordLabel
            // 
            this.newPasswordLabel.Location = new System.Drawing.Point(12, 98);
            this.newPasswordLabel.Name = "newPasswordLabel";
            this.newPasswordLabel.Size = new System.Drawing.Size(150, 20);
            this.newPasswordLabel.Text = "New password (optional)";
            // 
            // newPasswordTextBox
            // 
            this.newPasswordTextBox.Location = new System.Drawing.Point(170, 95);
            this.newPasswordTextBox.Name = "newPasswordTextBox";
            this.newPasswordTextBox.PasswordChar = '*';
            this.newPasswordTextBox.Size = new System.Drawing.Size(200, 20);
            this.newPasswordTextBox.TabIndex = 2;
            // 
            // okButton
            // 
            this.okButton.Location = new System.Drawing.Point(214, 130);
            this.okButton.Name = "okButton";
            this.okButton.Size = new System.Drawing.Size(75, 23);
            this.okButton.TabIndex = 3;
            this.okButton.Text = "OK";
            this.okButton.Click += new System.EventHandler(this.okButton_Click);
            // 
            // cancelButton
            // 
            this.cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cancelButton.Location = new System.Drawing.Point(295, 130);
            this.cancelButton.Name = "cancelButton";
            this.cancelButton.Size = new System.Drawing.Size(75, 23);
            this.cancelButton.TabIndex = 4;
            this.cancelButton.Text = "Cancel";
            // 
            // PasswordForm
            // 
            this.AcceptButton = this.okButton;
            this.CancelButton = this.cancelButton;
            this.ClientSize = new System.Drawing.Size(384, 165);
            this.Controls.AddRange(new System.Windows.Forms.Control[] {
            this.serialNoLabel, this.serialNoUpDown, this.noMatchLabel, this.passwordLabel, this.passwordTextBox,
            this.newPasswordLabel, this.newPasswordTextBox, this.okButton, this.cancelButton});
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "PasswordForm";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Session password";
            ((System.ComponentModel.ISupportInitialize)(this.serialNoUpDown)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        private System.Windows.Forms.Label serialNoLabel;
        private System.Windows.Forms.NumericUpDown serialNoUpDown;
        private System.Windows.Forms.Label noMatchLabel;
        private System.Windows.Forms.Label passwordLabel;
        private System.Windows.Forms.TextBox passwordTextBox;
        private System.Windows.Forms.Label newPasswordLabel;
        private System.Windows.Forms.TextBox newPasswordTextBox;
        private System.Windows.Forms.Button okButton;
        private System.Windows.Forms.Button cancelButton;
    }
}
