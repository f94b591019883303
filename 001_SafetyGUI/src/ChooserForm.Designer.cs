namespace SafetyGUI {
    partial class ChooserForm {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private void InitializeComponent() {
            this.newRadioButton = new System.Windows.Forms.RadioButton();
            this.modulesListBox = new System.Windows.Forms.ListBox();
            this.openRadioButton = new System.Windows.Forms.RadioButton();
            this.recentListBox = new System.Windows.Forms.ListBox();
            this.browseButton = new System.Windows.Forms.Button();
            this.okButton = new System.Windows.Forms.Button();
            this.cancelButton = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // newRadioButton
            // 
            this.newRadioButton.Checked = true;
            this.newRadioButton.Location = new System.Drawing.Point(12, 12);
            this.newRadioButton.Name = "newRadioButton";
            this.newRadioButton.Size = new System.Drawing.Size(460, 20);
            this.newRadioButton.TabIndex = 0;
            this.newRadioButton.TabStop = true;
            this.newRadioButton.Text = "Create a new project from a catalog module";
            // 
            // modulesListBox
            // 
            this.modulesListBox.IntegralHeight = false;
            this.modulesListBox.Location = new System.Drawing.Point(30, 35);
            this.modulesListBox.Name = "modulesListBox";
            this.modulesListBox.Size = new System.Drawing.Size(442, 130);
            this.modulesListBox.TabIndex = 1;
            this.modulesListBox.SelectedIndexChanged += new System.EventHandler(this.modulesListBox_SelectedIndexChanged);
            this.modulesListBox.DoubleClick += new System.EventHandler(this.okButton_Click);
            // 
            // openRadioButton
            // 
            this.openRadioButton.Location = new System.Drawing.Point(12, 175);
            this.openRadioButton.Name = "openRadioButton";
            this.openRadioButton.Size = new System.Drawing.Size(460, 20);
            this.openRadioButton.TabIndex = 2;
            this.openRadioButton.Text = "Open a recent project";
            // 
            // recentListBox
            // 
            this.recentListBox.IntegralHeight = false;
            this.recentListBox.Location = new System.Drawing.Point(30, 198);
            this.recentListBox.Name = "recentListBox";
            this.recentListBox.Size = new System.Drawing.Size(442, 130);
            this.recentListBox.TabIndex = 3;
            this.recentListBox.SelectedIndexChanged += new System.EventHandler(this.recentListBox_SelectedIndexChanged);
            this.recentListBox.DoubleClick += new System.EventHandler(this.okButton_Click);
            // 
            // browseButton
            // 
            this.browseButton.Location = new System.Drawing.Point(30, 340);
            this.browseButton.Name = "browseButton";
            this.browseButton.Size = new System.Drawing.Size(120, 23);
            this.browseButton.TabIndex = 4;
            this.browseButton.Text = "Open another...";
            this.browseButton.Click += new System.EventHandler(this.browseButton_Click);
            // 
            // okButton
            // 
            this.okButton.Location = new System.Drawing.Point(316, 340);
            this.okButton.Name = "okButton";
            this.okButton.Size = new System.Drawing.Size(75, 23);
            this.okButton.TabIndex = 5;
            this.okButton.Text = "OK";
            this.okButton.Click += new System.EventHandler(this.okButton_Click);
            // 
            // cancelButton
            // 
            this.cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cancelButton.Location = new System.Drawing.Point(397, 340);
            this.cancelButton.Name = "cancelButton";
            this.cancelButton.Size = new System.Drawing.Size(75, 23);
            this.cancelButton.TabIndex = 6;
            this.cancelButton.Text = "Cancel";
            // 
            // ChooserForm
            // 
            this.AcceptButton = this.okButton;
            this.CancelButton = this.cancelButton;
            this.ClientSize = new System.Drawing.Size(484, 375);
            this.Controls.AddRange(new System.Windows.Forms.Control[] {
            this.newRadioButton, this.modulesListBox, this.openRadioButton, this.recentListBox,
            this.browseButton, this.okButton, this.cancelButton});
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "ChooserForm";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "New project";
            this.ResumeLayout(false);
        }

        #endregion

        private System.Windows.Forms.RadioButton newRadioButton;
        private System.Windows.Forms.ListBox modulesListBox;
        private System.Windows.Forms.RadioButton openRadioButton;
        private System.Windows.Forms.ListBox recentListBox;
        private System.Windows.Forms.Button browseButton;
        private System.Windows.Forms.Button okButton;
        private System.Windows.Forms.Button cancelButton;
    }
}
