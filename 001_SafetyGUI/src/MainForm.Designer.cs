namespace SafetyGUI {
    partial class MainForm {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent() {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MainForm));
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle5 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle6 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle7 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle8 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle9 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle10 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle11 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle12 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle13 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle14 = new System.Windows.Forms.DataGridViewCellStyle();
            this.menuStrip1 = new System.Windows.Forms.MenuStrip();
            this.fileToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.newToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.openToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.saveToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.saveAsToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.printToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem3 = new System.Windows.Forms.ToolStripSeparator();
            this.propertiesToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem4 = new System.Windows.Forms.ToolStripSeparator();
            this.changeLanguageToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem1 = new System.Windows.Forms.ToolStripSeparator();
            this.exitToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.parametersToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.validateToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.setSelectedValuesToDefaultToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.connectionToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.configureCommunicationToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.connectToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem2 = new System.Windows.Forms.ToolStripSeparator();
            this.uploadFromTargetToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.downloadToTargetToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.helpToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.aboutToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStrip1 = new System.Windows.Forms.ToolStrip();
            this.newToolStripButton = new System.Windows.Forms.ToolStripButton();
            this.openToolStripButton = new System.Windows.Forms.ToolStripButton();
            this.saveToolStripButton = new System.Windows.Forms.ToolStripButton();
            this.validateStripButton = new System.Windows.Forms.ToolStripButton();
            this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.configCommButton = new System.Windows.Forms.ToolStripButton();
            this.connectButton = new System.Windows.Forms.ToolStripButton();
            this.uploadButton = new System.Windows.Forms.ToolStripButton();
            this.downloadButton = new System.Windows.Forms.ToolStripButton();
            this.statusStrip1 = new System.Windows.Forms.StatusStrip();
            this.deviceTypeLabel = new System.Windows.Forms.ToolStripStatusLabel();
            this.deviceTypePrjLabel = new System.Windows.Forms.ToolStripStatusLabel();
            this.deviceTypeTgtLabel = new System.Windows.Forms.ToolStripStatusLabel();
            this.crcLabel = new System.Windows.Forms.ToolStripStatusLabel();
            this.crcPrjLabel = new System.Windows.Forms.ToolStripStatusLabel();
            this.crcTgtLabel = new System.Windows.Forms.ToolStripStatusLabel();
            this.fillerLabel = new System.Windows.Forms.ToolStripStatusLabel();
            this.connectedLabel = new System.Windows.Forms.ToolStripStatusLabel();
            this.disconnectedLabel = new System.Windows.Forms.ToolStripStatusLabel();
            this.errorLabel = new System.Windows.Forms.ToolStripStatusLabel();
            this.splitContainer1 = new System.Windows.Forms.SplitContainer();
            this.functionsTree = new System.Windows.Forms.TreeView();
            this.splitContainer2 = new System.Windows.Forms.SplitContainer();
            this.panel1 = new System.Windows.Forms.Panel();
            this.gridPicureSplitContainer = new System.Windows.Forms.SplitContainer();
            this.functionPicture = new System.Windows.Forms.PictureBox();
            this.titleLabel = new System.Windows.Forms.Label();
            this.offlineLabel = new System.Windows.Forms.ToolStripStatusLabel();
            this.onlineLabel = new System.Windows.Forms.ToolStripStatusLabel();
            this.deviceType2Label = new System.Windows.Forms.ToolStripStatusLabel();
            this.crc2Label = new System.Windows.Forms.ToolStripStatusLabel();
            this.timestampLabel = new System.Windows.Forms.ToolStripStatusLabel();
            this.timestampPrjLabel = new System.Windows.Forms.ToolStripStatusLabel();
            this.timestamp2Label = new System.Windows.Forms.ToolStripStatusLabel();
            this.timestampTgtLabel = new System.Windows.Forms.ToolStripStatusLabel();
            this.paramsGrid = new SafetyGUI.ParamsGrid();
            this.colIndex = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colSubIdx = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colName = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colValue = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colConfValue = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colIsConfirmed = new System.Windows.Forms.DataGridViewCheckBoxColumn();
            this.colUm = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colDefault = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colMin = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colMax = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colDescr = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.outputWin = new SafetyGUI.OutputWindow();
            this.menuStrip1.SuspendLayout();
            this.toolStrip1.SuspendLayout();
            this.statusStrip1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).BeginInit();
            this.splitContainer1.Panel1.SuspendLayout();
            this.splitContainer1.Panel2.SuspendLayout();
            this.splitContainer1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer2)).BeginInit();
            this.splitContainer2.Panel1.SuspendLayout();
            this.splitContainer2.Panel2.SuspendLayout();
            this.splitContainer2.SuspendLayout();
            this.panel1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.gridPicureSplitContainer)).BeginInit();
            this.gridPicureSplitContainer.Panel1.SuspendLayout();
            this.gridPicureSplitContainer.Panel2.SuspendLayout();
            this.gridPicureSplitContainer.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.functionPicture)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.paramsGrid)).BeginInit();
            this.SuspendLayout();
            // 
            // menuStrip1
            // 
            this.menuStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.fileToolStripMenuItem,
            this.parametersToolStripMenuItem,
            this.connectionToolStripMenuItem,
            this.helpToolStripMenuItem});
            resources.ApplyResources(this.menuStrip1, "menuStrip1");
            this.menuStrip1.Name = "menuStrip1";
            // 
            // fileToolStripMenuItem
            // 
            this.fileToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.newToolStripMenuItem,
            this.openToolStripMenuItem,
            this.saveToolStripMenuItem,
            this.saveAsToolStripMenuItem,
            this.printToolStripMenuItem,
            this.toolStripMenuItem3,
            this.propertiesToolStripMenuItem,
            this.toolStripMenuItem4,
            this.changeLanguageToolStripMenuItem,
            this.toolStripMenuItem1,
            this.exitToolStripMenuItem});
            this.fileToolStripMenuItem.Name = "fileToolStripMenuItem";
            resources.ApplyResources(this.fileToolStripMenuItem, "fileToolStripMenuItem");
            // 
            // newToolStripMenuItem
            // 
            this.newToolStripMenuItem.Name = "newToolStripMenuItem";
            resources.ApplyResources(this.newToolStripMenuItem, "newToolStripMenuItem");
            this.newToolStripMenuItem.Click += new System.EventHandler(this.newToolStripMenuItem_Click);
            // 
            // openToolStripMenuItem
            // 
            this.openToolStripMenuItem.Name = "openToolStripMenuItem";
            resources.ApplyResources(this.openToolStripMenuItem, "openToolStripMenuItem");
            this.openToolStripMenuItem.Click += new System.EventHandler(this.openToolStripMenuItem_Click);
            // 
            // saveToolStripMenuItem
            // 
            this.saveToolStripMenuItem.Name = "saveToolStripMenuItem";
            resources.ApplyResources(this.saveToolStripMenuItem, "saveToolStripMenuItem");
            this.saveToolStripMenuItem.Click += new System.EventHandler(this.saveToolStripMenuItem_Click);
            // 
            // saveAsToolStripMenuItem
            // 
            this.saveAsToolStripMenuItem.Name = "saveAsToolStripMenuItem";
            resources.ApplyResources(this.saveAsToolStripMenuItem, "saveAsToolStripMenuItem");
            this.saveAsToolStripMenuItem.Click += new System.EventHandler(this.saveAsToolStripMenuItem_Click);
            // 
            // printToolStripMenuItem
            // 
            this.printToolStripMenuItem.Name = "printToolStripMenuItem";
            resources.ApplyResources(this.printToolStripMenuItem, "printToolStripMenuItem");
            this.printToolStripMenuItem.Click += new System.EventHandler(this.printToolStripMenuItem_Click);
            // 
            // toolStripMenuItem3
            // 
            this.toolStripMenuItem3.Name = "toolStripMenuItem3";
            resources.ApplyResources(this.toolStripMenuItem3, "toolStripMenuItem3");
            // 
            // propertiesToolStripMenuItem
            // 
            this.propertiesToolStripMenuItem.Name = "propertiesToolStripMenuItem";
            resources.ApplyResources(this.propertiesToolStripMenuItem, "propertiesToolStripMenuItem");
            this.propertiesToolStripMenuItem.Click += new System.EventHandler(this.propertiesToolStripMenuItem_Click);
            // 
            // toolStripMenuItem4
            // 
            this.toolStripMenuItem4.Name = "toolStripMenuItem4";
            resources.ApplyResources(this.toolStripMenuItem4, "toolStripMenuItem4");
            // 
            // changeLanguageToolStripMenuItem
            // 
            this.changeLanguageToolStripMenuItem.Name = "changeLanguageToolStripMenuItem";
            resources.ApplyResources(this.changeLanguageToolStripMenuItem, "changeLanguageToolStripMenuItem");
            this.changeLanguageToolStripMenuItem.Click += new System.EventHandler(this.changeLanguageToolStripMenuItem_Click);
            // 
            // toolStripMenuItem1
            // 
            this.toolStripMenuItem1.Name = "toolStripMenuItem1";
            resources.ApplyResources(this.toolStripMenuItem1, "toolStripMenuItem1");
            // 
            // exitToolStripMenuItem
            // 
            this.exitToolStripMenuItem.Name = "exitToolStripMenuItem";
            resources.ApplyResources(this.exitToolStripMenuItem, "exitToolStripMenuItem");
            this.exitToolStripMenuItem.Click += new System.EventHandler(this.exitToolStripMenuItem_Click);
            // 
            // parametersToolStripMenuItem
            // 
            this.parametersToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.validateToolStripMenuItem,
            this.setSelectedValuesToDefaultToolStripMenuItem});
            this.parametersToolStripMenuItem.Name = "parametersToolStripMenuItem";
            resources.ApplyResources(this.parametersToolStripMenuItem, "parametersToolStripMenuItem");
            // 
            // validateToolStripMenuItem
            // 
            this.validateToolStripMenuItem.Name = "validateToolStripMenuItem";
            resources.ApplyResources(this.validateToolStripMenuItem, "validateToolStripMenuItem");
            this.validateToolStripMenuItem.Click += new System.EventHandler(this.validateStripButton_Click);
            // 
            // setSelectedValuesToDefaultToolStripMenuItem
            // 
            this.setSelectedValuesToDefaultToolStripMenuItem.Name = "setSelectedValuesToDefaultToolStripMenuItem";
            resources.ApplyResources(this.setSelectedValuesToDefaultToolStripMenuItem, "setSelectedValuesToDefaultToolStripMenuItem");
            this.setSelectedValuesToDefaultToolStripMenuItem.Click += new System.EventHandler(this.setSelectedValuesToDefaultToolStripMenuItem_Click);
            // 
            // connectionToolStripMenuItem
            // 
            this.connectionToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.configureCommunicationToolStripMenuItem,
            this.connectToolStripMenuItem,
            this.toolStripMenuItem2,
            this.uploadFromTargetToolStripMenuItem,
            this.downloadToTargetToolStripMenuItem});
            this.connectionToolStripMenuItem.Name = "connectionToolStripMenuItem";
            resources.ApplyResources(this.connectionToolStripMenuItem, "connectionToolStripMenuItem");
            // 
            // configureCommunicationToolStripMenuItem
            // 
            this.configureCommunicationToolStripMenuItem.Name = "configureCommunicationToolStripMenuItem";
            resources.ApplyResources(this.configureCommunicationToolStripMenuItem, "configureCommunicationToolStripMenuItem");
            this.configureCommunicationToolStripMenuItem.Click += new System.EventHandler(this.configCommButton_Click);
            // 
            // connectToolStripMenuItem
            // 
            this.connectToolStripMenuItem.Name = "connectToolStripMenuItem";
            resources.ApplyResources(this.connectToolStripMenuItem, "connectToolStripMenuItem");
            this.connectToolStripMenuItem.Click += new System.EventHandler(this.connectButton_Click);
            // 
            // toolStripMenuItem2
            // 
            this.toolStripMenuItem2.Name = "toolStripMenuItem2";
            resources.ApplyResources(this.toolStripMenuItem2, "toolStripMenuItem2");
            // 
            // uploadFromTargetToolStripMenuItem
            // 
            this.uploadFromTargetToolStripMenuItem.Name = "uploadFromTargetToolStripMenuItem";
            resources.ApplyResources(this.uploadFromTargetToolStripMenuItem, "uploadFromTargetToolStripMenuItem");
            this.uploadFromTargetToolStripMenuItem.Click += new System.EventHandler(this.uploadButton_Click);
            // 
            // downloadToTargetToolStripMenuItem
            // 
            this.downloadToTargetToolStripMenuItem.Name = "downloadToTargetToolStripMenuItem";
            resources.ApplyResources(this.downloadToTargetToolStripMenuItem, "downloadToTargetToolStripMenuItem");
            this.downloadToTargetToolStripMenuItem.Click += new System.EventHandler(this.downloadButton_Click);
            // 
            // helpToolStripMenuItem
            // 
            this.helpToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.aboutToolStripMenuItem});
            this.helpToolStripMenuItem.Name = "helpToolStripMenuItem";
            resources.ApplyResources(this.helpToolStripMenuItem, "helpToolStripMenuItem");
            // 
            // aboutToolStripMenuItem
            // 
            this.aboutToolStripMenuItem.Name = "aboutToolStripMenuItem";
            resources.ApplyResources(this.aboutToolStripMenuItem, "aboutToolStripMenuItem");
            this.aboutToolStripMenuItem.Click += new System.EventHandler(this.aboutToolStripMenuItem_Click);
            // 
            // toolStrip1
            // 
            this.toolStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.newToolStripButton,
            this.openToolStripButton,
            this.saveToolStripButton,
            this.validateStripButton,
            this.toolStripSeparator1,
            this.configCommButton,
            this.connectButton,
            this.uploadButton,
            this.downloadButton});
            resources.ApplyResources(this.toolStrip1, "toolStrip1");
            this.toolStrip1.Name = "toolStrip1";
            // 
            // newToolStripButton
            // 
            this.newToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            resources.ApplyResources(this.newToolStripButton, "newToolStripButton");
            this.newToolStripButton.Name = "newToolStripButton";
            this.newToolStripButton.Click += new System.EventHandler(this.newToolStripMenuItem_Click);
            // 
            // openToolStripButton
            // 
            this.openToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            resources.ApplyResources(this.openToolStripButton, "openToolStripButton");
            this.openToolStripButton.Name = "openToolStripButton";
            this.openToolStripButton.Click += new System.EventHandler(this.openToolStripMenuItem_Click);
            // 
            // saveToolStripButton
            // 
            this.saveToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            resources.ApplyResources(this.saveToolStripButton, "saveToolStripButton");
            this.saveToolStripButton.Name = "saveToolStripButton";
            this.saveToolStripButton.Click += new System.EventHandler(this.saveToolStripMenuItem_Click);
            // 
            // validateStripButton
            // 
            this.validateStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            resources.ApplyResources(this.validateStripButton, "validateStripButton");
            this.validateStripButton.Name = "validateStripButton";
            this.validateStripButton.Click += new System.EventHandler(this.validateStripButton_Click);
            // 
            // toolStripSeparator1
            // 
            this.toolStripSeparator1.Name = "toolStripSeparator1";
            resources.ApplyResources(this.toolStripSeparator1, "toolStripSeparator1");
            // 
            // configCommButton
            // 
            this.configCommButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            resources.ApplyResources(this.configCommButton, "configCommButton");
            this.configCommButton.Name = "configCommButton";
            this.configCommButton.Click += new System.EventHandler(this.configCommButton_Click);
            // 
            // connectButton
            // 
            this.connectButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            resources.ApplyResources(this.connectButton, "connectButton");
            this.connectButton.Name = "connectButton";
            this.connectButton.Click += new System.EventHandler(this.connectButton_Click);
            // 
            // uploadButton
            // 
            this.uploadButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            resources.ApplyResources(this.uploadButton, "uploadButton");
            this.uploadButton.Name = "uploadButton";
            this.uploadButton.Click += new System.EventHandler(this.uploadButton_Click);
            // 
            // downloadButton
            // 
            this.downloadButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            resources.ApplyResources(this.downloadButton, "downloadButton");
            this.downloadButton.Name = "downloadButton";
            this.downloadButton.Click += new System.EventHandler(this.downloadButton_Click);
            // 
            // statusStrip1
            // 
            this.statusStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.offlineLabel,
            this.deviceTypeLabel,
            this.deviceTypePrjLabel,
            this.crcLabel,
            this.crcPrjLabel,
            this.timestampLabel,
            this.timestampPrjLabel,
            this.onlineLabel,
            this.deviceType2Label,
            this.deviceTypeTgtLabel,
            this.crc2Label,
            this.crcTgtLabel,
            this.timestamp2Label,
            this.timestampTgtLabel,
            this.fillerLabel,
            this.connectedLabel,
            this.disconnectedLabel,
            this.errorLabel});
            resources.ApplyResources(this.statusStrip1, "statusStrip1");
            this.statusStrip1.Name = "statusStrip1";
            // 
            // deviceTypeLabel
            // 
            this.deviceTypeLabel.Name = "deviceTypeLabel";
            resources.ApplyResources(this.deviceTypeLabel, "deviceTypeLabel");
            // 
            // deviceTypePrjLabel
            // 
            this.deviceTypePrjLabel.BackColor = System.Drawing.SystemColors.ControlLight;
            this.deviceTypePrjLabel.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
            this.deviceTypePrjLabel.Name = "deviceTypePrjLabel";
            resources.ApplyResources(this.deviceTypePrjLabel, "deviceTypePrjLabel");
            // 
            // deviceTypeTgtLabel
            // 
            this.deviceTypeTgtLabel.BackColor = System.Drawing.SystemColors.ControlLight;
            this.deviceTypeTgtLabel.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
            this.deviceTypeTgtLabel.Name = "deviceTypeTgtLabel";
            resources.ApplyResources(this.deviceTypeTgtLabel, "deviceTypeTgtLabel");
            // 
            // crcLabel
            // 
            this.crcLabel.Name = "crcLabel";
            resources.ApplyResources(this.crcLabel, "crcLabel");
            // 
            // crcPrjLabel
            // 
            this.crcPrjLabel.BackColor = System.Drawing.SystemColors.ControlLight;
            this.crcPrjLabel.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
            this.crcPrjLabel.Name = "crcPrjLabel";
            resources.ApplyResources(this.crcPrjLabel, "crcPrjLabel");
            // 
            // crcTgtLabel
            // 
            this.crcTgtLabel.BackColor = System.Drawing.SystemColors.ControlLight;
            this.crcTgtLabel.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
            this.crcTgtLabel.Name = "crcTgtLabel";
            resources.ApplyResources(this.crcTgtLabel, "crcTgtLabel");
            // 
            // fillerLabel
            // 
            this.fillerLabel.Name = "fillerLabel";
            resources.ApplyResources(this.fillerLabel, "fillerLabel");
            this.fillerLabel.Spring = true;
            // 
            // connectedLabel
            // 
            this.connectedLabel.BackColor = System.Drawing.Color.Lime;
            this.connectedLabel.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
            resources.ApplyResources(this.connectedLabel, "connectedLabel");
            this.connectedLabel.Name = "connectedLabel";
            // 
            // disconnectedLabel
            // 
            this.disconnectedLabel.BackColor = System.Drawing.Color.Silver;
            this.disconnectedLabel.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
            this.disconnectedLabel.Name = "disconnectedLabel";
            resources.ApplyResources(this.disconnectedLabel, "disconnectedLabel");
            // 
            // errorLabel
            // 
            this.errorLabel.BackColor = System.Drawing.Color.Red;
            this.errorLabel.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
            resources.ApplyResources(this.errorLabel, "errorLabel");
            this.errorLabel.Name = "errorLabel";
            // 
            // splitContainer1
            // 
            resources.ApplyResources(this.splitContainer1, "splitContainer1");
            this.splitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1;
            this.splitContainer1.Name = "splitContainer1";
            // 
            // splitContainer1.Panel1
            // 
            this.splitContainer1.Panel1.Controls.Add(this.functionsTree);
            // 
            // splitContainer1.Panel2
            // 
            this.splitContainer1.Panel2.Controls.Add(this.splitContainer2);
            // 
            // functionsTree
            // 
            resources.ApplyResources(this.functionsTree, "functionsTree");
            this.functionsTree.Name = "functionsTree";
            this.functionsTree.ShowRootLines = false;
            this.functionsTree.NodeMouseClick += new System.Windows.Forms.TreeNodeMouseClickEventHandler(this.functionsTree_NodeMouseClick);
            // 
            // splitContainer2
            // 
            resources.ApplyResources(this.splitContainer2, "splitContainer2");
            this.splitContainer2.FixedPanel = System.Windows.Forms.FixedPanel.Panel2;
            this.splitContainer2.Name = "splitContainer2";
            // 
            // splitContainer2.Panel1
            // 
            this.splitContainer2.Panel1.Controls.Add(this.panel1);
            // 
            // splitContainer2.Panel2
            // 
            this.splitContainer2.Panel2.Controls.Add(this.outputWin);
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.gridPicureSplitContainer);
            this.panel1.Controls.Add(this.titleLabel);
            resources.ApplyResources(this.panel1, "panel1");
            this.panel1.Name = "panel1";
            // 
            // gridPicureSplitContainer
            // 
            resources.ApplyResources(this.gridPicureSplitContainer, "gridPicureSplitContainer");
            this.gridPicureSplitContainer.Name = "gridPicureSplitContainer";
            // 
            // gridPicureSplitContainer.Panel1
            // 
            this.gridPicureSplitContainer.Panel1.Controls.Add(this.paramsGrid);
            // 
            // gridPicureSplitContainer.Panel2
            // 
            this.gridPicureSplitContainer.Panel2.Controls.Add(this.functionPicture);
            // 
            // functionPicture
            // 
            resources.ApplyResources(this.functionPicture, "functionPicture");
            this.functionPicture.Name = "functionPicture";
            this.functionPicture.TabStop = false;
            // 
            // titleLabel
            // 
            this.titleLabel.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(214)))), ((int)(((byte)(219)))), ((int)(((byte)(233)))));
            resources.ApplyResources(this.titleLabel, "titleLabel");
            this.titleLabel.Name = "titleLabel";
            // 
            // offlineLabel
            // 
            resources.ApplyResources(this.offlineLabel, "offlineLabel");
            this.offlineLabel.Name = "offlineLabel";
            // 
            // onlineLabel
            // 
            resources.ApplyResources(this.onlineLabel, "onlineLabel");
            this.onlineLabel.Margin = new System.Windows.Forms.Padding(20, 3, 0, 2);
            this.onlineLabel.Name = "onlineLabel";
            // 
            // deviceType2Label
            // 
            this.deviceType2Label.Name = "deviceType2Label";
            resources.ApplyResources(this.deviceType2Label, "deviceType2Label");
            // 
            // crc2Label
            // 
            this.crc2Label.Name = "crc2Label";
            resources.ApplyResources(this.crc2Label, "crc2Label");
            // 
            // timestampLabel
            // 
            this.timestampLabel.Name = "timestampLabel";
            resources.ApplyResources(this.timestampLabel, "timestampLabel");
            // 
            // timestampPrjLabel
            // 
            this.timestampPrjLabel.BackColor = System.Drawing.SystemColors.ControlLight;
            this.timestampPrjLabel.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
            this.timestampPrjLabel.Name = "timestampPrjLabel";
            resources.ApplyResources(this.timestampPrjLabel, "timestampPrjLabel");
            // 
            // timestamp2Label
            // 
            this.timestamp2Label.Name = "timestamp2Label";
            resources.ApplyResources(this.timestamp2Label, "timestamp2Label");
            // 
            // timestampTgtLabel
            // 
            this.timestampTgtLabel.BackColor = System.Drawing.SystemColors.ControlLight;
            this.timestampTgtLabel.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
            this.timestampTgtLabel.Name = "timestampTgtLabel";
            resources.ApplyResources(this.timestampTgtLabel, "timestampTgtLabel");
            // 
            // paramsGrid
            // 
            this.paramsGrid.AllowUserToAddRows = false;
            this.paramsGrid.AllowUserToDeleteRows = false;
            this.paramsGrid.AllowUserToResizeRows = false;
            this.paramsGrid.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.Disable;
            dataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle5.BackColor = System.Drawing.SystemColors.ControlLight;
            dataGridViewCellStyle5.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.paramsGrid.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle5;
            this.paramsGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.paramsGrid.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.colIndex,
            this.colSubIdx,
            this.colName,
            this.colValue,
            this.colConfValue,
            this.colIsConfirmed,
            this.colUm,
            this.colDefault,
            this.colMin,
            this.colMax,
            this.colDescr});
            resources.ApplyResources(this.paramsGrid, "paramsGrid");
            this.paramsGrid.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter;
            this.paramsGrid.EnableHeadersVisualStyles = false;
            this.paramsGrid.Name = "paramsGrid";
            this.paramsGrid.RowHeadersVisible = false;
            this.paramsGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            // 
            // colIndex
            // 
            this.colIndex.DataPropertyName = "Index";
            dataGridViewCellStyle6.BackColor = System.Drawing.Color.WhiteSmoke;
            this.colIndex.DefaultCellStyle = dataGridViewCellStyle6;
            resources.ApplyResources(this.colIndex, "colIndex");
            this.colIndex.Name = "colIndex";
            this.colIndex.ReadOnly = true;
            this.colIndex.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            // 
            // colSubIdx
            // 
            this.colSubIdx.DataPropertyName = "FormattedSubIdx";
            dataGridViewCellStyle7.BackColor = System.Drawing.Color.WhiteSmoke;
            this.colSubIdx.DefaultCellStyle = dataGridViewCellStyle7;
            resources.ApplyResources(this.colSubIdx, "colSubIdx");
            this.colSubIdx.Name = "colSubIdx";
            this.colSubIdx.ReadOnly = true;
            this.colSubIdx.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            // 
            // colName
            // 
            this.colName.DataPropertyName = "Name";
            dataGridViewCellStyle8.BackColor = System.Drawing.Color.WhiteSmoke;
            this.colName.DefaultCellStyle = dataGridViewCellStyle8;
            resources.ApplyResources(this.colName, "colName");
            this.colName.Name = "colName";
            this.colName.ReadOnly = true;
            this.colName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            // 
            // colValue
            // 
            this.colValue.DataPropertyName = "Value";
            resources.ApplyResources(this.colValue, "colValue");
            this.colValue.Name = "colValue";
            this.colValue.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            // 
            // colConfValue
            // 
            this.colConfValue.DataPropertyName = "ConfirmedValue";
            dataGridViewCellStyle9.BackColor = System.Drawing.Color.WhiteSmoke;
            this.colConfValue.DefaultCellStyle = dataGridViewCellStyle9;
            resources.ApplyResources(this.colConfValue, "colConfValue");
            this.colConfValue.Name = "colConfValue";
            this.colConfValue.ReadOnly = true;
            this.colConfValue.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            // 
            // colIsConfirmed
            // 
            this.colIsConfirmed.DataPropertyName = "IsConfirmed";
            resources.ApplyResources(this.colIsConfirmed, "colIsConfirmed");
            this.colIsConfirmed.Name = "colIsConfirmed";
            // 
            // colUm
            // 
            this.colUm.DataPropertyName = "Um";
            dataGridViewCellStyle10.BackColor = System.Drawing.Color.WhiteSmoke;
            this.colUm.DefaultCellStyle = dataGridViewCellStyle10;
            resources.ApplyResources(this.colUm, "colUm");
            this.colUm.Name = "colUm";
            this.colUm.ReadOnly = true;
            this.colUm.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            // 
            // colDefault
            // 
            this.colDefault.DataPropertyName = "DefVal";
            dataGridViewCellStyle11.BackColor = System.Drawing.Color.WhiteSmoke;
            this.colDefault.DefaultCellStyle = dataGridViewCellStyle11;
            resources.ApplyResources(this.colDefault, "colDefault");
            this.colDefault.Name = "colDefault";
            this.colDefault.ReadOnly = true;
            this.colDefault.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            // 
            // colMin
            // 
            this.colMin.DataPropertyName = "Min";
            dataGridViewCellStyle12.BackColor = System.Drawing.Color.WhiteSmoke;
            this.colMin.DefaultCellStyle = dataGridViewCellStyle12;
            resources.ApplyResources(this.colMin, "colMin");
            this.colMin.Name = "colMin";
            this.colMin.ReadOnly = true;
            this.colMin.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            // 
            // colMax
            // 
            this.colMax.DataPropertyName = "Max";
            dataGridViewCellStyle13.BackColor = System.Drawing.Color.WhiteSmoke;
            this.colMax.DefaultCellStyle = dataGridViewCellStyle13;
            resources.ApplyResources(this.colMax, "colMax");
            this.colMax.Name = "colMax";
            this.colMax.ReadOnly = true;
            this.colMax.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            // 
            // colDescr
            // 
            this.colDescr.DataPropertyName = "Descr";
            dataGridViewCellStyle14.BackColor = System.Drawing.Color.WhiteSmoke;
            this.colDescr.DefaultCellStyle = dataGridViewCellStyle14;
            resources.ApplyResources(this.colDescr, "colDescr");
            this.colDescr.Name = "colDescr";
            this.colDescr.ReadOnly = true;
            this.colDescr.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            // 
            // outputWin
            // 
            this.outputWin.DisplayMember = "Text";
            resources.ApplyResources(this.outputWin, "outputWin");
            this.outputWin.Name = "outputWin";
            // 
            // MainForm
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.splitContainer1);
            this.Controls.Add(this.statusStrip1);
            this.Controls.Add(this.toolStrip1);
            this.Controls.Add(this.menuStrip1);
            this.MainMenuStrip = this.menuStrip1;
            this.Name = "MainForm";
            this.WindowState = System.Windows.Forms.FormWindowState.Maximized;
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.MainForm_FormClosing);
            this.Shown += new System.EventHandler(this.MainForm_Shown);
            this.menuStrip1.ResumeLayout(false);
            this.menuStrip1.PerformLayout();
            this.toolStrip1.ResumeLayout(false);
            this.toolStrip1.PerformLayout();
            this.statusStrip1.ResumeLayout(false);
            this.statusStrip1.PerformLayout();
            this.splitContainer1.Panel1.ResumeLayout(false);
            this.splitContainer1.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).EndInit();
            this.splitContainer1.ResumeLayout(false);
            this.splitContainer2.Panel1.ResumeLayout(false);
            this.splitContainer2.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer2)).EndInit();
            this.splitContainer2.ResumeLayout(false);
            this.panel1.ResumeLayout(false);
            this.gridPicureSplitContainer.Panel1.ResumeLayout(false);
            this.gridPicureSplitContainer.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.gridPicureSplitContainer)).EndInit();
            this.gridPicureSplitContainer.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.functionPicture)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.paramsGrid)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.MenuStrip menuStrip1;
        private System.Windows.Forms.ToolStripMenuItem fileToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem newToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem openToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem saveToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem saveAsToolStripMenuItem;
        private System.Windows.Forms.ToolStripSeparator toolStripMenuItem1;
        private System.Windows.Forms.ToolStripMenuItem exitToolStripMenuItem;
        private System.Windows.Forms.ToolStrip toolStrip1;
        private System.Windows.Forms.ToolStripButton newToolStripButton;
        private System.Windows.Forms.ToolStripButton openToolStripButton;
        private System.Windows.Forms.ToolStripButton saveToolStripButton;
        private System.Windows.Forms.ToolStripButton validateStripButton;
        private System.Windows.Forms.StatusStrip statusStrip1;
        private System.Windows.Forms.SplitContainer splitContainer1;
        private System.Windows.Forms.TreeView functionsTree;
        private System.Windows.Forms.SplitContainer splitContainer2;
        private OutputWindow outputWin;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.Label titleLabel;
        private ParamsGrid paramsGrid;
        private System.Windows.Forms.ToolStripButton connectButton;
        private System.Windows.Forms.ToolStripButton configCommButton;
        private System.Windows.Forms.ToolStripButton uploadButton;
        private System.Windows.Forms.ToolStripButton downloadButton;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator1;
        private System.Windows.Forms.ToolStripMenuItem parametersToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem validateToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem connectionToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem connectToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem configureCommunicationToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem uploadFromTargetToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem downloadToTargetToolStripMenuItem;
        private System.Windows.Forms.ToolStripSeparator toolStripMenuItem2;
        private System.Windows.Forms.ToolStripStatusLabel deviceTypeLabel;
        private System.Windows.Forms.ToolStripStatusLabel deviceTypePrjLabel;
        private System.Windows.Forms.ToolStripStatusLabel deviceTypeTgtLabel;
        private System.Windows.Forms.ToolStripStatusLabel crcLabel;
        private System.Windows.Forms.ToolStripStatusLabel crcPrjLabel;
        private System.Windows.Forms.ToolStripStatusLabel crcTgtLabel;
        private System.Windows.Forms.ToolStripStatusLabel fillerLabel;
        private System.Windows.Forms.ToolStripStatusLabel connectedLabel;
        private System.Windows.Forms.ToolStripStatusLabel disconnectedLabel;
        private System.Windows.Forms.ToolStripSeparator toolStripMenuItem3;
        private System.Windows.Forms.ToolStripMenuItem propertiesToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem helpToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem aboutToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem setSelectedValuesToDefaultToolStripMenuItem;
        private System.Windows.Forms.PictureBox functionPicture;
        private System.Windows.Forms.SplitContainer gridPicureSplitContainer;
        private System.Windows.Forms.ToolStripMenuItem printToolStripMenuItem;
        private System.Windows.Forms.ToolStripStatusLabel errorLabel;
        private System.Windows.Forms.ToolStripSeparator toolStripMenuItem4;
        private System.Windows.Forms.ToolStripMenuItem changeLanguageToolStripMenuItem;
        private System.Windows.Forms.DataGridViewTextBoxColumn colIndex;
        private System.Windows.Forms.DataGridViewTextBoxColumn colSubIdx;
        private System.Windows.Forms.DataGridViewTextBoxColumn colName;
        private System.Windows.Forms.DataGridViewTextBoxColumn colValue;
        private System.Windows.Forms.DataGridViewTextBoxColumn colConfValue;
        private System.Windows.Forms.DataGridViewCheckBoxColumn colIsConfirmed;
        private System.Windows.Forms.DataGridViewTextBoxColumn colUm;
        private System.Windows.Forms.DataGridViewTextBoxColumn colDefault;
        private System.Windows.Forms.DataGridViewTextBoxColumn colMin;
        private System.Windows.Forms.DataGridViewTextBoxColumn colMax;
        private System.Windows.Forms.DataGridViewTextBoxColumn colDescr;
        private System.Windows.Forms.ToolStripStatusLabel offlineLabel;
        private System.Windows.Forms.ToolStripStatusLabel onlineLabel;
        private System.Windows.Forms.ToolStripStatusLabel deviceType2Label;
        private System.Windows.Forms.ToolStripStatusLabel crc2Label;
        private System.Windows.Forms.ToolStripStatusLabel timestampLabel;
        private System.Windows.Forms.ToolStripStatusLabel timestampPrjLabel;
        private System.Windows.Forms.ToolStripStatusLabel timestamp2Label;
        private System.Windows.Forms.ToolStripStatusLabel timestampTgtLabel;
    }
}
