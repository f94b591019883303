namespace SafetyGUI {
    partial class PrjProperties {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private void InitializeComponent() {
            this.infoTextBox = new System.Windows.Forms.TextBox();
            this.changeLogGrid = new System.Windows.Forms.DataGridView();
            this.closeButton = new System.Windows.Forms.Button();
            ((System.ComponentModel.ISupportInitialize)(this.changeLogGrid)).BeginInit();
            this.SuspendLayout();
            // 
            // infoTextBox
            // 
            this.infoTextBox.Location = new System.Drawing.Point(12, 12);
            this.infoTextBox.Multiline = true;
            this.infoTextBox.Name = "infoTextBox";
            this.infoTextBox.ReadOnly = true;
            this.infoTextBox.Size = new System.Drawing.Size(660, 110);
            this.infoTextBox.TabIndex = 0;
            // 
            // changeLogGrid
            // 
            this.changeLogGrid.AllowUserToAddRows = false;
            this.changeLogGrid.AllowUserToDeleteRows = false;
            this.changeLogGrid.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells;
            this.changeLogGrid.Location = new System.Drawing.Point(12, 130);
            this.changeLogGrid.Name = "changeLogGrid";
            this.changeLogGrid.ReadOnly = true;
            this.changeLogGrid.RowHeadersVisible = false;
            this.changeLogGrid.Size = new System.Drawing.Size(660, 200);
            this.changeLogGrid.TabIndex = 1;
            // 
            // closeButton
            // 
            this.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.closeButton.Location = new System.Drawing.Point(597, 340);
            this.closeButton.Name = "closeButton";
            this.closeButton.Size = new System.Drawing.Size(75, 23);
            this.closeButton.TabIndex = 2;
            this.closeButton.Text = "Close";
            // 
            // PrjProperties
            // 
            this.AcceptButton = this.closeButton;
            this.CancelButton = this.closeButton;
            this.ClientSize = new System.Drawing.Size(684, 375);
            this.Controls.Add(this.infoTextBox);
            this.Controls.Add(this.changeLogGrid);
            this.Controls.Add(this.closeButton);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "PrjProperties";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Project properties";
            ((System.ComponentModel.ISupportInitialize)(this.changeLogGrid)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        private System.Windows.Forms.TextBox infoTextBox;
        private System.Windows.Forms.DataGridView changeLogGrid;
        private System.Windows.Forms.Button closeButton;
    }
}
