/*
 * Updates the firmware of a device's CBO and BDM parts from a hex file over an RS485 serial port,
 * driven by the window or by command-line options. FeReadFileVersion checks the file and keeps its
 * path and version, and FeConnect logs in and offers update types. A BackgroundWorker then either
 * streams hex records in blocks with a running CRC (direct) or uploads an exported binary and
 * sends a start command (indirect). A client connection sends requests; a server connection on the
 * same port, opened only in turn with it, receives bootloader indications. Command-line runs end
 * the process with an exit code.
 */
#region Using Directives

using HelperFunctions.Hex;
using HelperFunctions.VersionInfo;
using HelperFunctions.Conversion;
using HelperFunctions.Win;
using System.IO.Ports;
using DorviMex.Port;
using DorviMex.Connection;
using DorviMex.Protokoll;
using System;
using System.ComponentModel;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using System.IO;
using System.Linq;
using System.Threading;

#endregion

namespace DratarelUpdate
{
    /// <summary>
    /// Keeps the whole update flow as form state shared by the UI thread, the two workers and the
    /// frame handler; control changes made off the UI thread go through FvUpdateControl,
    /// ReportProgress or BeginInvoke.
    /// </summary>
    public class frmMain : Form
    {
        // members
        private List<CFileInfo> lcDeviceInfos;

        /// <summary>
        /// Path of the hex file that passed FeReadFileVersion's existence check; both workers read
        /// the update data from here, not from the dialog or the text box.
        /// </summary>
        private String strUpdateFile;
        /// <summary>
        /// Set from the device box on Browse or from --device; FeConnect and the workers use it, so
        /// changing the box alone, without Browse, does not change it.
        /// </summary>
        private CFileInfo cDeviceChoosed;
        private cVersioninfo sVersioninfoGlobal;
        /// <summary>
        /// Local-server connection on the same serial port as the client; its DataIncoming goes to
        /// FvFrameReceivedAsync, so it is opened only while bootloader indications are expected and
        /// closed again before the client reconnects.
        /// </summary>
        private cConnectionDratarel tConnectionUABusServer;
        /// <summary>
        /// Carries the requests (logout, login, ping, version reads, programming commands);
        /// FeConnect replaces it with a new instance on every connect, while the server instance
        /// lives for the whole run.
        /// </summary>
        private cConnectionDratarel tConnectionUABusClient;
        private String strUsername;
        private String strPassword;
        /// <summary>
        /// Runs FvBGWDirect_DoWork; it and tBGWIndirect share FvBGWDirect_Progress, and
        /// FvRefreshProgressBar forwards to whichever of the two is busy.
        /// </summary>
        private BackgroundWorker tBGWDirect;
        /// <summary>
        /// Runs FvBGWIndirect_DoWork; like tBGWDirect it is created and wired in frmMain_Load.
        /// </summary>
        private BackgroundWorker tBGWIndirect;
        /// <summary>
        /// Auto-reset event set by FvFrameReceivedAsync when a bootloader answers; FvRunCommandLine
        /// waits on it for at most 30 s.
        /// </summary>
        private EventWaitHandle tCommandLineEvent;
        private string strLocalIPAddress;
        /// <summary>
        /// Version info of the chosen file (for a package, the CBO part), or null when the file
        /// failed FeReadFileVersion; its software type is compared with the device's in
        /// FeUABusReadAndShowVersion and with a bootloader's in FvFrameReceivedAsync.
        /// </summary>
        private cVersioninfo sVI_FileVersion;

        /// <summary>
        /// Auto-reset event set on the erase-finished indication and awaited by FeWaitForEraseCBO.
        /// </summary>
        private EventWaitHandle CBOFlashErased = new EventWaitHandle(false, EventResetMode.AutoReset);
        /// <summary>
        /// True once the application login succeeded or a bootloader was seen; FvFrameReceivedAsync
        /// answers a ready indication only while it is false, and FvRunCommandLine skips its wait
        /// when it is true. FvDisconnect clears it.
        /// </summary>
        private Boolean bConnectedCBO = false;

        /// <summary>
        /// Set by every recognized option except --msgbox; it switches login to the command-line
        /// credentials, echoes text to the console, makes AddInfoText end the process with code 1
        /// on any error, and makes the completion handlers exit.
        /// </summary>
        private bool bCommandLine = false;
        /// <summary>
        /// Has effect only together with bCommandLine: the completion handlers then also show a
        /// box.
        /// </summary>
        private bool bShowMessageBox = false;
        /// <summary>
        /// Credentials used when bCommandLine is set; the initial values apply when --username or
        /// --password is not given.
        /// </summary>
        private string strUsernameCommandLine = "Admin";
        private string strPasswordCommandLine = "admin";
        /// <summary>
        /// Set by --set-default; in window mode FeUpdateDirectBlocks overwrites it with the user's
        /// answer after a CBO flash.
        /// </summary>
        private bool bSetDefault = false;
        /// <summary>
        /// Written by FvStartUpdate from the update-type text; when false, FeUpdateDirect replaces
        /// the CBO block length with 0x2000 bytes.
        /// </summary>
        private bool bKeypadCompatible = true;

        private string strNetWorkAdapter = "";

        /// <summary>
        /// Returns argument i32 of the process command line, where index 0 is the program itself.
        /// Every caller sets bCommandLine before calling, so a missing value, e.g. a trailing
        /// --com, reaches AddInfoText as an error and ends the process with code 1.
        /// </summary>
        private string GetOpt(int i32)
        {
            if (Environment.GetCommandLineArgs().Count() > i32)
            {
                return Environment.GetCommandLineArgs()[i32];
            }
            else
            {
                AddInfoText("Argument without value!", true, true);
                return "";
            }
        }

        /// <summary>
        /// Prints the option summary and ends the process, so --help never shows the window;
        /// --networkadapter and --msgbox are accepted by the parser but not listed.
        /// </summary>
        private void Usage()
        {
            Console.WriteLine("DratarelUpdate [--com <COM-Port> --device <device> --file <filename>] [--set-default] [--username <name>] [--password <password>]");
            Console.WriteLine();
            Console.WriteLine("  --com <COM-Port>      e.g. COM2");
            Console.WriteLine("  --device <device>     e.g. CBO, BDM, ...");
            Console.WriteLine("  --file <filename>     Filename of type: e.g. hex");
            Console.WriteLine("  --set-default         Set default values after flash");
            Console.WriteLine("  --username <name>     Username");
            Console.WriteLine("  --password <password> Password");
            // Both ExitCode and Exit carry 1, so a shell sees --help as a failure too.
            Environment.ExitCode = 1;
            Environment.Exit(1);
        }

        // enums
        public enum EFile_t
        {
            /// <summary>
            /// Tags for lcDeviceInfos entries; EFileCBO_BDM_Package makes both workers update BDM
            /// first and then CBO.
            /// </summary>
            EFileCBO_BDM_Package = 0,
            EFileCBO = 1,
            EFileBDM = 2
        }

        /// <summary>
        /// Picks one of four label rows in FvShowVersion: file, second file, device and second
        /// device; in a package run the second rows hold the BDM part.
        /// </summary>
        private enum EVersionType
        {
            eDevice = 0,
            eDevice2 = 1,
            eFile = 2,
            eFile2 = 3
        }

        // structs
        public class CFileInfo
        {
            /// <summary>
            /// Describes one update target: strInputEnding builds the Browse filter,
            /// strExportEnding names the indirect temp file, the two byte fields go into the
            /// programming commands, ui32DeviceTypeNr selects the version query, and hex records
            /// are kept for it when their start address lies within ui32AddressMin to
            /// ui32AddressMax.
            /// </summary>
            public EFile_t eDevice;
            public String strName;
            public String strInputEnding;
            public String strExportEnding;
            public byte ui8FlashFileNumber;
            public byte ui8FlashFileArrayIndex;
            public uint ui32DeviceTypeNr;
            public uint ui32AddressMin;
            public uint ui32AddressMax;

            public CFileInfo(EFile_t _eDevice, String _strName, String _strInputEnding, String _strExportEnding, byte _ui8FlashFileNumber, byte _ui8FlashFileArrayIndex, uint _ui32DeviceTypeNr, uint _ui32AddressMin, uint _ui32AddressMax)
            {
                strName = _strName;
                strInputEnding = _strInputEnding;
                strExportEnding = _strExportEnding;
                ui8FlashFileNumber = _ui8FlashFileNumber;
                ui8FlashFileArrayIndex = _ui8FlashFileArrayIndex;
                ui32DeviceTypeNr = _ui32DeviceTypeNr;
                ui32AddressMin = _ui32AddressMin;
                ui32AddressMax = _ui32AddressMax;
                eDevice = _eDevice;
            }

            /// <summary>
            /// The device box displays items through ToString, so this name is what the user sees,
            /// and FvRunCommandLine matches --device against its first word.
            /// </summary>
            public override string ToString()
            {
                return strName;
            }
        }

        /// <summary>
        /// Error codes returned by the Fe methods and carried as worker results; GetErrorText turns
        /// one into the text shown or printed.
        /// </summary>
        private class cErrors
        {
            public enum EErrors
            {
                NoError = 0,
                CannotConnect = 1,
                InvalidPort = 2,
                LoginFailed = 3,
                DownloadFailed = 4,
                RestartFailed = 5,
                ProgrammingStartFailed = 6,
                ProgrammingFinishFailed = 7,
                ProgrammingResetFailed = 8,
                SendBlockFailed = 9,
                InvalidFileFormat = 10,
                FileNotExist = 11,
                InvalidDeviceType = 12,
                InvalidFirmware = 13,
                SetDefault = 14,
                DeviceIncompatible = 15,
                UpdateNotAvailable = 16,
                PowerCycleRequired = 17
            }

            /// <summary>
            /// Any value without a case, e.g. an integer cast to EErrors, gives the generic text.
            /// </summary>
            public static string GetErrorText(EErrors eError)
            {
                switch (eError)
                {
                    case EErrors.NoError:
                        return "OK!";
                    case EErrors.CannotConnect:
                        return "Cannot connect to target!";
                    case EErrors.InvalidPort:
                        return "Invalid Port!";
                    case EErrors.LoginFailed:
                        return "Login failed!";
                    case EErrors.DownloadFailed:
                        return "Download of firmware-file failed!";
                    case EErrors.RestartFailed:
                        return "Failed restarting the device. Please restart manually!";
                    case EErrors.ProgrammingStartFailed:
                        return "Start programming failed!";
                    case EErrors.ProgrammingFinishFailed:
                        return "Finish programming failed (wrong CRC)!";
                    case EErrors.ProgrammingResetFailed:
                        return "Restarting device failed. Please try manually!";
                    case EErrors.SendBlockFailed:
                        return "Error while flashing firmware!";
                    case EErrors.InvalidFileFormat:
                        return "Invalid file format!";
                    case EErrors.FileNotExist:
                        return "File does not exist!";
                    case EErrors.InvalidDeviceType:
                        return "Invalid Device Type!";
                    case EErrors.InvalidFirmware:
                        return "Invalid Firmware File!";
                    case EErrors.SetDefault:
                        return "Cannot Set Default Values!";
                    case EErrors.DeviceIncompatible:
                        return "Device Incompatible!";
                    case EErrors.UpdateNotAvailable:
                        return "Update not availbale!";
                    case EErrors.PowerCycleRequired:
                        return "Power Cycle Required!";
                    default:
                        return "Unknown Error Occured";
                }
            }
        }

        /// <summary>
        /// Only builds the controls; connections, workers and argument parsing wait for
        /// frmMain_Load, which InitializeComponent wires to Load.
        /// </summary>
        public frmMain()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Builds the device table, connections and workers, parses the arguments, fills the boxes,
        /// and in command-line mode runs the update from here.
        /// </summary>
        private void frmMain_Load(object sender, EventArgs e)
        {
            LogText("Starting " + Application.ProductVersion);

            // Rebuilt on each Load; the entry order is the order in the device box, so the package
            // entry at index 0 is selected first.
            lcDeviceInfos = new List<CFileInfo>();

            // The package entry has an empty address range; it is never used for filtering, since
            // the workers switch to the CBO and BDM entries.
            lcDeviceInfos.Add(new CFileInfo(EFile_t.EFileCBO_BDM_Package, "CBO/BDM Package", "hex", "xxx", 0, 0, 0x0000, 0x0000_0000, 0x0000_0000));
            // Hex records are assigned by their start address: one at 0x8000_1000 falls in the CBO
            // range, one at 0x0000_4000 in the BDM range.
            lcDeviceInfos.Add(new CFileInfo(EFile_t.EFileCBO, "CBO Update", "hex", "cbo", 0, 0, 0x0000_0000, 0x8000_0000, 0xAF67_0FFF));
            // The BDM entry differs from CBO in flash file number and device type number, both 1,
            // which go into the programming and version requests.
            lcDeviceInfos.Add(new CFileInfo(EFile_t.EFileBDM, "BDM Update", "hex", "bdm", 1, 0, 0x0000_0001, 0x0000_0000, 0x0FFF_FFFF));

            tsVersion.Text = Application.ProductVersion;

            //Init Update Worker
            tCommandLineEvent = new EventWaitHandle(false, EventResetMode.AutoReset);
            // Both connections are created on RS485 with the UABus protocol; FeConnect later sets
            // their port name and baud rate.
            tConnectionUABusServer = new cConnectionDratarel(EPortType.RS485, EProtokollType.UABus, EProtokollConnectionType.LocalServer);
            tConnectionUABusClient = new cConnectionDratarel(EPortType.RS485, EProtokollType.UABus, EProtokollConnectionType.Client);
            // Only the server connection delivers incoming frames to FvFrameReceivedAsync.
            tConnectionUABusServer.DataIncoming += FvFrameReceivedAsync;
            tBGWDirect = new BackgroundWorker();
            tBGWDirect.DoWork += FvBGWDirect_DoWork;
            tBGWDirect.RunWorkerCompleted += FvBGWDirect_Completed;
            tBGWDirect.ProgressChanged += FvBGWDirect_Progress;
            // ReportProgress throws unless this is on; every Fe step on the workers reports
            // through it.
            tBGWDirect.WorkerReportsProgress = true;

            tBGWIndirect = new BackgroundWorker();
            tBGWIndirect.DoWork += FvBGWIndirect_DoWork;
            tBGWIndirect.RunWorkerCompleted += FvBGWIndirect_Completed;
            // The indirect worker reuses the direct progress handler, which is why that handler
            // decodes every kind of report both workers make.
            tBGWIndirect.ProgressChanged += FvBGWDirect_Progress;
            tBGWIndirect.WorkerReportsProgress = true;

            string port = "";
            string device = "";
            string filename = "";
            // Arguments are read left to right and each value-taking option advances i32 past its
            // value, so '--com COM3 --file fw' reads COM3 and fw as values, not as options.
            if (Environment.GetCommandLineArgs().Count() > 1)
            {
                for (int i32 = 1; i32 < Environment.GetCommandLineArgs().Count(); i32++)
                {
                    switch (Environment.GetCommandLineArgs()[i32])
                    {
                        case "--help":
                            // Usage ends the process, so nothing after --help is parsed.
                            bCommandLine = true;
                            Usage();
                            break;
                        case "--com":
                            bCommandLine = true;
                            i32++;
                            port = GetOpt(i32);
                            break;
                        case "--device":
                            bCommandLine = true;
                            i32++;
                            device = GetOpt(i32);
                            break;
                        case "--file":
                            bCommandLine = true;
                            i32++;
                            filename = GetOpt(i32);
                            // --device must come before --file for the device's ending to be used:
                            // '--device BDM --file fw' gives fw.bdm, while '--file fw --device
                            // BDM' gives fw.hex. A name that already contains a dot is kept as
                            // given.
                            if (!filename.Contains(".") && device != "")
                            {
                                filename = filename + "." + device.ToLower();
                            }
                            else if (!filename.Contains("."))
                            {
                                filename += ".hex";
                            }
                            // A name not found relative to the working directory is looked up next
                            // to the executable; whether it exists there is checked later by
                            // FeReadFileVersion.
                            if (!File.Exists(filename))
                            {
                                filename = Path.Combine(Application.StartupPath, filename);
                            }
                            break;
                        case "--networkadapter":
                            bCommandLine = true;
                            i32++;
                            strNetWorkAdapter = GetOpt(i32);
                            break;
                        case "--set-default":
                            bCommandLine = true;
                            bSetDefault = true;
                            break;
                        // --msgbox alone does not set bCommandLine, so on its own the window runs
                        // as usual.
                        case "--msgbox":
                            bShowMessageBox = true;
                            break;
                        case "--username":
                            bCommandLine = true;
                            i32++;
                            strUsernameCommandLine = GetOpt(i32);
                            break;
                        case "--password":
                            bCommandLine = true;
                            i32++;
                            strPasswordCommandLine = GetOpt(i32);
                            break;
                        default:
                            // An unknown argument ends the process only when a recognized option
                            // came before it; otherwise bCommandLine is still false and the text
                            // only lands in the info box.
                            AddInfoText("Unknown argument: " + Environment.GetCommandLineArgs()[i32], true, true);
                            break;
                    }
                }
            }

            // The port box lists the serial ports first and then one fixed address entry; with no
            // serial port present, that entry is the one selected.
            String[] strArrayCom = SerialPort.GetPortNames();
            cboComPorts.Items.AddRange(strArrayCom);
            cboComPorts.Items.Add("172.22.1.6");
            cboComPorts.SelectedIndex = 0;

            foreach (CFileInfo tDevice in lcDeviceInfos)
            {
                bool bVisible = true;
                if (bVisible)
                {
                    cboDevice.Items.Add(tDevice);
                }
            }

            // Selecting index 0 fires cboDevice_SelectedIndexChanged, whose FvDisconnect uses the
            // ports, so the connections created above must exist before this line.
            cboDevice.SelectedIndex = 0;

            // The LAN adapter step is not used in this form; its label and box stay hidden.
            lblLAN.Visible = false;
            cboLANAdapter.Visible = false;

            // With step 3 hidden, the update-type label is renumbered from 4 to 3.
            lblUpdateType.Text = lblUpdateType.Text.Replace("4", "3");

            // These stay disabled until Browse loads a valid file; the selection handler has
            // already disabled cmdConnect and cboComPorts.
            FvUpdateControl(cmdConnect, false, "");
            FvUpdateControl(cmdUpdateDirect, false, "");
            FvUpdateControl(cboTypeOfUpdate, false, "");
            FvUpdateControl(cboComPorts, false, "");

            // The device-name labels are hidden by InitializeComponent; they are shown here empty
            // and filled by FvShowVersion.
            lblDev.Text = "";
            lblDev.Visible = true;
            lblDev2.Text = "";
            lblDev2.Visible = true;
            lblDevAct.Text = "";
            lblDevAct.Visible = true;
            lblDev2Act.Text = "";
            lblDev2Act.Visible = true;

            // Runs from Load, so the connect, any bootloader wait and the worker start happen
            // before the window is first displayed.
            if (bCommandLine)
            {
                FvRunCommandLine(port, device, filename);
            }
        }

        /// <summary>
        /// Does what the window's steps do: the device whose name starts with --device (CBO, BDM
        /// or CBO/BDM), the file version, the connect, for a bootloader the wait for its READY
        /// indication, then the first update type offered, without the confirmation box. An error
        /// ends the process with code 1 in AddInfoText; the worker's completion ends it.
        /// </summary>
        private void FvRunCommandLine(string port, string device, string filename)
        {
            // Matches --device as the first word of an entry name, ignoring case: cbo finds 'CBO
            // Update' and CBO/BDM finds 'CBO/BDM Package'; BDM cannot match the package, whose
            // name starts with CBO.
            cDeviceChoosed = lcDeviceInfos.Find(x => x.strName.StartsWith(device + " ", StringComparison.OrdinalIgnoreCase));
            if (cDeviceChoosed == null)
            {
                // In this mode AddInfoText with an error ends the process, so the lines below
                // never see a null device.
                AddInfoText(cErrors.GetErrorText(cErrors.EErrors.InvalidDeviceType), true);
            }
            // If this changes the selection, cboDevice_SelectedIndexChanged runs and clears the
            // file path and version rows before FeReadFileVersion fills them again.
            cboDevice.SelectedItem = cDeviceChoosed;

            // The file check comes before the connect, since FeConnect compares the device's
            // software type with sVI_FileVersion set here.
            cErrors.EErrors eError = FeReadFileVersion(filename, cDeviceChoosed.eDevice);
            if (eError == cErrors.EErrors.NoError)
            {
                // FeConnect reads the port from the box text, so the --com value is written there
                // first.
                cboComPorts.Text = port;
                eError = FeConnect(cDeviceChoosed);
            }
            // A NoError connect with bConnectedCBO still false means FeConnect found a pending
            // login and is listening for a bootloader; its ready indication sets the event. Thirty
            // seconds without one counts as CannotConnect.
            if (eError == cErrors.EErrors.NoError && !bConnectedCBO && !tCommandLineEvent.WaitOne(30000))
            {
                eError = cErrors.EErrors.CannotConnect;
            }
            if (eError != cErrors.EErrors.NoError)
            {
                AddInfoText(cErrors.GetErrorText(eError), true);
            }
            // Starts with whatever FeConnect put first in the update-type box, which is the
            // selected item.
            FvStartUpdate();
        }

        

        /// <summary>
        /// A new device invalidates the loaded file and any connection; connect stays disabled
        /// until Browse loads a file for it.
        /// </summary>
        private void cboDevice_SelectedIndexChanged(object sender, EventArgs e)
        {
            txtFileName.Text = "";

            FvDisconnect();

            FvUpdateControl(cmdConnect, false);
            FvUpdateControl(cboComPorts, false);

            FvShowVersion(null, EVersionType.eFile, "");
            FvShowVersion(null, EVersionType.eFile2, "");
        }

        /// <summary>
        /// Toggles: while either port is open the button reads Disconnect and closes both.
        /// </summary>
        private void cmdConnect_Click(object sender, EventArgs e)
        {
            txtInfo.Text = "";

            if (tConnectionUABusServer.tPort.b1IsConnected() || tConnectionUABusClient.tPort.b1IsConnected())
            {
                FvDisconnect();
            }
            else
            {
                cErrors.EErrors eError = FeConnect(cDeviceChoosed);
                if (eError != cErrors.EErrors.NoError)
                {
                    AddInfoText(cErrors.GetErrorText(eError), true);
                }
            }
        }

        /// <summary>
        /// Browse is where the window takes the device choice; it disconnects first so no
        /// connection outlives a change of file.
        /// </summary>
        private void cmdSelect_Click(object sender, EventArgs e)
        {
            txtInfo.Text = "";

            // Taking the device here keeps it paired with the file read below.
            cDeviceChoosed = (CFileInfo)cboDevice.SelectedItem;

            //Disconnect CBO
            FvDisconnect();

            FvUpdateControl(cmdConnect, false);
            FvUpdateControl(cboComPorts, false);

            OpenFileDialog tDiag = new OpenFileDialog();
            // For example 'CBO Update (*.hex)|*.hex'; all three entries take hex input.
            tDiag.Filter = cDeviceChoosed.strName + " (*." + cDeviceChoosed.strInputEnding + ")|*." + cDeviceChoosed.strInputEnding;

            // Cancel leaves connect disabled and the earlier file path and strUpdateFile in place.
            if (tDiag.ShowDialog() != DialogResult.OK)
            {
                return;
            }

            String strFile = "";

            // An OK with an empty name leaves strFile empty, which FeReadFileVersion reports as
            // FileNotExist.
            if (tDiag.FileName != "")
            {
                strFile = tDiag.FileName;
                txtFileName.Text = strFile;
            }
            LogText("File open " + cDeviceChoosed.strName);

            cErrors.EErrors eError = FeReadFileVersion(strFile, cDeviceChoosed.eDevice);

            if (eError == cErrors.EErrors.NoError)
            {
                AddInfoText(cDeviceChoosed.strName + " - File opened successfully!", false);
                // Connect and port choice are enabled only for a file that passed
                // FeReadFileVersion.
                FvUpdateControl(cmdConnect, true);
                FvUpdateControl(cboComPorts, true);
            }
            else
            {
                AddInfoText(cErrors.GetErrorText(eError), true);
            }
        }

        /// <summary>
        /// Handles the start button for every update type despite its name; only a Yes to the
        /// warning starts a worker.
        /// </summary>
        private void cmdUpdateDirect_Click(object sender, EventArgs e)
        {
            string msg = "Please consider that during update process the inverter outputs are in inactive state, which may cause unwanted movement of motor or switching of contacts in the periphery.\nThis update may take several minutes.\n";
            // Single CBO or BDM updates get the longer warning about matching firmware files.
            if (cDeviceChoosed.eDevice == EFile_t.EFileCBO || cDeviceChoosed.eDevice == EFile_t.EFileBDM)
            {
                msg = "\nPlease consider that during update process the inverter outputs are in inactive state, which may cause unwanted movement of motor or switching of contacts in the periphery.\nUpdating a single component may result in communication loss between CBO and BDM, use of matching CBO and BDM firmware files is required..\nThis update may take several minutes.\n\n";
            }
            DialogResult result = MessageBox.Show(msg + "Update now?", "Attention", MessageBoxButtons.YesNo, MessageBoxIcon.Warning);

            if (result == DialogResult.Yes)
            {
                FvStartUpdate();
            }
        }

        /// <summary>
        /// Starts the worker of the chosen update type; the command line comes here without the
        /// confirmation box.
        /// </summary>
        private void FvStartUpdate()
        {
            // All connect and start controls lock while a worker runs; FvDisconnect in the
            // completion handlers unlocks the connect controls again.
            FvUpdateControl(cmdConnect, false);
            FvUpdateControl(cboComPorts, false);
            FvUpdateControl(cmdUpdateDirect, false);
            FvUpdateControl(cboTypeOfUpdate, false);

            // The type text decides the worker: exactly 'Indirect' runs the upload path, any other
            // text the direct one.
            if (cboTypeOfUpdate.Text == "Indirect")
            {
                tBGWIndirect.RunWorkerAsync();
            }
            else
            {
                bKeypadCompatible = !cboTypeOfUpdate.Text.Contains("(Fast)"); //if Not FastBoot, then KeypadCompatible
                // RunWorkerAsync returns at once; the rest happens on the worker and in
                // FvBGWDirect_Completed.
                tBGWDirect.RunWorkerAsync();
            }
        }

        /// <summary>
        /// Opens the client, logs in and fills the update-type box. It returns NoError in two
        /// states: logged in to the application with bConnectedCBO true, or, for a single CBO whose
        /// login is pending, listening on the server port with bConnectedCBO still false. No error
        /// return leaves a port open that was opened here.
        /// </summary>
        private cErrors.EErrors FeConnect(CFileInfo cDevice)
        {
            cPort_RS485 tPort485;

            // Only names starting with COM are accepted; a new client instance replaces the old
            // one, and both connections get the same port at 921600 baud.
            if (cboComPorts.Text.StartsWith("COM"))
            {
                tConnectionUABusClient = new cConnectionDratarel(EPortType.RS485, EProtokollType.UABus, EProtokollConnectionType.Client);
                tPort485 = (cPort_RS485)tConnectionUABusClient.tPort;
                tPort485.strCOMPort = cboComPorts.Text;
                tPort485.i32Baudrate = 921600;

                // The server connection gets the same port so it can be opened in place of the
                // client later.
                tPort485 = (cPort_RS485)tConnectionUABusServer.tPort;
                tPort485.strCOMPort = cboComPorts.Text;
                tPort485.i32Baudrate = 921600;

                
            }
            else
            {
                // Any other text, such as the fixed address entry, is refused before a port is
                // touched.
                return cErrors.EErrors.InvalidPort;
            }



            // True only when the client port object is exactly cPort_RS485; it gates the Direct
            // type for CBO and the package, and the bootloader path.
            bool b1USBDevice = tConnectionUABusClient.tPort.GetType() == typeof(cPort_RS485);

            // For an RS485 client that fails to open, both connections drop to 115200 so a later
            // server connect uses the same rate as the client; only one retry is made.
            bool bConnected = tConnectionUABusClient.tPort.b1Connect();
            if ((tConnectionUABusClient.tPort.tPortType == EPortType.RS485) && (!bConnected))
            {
                // Wegen komischem Verhalten wird zuerst Geschwindigkeit 921600baud geprüft, da sonst das Port-Object in den Close-Status gesetzt wird.
                tPort485 = (cPort_RS485)tConnectionUABusClient.tPort;
                tPort485.i32Baudrate = 115200;
                tPort485 = (cPort_RS485)tConnectionUABusServer.tPort;
                tPort485.i32Baudrate = 115200;
                bConnected = tConnectionUABusClient.tPort.b1Connect();
            }


            if (bConnected)
            {
                bool bLoginSuccess = false;
                bool bLoginPending = false;
                bool bLoginDialog = false;

                // A logout is sent before the login attempt; its answer is not checked.
                tConnectionUABusClient.tLogout(255, 0, 1, 500);

                // Command-line runs skip the login dialog. In the window, Cancel leaves
                // bLoginDialog false, so no login is sent, neither flag is set, and the method
                // ends in LoginFailed.
                if (bCommandLine)
                {
                    strUsername = strUsernameCommandLine;
                    strPassword = strPasswordCommandLine;
                    bLoginDialog = true;
                }
                else
                {
                    frmLogin tFormLogin = new frmLogin();
                    tFormLogin.StartPosition = FormStartPosition.CenterParent;
                    bLoginDialog = (tFormLogin.ShowDialog() == DialogResult.OK);
                    strUsername = tFormLogin.strUsername;
                    strPassword = tFormLogin.strPassword;
                }

                if (bLoginDialog)
                {
                    // Only the success flag and the two pending marks below are taken from the
                    // answer.
                    cDratarelMessage tMessage = tConnectionUABusClient.tLogin(255, strUsername, strPassword, 0, 1, 100);

                    bLoginSuccess = tMessage.b1Success;
                    bLoginPending = (tMessage.tError == cDratarelMessage.EErrorTypes.eODOperationPending || tMessage.ui16FrameType == 0xFFFF); // indicates BL
                }

                // The box is rebuilt on every connect, so types from an earlier device do not
                // remain.
                cboTypeOfUpdate.Items.Clear();

                if (bLoginSuccess)
                {
                    LogText("Open connection to inverter ...");

                    cDratarelMessage tMessage;
                    // The ping only feeds the log with part and serial number; its failure does
                    // not stop the connect.
                    tMessage = tConnectionUABusClient.tPing(0xFF, 0, 1000, 1, 1000);
                    if (tMessage.b1Success)
                    {
                        cProtokollUABus.cPingInfo sPing = (cProtokollUABus.cPingInfo)tMessage.AdditionalInfo;
                        LogText("Partnumber: " + sPing.strPartNumber);
                        LogText("Serialnumber: " + sPing.strSerialNumber);
                    }

                    // Shows the device versions and rejects a CBO or package whose software type
                    // differs from the file's, closing the port before returning.
                    cErrors.EErrors eError = FeUABusReadAndShowVersion(cDevice);

                    if (eError != cErrors.EErrors.NoError)
                    {
                        tConnectionUABusClient.tPort.vDisconnect();
                        return eError;
                    }

                    // Indirect is offered only when FbIsFlashAvailable finds one of its two
                    // conditions.
                    bool bIsFlashSupported = FbIsFlashAvailable();

                    int i32IndexToBeSelected = 0;
                    // CBO or package over an exact cPort_RS485, and BDM over any port, get Direct
                    // plus Indirect when available; any other case offers Indirect alone or fails
                    // with UpdateNotAvailable.
                    if (b1USBDevice && (cDevice.eDevice == EFile_t.EFileCBO || cDevice.eDevice == EFile_t.EFileCBO_BDM_Package))
                    {
                        cboTypeOfUpdate.Items.Add("Direct");
                        if (bIsFlashSupported)
                        {
                            cboTypeOfUpdate.Items.Add("Indirect");
                        }
                    }
                    else if (cDevice.eDevice == EFile_t.EFileBDM)
                    {
                        cboTypeOfUpdate.Items.Add("Direct");
                        if (bIsFlashSupported)
                        {
                            cboTypeOfUpdate.Items.Add("Indirect");
                        }
                    }
                    else
                    {
                        if (bIsFlashSupported)
                        {
                            cboTypeOfUpdate.Items.Add("Indirect");
                        }
                        else
                        {
                            tConnectionUABusClient.tPort.vDisconnect();
                            AddInfoText("Communication Module necessary for indirect Update!", false);
                            return cErrors.EErrors.UpdateNotAvailable;
                        }
                    }

                    // Index 0 is Direct whenever Direct was added, otherwise Indirect.
                    cboTypeOfUpdate.SelectedIndex = i32IndexToBeSelected;

                    FvUpdateControl(cboComPorts, false);
                    FvUpdateControl(cboDevice, false);
                    FvUpdateControl(cmdSelect, false);
                    // The connect button turns into Disconnect, so the next click in
                    // cmdConnect_Click closes both ports.
                    FvUpdateControl(cmdConnect, true, "Disconnect");
                    FvUpdateControl(cboTypeOfUpdate, true);
                    FvUpdateControl(cmdUpdateDirect, true, "Start Update");

                    AddInfoText("Connection to Application establised! Ready to Start Update!", false);


                    // From here later ready indications only refresh the shown version.
                    bConnectedCBO = true;
                }
                else
                {
                    // Bootloader path: only a single CBO over the exact serial port type with a
                    // pending login gets here. The client is closed and the server opened, so the
                    // ready indication reaches FvFrameReceivedAsync, which enables the start
                    // button.
                    if (cDevice.eDevice == EFile_t.EFileCBO && b1USBDevice && bLoginPending)
                    {
                        // Vermute Bootloader
                        tConnectionUABusClient.tPort.vDisconnect();
                        if (!tConnectionUABusServer.tPort.b1Connect())
                        {
                            return cErrors.EErrors.CannotConnect;
                        }

                        // The one type offered has no '(Fast)' in its text, so FvStartUpdate
                        // leaves bKeypadCompatible true for it.
                        cboTypeOfUpdate.Items.Add("Direct Bootloader (Keypad Compatible)");
                        cboTypeOfUpdate.SelectedIndex = 0;

                        // Start stays disabled, reading 'Waiting...', until the indication
                        // arrives.
                        FvUpdateControl(cmdUpdateDirect, false, "Waiting...");
                        FvUpdateControl(cboComPorts, false);
                        FvUpdateControl(cboDevice, false);
                        FvUpdateControl(cmdSelect, false);
                        FvUpdateControl(cmdConnect, true, "Disconnect");
                        FvUpdateControl(cboTypeOfUpdate, false);

                        AddInfoText("No connection to Application. Waiting for Bootloader...", false);
                    }
                    else
                    {
                        tConnectionUABusClient.tPort.vDisconnect();
                        return cErrors.EErrors.LoginFailed;
                    }
                }
            }
            else
            {
                return cErrors.EErrors.CannotConnect;
            }
            return cErrors.EErrors.NoError;
        }

        /// <summary>
        /// Closes both ports and returns the controls to the pre-connect state: Browse, device,
        /// port and connect enabled, update type and start disabled. The completion handlers,
        /// device changes, Browse and the connect toggle all come through here.
        /// </summary>
        private void FvDisconnect()
        {
            tConnectionUABusServer.tPort.vDisconnect();
            tConnectionUABusClient.tPort.vDisconnect();

            FvUpdateControl(cmdSelect, true);
            FvUpdateControl(cmdConnect, true, "Connect");
            FvUpdateControl(cmdUpdateDirect, false, "Update");
            FvUpdateControl(cboTypeOfUpdate, false);
            FvUpdateControl(cboDevice, true);
            FvUpdateControl(cboComPorts, true);
            FvUpdateControl(cboLANAdapter, false);


            bConnectedCBO = false;

            // Only the device rows are cleared; the file rows keep the loaded file's version.
            FvShowVersion(null, EVersionType.eDevice, "");
            FvShowVersion(null, EVersionType.eDevice2, "");
            // The bar and its label go back to zero for the next run.
            prgProgress.Value = 0;
            lblProgress.Text = "0 %";
        }

        /// <summary>
        /// Sends a reset, gives the device 5 s to come back, then logs in again with the stored
        /// credentials; a failed reset answer returns RestartFailed without trying the login.
        /// </summary>
        private cErrors.EErrors FeResetAndReconnect()
        {
            cErrors.EErrors eError = cErrors.EErrors.NoError;

            cDratarelMessage tMessage = tConnectionUABusClient.tReset(255, 0, 1, 1000);

            if (!tMessage.b1Success)
            {
                eError = cErrors.EErrors.RestartFailed;
                return eError;
            }

            Thread.Sleep(5000);

            tMessage = tConnectionUABusClient.tLogin(255, strUsername, strPassword, 0, 1);

            if (!tMessage.b1Success)
            {
                eError = cErrors.EErrors.LoginFailed;
                return eError;
            }

            return eError;
        }

        /// <summary>
        /// For a package the BDM part is uploaded without a restart command, and the CBO part
        /// follows only if that succeeded; only the last upload ends with the StartIndirect
        /// command.
        /// </summary>
        private void FvBGWIndirect_DoWork(object sender, DoWorkEventArgs e)
        {
            cErrors.EErrors eError;
            if (cDeviceChoosed.eDevice == EFile_t.EFileCBO_BDM_Package)
            {
                CFileInfo tDevice;
                // Using the BDM and CBO entries gives each part its own address range, export
                // ending and flash file number.
                tDevice = lcDeviceInfos.Find(x => x.eDevice == EFile_t.EFileBDM);
                eError = FeUpdateIndirect(tDevice, false);
                if (eError == cErrors.EErrors.NoError)
                {
                    //CBO
                    tDevice = lcDeviceInfos.Find(x => x.eDevice == EFile_t.EFileCBO);
                    eError = FeUpdateIndirect(tDevice);
                }
            }
            else
            {
                eError = FeUpdateIndirect(cDeviceChoosed);
            }
            // The error code travels to FvBGWIndirect_Completed through e.Result.
            e.Result = eError;
        }

        /// <summary>
        /// Runs after the worker ends. In command-line mode a failure already exits with code 1
        /// inside AddInfoText, so Exit(0) is reached only on success.
        /// </summary>
        private void FvBGWIndirect_Completed(object sender, RunWorkerCompletedEventArgs e)
        {
            cErrors.EErrors result = (cErrors.EErrors)e.Result;

            if (result == cErrors.EErrors.NoError)
            {
                AddInfoText("Operation Complete!", false);
                // The box appears only on request in command-line mode; the window shows the
                // result in the info text.
                if (bCommandLine && bShowMessageBox) MessageBox.Show("Operation complete!");
            }
            else
            {
                AddInfoText("Operation Failed!", true);
                if (bCommandLine && bShowMessageBox) MessageBox.Show("Operation failed!");
            }

            // Ports close and controls reset before any exit, in both modes.
            FvDisconnect();

            if (bCommandLine)
            {
                Environment.Exit(0);
            }
        }

        /// <summary>
        /// Exports the device's address range of strUpdateFile to a binary next to the executable,
        /// uploads it with tDownloadFile, and, when bRestart is set, sends the StartIndirect
        /// programming command. Upload progress arrives through FvRefreshProgressBar against a bar
        /// maximum of 100.
        /// </summary>
        private cErrors.EErrors FeUpdateIndirect(CFileInfo cDevice, bool bRestart = true)
        {
            String strExportedFilename = "";

            tBGWIndirect.ReportProgress(0, "Exporting File to upload!");
            // For example tmp.cbo or tmp.bdm; FeExport deletes an older file of that name first.
            strExportedFilename = Path.Combine(Application.StartupPath, "tmp." + cDevice.strExportEnding);

            tBGWIndirect.ReportProgress(0, "Exporting " + cDevice.strName + " - File!");

            // An export failure returns before anything is sent to the device.
            cErrors.EErrors eError = FeExport(strExportedFilename, cDevice, strUpdateFile);

            if (eError != cErrors.EErrors.NoError)
            {
                return eError;
            }

            tBGWIndirect.ReportProgress(0, cDevice.strName + " - File exported successfully");
            tBGWIndirect.ReportProgress(0, "Uploading " + cDevice.strName + " - File!");
            // An int user state sets the bar maximum; the download callback's values are then
            // measured against 100.
            tBGWIndirect.ReportProgress(0, 100);

            // The upload sends the exported binary, not the hex file.
            cDratarelMessage tMessage = tConnectionUABusClient.tDownloadFile(strExportedFilename, FvRefreshProgressBar, 1, 240);
            if (!tMessage.b1Success)
            {
                return cErrors.EErrors.DownloadFailed;
            }

            tBGWIndirect.ReportProgress(0, cDevice.strName + " - File downloaded successfully");

            if (bRestart)
            {
                tMessage = tConnectionUABusClient.tProgrammingCmd(0xFF, cDevice.ui8FlashFileNumber, cDevice.ui8FlashFileArrayIndex, cProtokollUABus.EProgrammDeviceCommand.StartIndirect, 0);
                if (tMessage.tError == cDratarelMessage.EErrorTypes.eErrorInfoLine) //CCA-BL Error 
                {
                    // This answer counts as success: the worker reports that a power cycle is
                    // needed and returns NoError, unlike the direct path, which returns
                    // PowerCycleRequired.
                    tBGWIndirect.ReportProgress(100, "Powercycle is required!");
                    return cErrors.EErrors.NoError;
                }
                if (!tMessage.b1Success)
                {
                    return cErrors.EErrors.DownloadFailed;
                }
                tBGWIndirect.ReportProgress(100, "Restart for Flash operation initialized!");
            }


            return cErrors.EErrors.NoError;
        }

        /// <summary>
        /// For a package, BDM is flashed first; after 5 s the client logs in again and the CBO part
        /// follows. Both parts read the same hex file, each keeping only its own address range.
        /// </summary>
        private void FvBGWDirect_DoWork(object sender, DoWorkEventArgs e)
        {
            cErrors.EErrors result;
            // This is the path FeReadFileVersion accepted.
            string strFilename = strUpdateFile;
            if (cDeviceChoosed.eDevice == EFile_t.EFileCBO_BDM_Package)
            {
                //BDM
                {
                    CFileInfo tDevice = lcDeviceInfos.Find(x => x.eDevice == EFile_t.EFileBDM);
                    // True keeps the device's block length; FeUpdateDirect applies the override
                    // only for CBO anyway.
                    result = FeUpdateDirect(tDevice, strFilename, true);
                }

                if (result == cErrors.EErrors.NoError)
                {
                    // BDM flashing ends with the EndProgrammAndReset command, so the session is
                    // logged in again after the pause before CBO starts.
                    Thread.Sleep(5000);
                    //Reconnect CBO
                    cDratarelMessage tMessage = tConnectionUABusClient.tLogin(255, strUsername, strPassword, 0, 1);
                    if (!tMessage.b1Success)
                    {
                        e.Result = cErrors.EErrors.LoginFailed;
                        return;
                    }
                    //CBO
                    CFileInfo tDevice = lcDeviceInfos.Find(x => x.eDevice == EFile_t.EFileCBO);
                    // The CBO part follows the update-type choice made in FvStartUpdate.
                    result = FeUpdateDirect(tDevice, strFilename, bKeypadCompatible);
                }
            }
            else
            {
                result = FeUpdateDirect(cDeviceChoosed, strFilename, bKeypadCompatible);
            }
            e.Result = result;
        }

        /// <summary>
        /// Same exit rule as the indirect handler: Exit(0) only after success, since a failure
        /// exits with 1 inside AddInfoText.
        /// </summary>
        private void FvBGWDirect_Completed(object sender, RunWorkerCompletedEventArgs e)
        {
            cErrors.EErrors result = (cErrors.EErrors)e.Result;

            if (result == cErrors.EErrors.NoError)
            {
                AddInfoText("Operation Complete", false);
                AddInfoText("Dratarel Update Manager can be closed now", false);
                if (bCommandLine && bShowMessageBox) MessageBox.Show("Operation complete!");
            }
            else
            {
                AddInfoText("Operation Failed", true);
                if (bCommandLine && bShowMessageBox) MessageBox.Show("Operation failed!");
            }

            FvDisconnect();

            if (bCommandLine)
            {
                Environment.Exit(0);
            }
        }

        /// <summary>
        /// Decodes three kinds of report: a string user state is appended as info text and its
        /// percentage ignored; any other non-null user state is cast to int and becomes the bar
        /// maximum; a null user state carries the new bar position, except -1, which changes
        /// nothing.
        /// </summary>
        private void FvBGWDirect_Progress(object sender, ProgressChangedEventArgs e)
        {
            if (e.UserState != null)
            {
                // The exact type test lets only a string show as text; an int user state falls
                // through to the maximum.
                if (e.UserState.GetType() == typeof(string))
                {
                    AddInfoText((string)e.UserState, false);
                    return;
                }
                prgProgress.Maximum = (int)e.UserState;
            }
            else
            {
                if (e.ProgressPercentage != -1)
                {
                    prgProgress.Value = e.ProgressPercentage;
                    // The integer division happens before the float conversion: value 37 of 120
                    // gives 3700 / 120 = 30.
                    float result = 100 * prgProgress.Value / prgProgress.Maximum;
                    int resultInt = Convert.ToInt32(result);
                    lblProgress.Text = resultInt.ToString() + " %";

                    // A maximum of 20 marks the erase countdown from FeWaitForEraseCBO, which is
                    // not printed. Otherwise, with a maximum of 1000 the dot step is 10 and the
                    // label step 100: values 1, 100, 200, ... and 1000 print the percent, other
                    // multiples of 10 a dot.
                    if (bCommandLine && prgProgress.Maximum != 20)
                    {
                        // With a maximum of 50 or less the dot step rounds to 0 and every other
                        // report prints a dot; a maximum of 40 prints the percent at multiples of
                        // 4 and a dot at each other value.
                        int i32PrintInterval = Convert.ToInt32(Math.Round(Convert.ToSingle(prgProgress.Maximum) / 100.0f, 0)); //ca 1 pro Prozent
                        int i32PrintZahl = Convert.ToInt32(Math.Round(Convert.ToSingle(prgProgress.Maximum) / 10.0f, 0));

                        if ((e.ProgressPercentage == 1) ||
                            (e.ProgressPercentage == prgProgress.Maximum) ||
                            (i32PrintZahl != 0 && prgProgress.Value % (i32PrintZahl) == 0))
                        {
                            // The rounded percent, e.g. 30, is written without a line break so the
                            // console row continues.
                            AddInfoText(Math.Round(result, 0).ToString(), false, false);
                        }
                        else if ((i32PrintInterval == 0) ||
                            (prgProgress.Value % i32PrintInterval == 0))
                        {
                            AddInfoText(".", false, false);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// If the bootloader path left the server port open, switches back to the client; then
        /// sends StartDirect, for CBO waits for the flash erase, and streams the blocks.
        /// </summary>
        private cErrors.EErrors FeUpdateDirect(CFileInfo cDevice, String strFilename, bool bKeypadCompatible)
        {
            // The server port is closed before the client reconnects on the same port name.
            if (tConnectionUABusServer.tPort.b1IsConnected())
            {
                tConnectionUABusServer.tPort.vDisconnect();

                bool bConnected = tConnectionUABusClient.tPort.b1Connect();
                if (!bConnected)
                {
                    return cErrors.EErrors.CannotConnect;
                }

            }
            cErrors.EErrors eError;

            uint ui32DownloadBlocksize;

            // The device answers the start with the block length; for CBO it may be overridden
            // below.
            eError = FeUpdateDirectStart(cDevice, out ui32DownloadBlocksize);
            if (eError != cErrors.EErrors.NoError) { return eError; }

            if (cDevice.eDevice == EFile_t.EFileCBO)
            {
                // CBO erases its flash after the start command; FeWaitForEraseCBO waits for the
                // indication and returns with the client port open.
                eError = FeWaitForEraseCBO();
                if (eError != cErrors.EErrors.NoError) { return eError; }

                if (!bKeypadCompatible) ui32DownloadBlocksize = 0x2000; //8192 Bytes Blo??e senden senden
            }


            eError = FeUpdateDirectBlocks(cDevice, ui32DownloadBlocksize, strUpdateFile);
            return eError;
        }

        /// <summary>
        /// Sends StartDirect for the device's flash file and reads the block length from the
        /// answer. A power-cycle answer returns PowerCycleRequired; every failure sets
        /// ui32BlockLength to 0.
        /// </summary>
        private cErrors.EErrors FeUpdateDirectStart(CFileInfo cDevice, out uint ui32BlockLength)
        {
            cErrors.EErrors eError;
            eError = cErrors.EErrors.NoError;

            tBGWDirect.ReportProgress(0, "Starting Flash operation for " + cDevice.strName);

            // The array index is passed as 0 here, unlike the indirect command, which uses the
            // entry's value.
            cDratarelMessage tMessage = tConnectionUABusClient.tProgrammingCmd(0xFF, cDevice.ui8FlashFileNumber, 0x00, cProtokollUABus.EProgrammDeviceCommand.StartDirect, 0);
            if (tMessage.tError == cDratarelMessage.EErrorTypes.eErrorInfoLine) //CCA-BL Error 
            {
                tBGWDirect.ReportProgress(100, "Powercycle is required!");
                ui32BlockLength = 0;
                return cErrors.EErrors.PowerCycleRequired;
            }
            if (!tMessage.b1Success)
            {
                eError = cErrors.EErrors.ProgrammingStartFailed;
                ui32BlockLength = 0;
            }
            else
            {
                // Little-endian: answer bytes 80 00 00 00 give 128, bytes 00 20 00 00 give 0x2000
                // = 8192.
                ui32BlockLength = ((uint)tMessage.aui8Values[0] << 0 & 0x000000FF) +
                                  ((uint)tMessage.aui8Values[1] << 8 & 0x0000FF00) +
                                  ((uint)tMessage.aui8Values[2] << 16 & 0x00FF0000) +
                                  ((uint)tMessage.aui8Values[3] << 24 & 0xFF000000);
                tBGWDirect.ReportProgress(0, "Start Flash Operation Successful. Blocklength: " + ui32BlockLength);
            }
            return eError;
        }

        /// <summary>
        /// Used for a 128-byte block length. Each program record is cut into blocks sent at
        /// consecutive addresses from its start, and each sent block is chained into
        /// ui16DownloadCRC; the bar advances one step per record.
        /// </summary>
        private cErrors.EErrors FeUpdateDirectBlocksStd(CFileInfo cDevice, uint ui32BlockLength, List<cHex.cHexBlock> ltBlocks, ref ushort ui16DownloadCRC)
        {
            cErrors.EErrors eError = cErrors.EErrors.NoError;
            cDratarelMessage tMessage;
            int i32Progress = 1;
            foreach (cHex.cHexBlock tBlock in ltBlocks)
            {
                switch (tBlock.eBlocktype)
                {
                    case cHex.EBlockType.eProgram:
                        // One buffer is refilled for every block of every record.
                        byte[] ui8Block = new byte[ui32BlockLength];
                        uint dataBlockNbyte = (uint)tBlock.aui8Data.Count();

                        uint ui32Address = tBlock.ui32Address;
                        // The block count rounds down: a 256-byte record with block length 128
                        // gives two sends.
                        for (int block = 0; block < (dataBlockNbyte / ui32BlockLength); block++)
                        {
                            for (int i = 0; i < ui32BlockLength; i++)
                            {
                                ui8Block[i] = tBlock.aui8Data[block * ui32BlockLength + i];
                            }
                            tMessage = tConnectionUABusClient.tBlockSend(0xFF, cDevice.ui8FlashFileNumber, ui32Address, ui8Block, 0);
                            if (!tMessage.b1Success)
                            {
                                eError = cErrors.EErrors.SendBlockFailed;
                                break;
                            }
                            // The CRC starts at 0xFFFF in FeUpdateDirectBlocks and continues over
                            // each block in send order; the two result bytes are joined low byte
                            // first.
                            byte[] ui8Checksum = HelperFunctions.CRC.cCRC.ai8CalcChecksum(ui8Block, ui16DownloadCRC, false);
                            ui16DownloadCRC = (ushort)(ui8Checksum[0] + (ui8Checksum[1] << 8));
                            // The next block goes to the following address, e.g. 0x1000 and then
                            // 0x1080.
                            ui32Address += ui32BlockLength;
                        }
                        break;
                    default:
                        //type 1 / 3 cannot be send in blocks because it might be small (<SingleBlockLen) and must therefore be padded
                        eError = cErrors.EErrors.InvalidFileFormat;
                        break;
                }

                // A failed send only leaves the inner loop; this check stops the loop over records
                // too.
                if (eError != cErrors.EErrors.NoError)
                {
                    break;
                }

                // The bar maximum is the record count, so each finished record moves it one step.
                tBGWDirect.ReportProgress(i32Progress, null);
                i32Progress++;
            }


            // An empty string is appended as a new line, which on the console ends the row of
            // progress dots.
            tBGWDirect.ReportProgress(0, "");

            return (eError);
        }

        /// <summary>
        /// Packs hex records into aligned blocks of ui32BlockLength bytes, each pre-filled with 0xFF, and
        /// sends a block once the records have moved past it. Records must arrive in ascending
        /// address order, and ui32BlockLength must be a power of two for the alignment mask below. Every
        /// sent block, filler bytes included, is chained into ui16DownloadCRC, so the CRC covers
        /// exactly the bytes the device received.
        /// </summary>
        private cErrors.EErrors FeUpdateDirectBlocksExt(CFileInfo cDevice, uint ui32BlockLength, List<cHex.cHexBlock> ltBlocks, ref ushort ui16DownloadCRC)
        {
            cErrors.EErrors eError = cErrors.EErrors.NoError;
            cDratarelMessage tMessage;

            byte[] ui8BlockTotal = new byte[ui32BlockLength]; //holds always the last ui32BlockLength bytes
            // Starts at uint.MaxValue, but bFirstExecution makes the first record open a block
            // regardless.
            uint ui32LastAddress = uint.MaxValue;
            uint ui32FillerByteIndex = 0;
            bool bFirstExecution = true;


            int i32Progress = 1;
            foreach (cHex.cHexBlock tBlock in ltBlocks)
            {
                switch (tBlock.eBlocktype)
                {
                    case cHex.EBlockType.eProgram:
                        uint u32DataBlockSize = (uint)tBlock.aui8Data.Count();

                        // A new block starts with the first record, or when a record begins at or
                        // past the end of the held block. With ui32BlockLength 0x2000 and the held block at
                        // 0x8000_2000, a record at 0x8000_4010 sends the held block and opens a
                        // new one at 0x8000_4000.
                        if ((bFirstExecution == true) || ((tBlock.ui32Address >= (ui32LastAddress + ui32BlockLength))))
                        {
                            // No block is held before the first record, so nothing is sent then.
                            if (bFirstExecution == false)
                            {
                                // The held block is complete once a later record starts past it,
                                // so it is sent before a new one is opened.
                                tMessage = tConnectionUABusClient.tBlockSendExt(0xFF, cDevice.ui8FlashFileNumber, ui32LastAddress, ui8BlockTotal, 0); //block senden

                                if (!tMessage.b1Success)
                                {
                                    eError = cErrors.EErrors.SendBlockFailed;
                                    break;
                                }
                                byte[] ui8Checksum = HelperFunctions.CRC.cCRC.ai8CalcChecksum(ui8BlockTotal, ui16DownloadCRC, false);
                                ui16DownloadCRC = (ushort)(ui8Checksum[0] + (ui8Checksum[1] << 8));
                                ui32FillerByteIndex = 0; //reset filler bytes to zero
                            }
                            bFirstExecution = false;
                            // Gaps inside a block keep 0xFF: records of 16 bytes at 0x8000_2000
                            // and 0x8000_2100 share one 0x2000 block, with 0xFF between them.
                            ui8BlockTotal = Enumerable.Repeat(Convert.ToByte(255), (int)ui32BlockLength).ToArray(); //Befülle mit FF (Flash Empty)
                            // Clearing the low bits aligns down: with a length of 0x1000,
                            // 0x0000_5A10 aligns to 0x0000_5000.
                            ui32LastAddress = tBlock.ui32Address & ~(ui32BlockLength - 1);
                        }

                        // This is the record's offset inside the held block, e.g. 0x8000_2345 -
                        // 0x8000_2000 = 0x345. The record has to end within the block, since the
                        // array holds only ui32BlockLength bytes.
                        ui32FillerByteIndex = tBlock.ui32Address - ui32LastAddress; //es wird mindestens 1 byte vom File reingeschrieben
                        for (uint i = 0; i < tBlock.aui8Data.Count(); i++)
                        {
                            ui8BlockTotal[ui32FillerByteIndex + i] = tBlock.aui8Data[i];
                        }
                        ui32FillerByteIndex += (ushort)tBlock.aui8Data.Count();
                        break;
                    default:
                        //type 1 / 3 cannot be send in blocks because it might be small (<single Blocklen) and must therefore be padded
                        eError = cErrors.EErrors.InvalidFileFormat;
                        break;
                }

                // Any failure also ends the record loop.
                if (eError != cErrors.EErrors.NoError)
                {
                    break;
                }

                tBGWDirect.ReportProgress(i32Progress, null);
                i32Progress++;
            }

            // A failure returns here without sending the held block.
            if (eError != cErrors.EErrors.NoError)
            {
                return eError;
            }

            // The last held block is sent after the loop, since no later record closes it.
            tMessage = tConnectionUABusClient.tBlockSendExt(0xFF, cDevice.ui8FlashFileNumber, ui32LastAddress, ui8BlockTotal, 0);
            if (!tMessage.b1Success)
            {
                eError = cErrors.EErrors.SendBlockFailed;
            }
            // The last block is chained into the CRC like the others.
            byte[] ui8Checksum2 = HelperFunctions.CRC.cCRC.ai8CalcChecksum(ui8BlockTotal, ui16DownloadCRC, false);
            ui16DownloadCRC = (ushort)(ui8Checksum2[0] + (ui8Checksum2[1] << 8));

            tBGWDirect.ReportProgress(0, "");

            return (eError);
        }

        /// <summary>
        /// Reads the hex file, keeps the records whose start address lies in the device range,
        /// streams them, then sends the CRC with FinishProgramming and the EndProgrammAndReset
        /// command. For CBO it can then restore default values.
        /// </summary>
        private cErrors.EErrors FeUpdateDirectBlocks(CFileInfo cDevice, uint ui32BlockLength, String strFilename)
        {
            cDratarelMessage tMessage;
            cErrors.EErrors eError;

            eError = cErrors.EErrors.NoError;

            // The file is parsed again here rather than reused from FeReadFileVersion.
            cHex tHex = new cHex(strFilename);

            // Only the start address is compared, so a record starting at ui32AddressMax is kept
            // whole.
            List<cHex.cHexBlock> ltBlocks = tHex.GetBlocks.FindAll(tOrder => (tOrder.ui32Address >= cDevice.ui32AddressMin) && (tOrder.ui32Address <= cDevice.ui32AddressMax));

            // Called from the worker, so FvUpdateControl posts this change to the UI thread.
            FvUpdateControl(cmdUpdateDirect, false, "Updating...");
            tBGWDirect.ReportProgress(0, "Flashing...");
            // An int user state sets the bar maximum to the number of kept records.
            tBGWDirect.ReportProgress(0, ltBlocks.Count);

            if (bCommandLine)
            {
                // Printed as its own console line; the percentages and dots follow on the next
                // line without breaks.
                tBGWDirect.ReportProgress(0, "Progress: ");
            }

            // CRC seed; the chosen sender carries it forward over every block it sends.
            ushort u16_CRC = 0xffff;

            // A length of 128 cuts records into fixed blocks; any other length packs them into
            // aligned, 0xFF-filled blocks.
            if (ui32BlockLength == 128)
            {
                eError = FeUpdateDirectBlocksStd(cDevice, ui32BlockLength, ltBlocks, ref u16_CRC);
            }
            else
            {
                eError = FeUpdateDirectBlocksExt(cDevice, ui32BlockLength, ltBlocks, ref u16_CRC);
            }
            if (eError != cErrors.EErrors.NoError)
            {
                return eError;
            }

            // As a text report this leaves the bar unchanged; the -1 plays no part.
            tBGWDirect.ReportProgress(-1, "Checking CRC");

            // The running CRC goes to the device with FinishProgramming; a failed answer maps to
            // ProgrammingFinishFailed, whose text names a wrong CRC.
            tMessage = tConnectionUABusClient.tFinishProgramming(0xFF, cDevice.ui8FlashFileNumber, u16_CRC, 0);
            if (!tMessage.b1Success)
            {
                eError = cErrors.EErrors.ProgrammingFinishFailed;
            }
            else
            {
                tBGWDirect.ReportProgress(-1, "Rebooting Device ...");

                // The reset command is sent only after FinishProgramming succeeded.
                tMessage = tConnectionUABusClient.tProgrammingCmd(0xFF, cDevice.ui8FlashFileNumber, 0x00, cProtokollUABus.EProgrammDeviceCommand.EndProgrammAndReset, 0);
                if (!tMessage.b1Success)
                {
                    // tError is an enum, so the 'X' format prints its numeric value in hex.
                    tBGWDirect.ReportProgress(-1, " ... CBO Error: 0x" + tMessage.tError.ToString("X"));
                    eError = cErrors.EErrors.ProgrammingResetFailed;
                }
            }

            if (eError != cErrors.EErrors.NoError)
            {
                return eError;
            }

            tBGWDirect.ReportProgress(-1, "Rebooting Complete");

            // Only the window asks; command-line runs keep the --set-default choice. BDM, alone or
            // as a package part, never sets defaults.
            if (!bCommandLine && cDevice.eDevice == EFile_t.EFileCBO)
            {
                // Asked on the UI thread: under Mono a box on this worker thread can hang both
                // threads' X11 message loops while the UI thread redraws the info text.
                DialogResult dialogResult = (DialogResult)Invoke(new Func<DialogResult>(() => MessageBox.Show("Set Default Values?", "Default Values", MessageBoxButtons.YesNo)));
                bSetDefault = (dialogResult == DialogResult.Yes);
            }

            if (bSetDefault && cDevice.eDevice == EFile_t.EFileCBO)
            {
                tBGWDirect.ReportProgress(-1, "Setting Default Values ...");

                // After the reset, the device gets 5 s before the new login.
                Thread.Sleep(5000);

                //Login
                tMessage = tConnectionUABusClient.tLogin(0xFF, strUsername, strPassword, 0, 1);
                // A failed login skips tSetDefault but still runs the ping loop below; the result
                // stays SetDefault either way.
                if (!tMessage.b1Success)
                {
                    eError = cErrors.EErrors.SetDefault;
                }
                else
                {
                    //SetToDefault
                    tMessage = tConnectionUABusClient.tSetDefault(0xFF, cConnectionDratarel.OD_EDefaultValues_t.OD_EDefaultValues_All, 0);
                    if (!tMessage.b1Success)
                    {
                        eError = cErrors.EErrors.SetDefault;
                    }

                    if (eError != cErrors.EErrors.NoError)
                    {
                        return eError;
                    }

                }

                // Polls up to 20 times with 500 ms pauses, each ping with its own timeout, and
                // stops at the first answer; no answer at all turns into SetDefault.
                for (int i = 0; i < 20; i++)
                {
                    Thread.Sleep(500);
                    tMessage = tConnectionUABusClient.tPing(0xFF, 0, 1000, 1, 1000);
                    if (tMessage.b1Success) break;
                }

                if (!tMessage.b1Success)
                {
                    eError = cErrors.EErrors.SetDefault;
                }
            }

            return eError;
        }

        /// <summary>
        /// Handles frames arriving on the server connection. A bootloader-ready indication is
        /// answered and checked against the file only before a connection is established; later
        /// ones only refresh the version shown. An erase-finished indication releases
        /// FeWaitForEraseCBO.
        /// </summary>
        private void FvFrameReceivedAsync(cDratarelMessage tMessage)
        {
            switch (tMessage.ui16FrameType)
            {
                case cProtokollUABus.EAPIServiceIndication.BL_INDBL_READY:
                    {
                        // The first value byte is echoed back in the reply below.
                        byte ui8ObjectNr = tMessage.aui8Values[0];
                        // Only this first-contact branch replies, echoing the frame count and that
                        // byte together with a fixed value.
                        if (!bConnectedCBO)
                        {
                            // waehrend initialem Flashvorgang wird auch dieser Code
                            // durchlaufen, deshalb hier den Ueberblick bewahren
                            tConnectionUABusServer.b1SendOrder(0xFF, tMessage.ui16FrameCount, ui8ObjectNr, 0x11223344);

                            // Version info starts at byte 2 of the indication values.
                            cVersioninfo tVI = cVersioninfo.Parse(tMessage.aui8Values, 2);
                            // The first device row shows this version tagged BL and the second row
                            // is cleared; BeginInvoke posts both to the UI thread.
                            BeginInvoke(new UpdateVersionC(FvShowVersion), new object[] { tVI, EVersionType.eDevice, "BL" });
                            BeginInvoke(new UpdateVersionC(FvShowVersion), new object[] { null, EVersionType.eDevice2, "" });

                            // Software types are compared with the two bootloader bits masked out
                            // on both sides, so only the rest must match; with no file version
                            // loaded the check is skipped.
                            if (sVI_FileVersion != null && (tVI.eSWType & ~(cVersioninfo.Prog_ESwType_t.eUA_CBO_Bootloader18 | cVersioninfo.Prog_ESwType_t.eUA_CBO_Bootloader28)) != (sVI_FileVersion.eSWType & ~(cVersioninfo.Prog_ESwType_t.eUA_CBO_Bootloader18 | cVersioninfo.Prog_ESwType_t.eUA_CBO_Bootloader28)))
                            {
                                AddInfoText("Bootloader detected, but CBO incompatible!", true);
                                // Both outcomes set bConnectedCBO and the event so
                                // FvRunCommandLine stops waiting. On the incompatible one
                                // AddInfoText has already ended a command-line run with code 1,
                                // and in the window the start button stays disabled.
                                bConnectedCBO = true;
                                tCommandLineEvent.Set();
                            }
                            else
                            {
                                AddInfoText("Bootloader detected. Ready for Update!", false);
                                // Start becomes available only for a compatible bootloader;
                                // FvStartUpdate then runs the direct worker.
                                FvUpdateControl(cmdUpdateDirect, true, "Start Update");
                                bConnectedCBO = true;
                                tCommandLineEvent.Set();
                            }
                            break;
                        }
                        else //während endless-app ist BL-Info für Indirect-Update notwendig
                        {                            
                            cVersioninfo tVI = cVersioninfo.Parse(tMessage.aui8Values, 2);
                            //Doppelt, wegen Ladezeitpunkt => deshalb auch hier anzeigen
                            BeginInvoke(new UpdateVersionC(FvShowVersion), new object[] { tVI, EVersionType.eDevice, "BL" });

                            break;
                        }
                    }
                case cProtokollUABus.EAPIServiceIndication.BL_ERASE_FINISHED:
                    {
                        // Auto-reset: one waiter is released, and with no waiter the signal stays
                        // set until FeWaitForEraseCBO resets it.
                        CBOFlashErased.Set();
                        break;
                    }
            }
        }

        /// <summary>
        /// Moves from the client to the server port so the erase indication can arrive, waits up to
        /// 20 half-second steps (about 10 s), then returns to the client. A timeout is only
        /// reported as text; the method returns NoError unless a port fails to open.
        /// </summary>
        private cErrors.EErrors FeWaitForEraseCBO()
        {
            tConnectionUABusClient.tPort.vDisconnect();

            tBGWDirect.ReportProgress(0, "Erasing CBO Flash...");

            // Asynchronen Receive starten
            CBOFlashErased.Reset();

            // The event is reset before the server opens, so only an indication from this erase
            // counts.
            if (!tConnectionUABusServer.tPort.b1Connect())
            {
                return cErrors.EErrors.CannotConnect;
            }

            FvUpdateControl(cmdUpdateDirect, false, "Erasing...");

            // Warten auf BL_ERASE... service indication...

            int i32Seconds = 20;
            // The int user state sets the bar maximum to 20; each wait below sets the bar one step
            // lower.
            tBGWDirect.ReportProgress(i32Seconds, i32Seconds);

            bool bErased;
            do
            {
                // Each wait lasts up to 500 ms and ends early once the erase indication sets the
                // event.
                bErased = CBOFlashErased.WaitOne(500);
                i32Seconds--;
                tBGWDirect.ReportProgress(i32Seconds, null);
            }
            while (!bErased && (i32Seconds > 0));

            // Disconnect von Server-Schnittstelle, sonst Asserts wegen doch nicht sauber vorhandenem Server-Betrieb
            tConnectionUABusServer.tPort.vDisconnect();

            // Anpingen als Client...
            if (!tConnectionUABusClient.tPort.b1Connect())
            {
                return cErrors.EErrors.CannotConnect;
            }

            // A timeout only changes the message; flashing goes on after it.
            if (bErased)
            {
                tBGWDirect.ReportProgress(0, "Erase Complete");
            }
            else
            {
                tBGWDirect.ReportProgress(0, "Erase timed out!");
            }

            return cErrors.EErrors.NoError;
        }

        /// <summary>
        /// An empty strText leaves the text unchanged.
        /// </summary>
        private void FvUpdateControlHandler(Control ctrl, bool enabled, string strText)
        {
            ctrl.Enabled = enabled;
            if (strText != "")
            {
                // A text box is scrolled to its end so the latest info line stays visible.
                if (ctrl.GetType() == typeof(TextBox))
                {
                    ctrl.Text = strText;
                    ((TextBox)ctrl).SelectionStart = ((TextBox)ctrl).TextLength;
                    ((TextBox)ctrl).ScrollToCaret();
                }
                else if (ctrl.GetType() == typeof(ComboBox))
                {
                    // A combo box gets the text as an item first, so setting Text finds a matching
                    // entry.
                    if (!((ComboBox)ctrl).Items.Contains(strText))
                    {
                        ((ComboBox)ctrl).Items.Add(strText);
                    }
                    ctrl.Text = strText;
                }
                else
                {
                    ctrl.Text = strText;
                }
            }
        }

        /// <summary>
        /// From another thread this posts the change with BeginInvoke and returns at once, so it
        /// may apply after the caller's next steps; on the UI thread it applies immediately.
        /// </summary>
        private void FvUpdateControl(Control ctrl, bool enabled, string strText = "")
        {
            if (ctrl.InvokeRequired)
            {
                ctrl.BeginInvoke(new UpdateButtonHandler(FvUpdateControlHandler), ctrl, enabled, strText);
            }
            else
            {
                FvUpdateControlHandler(ctrl, enabled, strText);
            }
        }

        private delegate void UpdateButtonHandler(Control ctrl, bool enabled, string strText);

        /// <summary>
        /// Null clears a row to '(N/A)' with empty fields; otherwise version, customer, customer
        /// version and build number are shown as text.
        /// </summary>
        private void FvShowVersion(cVersioninfo sVI, EVersionType eType, string strDevice)
        {
            if (sVI != null)
            {
                FvShowVersion(sVI.tVersion.ToString(),
                              sVI.tCustomer.ToString(),
                              sVI.tCustomerVersion.ToString(),
                              sVI.ui16BuildNr.ToString(),
                              eType,
                              strDevice);
                // Keeps the last version shown, whatever its row.
                sVersioninfoGlobal = sVI;
            }
            else
            {
                FvShowVersion("(N/A)", "", "", "", eType, strDevice);
            }
        }

        private delegate void UpdateVersion(byte[] aui8Data, int offset, EVersionType eType);

        /// <summary>
        /// Signature used to post FvShowVersion from FvFrameReceivedAsync with BeginInvoke.
        /// </summary>
        private delegate void UpdateVersionC(cVersioninfo sVI, EVersionType eType, string strDevice);

        /// <summary>
        /// Parses version info at offset from raw bytes; null data clears the row.
        /// </summary>
        private void FvShowVersion(byte[] aui8Data, int offset, EVersionType eType, string strDevice)
        {
            cVersioninfo sVI = null;
            if (aui8Data != null)
            {
                sVI = cVersioninfo.Parse(aui8Data, offset);
            }
            FvShowVersion(sVI, eType, strDevice);
        }

        /// <summary>
        /// Fills the label row chosen by eType. In command-line mode the file rows and the first
        /// device row are echoed as 'File: ...' or 'Device: ...' with fields separated by '; '; the
        /// second device row and '(N/A)' rows are not.
        /// </summary>
        private void FvShowVersion(string strVersion, string strCustomer, string strCustomerVersion, string strBuildInfo, EVersionType eType, string strDevice)
        {
            if (bCommandLine && strVersion != "(N/A)")
            {
                if (eType == EVersionType.eFile)
                {
                    AddInfoText("File: " + strVersion + "; " +
                                           strCustomer + "; " +
                                           strCustomerVersion + "; " +
                                           strBuildInfo, false);
                }

                if (eType == EVersionType.eFile2)
                {
                    AddInfoText("File: " + strVersion + "; " +
                                           strCustomer + "; " +
                                           strCustomerVersion + "; " +
                                           strBuildInfo, false);
                }
                else if (eType == EVersionType.eDevice)
                {
                    AddInfoText("Device: " + strVersion + "; " +
                                             strCustomer + "; " +
                                             strCustomerVersion + "; " +
                                             strBuildInfo, false);
                }
            }

            Control ctrlVersion;
            Control ctrlCustomer;
            Control ctrlBuild;
            Control ctrlDevice;
            // eDevice2, and any value not named here, maps to the second device row.
            if (eType == EVersionType.eFile)
            {
                ctrlVersion = lblVersion;
                ctrlCustomer = lblCustomer;
                ctrlBuild = lblBuild;
                ctrlDevice = lblDev;
            }
            else if (eType == EVersionType.eFile2)
            {
                ctrlVersion = lblVersion2;
                ctrlCustomer = lblCustomer2;
                ctrlBuild = lblBuild2;
                ctrlDevice = lblDev2;
            }
            else if (eType == EVersionType.eDevice)
            {
                ctrlVersion = lblVersionAct;
                ctrlCustomer = lblCustomerAct;
                ctrlBuild = lblBuildAct;
                ctrlDevice = lblDevAct;
            }
            else
            {
                ctrlVersion = lblVersion2Act;
                ctrlCustomer = lblCustomer2Act;
                ctrlBuild = lblBuildAct2;
                ctrlDevice = lblDev2Act;
            }

            ctrlVersion.Text = strVersion;
            // Customer and customer version are joined without a separator.
            ctrlCustomer.Text = strCustomer + strCustomerVersion;
            ctrlBuild.Text = strBuildInfo;
            ctrlDevice.Text = strDevice;

            // Cleared rows are not logged, so the log lists only versions actually read.
            if (strVersion != "(N/A)")
            {
                LogText("Version: " + strDevice + " " + strVersion + " " + strCustomer + " " + strCustomerVersion + " " + strBuildInfo);
            }
        }

        /// <summary>
        /// Writes the CBO or BDM address range of the source hex as a binary; any other device
        /// writes nothing and returns NoError. A leftover file is removed first, its attributes
        /// reset so a read-only flag does not block the delete.
        /// </summary>
        private cErrors.EErrors FeExport(string strFilename, CFileInfo cDevice, string strSourceFile)
        {
            if (File.Exists(strFilename))
            {
                File.SetAttributes(strFilename, FileAttributes.Normal);
                File.Delete(strFilename);
            }

            if (cDevice.eDevice == EFile_t.EFileCBO || cDevice.eDevice == EFile_t.EFileBDM)
            {
                cHex tHexFile = new cHex(strSourceFile);

                bool bExported = tHexFile.ExportToBinary(strFilename, cDevice.ui32AddressMin, cDevice.ui32AddressMax);
                if (!bExported)
                {
                    return cErrors.EErrors.InvalidFileFormat;
                }
            }

            return cErrors.EErrors.NoError;
        }

        /// <summary>
        /// Checks that the file holds the records the device needs and shows their version info,
        /// setting strUpdateFile and sVI_FileVersion on success. All four version rows are cleared
        /// first, so a failure leaves them at '(N/A)'.
        /// </summary>
        private cErrors.EErrors FeReadFileVersion(string strFilename, EFile_t eDevice)
        {
            FvShowVersion(null, EVersionType.eFile, "");
            FvShowVersion(null, EVersionType.eFile2, "");
            FvShowVersion(null, EVersionType.eDevice, "");
            FvShowVersion(null, EVersionType.eDevice2, "");

            // A missing file also clears sVI_FileVersion, so a later bootloader check has nothing
            // to compare and is skipped.
            if (!File.Exists(strFilename))
            {
                sVI_FileVersion = null;
                return cErrors.EErrors.FileNotExist;
            }

            // SAVE ORIGINAL FILENAME HERE!
            strUpdateFile = strFilename;

            // A path that exists is stored even if a check below rejects its content; callers go
            // on only after NoError.
            switch (eDevice)
            {
                case EFile_t.EFileCBO_BDM_Package:
                    {
                        cHex tHex = new cHex(strFilename);
                        // A null block list is reported as InvalidFileFormat before any version
                        // check.
                        if (tHex.GetBlocks == null)
                        {
                            sVI_FileVersion = null;
                            return cErrors.EErrors.InvalidFileFormat;
                        }
                        // A package needs a record exactly at 0xA000_0100 for the CBO version and
                        // a program record below 0x1000_0000 for BDM, of which the last is taken;
                        // both hold their version info at byte 192.
                        cHex.cHexBlock tBlock1 = tHex.GetBlocks.Find(tOrder => tOrder.ui32Address == 0xA000_0100);
                        cHex.cHexBlock tBlock2 = tHex.GetBlocks.FindAll(tOrder => tOrder.ui32Address < 0x1000_0000).FindLast(tOrder => tOrder.eBlocktype == cHex.EBlockType.eProgram);
                        // A record at 0xA000_0000 must also be present with a nonzero byte among
                        // its first 256; otherwise the file counts as InvalidFirmware.
                        cHex.cHexBlock tBlocktmp = tHex.GetBlocks.Find(tOrder => tOrder.ui32Address == 0xA000_0000);

                        if ((tBlock1 != null) && (tBlock2 != null))
                        {
                            Boolean bFoundTemp = false;
                            if (tBlocktmp != null)
                            {
                                // Scans at most 256 bytes, or fewer for a shorter record, and
                                // stops at the first nonzero one.
                                for (int i = 0; i < 256 && i < tBlocktmp.aui8Data.Count(); i++)
                                {
                                    if (tBlocktmp.aui8Data[i] != 0) { bFoundTemp = true; break; };
                                }
                            }

                            if (!bFoundTemp)
                            {
                                sVI_FileVersion = null;
                                return cErrors.EErrors.InvalidFirmware;
                            }

                            cVersioninfo tVIFile1 = cVersioninfo.Parse(tBlock1.aui8Data, 192);

                            FvShowVersion(tVIFile1, EVersionType.eFile, "CBO");

                            // For a package the CBO version is the one kept for the compatibility
                            // checks.
                            sVI_FileVersion = tVIFile1;

                            cVersioninfo tVIFile2 = cVersioninfo.Parse(tBlock2.aui8Data, 192);
                            FvShowVersion(tVIFile2, EVersionType.eFile2, "BDM");
                        }
                        else
                        {
                            sVI_FileVersion = null;
                            return cErrors.EErrors.InvalidFirmware;
                        }
                        break;
                    }

                default:
                    {
                        cHex tHex = new cHex(strFilename);
                        if (tHex.GetBlocks == null)
                        {
                            sVI_FileVersion = null;
                            return cErrors.EErrors.InvalidFileFormat;
                        }
                        string strDevices = "???";
                        cHex.cHexBlock tBlock;

                        switch (eDevice)
                        {
                            case EFile_t.EFileCBO:
                                strDevices = "CBO";
                                // A single CBO file needs the same two records as the package's
                                // CBO part.
                                tBlock = tHex.GetBlocks.Find(tOrder => (tOrder.ui32Address == 0xA000_0100));
                                cHex.cHexBlock tBlock_Temp = tHex.GetBlocks.Find(tOrder => tOrder.ui32Address == 0xA000_0000);
                                Boolean bFoundTemp = false;
                                if (tBlock_Temp != null)
                                {
                                    for (int i = 0; i < 256; i++)
                                    {
                                        if (tBlock_Temp.aui8Data[i] != 0) { bFoundTemp = true; break; };
                                    }
                                }

                                if (!bFoundTemp)
                                {
                                    sVI_FileVersion = null;
                                    return cErrors.EErrors.InvalidFirmware;
                                }
                                break;
                            case EFile_t.EFileBDM:
                                strDevices = "BDM";
                                // A BDM file takes the last program record below 0x1000_0000, as
                                // the package does.
                                tBlock = tHex.GetBlocks.FindAll(tOrder => tOrder.ui32Address < 0x1000_0000).FindLast(tOrder => tOrder.eBlocktype == cHex.EBlockType.eProgram);
                                break;
                            default:
                                tBlock = null;
                                break;
                        }

                        // With no version record found, the file counts as InvalidFirmware.
                        if (tBlock != null)
                        {
                            cVersioninfo tVIFile = cVersioninfo.Parse(tBlock.aui8Data, 192);
                            FvShowVersion(tVIFile, EVersionType.eFile, strDevices);
                            sVI_FileVersion = tVIFile;
                        }
                        else
                        {
                            sVI_FileVersion = null;
                            return cErrors.EErrors.InvalidFirmware;
                        }
                        break;
                    }
            }
            return cErrors.EErrors.NoError;
        }

        /// <summary>
        /// Callback for tDownloadFile: forwards the value as the bar position to whichever worker
        /// is running, checking the direct one first; the text argument is not used.
        /// </summary>
        private void FvRefreshProgressBar(String str, int i32Value)
        {
            if (tBGWDirect.IsBusy)
            {
                tBGWDirect.ReportProgress(i32Value, null);
            }
            else if (tBGWIndirect.IsBusy)
            {
                tBGWIndirect.ReportProgress(i32Value, null);
            }
        }

        /// <summary>
        /// Queries version info for type number 0x0000_0040 and parses it from byte 0; a failed
        /// query gives null while the method still returns NoError.
        /// </summary>
        private cErrors.EErrors FeUABusReadBLVersion(ref cVersioninfo sVI)
        {
            cDratarelMessage tMessage;
            cErrors.EErrors eError = cErrors.EErrors.NoError;

            tMessage = tConnectionUABusClient.tGetVersionInfo(0xFF, 0, 0x0000_0040);

            if (tMessage.b1Success)
            {
                sVI = cVersioninfo.Parse(tMessage.aui8Values, 0);
            }
            else
            {
                sVI = null;
            }

            return eError;
        }

        /// <summary>
        /// Decides whether Indirect is offered, from two single-object reads; either test passing
        /// is enough. Each test uses bits 8 to 15 of the returned value: 0x0000_1B05 gives (0x1B05
        /// &amp; 0xFF00) &gt;&gt; 8 = 0x1B, which passes the first test, and 0x0000_0300 gives
        /// 0x03, which passes the second. A failed read skips its test.
        /// </summary>
        private bool FbIsFlashAvailable()
        {
            cDratarelMessage tMessage;
            tMessage = tConnectionUABusClient.tReadSingleObject(0xFF, 0x3908, 0x13, 0, 1, 1000, false);
            if (tMessage.b1Success)
            {
                uint ui32ConfigByteA = (cConvert.ui32BytesToUInt(tMessage.aui8Values, 0) & 0x0000_FF00) >> 8;
                if (ui32ConfigByteA < 0x1c) //for indirect update to Endless App, please erase before
                {
                    return true;
                }
            }

            // Check Comagent
            tMessage = tConnectionUABusClient.tReadSingleObject(0xFF, 0x3908, 0x14, 0, 1, 1000, false);
            if (tMessage.b1Success)
            {
                uint ui32DeviceIdentification = (cConvert.ui32BytesToUInt(tMessage.aui8Values, 0) & 0x0000_FF00) >> 8;
                if (ui32DeviceIdentification == 0x03) //0x03 CCCA
                {
                    return true;
                }
            }
            // Both reads failing, or neither value passing, leaves Indirect off the list.
            return false;
        }

        /// <summary>
        /// Reads the device versions into the device rows: for a package the BDM version goes to
        /// the second row and the CBO one to the first; otherwise the second row is cleared. A
        /// failed read only shows '(N/A)'; the one error returned is DeviceIncompatible, for a CBO
        /// or package whose software type differs from sVI_FileVersion's.
        /// </summary>
        private cErrors.EErrors FeUABusReadAndShowVersion(CFileInfo cDevice)
        {
            cDratarelMessage tMessage;
            cErrors.EErrors eError = cErrors.EErrors.NoError;

            if (cDevice.eDevice == EFile_t.EFileCBO_BDM_Package)
            {
                //Read BDM first
                CFileInfo tDevice;
                // The package case asks twice, BDM first, each with its own entry's device type
                // number.
                tDevice = lcDeviceInfos.Find(x => x.eDevice == EFile_t.EFileBDM);
                tMessage = tConnectionUABusClient.tGetVersionInfo(0xFF, 0, tDevice.ui32DeviceTypeNr);
                if (tMessage.b1Success)
                {
                    cVersioninfo sVI = cVersioninfo.Parse(tMessage.aui8Values, 0);
                    FvShowVersion(sVI, EVersionType.eDevice2, "BDM");
                }
                else
                {
                    FvShowVersion(null, EVersionType.eDevice2, "");
                }

                //CBO
                {
                    CFileInfo tDevice2 = lcDeviceInfos.Find(x => x.eDevice == EFile_t.EFileCBO);
                    tMessage = tConnectionUABusClient.tGetVersionInfo(0xFF, 0, tDevice2.ui32DeviceTypeNr);
                }
            }
            else
            {
                FvShowVersion(null, EVersionType.eDevice2, "");
                tMessage = tConnectionUABusClient.tGetVersionInfo(0xFF, 0, cDevice.ui32DeviceTypeNr);
            }

            // From here tMessage holds the CBO answer for a package, or the single device's
            // answer.
            if (tMessage.b1Success)
            {
                // The label reads BDM only for a BDM update; a package shows CBO in the first row.
                string device = "CBO";
                if (cDevice.eDevice == EFile_t.EFileBDM)
                {
                    device = "BDM";
                }

                cVersioninfo sVI = cVersioninfo.Parse(tMessage.aui8Values, 0);
                FvShowVersion(sVI, EVersionType.eDevice, device);

                if (cDevice.eDevice == EFile_t.EFileCBO || cDevice.eDevice == EFile_t.EFileCBO_BDM_Package)
                {
                    if ((sVI_FileVersion != null) && (sVI.eSWType != sVI_FileVersion.eSWType))
                    {
                        eError = cErrors.EErrors.DeviceIncompatible;
                    }
                }
            }
            else
            {
                FvShowVersion(null, EVersionType.eDevice, "");
            }

            return eError;
        }

        /// <summary>
        /// Appends a message to the info box and, for whole lines, to the log, where errors get an
        /// 'Error: ' prefix. In command-line mode it also writes to the console, and an error is
        /// printed there and ends the process with code 1 before the box is touched. bNewLine false
        /// appends without a line break and skips the log, as used for progress dots.
        /// </summary>
        private void AddInfoText(string strText, bool bIsError, bool bNewLine = true)
        {
            string oldText = txtInfo.Text;
            string text;

            if (bNewLine)
            {
                string strTextLine = strText;
                if (bIsError)
                {
                    strTextLine = "Error: " + strTextLine;
                }
                LogText(strTextLine);
            }

            if (bCommandLine)
            {
                if (bIsError)
                {
                    Console.WriteLine(strText);
                    Environment.ExitCode = 1;
                    // Exiting here means no code after an error report runs in command-line mode.
                    Environment.Exit(1);
                }
                else
                {
                    if (bNewLine)
                    {
                        Console.WriteLine(strText);
                    }
                    else
                    {
                        Console.Write(strText);
                    }
                }
            }

            // An empty box takes the text without a leading line break.
            if (oldText == "")
            {
                text = strText;
            }
            else
            {
                if (bNewLine)
                {
                    text = oldText + "\r\n" + strText;
                }
                else
                {
                    text = oldText + strText;
                }
            }
            // The whole new text goes through FvUpdateControl, which scrolls the box to its end.
            FvUpdateControl(txtInfo, true, text);
        }

        /// <summary>
        /// The log file is opened, appended and closed per line, so every line is on disk even if
        /// the process exits right after.
        /// </summary>
        private void LogText(string strText)
        {
            DateTime tNow = DateTime.Now;
            // The log file sits next to the executable and is opened in append mode.
            using (StreamWriter file = new StreamWriter(Path.Combine(Application.StartupPath, "DratarelUpdate.log"), true))
            {
                string strTimeWithMs = tNow.ToString("yyyy-MM-dd HH:mmm:ss.fff");
                string strPrint = strTimeWithMs + " " + strText;
                file.WriteLine(strPrint);
                file.Flush();
            }
        }

        /// <summary>
        /// Resolves the chosen adapter's IP address through the cWindows helpers and shows it; the
        /// adapter box stays hidden in this form.
        /// </summary>
        private void cboLANAdapter_SelectedIndexChanged(object sender, EventArgs e)
        {
            strLocalIPAddress = cWindows.strGetIPAddressFromLANAdapter(cWindows.tGetLANAdapterByName(cboLANAdapter.Text));
            lblLocalIP.Text = strLocalIPAddress;
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Disposed with the form when not null.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        private System.Windows.Forms.ComboBox cboComPorts;
        private System.Windows.Forms.Button cmdConnect;
        private System.Windows.Forms.Button cmdUpdateDirect;
        private System.Windows.Forms.ProgressBar prgProgress;
        private System.Windows.Forms.ComboBox cboDevice;
        private System.Windows.Forms.TextBox txtFileName;
        private System.Windows.Forms.Label lblDevice;
        private System.Windows.Forms.Label lblFileVersion;
        private System.Windows.Forms.Label lblVersion;
        private System.Windows.Forms.Label lblComPort;
        private System.Windows.Forms.Label lblUpdateType;
        private System.Windows.Forms.Label lblVersionAct;
        private System.Windows.Forms.Label lblCustomer;
        private System.Windows.Forms.Label lblInfoVersion;
        private System.Windows.Forms.Label lblCustomerAct;
        private System.Windows.Forms.PictureBox pictureBox;
        private System.Windows.Forms.GroupBox grpMain;
        private System.Windows.Forms.Label lblCustomer2Act;
        private System.Windows.Forms.Label lblVersion2Act;
        private System.Windows.Forms.Label lblCustomer2;
        private System.Windows.Forms.Label lblVersion2;
        private System.Windows.Forms.TextBox txtInfo;
        private System.Windows.Forms.GroupBox grpInfo;
        private System.Windows.Forms.GroupBox grpVersion;
        private System.Windows.Forms.Button cmdSelect;
        private System.Windows.Forms.ComboBox cboTypeOfUpdate;
        private System.Windows.Forms.Label lblProgress;
        private System.Windows.Forms.Label lblBuildAct2;
        private System.Windows.Forms.Label lblBuildAct;
        private System.Windows.Forms.Label lblBuild2;
        private System.Windows.Forms.Label lblBuild;
        private System.Windows.Forms.ComboBox cboLANAdapter;
        private System.Windows.Forms.Label lblLAN;
        private System.Windows.Forms.Label lblLocalIP;
        private System.Windows.Forms.StatusStrip stsStatus;
        private System.Windows.Forms.ToolStripStatusLabel tsVersion;
        private System.Windows.Forms.Label lblDev2Act;
        private System.Windows.Forms.Label lblDevAct;
        private System.Windows.Forms.Label lblDev2;
        private System.Windows.Forms.Label lblDev;

        /// <summary>
        /// Releases the components container, when one exists, before the base form cleanup.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Creates and lays out all controls and wires their events, including frmMain_Load; the
        /// start button and the LAN controls start disabled, and the build and device-name labels
        /// start hidden.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmMain));
            this.cboComPorts = new System.Windows.Forms.ComboBox();
            this.cmdConnect = new System.Windows.Forms.Button();
            this.cmdUpdateDirect = new System.Windows.Forms.Button();
            this.prgProgress = new System.Windows.Forms.ProgressBar();
            this.cboDevice = new System.Windows.Forms.ComboBox();
            this.txtFileName = new System.Windows.Forms.TextBox();
            this.lblDevice = new System.Windows.Forms.Label();
            this.lblFileVersion = new System.Windows.Forms.Label();
            this.lblVersion = new System.Windows.Forms.Label();
            this.lblComPort = new System.Windows.Forms.Label();
            this.lblUpdateType = new System.Windows.Forms.Label();
            this.lblVersionAct = new System.Windows.Forms.Label();
            this.lblCustomer = new System.Windows.Forms.Label();
            this.lblInfoVersion = new System.Windows.Forms.Label();
            this.lblCustomerAct = new System.Windows.Forms.Label();
            this.grpMain = new System.Windows.Forms.GroupBox();
            this.lblLocalIP = new System.Windows.Forms.Label();
            this.cboLANAdapter = new System.Windows.Forms.ComboBox();
            this.lblLAN = new System.Windows.Forms.Label();
            this.cboTypeOfUpdate = new System.Windows.Forms.ComboBox();
            this.cmdSelect = new System.Windows.Forms.Button();
            this.lblCustomer2Act = new System.Windows.Forms.Label();
            this.lblVersion2Act = new System.Windows.Forms.Label();
            this.lblCustomer2 = new System.Windows.Forms.Label();
            this.lblVersion2 = new System.Windows.Forms.Label();
            this.pictureBox = new System.Windows.Forms.PictureBox();
            this.txtInfo = new System.Windows.Forms.TextBox();
            this.grpInfo = new System.Windows.Forms.GroupBox();
            this.lblProgress = new System.Windows.Forms.Label();
            this.grpVersion = new System.Windows.Forms.GroupBox();
            this.lblBuildAct2 = new System.Windows.Forms.Label();
            this.lblBuildAct = new System.Windows.Forms.Label();
            this.lblBuild2 = new System.Windows.Forms.Label();
            this.lblBuild = new System.Windows.Forms.Label();
            this.stsStatus = new System.Windows.Forms.StatusStrip();
            this.tsVersion = new System.Windows.Forms.ToolStripStatusLabel();
            this.lblDev = new System.Windows.Forms.Label();
            this.lblDev2 = new System.Windows.Forms.Label();
            this.lblDevAct = new System.Windows.Forms.Label();
            this.lblDev2Act = new System.Windows.Forms.Label();
            this.grpMain.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox)).BeginInit();
            this.grpInfo.SuspendLayout();
            this.grpVersion.SuspendLayout();
            this.stsStatus.SuspendLayout();
            this.SuspendLayout();
            // 
            // cboComPorts
            // 
            this.cboComPorts.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.cboComPorts.FormattingEnabled = true;
            this.cboComPorts.Location = new System.Drawing.Point(175, 44);
            this.cboComPorts.Name = "cboComPorts";
            this.cboComPorts.Size = new System.Drawing.Size(123, 21);
            this.cboComPorts.TabIndex = 0;
            // 
            // cmdConnect
            // 
            this.cmdConnect.Location = new System.Drawing.Point(306, 44);
            this.cmdConnect.Name = "cmdConnect";
            this.cmdConnect.Size = new System.Drawing.Size(89, 21);
            this.cmdConnect.TabIndex = 1;
            this.cmdConnect.Text = "Connect";
            this.cmdConnect.UseVisualStyleBackColor = true;
            this.cmdConnect.Click += new System.EventHandler(this.cmdConnect_Click);
            // 
            // cmdUpdateDirect
            // 
            this.cmdUpdateDirect.Enabled = false;
            this.cmdUpdateDirect.Location = new System.Drawing.Point(306, 96);
            this.cmdUpdateDirect.Name = "cmdUpdateDirect";
            this.cmdUpdateDirect.Size = new System.Drawing.Size(89, 21);
            this.cmdUpdateDirect.TabIndex = 3;
            this.cmdUpdateDirect.Text = "Update";
            this.cmdUpdateDirect.UseVisualStyleBackColor = true;
            this.cmdUpdateDirect.Click += new System.EventHandler(this.cmdUpdateDirect_Click);
            // 
            // prgProgress
            // 
            this.prgProgress.Location = new System.Drawing.Point(6, 21);
            this.prgProgress.Margin = new System.Windows.Forms.Padding(2);
            this.prgProgress.Name = "prgProgress";
            this.prgProgress.Size = new System.Drawing.Size(644, 21);
            this.prgProgress.TabIndex = 4;
            // 
            // cboDevice
            // 
            this.cboDevice.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboDevice.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.cboDevice.FormattingEnabled = true;
            this.cboDevice.IntegralHeight = false;
            this.cboDevice.Location = new System.Drawing.Point(175, 18);
            this.cboDevice.Name = "cboDevice";
            this.cboDevice.Size = new System.Drawing.Size(123, 21);
            this.cboDevice.TabIndex = 6;
            this.cboDevice.SelectedIndexChanged += new System.EventHandler(this.cboDevice_SelectedIndexChanged);
            // 
            // txtFileName
            // 
            this.txtFileName.Location = new System.Drawing.Point(8, 18);
            this.txtFileName.Margin = new System.Windows.Forms.Padding(2);
            this.txtFileName.Multiline = true;
            this.txtFileName.Name = "txtFileName";
            this.txtFileName.ReadOnly = true;
            this.txtFileName.Size = new System.Drawing.Size(255, 52);
            this.txtFileName.TabIndex = 7;
            // 
            // lblDevice
            // 
            this.lblDevice.AutoSize = true;
            this.lblDevice.Location = new System.Drawing.Point(8, 21);
            this.lblDevice.Name = "lblDevice";
            this.lblDevice.Size = new System.Drawing.Size(162, 13);
            this.lblDevice.TabIndex = 12;
            this.lblDevice.Text = "1. Choose Component to Update";
            // 
            // lblFileVersion
            // 
            this.lblFileVersion.AutoSize = true;
            this.lblFileVersion.Location = new System.Drawing.Point(6, 72);
            this.lblFileVersion.Name = "lblFileVersion";
            this.lblFileVersion.Size = new System.Drawing.Size(26, 13);
            this.lblFileVersion.TabIndex = 15;
            this.lblFileVersion.Text = "File:";
            // 
            // lblVersion
            // 
            this.lblVersion.AutoSize = true;
            this.lblVersion.Location = new System.Drawing.Point(91, 72);
            this.lblVersion.Name = "lblVersion";
            this.lblVersion.Size = new System.Drawing.Size(34, 13);
            this.lblVersion.TabIndex = 18;
            this.lblVersion.Text = "X.X.X";
            // 
            // lblComPort
            // 
            this.lblComPort.AutoSize = true;
            this.lblComPort.Location = new System.Drawing.Point(8, 47);
            this.lblComPort.Name = "lblComPort";
            this.lblComPort.Size = new System.Drawing.Size(108, 13);
            this.lblComPort.TabIndex = 21;
            this.lblComPort.Text = "2. Connect to Device";
            // 
            // lblUpdateType
            // 
            this.lblUpdateType.AutoSize = true;
            this.lblUpdateType.Location = new System.Drawing.Point(8, 99);
            this.lblUpdateType.Name = "lblUpdateType";
            this.lblUpdateType.Size = new System.Drawing.Size(120, 13);
            this.lblUpdateType.TabIndex = 22;
            this.lblUpdateType.Text = "4. Choose Update Type";
            // 
            // lblVersionAct
            // 
            this.lblVersionAct.AutoSize = true;
            this.lblVersionAct.Location = new System.Drawing.Point(91, 101);
            this.lblVersionAct.Name = "lblVersionAct";
            this.lblVersionAct.Size = new System.Drawing.Size(34, 13);
            this.lblVersionAct.TabIndex = 26;
            this.lblVersionAct.Text = "X.X.X";
            // 
            // lblCustomer
            // 
            this.lblCustomer.AutoSize = true;
            this.lblCustomer.Location = new System.Drawing.Point(150, 72);
            this.lblCustomer.Name = "lblCustomer";
            this.lblCustomer.Size = new System.Drawing.Size(34, 13);
            this.lblCustomer.TabIndex = 30;
            this.lblCustomer.Text = "X.X.X";
            // 
            // lblInfoVersion
            // 
            this.lblInfoVersion.AutoSize = true;
            this.lblInfoVersion.Location = new System.Drawing.Point(6, 101);
            this.lblInfoVersion.Name = "lblInfoVersion";
            this.lblInfoVersion.Size = new System.Drawing.Size(46, 13);
            this.lblInfoVersion.TabIndex = 31;
            this.lblInfoVersion.Text = "Inverter:";
            // 
            // lblCustomerAct
            // 
            this.lblCustomerAct.AutoSize = true;
            this.lblCustomerAct.Location = new System.Drawing.Point(150, 101);
            this.lblCustomerAct.Name = "lblCustomerAct";
            this.lblCustomerAct.Size = new System.Drawing.Size(34, 13);
            this.lblCustomerAct.TabIndex = 33;
            this.lblCustomerAct.Text = "X.X.X";
            // 
            // grpMain
            // 
            this.grpMain.Controls.Add(this.lblLocalIP);
            this.grpMain.Controls.Add(this.cboLANAdapter);
            this.grpMain.Controls.Add(this.lblLAN);
            this.grpMain.Controls.Add(this.cboTypeOfUpdate);
            this.grpMain.Controls.Add(this.cmdSelect);
            this.grpMain.Controls.Add(this.lblDevice);
            this.grpMain.Controls.Add(this.cboComPorts);
            this.grpMain.Controls.Add(this.cmdConnect);
            this.grpMain.Controls.Add(this.cmdUpdateDirect);
            this.grpMain.Controls.Add(this.cboDevice);
            this.grpMain.Controls.Add(this.lblUpdateType);
            this.grpMain.Controls.Add(this.lblComPort);
            this.grpMain.Location = new System.Drawing.Point(12, 72);
            this.grpMain.Name = "grpMain";
            this.grpMain.Size = new System.Drawing.Size(407, 133);
            this.grpMain.TabIndex = 35;
            this.grpMain.TabStop = false;
            this.grpMain.Text = "Update Process";
            // 
            // lblLocalIP
            // 
            this.lblLocalIP.AutoSize = true;
            this.lblLocalIP.Enabled = false;
            this.lblLocalIP.Location = new System.Drawing.Point(310, 73);
            this.lblLocalIP.Name = "lblLocalIP";
            this.lblLocalIP.Size = new System.Drawing.Size(0, 13);
            this.lblLocalIP.TabIndex = 27;
            // 
            // cboLANAdapter
            // 
            this.cboLANAdapter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboLANAdapter.Enabled = false;
            this.cboLANAdapter.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.cboLANAdapter.FormattingEnabled = true;
            this.cboLANAdapter.IntegralHeight = false;
            this.cboLANAdapter.Location = new System.Drawing.Point(175, 70);
            this.cboLANAdapter.Name = "cboLANAdapter";
            this.cboLANAdapter.Size = new System.Drawing.Size(123, 21);
            this.cboLANAdapter.TabIndex = 26;
            this.cboLANAdapter.SelectedIndexChanged += new System.EventHandler(this.cboLANAdapter_SelectedIndexChanged);
            // 
            // lblLAN
            // 
            this.lblLAN.AutoSize = true;
            this.lblLAN.Enabled = false;
            this.lblLAN.Location = new System.Drawing.Point(8, 73);
            this.lblLAN.Name = "lblLAN";
            this.lblLAN.Size = new System.Drawing.Size(119, 13);
            this.lblLAN.TabIndex = 25;
            this.lblLAN.Text = "3. Choose LAN Adapter";
            // 
            // cboTypeOfUpdate
            // 
            this.cboTypeOfUpdate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboTypeOfUpdate.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.cboTypeOfUpdate.FormattingEnabled = true;
            this.cboTypeOfUpdate.IntegralHeight = false;
            this.cboTypeOfUpdate.Location = new System.Drawing.Point(175, 96);
            this.cboTypeOfUpdate.Name = "cboTypeOfUpdate";
            this.cboTypeOfUpdate.Size = new System.Drawing.Size(123, 21);
            this.cboTypeOfUpdate.TabIndex = 24;
            // 
            // cmdSelect
            // 
            this.cmdSelect.Location = new System.Drawing.Point(306, 18);
            this.cmdSelect.Name = "cmdSelect";
            this.cmdSelect.Size = new System.Drawing.Size(89, 21);
            this.cmdSelect.TabIndex = 23;
            this.cmdSelect.Text = "Browse";
            this.cmdSelect.UseVisualStyleBackColor = true;
            this.cmdSelect.Click += new System.EventHandler(this.cmdSelect_Click);
            // 
            // lblCustomer2Act
            // 
            this.lblCustomer2Act.AutoSize = true;
            this.lblCustomer2Act.Location = new System.Drawing.Point(150, 114);
            this.lblCustomer2Act.Name = "lblCustomer2Act";
            this.lblCustomer2Act.Size = new System.Drawing.Size(34, 13);
            this.lblCustomer2Act.TabIndex = 37;
            this.lblCustomer2Act.Text = "X.X.X";
            // 
            // lblVersion2Act
            // 
            this.lblVersion2Act.AutoSize = true;
            this.lblVersion2Act.Location = new System.Drawing.Point(91, 114);
            this.lblVersion2Act.Name = "lblVersion2Act";
            this.lblVersion2Act.Size = new System.Drawing.Size(34, 13);
            this.lblVersion2Act.TabIndex = 36;
            this.lblVersion2Act.Text = "X.X.X";
            // 
            // lblCustomer2
            // 
            this.lblCustomer2.AutoSize = true;
            this.lblCustomer2.Location = new System.Drawing.Point(150, 85);
            this.lblCustomer2.Name = "lblCustomer2";
            this.lblCustomer2.Size = new System.Drawing.Size(34, 13);
            this.lblCustomer2.TabIndex = 35;
            this.lblCustomer2.Text = "X.X.X";
            // 
            // lblVersion2
            // 
            this.lblVersion2.AutoSize = true;
            this.lblVersion2.Location = new System.Drawing.Point(91, 85);
            this.lblVersion2.Name = "lblVersion2";
            this.lblVersion2.Size = new System.Drawing.Size(34, 13);
            this.lblVersion2.TabIndex = 34;
            this.lblVersion2.Text = "X.X.X";
            // 
            // pictureBox
            // 
            this.pictureBox.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None;
            this.pictureBox.Image = ((System.Drawing.Image)(resources.GetObject("pictureBox.Image")));
            this.pictureBox.Location = new System.Drawing.Point(499, 12);
            this.pictureBox.Name = "pictureBox";
            this.pictureBox.Size = new System.Drawing.Size(199, 55);
            this.pictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.pictureBox.TabIndex = 34;
            this.pictureBox.TabStop = false;
            // 
            // txtInfo
            // 
            this.txtInfo.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.txtInfo.Location = new System.Drawing.Point(6, 47);
            this.txtInfo.Multiline = true;
            this.txtInfo.Name = "txtInfo";
            this.txtInfo.ReadOnly = true;
            this.txtInfo.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.txtInfo.Size = new System.Drawing.Size(671, 112);
            this.txtInfo.TabIndex = 38;
            // 
            // grpInfo
            // 
            this.grpInfo.Controls.Add(this.lblProgress);
            this.grpInfo.Controls.Add(this.txtInfo);
            this.grpInfo.Controls.Add(this.prgProgress);
            this.grpInfo.Location = new System.Drawing.Point(12, 211);
            this.grpInfo.Name = "grpInfo";
            this.grpInfo.Size = new System.Drawing.Size(686, 165);
            this.grpInfo.TabIndex = 39;
            this.grpInfo.TabStop = false;
            this.grpInfo.Text = "Information";
            // 
            // lblProgress
            // 
            this.lblProgress.AutoSize = true;
            this.lblProgress.Location = new System.Drawing.Point(655, 25);
            this.lblProgress.Name = "lblProgress";
            this.lblProgress.Size = new System.Drawing.Size(21, 13);
            this.lblProgress.TabIndex = 39;
            this.lblProgress.Text = "0%";
            // 
            // grpVersion
            // 
            this.grpVersion.Controls.Add(this.lblDev2Act);
            this.grpVersion.Controls.Add(this.lblDevAct);
            this.grpVersion.Controls.Add(this.lblDev2);
            this.grpVersion.Controls.Add(this.lblDev);
            this.grpVersion.Controls.Add(this.lblBuildAct2);
            this.grpVersion.Controls.Add(this.lblBuildAct);
            this.grpVersion.Controls.Add(this.lblBuild2);
            this.grpVersion.Controls.Add(this.lblBuild);
            this.grpVersion.Controls.Add(this.lblCustomer2Act);
            this.grpVersion.Controls.Add(this.lblVersion2);
            this.grpVersion.Controls.Add(this.lblVersion2Act);
            this.grpVersion.Controls.Add(this.lblVersion);
            this.grpVersion.Controls.Add(this.lblCustomer2);
            this.grpVersion.Controls.Add(this.lblFileVersion);
            this.grpVersion.Controls.Add(this.lblCustomerAct);
            this.grpVersion.Controls.Add(this.txtFileName);
            this.grpVersion.Controls.Add(this.lblCustomer);
            this.grpVersion.Controls.Add(this.lblInfoVersion);
            this.grpVersion.Controls.Add(this.lblVersionAct);
            this.grpVersion.Location = new System.Drawing.Point(425, 73);
            this.grpVersion.Name = "grpVersion";
            this.grpVersion.Size = new System.Drawing.Size(273, 132);
            this.grpVersion.TabIndex = 40;
            this.grpVersion.TabStop = false;
            this.grpVersion.Text = "File Information";
            // 
            // lblBuildAct2
            // 
            this.lblBuildAct2.AutoSize = true;
            this.lblBuildAct2.Location = new System.Drawing.Point(228, 114);
            this.lblBuildAct2.Name = "lblBuildAct2";
            this.lblBuildAct2.Size = new System.Drawing.Size(34, 13);
            this.lblBuildAct2.TabIndex = 41;
            this.lblBuildAct2.Text = "X.X.X";
            this.lblBuildAct2.Visible = false;
            // 
            // lblBuildAct
            // 
            this.lblBuildAct.AutoSize = true;
            this.lblBuildAct.Location = new System.Drawing.Point(228, 101);
            this.lblBuildAct.Name = "lblBuildAct";
            this.lblBuildAct.Size = new System.Drawing.Size(34, 13);
            this.lblBuildAct.TabIndex = 40;
            this.lblBuildAct.Text = "X.X.X";
            this.lblBuildAct.Visible = false;
            // 
            // lblBuild2
            // 
            this.lblBuild2.AutoSize = true;
            this.lblBuild2.Location = new System.Drawing.Point(228, 85);
            this.lblBuild2.Name = "lblBuild2";
            this.lblBuild2.Size = new System.Drawing.Size(34, 13);
            this.lblBuild2.TabIndex = 39;
            this.lblBuild2.Text = "X.X.X";
            this.lblBuild2.Visible = false;
            // 
            // lblBuild
            // 
            this.lblBuild.AutoSize = true;
            this.lblBuild.Location = new System.Drawing.Point(228, 72);
            this.lblBuild.Name = "lblBuild";
            this.lblBuild.Size = new System.Drawing.Size(34, 13);
            this.lblBuild.TabIndex = 38;
            this.lblBuild.Text = "X.X.X";
            this.lblBuild.Visible = false;
            // 
            // stsStatus
            // 
            this.stsStatus.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.tsVersion});
            this.stsStatus.Location = new System.Drawing.Point(0, 370);
            this.stsStatus.Name = "stsStatus";
            this.stsStatus.Size = new System.Drawing.Size(710, 22);
            this.stsStatus.TabIndex = 41;
            this.stsStatus.Text = "statusStrip1";
            // 
            // tsVersion
            // 
            this.tsVersion.Name = "tsVersion";
            this.tsVersion.Size = new System.Drawing.Size(45, 17);
            this.tsVersion.Text = "Version";
            // 
            // lblDev
            // 
            this.lblDev.AutoSize = true;
            this.lblDev.Location = new System.Drawing.Point(53, 72);
            this.lblDev.Name = "lblDev";
            this.lblDev.Size = new System.Drawing.Size(28, 13);
            this.lblDev.TabIndex = 42;
            this.lblDev.Text = "FCU";
            this.lblDev.Visible = false;
            // 
            // lblDev2
            // 
            this.lblDev2.AutoSize = true;
            this.lblDev2.Location = new System.Drawing.Point(53, 85);
            this.lblDev2.Name = "lblDev2";
            this.lblDev2.Size = new System.Drawing.Size(28, 13);
            this.lblDev2.TabIndex = 43;
            this.lblDev2.Text = "FCU";
            this.lblDev2.Visible = false;
            // 
            // lblDevAct
            // 
            this.lblDevAct.AutoSize = true;
            this.lblDevAct.Location = new System.Drawing.Point(53, 101);
            this.lblDevAct.Name = "lblDevAct";
            this.lblDevAct.Size = new System.Drawing.Size(28, 13);
            this.lblDevAct.TabIndex = 44;
            this.lblDevAct.Text = "FCU";
            this.lblDevAct.Visible = false;
            // 
            // lblDev2Act
            // 
            this.lblDev2Act.AutoSize = true;
            this.lblDev2Act.Location = new System.Drawing.Point(53, 114);
            this.lblDev2Act.Name = "lblDev2Act";
            this.lblDev2Act.Size = new System.Drawing.Size(28, 13);
            this.lblDev2Act.TabIndex = 45;
            this.lblDev2Act.Text = "FCU";
            this.lblDev2Act.Visible = false;
            // 
            // frmMain
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.ClientSize = new System.Drawing.Size(710, 392);
            this.Controls.Add(this.stsStatus);
            this.Controls.Add(this.grpVersion);
            this.Controls.Add(this.grpInfo);
            this.Controls.Add(this.grpMain);
            this.Controls.Add(this.pictureBox);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow;
            this.MaximizeBox = false;
            this.Name = "frmMain";
            this.Text = "Dratarel Update Manager (Copyright Example Drives 2024)";
            this.Load += new System.EventHandler(this.frmMain_Load);
            this.grpMain.ResumeLayout(false);
            this.grpMain.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox)).EndInit();
            this.grpInfo.ResumeLayout(false);
            this.grpInfo.PerformLayout();
            this.grpVersion.ResumeLayout(false);
            this.grpVersion.PerformLayout();
            this.stsStatus.ResumeLayout(false);
            this.stsStatus.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion
    }
}
