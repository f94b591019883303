/*
 * Main window for editing a project of safety parameters and transferring it to a connected target
 * device. The constructor parses the command line, and MainForm_Shown acts on it: it opens a file,
 * creates a project from a catalog module, or shows the chooser, then optionally connects. _prj is
 * assigned only in SetProject, which rebuilds the function tree, hides the grid and drops any
 * connection. All device traffic goes through ControlData: upload and download get the serial
 * number from IdentifyAndReset, open a session, check the identity, run the transfer inside a
 * ProgressForm and always end in CloseSession. UpdateUI derives buttons and status bar from the
 * connection and ping state; ping changes arrive through an event marshalled to the UI thread.
 */
using ControlData;
using SafetyGUI.Properties;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace SafetyGUI {
    public partial class MainForm : Form, IMainForm {
        /// <summary>
        /// Each index is a position in statusStrip1.Items in the order the designer adds them:
        /// offline caption at 0, caption and value pairs after it, online caption at 7, the filler
        /// at 14 and the three connection indicators at 15 to 17. Reordering the status strip items
        /// means updating every one of these.
        /// </summary>
        private const int STATUSBAR_DEVICETYPEPRJ_IDX = 2;
        private const int STATUSBAR_CRCPRJ_IDX = 4;
        private const int STATUSBAR_TIMESTAMPPRJ_IDX = 6;
        private const int STATUSBAR_DEVICETYPETGT_IDX = 9;
        private const int STATUSBAR_CRCTGT_IDX = 11;
        private const int STATUSBAR_TIMESTAMPTGT_IDX = 13;
        private const int STATUSBAR_CONNECTED_IDX = 15;
        private const int STATUSBAR_DISCONNECTED_IDX = 16;
        private const int STATUSBAR_ERROR_IDX = 17;

        /// <summary>
        /// Command-line switch prefixes, compared without regard to case; "/module:" and
        /// "/commstring:" carry a value after the colon, while "/connect" must match the whole
        /// argument.
        /// </summary>
        private const string PARAM_MODULE = "/module:";
        private const string PARAM_COMMSTRING = "/commstring:";
        private const string PARAM_CONNECT = "/connect";

        /// <summary>
        /// Null until the first SetProject; most handlers and UpdateUI use it without a null check.
        /// </summary>
        private Project _prj;
        private readonly Catalog _catalog;
        private readonly MRUList _mruList;
        private readonly ControlData.ControlData _ctrlData;
        /// <summary>
        /// Filled by ParseCmdLine and acted on once in MainForm_Shown; _moduleCodeParam is also
        /// handed to every ChooserForm.
        /// </summary>
        private string _filenameToOpenParam;
        private PreConfigFile _preConfigFileParam;
        private string _commstringParam;
        private bool _connectParam;
        private uint? _moduleCodeParam;

        public MainForm(string[] args) {
            // Runs first because the catalog and ParseCmdLine may Log into outputWin, and
            // ResetUIControls touches designer controls.
            InitializeComponent();

            outputWin.OutputItemDblClick += OutputWin_OutputItemDblClick;

            _catalog = new Catalog(GetCatalogPath(), this);
            _mruList = new MRUList();            
            _ctrlData = new ControlData.ControlData();
            // Ping changes may be raised off the UI thread; the handler marshals UpdateUI through
            // ExecuteInMainThread.
            _ctrlData.PingStateChanged += ctrlData_PingStateChanged;

            ResetUIControls();
            UpdateTitle("", false);

            _filenameToOpenParam = null;
            _preConfigFileParam = null;
            _commstringParam = null;
            _connectParam = false;
            _moduleCodeParam = null;

            // Parsing runs last because resolving "/module:" searches _catalog.
            ParseCmdLine(args);
        }

        /// <summary>
        /// Arguments are read left to right: a later "/commstring:" replaces an earlier one, only
        /// the first argument not starting with "/" is kept as the file to open, and unrecognised
        /// switches are ignored without a message.
        /// </summary>
        private void ParseCmdLine(string[] args) {            
            foreach(string arg in args) {
                if(arg.StartsWith(PARAM_MODULE,StringComparison.OrdinalIgnoreCase)) {
                    // Example: "/module:42,1.3.7" splits into "42" and "1.3.7"; the code becomes
                    // 42, and only the first two version parts, "1.3", are used for the catalog
                    // lookup.
                    string[] codeAndVersion = arg.Substring(PARAM_MODULE.Length).Split(new char[] { ',' });
                    uint moduleCode;
                    if(codeAndVersion.Length == 2 && uint.TryParse(codeAndVersion[0], out moduleCode)) {
                        // The code is stored before the version is checked, so "/module:42,1" logs
                        // an invalid command line yet still leaves 42 to preselect in the chooser.
                        _moduleCodeParam = moduleCode;
                        string[] versions = codeAndVersion[1].Split(new char[] { '.' });
                        if (versions.Length >= 2) {
                            string version = versions[0] + "." + versions[1];
                            _preConfigFileParam = _catalog.FindByCodeAndVersion(_moduleCodeParam.Value, version);
                            // An unknown module is only logged; _preConfigFileParam stays null, so
                            // MainForm_Shown falls back to the chooser.
                            if(_preConfigFileParam == null) {
                                Log(string.Format(Resources.msgModuleNotFound, _moduleCodeParam.Value, version));
                            }
                        }
                        else {
                            Log(string.Format(Resources.msgInvalidCmdLine, arg));
                        }
                    }
                    else {
                        Log(string.Format(Resources.msgInvalidCmdLine, arg));
                    }
                }
                else if (arg.StartsWith(PARAM_COMMSTRING, StringComparison.OrdinalIgnoreCase)) {                    
                    _commstringParam = arg.Substring(PARAM_COMMSTRING.Length);
                }
                else if(arg.Equals(PARAM_CONNECT,StringComparison.OrdinalIgnoreCase)) {
                    _connectParam = true;
                }
                else if(!arg.StartsWith("/") && _filenameToOpenParam==null) {
                    _filenameToOpenParam = arg;
                }
            }
        }

        /// <summary>
        /// Runs func on the UI thread: directly when already there, otherwise queued without
        /// waiting.
        /// </summary>
        private void ExecuteInMainThread(Action func) {
            if (InvokeRequired) {
                // I have to use BeginInvoke() so this call is not blocking the caller thread.
                // The caller sometimes wait on a monitor and Invoke() would hang.
                BeginInvoke(func);
            }
            else {
                func();
            }

        }

        private string GetCatalogPath() {
            // Resolves a "Catalog" folder beside the executable's folder: with the program in
            // C:\App\bin the result is C:\App\Catalog, with GetFullPath removing the "..".
            return Path.GetFullPath(Path.GetDirectoryName(Application.ExecutablePath) + "\\..\\Catalog");
        }

        /// <summary>
        /// Leaves only the function tree usable: the grid stays hidden and the picture panel
        /// collapsed until OpenSafetyFunction shows them.
        /// </summary>
        private void ResetUIControls() {
            paramsGrid.Visible = false;
            titleLabel.Text = "";
            gridPicureSplitContainer.Panel2Collapsed = true;
        }

        private void SetProject(Project prj) {
            // The first project keeps what was logged before it, from the command line and the catalog.
            if (_prj != null) {
                outputWin.Items.Clear();
            }
            // Must be set before LoadFunctionsTree, which reads the project's safety functions.
            _prj = prj;
            LoadFunctionsTree();
            ResetUIControls();

            // A connection left from the previous project is closed; UpdateUI then resets the
            // target fields of the status bar to "???".
            if (_ctrlData.IsConnected) {
                _ctrlData.Disconnect();
            }

            UpdateUI();
        }

        /// <summary>
        /// Writes the project's module and the target's module, as found in the catalog, into the
        /// status bar; a zero code or version means nothing was read and shows "???". The target
        /// text is returned so CheckIdentity can log what it found.
        /// </summary>
        private string UpdateStatusBar_DeviceType(uint hwCode, uint fwVersion) {
            statusStrip1.Items[STATUSBAR_DEVICETYPEPRJ_IDX].Text = _prj.preConfigFile.name + " " + _prj.preConfigFile.version;

            string devTypeTgt;
            if (hwCode != 0 && fwVersion != 0) {
                PreConfigFile preConfigFileTgt = _catalog.FindByCodeAndVersion(hwCode, fwVersion);
                if (preConfigFileTgt != null) {
                    devTypeTgt = preConfigFileTgt.name + " " + preConfigFileTgt.version;
                }
                else {
                    devTypeTgt = Resources.strUnknownTarget;
                }
            }
            else {
                devTypeTgt = "???";
            }

            statusStrip1.Items[STATUSBAR_DEVICETYPETGT_IDX].Text = devTypeTgt;
            return devTypeTgt;
        }

        private void UpdateStatusBar_CRC(uint crcTgt) {
            uint crcPrj = _prj.GetCRC();
            // "X8" pads to eight hex digits, so a CRC of 0x1A2B reads "00001A2B".
            statusStrip1.Items[STATUSBAR_CRCPRJ_IDX].Text = crcPrj.ToString("X8");
            string crcTgtStr;
            // Zero stands for no target CRC; callers pass 0 to blank the target side while
            // refreshing the project side.
            if (crcTgt != 0) {
                crcTgtStr = crcTgt.ToString("X8");
            }
            else {
                crcTgtStr = "???";
            }
            statusStrip1.Items[STATUSBAR_CRCTGT_IDX].Text = crcTgtStr;
        }

        private void UpdateStatusBar_OfflineTimestamp() {
            DateTime timeStampPrjDt = _prj.GetLastOfflineTimestamp();
            string timestampPrjStr;

            // DateTime.MinValue from GetLastOfflineTimestamp means the project has no offline
            // timestamp yet.
            if (timeStampPrjDt != DateTime.MinValue) {
                timestampPrjStr = timeStampPrjDt.ToString();
            }
            else {
                timestampPrjStr = "???";
            }

            statusStrip1.Items[STATUSBAR_TIMESTAMPPRJ_IDX].Text = timestampPrjStr;
        }

        private void UpdateStatusBar_OnlineTimestamp(uint timestampTgt) {            
            string timestampTgtStr;
            if (timestampTgt != 0) {
                // The value is seconds since 1970 UTC: 86400 gives 2 January 1970 00:00 UTC, shown
                // in local time.
                DateTimeOffset timeStampTgtDt = DateTimeOffset.FromUnixTimeSeconds(timestampTgt);
                timestampTgtStr = timeStampTgtDt.LocalDateTime.ToString();
            }
            else {
                timestampTgtStr = "???";
            }

            statusStrip1.Items[STATUSBAR_TIMESTAMPTGT_IDX].Text = timestampTgtStr;
        }

        private void LoadFunctionsTree() {
            functionsTree.Nodes.Clear();
            foreach (SafetyFunction func in _prj.preConfigFile.safetyFunctions) {
                // One top-level node per safety function, in the module's order; the Tag holds the
                // SafetyFunction that functionsTree_NodeMouseClick opens.
                TreeNode node = functionsTree.Nodes.Add(func.name);
                node.Tag = func;
            }
        }

        /// <summary>
        /// Returns true once a project is installed. It returns false at once when SaveModified
        /// refuses for the current project. Otherwise it reshows the chooser until creating or
        /// opening succeeds or the dialog closes without OK, so a file that fails to load brings
        /// the chooser back.
        /// </summary>
        private bool NewDocument() {
            bool ret = false;

            if(_prj!=null && !_prj.SaveModified()) {                
                return ret;
            }

            while(!ret) {
                using(ChooserForm dlgForm = new ChooserForm(_catalog,_mruList,_moduleCodeParam)) {
                    if (dlgForm.ShowDialog() == DialogResult.OK) {                    
                        switch (dlgForm.Result) {                        
                            case ChooserForm.ChooserFormResult.createNew: {
                                PreConfigFile preConfigFile = dlgForm.SelectedPreConfigFile;

                                // The new project is built from the chosen catalog module, and the
                                // log names the module file.
                                Project prj = new Project(this,preConfigFile);
                                SetProject(prj);

                                Log(string.Format(Resources.msgPrjCreated, preConfigFile.Filename));
                                ret = true;
                            }
                            break;

                            case ChooserForm.ChooserFormResult.openPrj:
                                ret = OpenDocumentFromFilename(dlgForm.SelectedFilename);                            
                            break;
                        }
                    }
                    else {
                        break;
                    }
                }
            }
            return ret;           
        }

        private bool OpenDocument() {
            // Requires an installed project, which MainForm_Shown provides before any menu can be
            // used.
            Trace.Assert(_prj != null);

            bool ret = false;
            if (_prj.SaveModified()) {
                string filename = Project.PromptForFilename(true);
                // An empty name or a path that does not exist returns false without a message.
                if (!string.IsNullOrEmpty(filename) && File.Exists(filename)) {                    
                    ret = OpenDocumentFromFilename(filename);
                }
            }
            return ret;
        }

        private bool OpenDocumentFromFilename(string filename) {
            bool ret = false;
            try {
                // If Deserialize throws, the current project stays; a failure after SetProject
                // leaves the new project installed even though false is returned.
                Project prj = Project.Deserialize(filename,this,_catalog);

                SetProject(prj);

                Log(string.Format(Resources.msgPrjLoaded, _prj.Filename));

                // Validation followed by a CRC refresh brings the project side of the status bar
                // up to date and resets the target CRC to "???".
                _prj.Validate(validateOutput: false);
                UpdateStatusBar_CRC(0);
                ret = true;
            }
            catch (Exception e) {
                Log(Resources.msgOpenError);
                Log(e.Message);
                MessageBox.Show(Resources.msgOpenError, null, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            return ret;
        }

        /// <summary>
        /// saveas selects SaveAs, otherwise Save. Only a true result is logged; an exception
        /// becomes a message box, two log lines and a false return.
        /// </summary>
        private bool SaveDocument(bool saveas) {
            Trace.Assert(_prj != null);

            bool ret = false;

            try {
                if (saveas) {
                    ret = _prj.SaveAs();
                }
                else {
                    ret = _prj.Save();
                }

                if (ret) {
                    Log(string.Format(Resources.msgPrjSaved, _prj.Filename));
                }
            }
            catch (Exception e) {
                MessageBox.Show(Resources.msgSaveError, null, MessageBoxButtons.OK, MessageBoxIcon.Error);
                Log(Resources.msgSaveError);
                Log(e.Message);
            }
            return ret;
        }

        /// <summary>
        /// Needs a project, because the disconnected branch and the offline timestamp both read
        /// _prj.
        /// </summary>
        private void UpdateUI() {
            bool isConnected = _ctrlData.IsConnected;
            bool isPingOK = _ctrlData.IsPingOK;

            connectButton.Checked = isConnected;
            connectToolStripMenuItem.Checked = isConnected;

            // Communication settings can only be changed while disconnected, so the comm string
            // cannot change under an open connection.
            configCommButton.Enabled = !isConnected;
            configureCommunicationToolStripMenuItem.Enabled = !isConnected;

            uploadButton.Enabled = isConnected;
            uploadFromTargetToolStripMenuItem.Enabled = isConnected;
            downloadButton.Enabled = isConnected;
            downloadToTargetToolStripMenuItem.Enabled = isConnected;

            if (!isConnected) {                
                UpdateStatusBar_DeviceType(0, 0);
                UpdateStatusBar_CRC(0);
                UpdateStatusBar_OnlineTimestamp(0);                            
            }

            UpdateStatusBar_OfflineTimestamp();

            // Exactly one indicator is visible: connected with ping OK, connected with ping
            // failing (error), or disconnected.
            statusStrip1.Items[STATUSBAR_CONNECTED_IDX].Visible = isConnected & isPingOK;
            statusStrip1.Items[STATUSBAR_DISCONNECTED_IDX].Visible = !isConnected;
            statusStrip1.Items[STATUSBAR_ERROR_IDX].Visible = isConnected & !isPingOK;
        }

        /// <summary>
        /// Write sequence inside one session: identity check, transfer of the safe file, read-back
        /// of the target CRC, comparison, user confirmation, then SafeFileStore. Every failure
        /// throws to downloadButton_Click, which reports it and closes the session.
        /// </summary>
        private void DoDownload(uint serialNo, string password) {
            // Both progress dialogs span 0 to the safe file size; the using blocks dispose them on
            // every exit, including a throw.
            using (ProgressForm dlg = new ProgressForm(Resources.strDownloadInProgress,0, (int)(_prj.preConfigFile.SafeFileSize), true)) {
                using (ProgressForm dlgUp = new ProgressForm(Resources.strUploadInProgresss, 0, (int)(_prj.preConfigFile.SafeFileSize), true)) {

                    _ctrlData.InitiateSession(serialNo, password);
                    Log("InitiateSession OK");

                    // With safeRead true the identity is read inside the session just opened; on a
                    // mismatch CheckIdentity has already shown its own message box before this
                    // throw.
                    if (!CheckIdentity(true)) {
                        throw new InvalidOperationException("Identity error");
                    }

                    // ShowDialog takes the transfer as an action. OK means it completed; Abort
                    // keeps its exception in UnhadledException, which is rethrown below; any other
                    // result ends the method without storing.
                    DialogResult dres = dlg.ShowDialog(()=> {
                        _ctrlData.DownloadSafeFile(_prj.GetSafeFileContents(), dlg.Progress, dlg.CancToken);
                        return;
                    });

                    if (dres == DialogResult.OK) {
                        Log("DownloadSafeFile OK");
                        uint crcPrj = _prj.GetCRC();
                        uint crcFromTarget = 0;
                                                
                        // crcFromTarget is captured by the lambda and read only after the dialog
                        // returns OK.
                        DialogResult dresUp = dlgUp.ShowDialog(()=> {
                            crcFromTarget = _ctrlData.ReadCRC(_prj.preConfigFile.SafeFileSize, _prj.preConfigFile.CRCObjectOffset, dlgUp.Progress, dlgUp.CancToken);
                            return;
                        });

                        if (dresUp == DialogResult.OK) {
                            Log("ReadCRC OK");
                            UpdateStatusBar_CRC(crcFromTarget);

                            // A target CRC that differs from the project's stops before anything
                            // is stored; the status bar already shows both values.
                            if (crcFromTarget != crcPrj) {
                                throw new InvalidAnswerException("Wrong CRC", crcFromTarget, crcPrj, 0);
                            }

                            // Nothing is made permanent until the user accepts the two CRCs shown
                            // in the message.
                            DialogResult dresConfirm = MessageBox.Show(string.Format(Resources.msgConfirmWrite.ReplaceEscape(), crcFromTarget, crcPrj), "", 
                                MessageBoxButtons.OKCancel, MessageBoxIcon.Question);

                            if (dresConfirm == DialogResult.OK) {
                                // Only after storing does the project record the download and the
                                // HTML report get written.
                                _ctrlData.SafeFileStore();
                                Log("SafeFileStore OK");                                
                                _prj.OnDownloadCompleted();
                                GeneratePrintReport();
                            }
                        }
                        else if (dresUp == DialogResult.Abort) {
                            throw dlgUp.UnhadledException;
                        }
                    }
                    else if (dres == DialogResult.Abort) {
                        throw dlg.UnhadledException;
                    }
                }
            }
        }

        /// <summary>
        /// Saves the same HTML that printing shows, under a name the project derives from its
        /// current version; a null name means no report is written.
        /// </summary>
        private void GeneratePrintReport() {
            string html = _prj.GenerateHTML(GetCatalogPath());
            var filename = _prj.GetPrintReportFilename(_prj.Version);
            if(filename != null) {
                File.WriteAllText(filename, html);
                Log(string.Format(Resources.msgPrintReportSaved, filename));
            }
        }

        /// <summary>
        /// Read sequence inside one session: identity check, upload of the whole safe file,
        /// timestamp read, then the values are loaded into the project and validated.
        /// </summary>
        private void DoUpload(uint serialNo, string password) {
            using (ProgressForm dlg = new ProgressForm(Resources.strUploadInProgresss,0, (int)(_prj.preConfigFile.SafeFileSize), true)) {

                _ctrlData.InitiateSession(serialNo, password);
                Log("InitiateSession OK");

                if (!CheckIdentity(true)) {
                    throw new InvalidOperationException("Identity error");
                }

                uint[] buf = null;
                DialogResult dres = dlg.ShowDialog(()=> {
                    buf = _ctrlData.UploadSafeFile(_prj.preConfigFile.SafeFileSize, dlg.Progress, dlg.CancToken);
                    return;
                });

                if (dres == DialogResult.OK) {
                    Log("UploadSafeFile OK");
                    uint timestampTgt = _ctrlData.ReadTimeStamp();                    
                    Log("TimeStamp: " + DateTimeOffset.FromUnixTimeSeconds(timestampTgt).LocalDateTime);

                    _prj.LoadSafeFileValuesFromBuf(buf);
                    Log("Values loaded");
                    _prj.Validate(validateOutput:false);

                    _prj.OnUploadCompleted();

                    // The target's CRC is the word at CRCObjectOffset in the uploaded buffer,
                    // counted in uint elements: with an offset of 5 it is buf[5], so no separate
                    // CRC read is needed.
                    uint crcTgt= buf[_prj.preConfigFile.CRCObjectOffset];
                    UpdateStatusBar_CRC(crcTgt);                    
                    UpdateStatusBar_OnlineTimestamp(timestampTgt);
                }
                else if(dres == DialogResult.Abort) {
                    throw dlg.UnhadledException;
                }
            }
        }

        /// <summary>
        /// Reads the hardware code and firmware version, shows the target module in the status bar
        /// and checks it against the project's module; returns false after a message box on
        /// mismatch.
        /// </summary>
        private bool CheckIdentity(bool safeRead) {
            (uint hwCode, uint fwVer) = _ctrlData.ReadIdentity(safeRead);
            // The code is logged in hex without padding, the version padded to eight hex digits.
            Log("HW Code: " + hwCode.ToString("X"));
            Log("FW Version: " + fwVer.ToString("X8"));

            string tgt = UpdateStatusBar_DeviceType(hwCode, fwVer);

            bool ret = _prj.preConfigFile.CheckIdentity(hwCode, fwVer);
            if (!ret) {
                Log("Found module: " + tgt);
                MessageBox.Show(Resources.msgIdentityError, null, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            return ret;
        }

        /// <summary>
        /// Ends a session through IdentifyAndReset(false), and only when one is open. It runs from
        /// finally blocks, so a failure is logged and never escapes the click handler.
        /// </summary>
        private void CloseSession() {
            if (_ctrlData.SessionOK) {
                try {
                    _ctrlData.IdentifyAndReset(false);
                    Log("CloseSession OK");
                }
                catch {
                    Log("CloseSession FAILED");
                }
            }
        }

        private void Connect() {            
            // A range of 0 to 0, since connecting reports no measurable progress.
            using (ProgressForm dlg = new ProgressForm(Resources.strConnectionInProgress,0, 0, false)) {
                DialogResult dres = dlg.ShowDialog(()=> {
                    _ctrlData.Connect(_prj.CommString);
                    return;
                });

                // Any result other than OK counts as failure; the exception, when there is one, is
                // logged after the generic message.
                if (dres == DialogResult.OK) {
                    Log("Connection OK");

                    bool identityOk = CheckIdentity(false);
                    if (!identityOk) {
                        // A wrong module is not kept connected; the caller's UpdateUI then shows
                        // the disconnected state.
                        Disconnect();
                        return;
                    }
                }
                else {
                    string errStr = Resources.msgConnectError;
                    Log(errStr);

                    if (dlg.UnhadledException != null) {
                        Log(dlg.UnhadledException.Message);
                    }

                    MessageBox.Show(errStr, null, MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
        }

        private void Disconnect() {
            _ctrlData.Disconnect();
            Log("Disconnected");
        }

        private void MainForm_FormClosing(object sender, FormClosingEventArgs e) {
            // A refused save cancels closing and keeps the connection; otherwise the connection is
            // closed before the form goes.
            if (_prj!=null && !_prj.SaveModified()) {
                e.Cancel = true;
                return;
            }

            if (_ctrlData.IsConnected) {
                _ctrlData.Disconnect();
            }
        }

        void MainForm_Shown(object sender, EventArgs e) {
            // Startup order: a file named on the command line wins over "/module:", which wins
            // over the chooser. A failed open or a cancelled chooser closes the window, but Close
            // does not end this method, so the steps below check _prj themselves.
            if (_filenameToOpenParam != null) {
                if (!OpenDocumentFromFilename(_filenameToOpenParam)) {
                    Close();
                }
            }
            else if(_preConfigFileParam!=null) {
                Project prj = new Project(this, _preConfigFileParam);
                SetProject(prj);
                Log(string.Format(Resources.msgPrjCreated, _preConfigFileParam.Filename));
            }
            else if (!NewDocument()) {
                Close();
            }

            // A "/commstring:" value replaces the comm string stored in the project.
            if (_commstringParam != null && _prj != null) {
                _prj.CommString = _commstringParam;
            }

            // "/connect" connects only when a comm string is known, from the project or the
            // command line.
            if(_connectParam && _prj!=null && !string.IsNullOrEmpty(_prj.CommString)) {
                Connect();
                UpdateUI();
            }
        }

        private void newToolStripMenuItem_Click(object sender, EventArgs e) {
            NewDocument();
        }

        private void openToolStripMenuItem_Click(object sender, EventArgs e) {
            OpenDocument();
        }

        private void saveToolStripMenuItem_Click(object sender, EventArgs e) {
            SaveDocument(false);
        }

        private void saveAsToolStripMenuItem_Click(object sender, EventArgs e) {
            SaveDocument(true);
        }

        private void exitToolStripMenuItem_Click(object sender, EventArgs e) {
            Close();
        }

        /// <summary>
        /// Shared by the toolbar button and the Parameters menu item; after validation the project
        /// CRC is refreshed and the target CRC blanked.
        /// </summary>
        private void validateStripButton_Click(object sender, EventArgs e) {
            _prj.Validate(validateOutput: false);
            UpdateStatusBar_CRC(0);
        }

        private void functionsTree_NodeMouseClick(object sender, TreeNodeMouseClickEventArgs e) {
            // Only nodes tagged with a SafetyFunction respond, and the clicked node is then
            // selected explicitly.
            if (e.Node.Tag is SafetyFunction) {
                var func = (SafetyFunction)e.Node.Tag;
                OpenSafetyFunction(func);
                functionsTree.SelectedNode = e.Node;
            }
        }

        /// <summary>
        /// Loads the function's parameter values into the grid, positioned at valueToPosition when
        /// given, and shows the function's image beside it when one is named.
        /// </summary>
        private void OpenSafetyFunction(SafetyFunction func, ParamValue valueToPosition = null) {

            List<ParamValue> funcParamsValues = _prj.GetAllValuesInFunction(func, true);
            paramsGrid.LoadParameters(funcParamsValues, valueToPosition);
            paramsGrid.Visible = true;
            titleLabel.Text = func.name;

            if (!string.IsNullOrEmpty(func.image)) {
                // The image name is resolved relative to the folder of the project's catalog
                // module file.
                string imageFullPath = Path.Combine(Path.GetDirectoryName(_prj.preConfigFile.FullFilename), func.image);
                functionPicture.Load(imageFullPath);

                double imageHWRatio = (double)functionPicture.Image.Width / functionPicture.Image.Height;                

                // The panel width is the image's width at the smaller of its own height and the
                // container's height, so it never exceeds the image's own width. Example: a
                // 400x200 image has ratio 2; in a container 150 high the panel is 300 wide, in one
                // 300 high it is 400 wide.
                int panel2Width= (int)(Math.Min(functionPicture.Image.Height, gridPicureSplitContainer.Height) * imageHWRatio);

                gridPicureSplitContainer.Panel2Collapsed = false;
                // The splitter sits that many pixels from the right edge, leaving the rest to the
                // grid.
                gridPicureSplitContainer.SplitterDistance = gridPicureSplitContainer.Width - panel2Width;
            }
            else {
                gridPicureSplitContainer.Panel2Collapsed = true;
            }
        }

        /// <summary>
        /// Log entries can carry a data object: double-clicking one with a ParamValue opens its
        /// parent function positioned at that value, and one with a SafetyFunction opens that
        /// function.
        /// </summary>
        private void OutputWin_OutputItemDblClick(object sender, OutputWindow.OutputItemDblClickEventArgs e) {            
            if (e.Data is ParamValue) {
                var param=(ParamValue)e.Data;
                var func = param.ParamDef.ParentSafetyFunction;
                OpenSafetyFunction(func, param);
            }
            else if(e.Data is SafetyFunction) {
                OpenSafetyFunction((SafetyFunction)e.Data);
            }
        }

        /// <summary>
        /// Toggles the connection; without a comm string only an error box appears. UpdateUI runs
        /// in every case to refresh buttons and indicators.
        /// </summary>
        private void connectButton_Click(object sender, EventArgs e) {
            if (!_ctrlData.IsConnected) {
                if (!string.IsNullOrEmpty(_prj.CommString)) {
                    Connect();
                }
                else {
                    MessageBox.Show(Resources.msgNoCommString, null, MessageBoxButtons.OK, MessageBoxIcon.Error);
                }                
            }
            else {
                Disconnect();
            }

            UpdateUI();
        }

        private void configCommButton_Click(object sender, EventArgs e) {
            
            // The dialog starts from the project's comm string when there is one; only OK replaces
            // it.
            using (ConnConfigForm dlg = new ConnConfigForm()) {
                if(!string.IsNullOrEmpty(_prj.CommString)) {
                    dlg.ConfString = _prj.CommString;                    
                }
                
                if(dlg.ShowDialog()==DialogResult.OK) {
                    _prj.CommString = dlg.ConfString;
                }                
            }
        }

        private void uploadButton_Click(object sender, EventArgs e) {
            try {                
                // IdentifyAndReset(true) returns the target's serial number, which the password
                // dialog receives next to the project's stored serial number and last password.
                uint serialNo = _ctrlData.IdentifyAndReset(true);
                Log("SerialNumber: " + serialNo);

                using (PasswordForm dlg = new PasswordForm(_prj.SerialNo,_prj.LastPassword,serialNo,false)) {
                    if(dlg.ShowDialog()==DialogResult.OK) {
                        // The entered serial number and password are saved in the project before
                        // the upload is tried, so they remain even if it fails.
                        _prj.SerialNo = dlg.SerialNo;
                        _prj.LastPassword = dlg.Password;
                        
                        DoUpload(dlg.SerialNo, dlg.Password);
                        paramsGrid.InvalidateDefVal();
                    }
                }
            }
            catch (InvalidAnswerException ie) {
                Log(ie.Message);
                string strUploadError = Resources.msgUploadError;
                // An error whose control word is CTRL_INIT_SESSION gets the session message; any
                // other error gets the generic upload text.
                if (ie.CtrlWord == ControlData.ControlData.CTRL_INIT_SESSION) {
                    strUploadError = Resources.msgInitSessionError;
                }
            
                MessageBox.Show(strUploadError, null, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            catch (Exception ex) {
                Log(ex.Message);
                MessageBox.Show(Resources.msgUploadError, null, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally {
                // Runs whether the upload succeeded, failed or the password dialog was cancelled;
                // CloseSession does nothing when no session is open.
                CloseSession();
            }
        }

        private void downloadButton_Click(object sender, EventArgs e) {
            // A project that is not fully confirmed is never sent; the click returns before
            // touching the target.
            if (!_prj.IsFullyConfirmed()) {
                return;
            }

            try {                
                uint serialNo = _ctrlData.IdentifyAndReset(true);
                Log("SerialNumber: " + serialNo);

                using (PasswordForm dlg = new PasswordForm(_prj.SerialNo,_prj.LastPassword,serialNo,true)) {
                    if (dlg.ShowDialog() == DialogResult.OK) {
                        _prj.SerialNo = dlg.SerialNo;
                        // A new password from the dialog becomes the project's last password,
                        // otherwise the entered one is kept; when SetNewPassword returns true the
                        // project is revalidated before DoDownload builds its safe file contents.
                        if(dlg.NewPassword!=null) {
                            _prj.LastPassword = dlg.NewPassword;
                        }
                        else {
                            _prj.LastPassword = dlg.Password;
                        }

                        if(_prj.SetNewPassword(_prj.LastPassword)) {
                            _prj.Validate(validateOutput: false);
                        }

                        // The session is opened with the entered password, not the new one.
                        DoDownload(dlg.SerialNo,dlg.Password);                        
                    }
                }
            }
            catch (InvalidAnswerException ie) {
                Log(ie.Message);
                string strDownloadError = Resources.msgDownloadError;
                if(ie.CtrlWord==ControlData.ControlData.CTRL_INIT_SESSION) {
                    strDownloadError = Resources.msgInitSessionError;
                }
                
                MessageBox.Show(strDownloadError, null, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            catch (Exception ex) {
                Log(ex.Message);
                MessageBox.Show(Resources.msgDownloadError, null, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally {
                CloseSession();
            }


            // Runs after CloseSession whatever happened above, including a cancelled password
            // dialog or a failed download; a read failure is only logged.
            try {
                uint timestampTgt = _ctrlData.ReadTimeStamp();
                Log("TimeStamp: " + DateTimeOffset.FromUnixTimeSeconds(timestampTgt).LocalDateTime);
                UpdateStatusBar_OnlineTimestamp(timestampTgt);
            }
            catch(Exception  ex) {
                Log("ERROR reading TimeStamp: "+ex.Message);
            }
        }

        private void propertiesToolStripMenuItem_Click(object sender, EventArgs e) {
            using(PrjProperties dlg = new PrjProperties(_prj)) {
                dlg.ShowDialog();
            }
        }

        private void aboutToolStripMenuItem_Click(object sender, EventArgs e) {
            using(AboutBox1 dlg = new AboutBox1()) {
                dlg.ShowDialog();
            }
        }

        private void setSelectedValuesToDefaultToolStripMenuItem_Click(object sender, EventArgs e) {
            // An open editor is cancelled first so its pending text cannot overwrite the default
            // afterwards, and the current row is selected so it is included.
            if (paramsGrid.IsCurrentCellInEditMode) {
                paramsGrid.CancelEdit();
                paramsGrid.CurrentRow.Selected = true;
            }

            // Each selected row's bound ParamValue takes its own DefVal.
            foreach (DataGridViewRow row in paramsGrid.SelectedRows) {
                var par = (ParamValue)row.DataBoundItem;                
                par.Value = par.DefVal;
            }
        }

        private void printToolStripMenuItem_Click(object sender, EventArgs e) {
            string html = _prj.GenerateHTML(GetCatalogPath());
            // GetTempFileName creates an empty file; it is renamed with ".htm", the extension that
            // lets Process.Start open it with the associated viewer, which reads it afterwards.
            var tempName = Path.GetTempFileName();
            var filename= tempName + ".htm";
            File.Move(tempName, filename);
            File.WriteAllText(filename, html);
            try {
                System.Diagnostics.Process.Start(filename);
            }
            catch (System.ComponentModel.Win32Exception) {
                // No viewer could be started (Mono hands no document to one); the report stays in
                // the file named in the message.
                MessageBox.Show(string.Format(Resources.msgErrorOpenPrintReport, filename), null, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        /// <summary>
        /// Raised by ControlData; ExecuteInMainThread queues UpdateUI when the event arrives on
        /// another thread.
        /// </summary>
        void ctrlData_PingStateChanged(object sender, EventArgs e) {
            ExecuteInMainThread(UpdateUI);
        }

        private void changeLanguageToolStripMenuItem_Click(object sender, EventArgs e) {
            using (LanguageForm dlg = new LanguageForm()) {
                dlg.ShowDialog();
            }
        }

        #region IMainForm functions
        /// <summary>
        /// Example: filename "a.prj" with unsaved changes gives the app name followed by " - a.prj
        /// * "; an empty filename uses the untitled text instead.
        /// </summary>
        public void UpdateTitle(string filename, bool modifiedFlag) {
            string title = Resources.strAppName + " - ";

            if (!string.IsNullOrEmpty(filename)) {
                title += filename;
            }
            else {
                title += Resources.strUntitledDoc;
            }

            if (modifiedFlag) {
                title += " * ";
            }

            Text = title;
        }

        /// <summary>
        /// Each message goes to Trace and to the output window; data, when given, is what
        /// OutputWin_OutputItemDblClick receives on a double-click.
        /// </summary>
        public void Log(string msg, object data = null) {
            Trace.WriteLine(msg);
            outputWin.Add(msg, data);
        }

        public void AddFilenameToMRU(string filename) {
            _mruList.Add(filename);
        }
        #endregion

        #region IProjectCallback functions
        public void OnChangeLogEntryAdded() {
            // A new change-log entry can move the project's last offline timestamp, so that status
            // bar field is refreshed.
            UpdateStatusBar_OfflineTimestamp();
        }
        #endregion

        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            // The ControlData instance is created by the form and released with it.
            if (disposing && (_ctrlData!=null)) {
                _ctrlData.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
