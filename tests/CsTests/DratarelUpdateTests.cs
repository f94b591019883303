using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using DorviMex.Connection;
using DorviMex.Port;
using DorviMex.Protokoll;
using DratarelUpdate;
using HelperFunctions.Hex;
using Xunit;
using static CsTests.DratarelUpdateTests;

namespace CsTests
{
    /// <summary>
    /// Runs stubs/rs485device/rs485device.py with its store in a folder of its own and its pty
    /// linked as COM&lt;n&gt; in the working folder, where DratarelUpdate opens a port named COM...
    /// </summary>
    public sealed class DratarelDevice : IDisposable
    {
        /// <summary>
        /// A GUID-named folder keeps each device's store apart from the stores of other tests.
        /// </summary>
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "dratarel" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// A relative name of the form "COM" plus eight hex digits; the link is made at its full
        /// path in the working folder, and Dispose deletes it by the same relative name.
        /// </summary>
        public readonly string Port = "COM" + Guid.NewGuid().ToString("N").Substring(0, 8);
        private readonly Process _process;

        public DratarelDevice(string options)
        {
            Directory.CreateDirectory(Folder);
            // The options are appended last, so each test adds its own device behaviour to the
            // fixed link, store and time-limit arguments.
            _process = StandIn.Start("rs485device/rs485device.py", $"--link {Path.GetFullPath(Port)} --store {Folder} --time-limit 300 {options}");
            _process.StandardOutput.ReadLine();
        }

        /// <summary>Flash image of a device id as pages, read back with cHex.</summary>
        public Dictionary<uint, byte[]> Flash(int dev) => DratarelUpdateTests.Pages(Path.Combine(Folder, $"flash{dev}.hex"));

        /// <summary>Object 0x2000.1 through DorviMex, written permanently when a value is given.</summary>
        public byte[] Object2000(byte[] value = null)
        {
            // Opens its own RS485 UABus client connection on the linked pty, separate from the
            // tool under test.
            var connection = new cConnectionDratarel(EPortType.RS485, EProtokollType.UABus, EProtokollConnectionType.Client);
            ((cPort_RS485)connection.tPort).strCOMPort = Port;
            Assert.True(connection.tPort.b1Connect());
            try
            {
                // All calls use node address 0xFF and need the Admin login first.
                Assert.True(connection.tLogin(0xFF, "Admin", "admin", 0).b1Success);
                if (value != null)
                    Assert.True(connection.tWriteSingleObject(0xFF, 0x2000, 1, value, 0, true).b1Success);
                // The read comes after the optional write, so the result shows what the device
                // holds now.
                return connection.tReadSingleObject(0xFF, 0x2000, 1, 0).aui8Values;
            }
            finally
            {
                // Disconnects in finally, so a failed assert does not leave the port open.
                connection.tPort.vDisconnect();
            }
        }

        public void Dispose()
        {
            if (!_process.HasExited)
                _process.Kill();
            _process.WaitForExit();
            File.Delete(Port);
            Directory.Delete(Folder, true);
        }
    }

    /// <summary>
    /// frmMain in-process on the UI thread. The dialogs are answered as a user would: the login
    /// with Admin/admin, the file dialog with BrowseFile, message boxes with Yes.
    /// </summary>
    public sealed class DratarelWindow : IDisposable
    {
        /// <summary>
        /// Set by the test before any file dialog opens; Press types it into the dialog.
        /// </summary>
        public string BrowseFile;
        private readonly frmMain _form;

        public DratarelWindow()
        {
            // frmMain takes its folder (log, tmp.cbo) and its command line from the process's
            // arguments: here the program alone, as when started without any.
            UiThread.SetProgram(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DratarelUpdate.exe"));
            // Press answers every dialog that UiThread hands over, so no test blocks on a modal
            // window.
            UiThread.Answer = Press;
            // The form is created and shown on the UI thread and kept for later field access.
            _form = UiThread.Run(() =>
            {
                var form = new frmMain();
                form.Show();
                return form;
            });
        }

        /// <summary>
        /// For the login dialog, the first text box gets the user and the last one the password.
        /// For the Open dialog, the editable ComboBox of exactly that type with DropDown style gets
        /// BrowseFile. Then the first button labelled OK, Open or Yes is clicked, and First throws
        /// if there is none.
        /// </summary>
        private void Press(Form f)
        {
            if (f is frmLogin)
            {
                f.Controls.OfType<TextBox>().First().Text = "Admin";
                f.Controls.OfType<TextBox>().Last().Text = "admin";
            }
            else if (f.Text == "Open")
                f.Controls.OfType<ComboBox>().First(c => c.GetType() == typeof(ComboBox) && c.DropDownStyle == ComboBoxStyle.DropDown).Text = BrowseFile;
            f.Controls.OfType<Button>().First(b => new[] { "OK", "Open", "Yes" }.Contains(b.Text)).PerformClick();
        }

        /// <summary>
        /// Reads a private instance field of frmMain by name through reflection. A misspelled name
        /// makes GetField return null, so the cast fails with an exception.
        /// </summary>
        public T Get<T>(string field) => (T)typeof(frmMain).GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(_form);

        /// <summary>
        /// Control text is read on the UI thread, like every other access to the form.
        /// </summary>
        public string Text(string control) => UiThread.Run(() => Get<Control>(control).Text);

        /// <summary>Clicks as a user does, so a disabled button does nothing.</summary>
        public void Click(string button) => UiThread.Run(() => Get<Button>(button).PerformClick());

        /// <summary>
        /// Selects the item whose ToString equals the text; First throws if no item matches.
        /// </summary>
        public void Choose(string combo, string item) => UiThread.Run(() => Get<ComboBox>(combo).SelectedItem =
            Get<ComboBox>(combo).Items.Cast<object>().First(x => x.ToString() == item));

        /// <summary>Waits until the info box holds the text, at most 60 s.</summary>
        public void WaitForInfo(string text)
        {
            // Polls every 100 ms up to 600 times (60 s). The assert after the loop reports the
            // final text when it times out.
            for (int i = 0; i < 600 && !Text("txtInfo").Contains(text); i++)
                Thread.Sleep(100);
            Assert.Contains(text, Text("txtInfo"));
        }

        public void Dispose()
        {
            // Closes the form on the UI thread and then clears the program path set by the
            // constructor.
            UiThread.Run(() => _form.Close());
            UiThread.SetProgram(null);
        }
    }

    /// <summary>
    /// Command-line tests: each one starts the tool in its own process and checks the exit code,
    /// the output, the log and the device's flash.
    /// </summary>
    public class DratarelUpdateTests : IDisposable
    {
        // The stand-in's CBO application type: its bootloader's boot code 0xDEAD33B0 with the two
        // bootloader bits (18 and 28) clear.
        private const uint SwApp = 0xCEA933B0;
        /// <summary>
        /// Shared with DratarelWindowTests through the static import; each test class's Dispose
        /// deletes it.
        /// </summary>
        internal static readonly string s_folder = Path.Combine(Path.GetTempPath(), "dratarelhex" + Guid.NewGuid().ToString("N"));

        /// <summary>
        /// Intel HEX test files: CBO pages 0xA000_0000 (nonzero data) and 0xA000_0100 (version
        /// 2.05.13 at offset 192, 04 record 0x8000 as the tool maps it), BDM pages 0x0001_0000 and
        /// 0x0001_0100 (version 3.01.7 on the last), or both.
        /// </summary>
        internal static string HexFile(bool cbo, bool bdm)
        {
            // Page writes a type 04 record with the upper 16 address bits, then eight type 00
            // records of 32 bytes carrying the lower 16 bits. For 0x8000_0100 that is 04 data 80
            // 00, then data at 0x0100, 0x0120 and so on up to 0x01E0.
            var lines = new List<string>();
            void Page(uint address, byte[] data)
            {
                lines.Add(Record(4, 0, new[] { (byte)(address >> 24), (byte)(address >> 16) }));
                for (int i = 0; i < 256; i += 32)
                    lines.Add(Record(0, (ushort)(address + i), data.Skip(i).Take(32).ToArray()));
            }
            // Build goes little-endian into bytes 192 and 193, minor into 194, major into 195, and
            // the software type into 224 to 227. So 2, 5, 13 appears in the output as "2.05.0013".
            byte[] Versioned(byte fill, byte major, byte minor, ushort build, uint swType)
            {
                var data = Enumerable.Repeat(fill, 256).ToArray();
                BitConverter.GetBytes(build).CopyTo(data, 192);
                data[194] = minor;
                data[195] = major;
                BitConverter.GetBytes(swType).CopyTo(data, 224);
                return data;
            }
            if (bdm)
            {
                Page(0x0001_0000, Enumerable.Range(0, 256).Select(i => (byte)(i * 3)).ToArray());
                Page(0x0001_0100, Versioned(0x22, 3, 1, 7, 0));
            }
            if (cbo)
            {
                // The CBO pages lie at 0x8000_0000 and 0x8000_0100, inside the CboPages range and
                // above the BdmPages range, so a package file splits cleanly.
                Page(0x8000_0000, Enumerable.Range(0, 256).Select(i => (byte)(i * 7 + 1)).ToArray());
                Page(0x8000_0100, Versioned(0x11, 2, 5, 13, SwApp));
            }
            // End-of-file record.
            lines.Add(":00000001FF");
            Directory.CreateDirectory(s_folder);
            string file = Path.Combine(s_folder, Guid.NewGuid().ToString("N") + ".hex");
            File.WriteAllLines(file, lines);
            return file;
        }

        private static string Record(byte type, ushort address, byte[] data)
        {
            // Record layout: length, address high byte, address low byte, type, then the data. The
            // checksum byte is the negated byte sum, so all bytes add to zero mod 256. For the end
            // record, 00+00+00+01 = 1, which gives checksum FF.
            byte[] b = new[] { (byte)data.Length, (byte)(address >> 8), (byte)address, type }.Concat(data).ToArray();
            return ":" + BitConverter.ToString(b.Concat(new[] { (byte)-b.Sum(x => x) }).ToArray()).Replace("-", "");
        }

        /// <summary>
        /// Ranges are inclusive and the dictionary is keyed by block address; ToDictionary throws
        /// if two blocks share an address.
        /// </summary>
        internal static Dictionary<uint, byte[]> Pages(string hexFile, uint min = 0, uint max = uint.MaxValue) =>
            new cHex(hexFile).GetBlocks.Where(b => b.ui32Address >= min && b.ui32Address <= max).ToDictionary(b => b.ui32Address, b => b.aui8Data);

        internal static Dictionary<uint, byte[]> CboPages(string file) => Pages(file, 0x8000_0000, 0xAF67_0FFF);

        internal static Dictionary<uint, byte[]> BdmPages(string file) => Pages(file, 0, 0x0FFF_FFFF);

        /// <summary>
        /// Compares the sorted sets of addresses first, so an extra or a missing page fails before
        /// any page's bytes are compared.
        /// </summary>
        internal static void Same(Dictionary<uint, byte[]> expected, Dictionary<uint, byte[]> actual)
        {
            Assert.Equal(expected.Keys.OrderBy(k => k), actual.Keys.OrderBy(k => k));
            foreach (var page in expected)
                Assert.Equal(page.Value, actual[page.Key]);
        }

        /// <summary>Runs DratarelUpdate.exe under Mono with the arguments; gives exit code and output.</summary>
        private static (int code, string output) Run(string arguments)
        {
            // Standard output is read asynchronously, so a full pipe cannot stall the child while
            // this waits. After 90 s the child is killed, and the second WaitForExit makes
            // ExitCode readable.
            var p = Process.Start(new ProcessStartInfo("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DratarelUpdate.exe") + " " + arguments)
            { UseShellExecute = false, RedirectStandardOutput = true });
            var output = p.StandardOutput.ReadToEndAsync();
            if (!p.WaitForExit(90000))
                p.Kill();
            p.WaitForExit();
            return (p.ExitCode, output.Result);
        }

        /// <summary>The hex files of a test go with it; no two tests here run at once.</summary>
        public void Dispose() => Directory.Delete(s_folder, true);

        private static string LogFile => Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DratarelUpdate.log");

        [Fact]
        public void CommandLineFlashesCboDirectly()
        {
            string file = HexFile(true, false);
            using (var device = new DratarelDevice(""))
            {
                // Deletes the old log, so the "Operation Complete" checked below comes from this
                // run.
                File.Delete(LogFile);
                var (code, output) = Run($"--com {device.Port} --device CBO --file {file}");
                Assert.Equal(0, code);
                Same(CboPages(file), device.Flash(0));
                // File and device versions, the erase wait, the progress up to 100 %.
                Assert.Contains("File: 2.05.0013", output);
                Assert.Contains("Device: 1.00.0001", output);
                Assert.Contains("Erase Complete", output);
                // The progress output must include a line ending in 100.
                Assert.Contains("100\n", output);
                Assert.Contains("Operation Complete", File.ReadAllText(LogFile));
            }
        }

        [Fact]
        public void CommandLineFlashesThePackageBdmFirst()
        {
            string file = HexFile(true, true);
            using (var device = new DratarelDevice(""))
            {
                // In the package run, flash1 holds the BDM pages and flash0 the CBO pages.
                Assert.Equal(0, Run($"--com {device.Port} --device CBO/BDM --file {file}").code);
                Same(BdmPages(file), device.Flash(1));
                Same(CboPages(file), device.Flash(0));
            }
        }

        [Fact]
        public void CommandLineWaitsForTheBootloaderAndFlashesCbo()
        {
            string file = HexFile(true, false);
            using (var device = new DratarelDevice("--bootloader"))
            {
                var (code, output) = Run($"--com {device.Port} --device CBO --file {file}");
                Assert.Equal(0, code);
                Assert.Contains("Bootloader detected. Ready for Update!", output);
                Same(CboPages(file), device.Flash(0));
            }
        }

        [Fact]
        public void CommandLineErrorsEndWithCodeOne()
        {
            string file = HexFile(true, false), bad = Path.Combine(s_folder, "bad.hex");
            // The end record with a wrong checksum: 01 + FE = FF, which is not zero mod 256.
            File.WriteAllText(bad, ":00000001FE\n");
            // Each case must end with code 1 and its message. The three COM1 cases fail on their
            // arguments or file, and COMNONE is a port that cannot be opened.
            foreach (var (arguments, error) in new[] {
                ($"--com COM1 --device XYZ --file {file}", "Invalid Device Type!"),
                ($"--com COM1 --device CBO --file {s_folder}/missing.hex", "File does not exist!"),
                ($"--com COM1 --device CBO --file {bad}", "Invalid file format!"),
                ($"--com COMNONE --device CBO --file {file}", "Cannot connect to target!") })
            {
                var (code, output) = Run(arguments);
                Assert.Equal(1, code);
                Assert.Contains(error, output);
            }
        }

        [Fact]
        public void CommandLineErrorWithThePortOpenEndsWithCodeOne()
        {
            string file = HexFile(true, false);
            using (var device = new DratarelDevice("--bad-crc 0x0703"))
            {
                var (code, output) = Run($"--com {device.Port} --device CBO --file {file}");
                Assert.Equal(1, code);
                Assert.Contains("Operation Failed", output);
            }
        }

        [Fact]
        public void CommandLineRefusesAnIncompatibleDevice()
        {
            string file = HexFile(true, false);
            // The device reports type 0x1234, unlike the file's SwApp, so the tool refuses the
            // update.
            using (var device = new DratarelDevice("--version 0=1.00.1:0x1234"))
                Assert.Contains("Device Incompatible!", Run($"--com {device.Port} --device CBO --file {file}").output);
            // A bootloader whose type differs from the file's beyond the two bootloader bits.
            using (var device = new DratarelDevice("--bootloader --version 0x40=1.00.1:0xDEAD3300"))
            {
                var (code, output) = Run($"--com {device.Port} --device CBO --file {file}");
                Assert.Equal(1, code);
                Assert.Contains("Bootloader detected, but CBO incompatible!", output);
                // No flash store was written, so nothing was flashed.
                Assert.False(File.Exists(Path.Combine(device.Folder, "flash0.hex")));
            }
        }
    }

    /// <summary>The window's jobs.</summary>
    [Collection("UI")]
    public class DratarelWindowTests : IDisposable
    {
        /// <summary>
        /// Deletes the hex files written by this class's test, as the command-line class does.
        /// </summary>
        public void Dispose() => Directory.Delete(s_folder, true);

        /// <summary>What the indirect update uploads: per page two records of address and 128 bytes.</summary>
        private static byte[] Export(Dictionary<uint, byte[]> pages) =>
            pages.OrderBy(p => p.Key).SelectMany(p => BitConverter.GetBytes(p.Key).Concat(p.Value.Take(128))
                .Concat(BitConverter.GetBytes(p.Key + 128)).Concat(p.Value.Skip(128))).ToArray();

        [Fact]
        public void WindowBrowsesConnectsAndDisconnects()
        {
            using (var device = new DratarelDevice(""))
            using (var window = new DratarelWindow { BrowseFile = HexFile(true, false) })
            {
                // cmdSelect opens the file dialog, which Press answers with BrowseFile; lblVersion
                // then shows the file's version bytes as 2.05.0013.
                window.Choose("cboDevice", "CBO Update");
                window.Click("cmdSelect");
                Assert.Equal("2.05.0013", window.Text("lblVersion"));
                Assert.Equal(window.BrowseFile, window.Text("txtFileName"));
                // The linked port is not in the list, so its name is typed into the combo text on
                // the UI thread.
                UiThread.Run(() => window.Get<ComboBox>("cboComPorts").Text = device.Port);
                window.Click("cmdConnect");
                Assert.Equal("1.00.0001", window.Text("lblVersionAct"));
                // Both update types are offered once connected.
                Assert.Equal(new[] { "Direct", "Indirect" }, UiThread.Run(() => window.Get<ComboBox>("cboTypeOfUpdate").Items.Cast<string>().ToArray()));
                Assert.Equal("Disconnect", window.Text("cmdConnect"));
                window.Click("cmdConnect");
                Assert.Equal("(N/A)", window.Text("lblVersionAct"));
                Assert.Equal("Connect", window.Text("cmdConnect"));
                // Another component drops the file; Connect waits for the next browse.
                window.Choose("cboDevice", "BDM Update");
                Assert.Equal("", window.Text("txtFileName"));
                // With no file selected, Connect is disabled.
                Assert.False(UiThread.Run(() => window.Get<Button>("cmdConnect").Enabled));
            }
        }

        /// <summary>
        /// The order matters because Click does nothing on a disabled button. The steps are
        /// component, browse, connect, update type, start, then waiting for the text given in done.
        /// </summary>
        private static void UpdateInWindow(DratarelDevice device, DratarelWindow window, string component, string type, string done = "Operation Complete")
        {
            window.Choose("cboDevice", component);
            window.Click("cmdSelect");
            UiThread.Run(() => window.Get<ComboBox>("cboComPorts").Text = device.Port);
            window.Click("cmdConnect");
            window.Choose("cboTypeOfUpdate", type);
            window.Click("cmdUpdateDirect");
            window.WaitForInfo(done);
        }

        [Fact]
        public void WindowUpdatesThePackageIndirectly()
        {
            using (var device = new DratarelDevice(""))
            using (var window = new DratarelWindow { BrowseFile = HexFile(true, true) })
            {
                UpdateInWindow(device, window, "CBO/BDM Package", "Indirect");
                // An indirect update leaves the uploaded tmp.bdm and tmp.cbo in the device store,
                // laid out as Export builds them.
                Assert.Equal(Export(BdmPages(window.BrowseFile)), File.ReadAllBytes(Path.Combine(device.Folder, "tmp.bdm")));
                Assert.Equal(Export(CboPages(window.BrowseFile)), File.ReadAllBytes(Path.Combine(device.Folder, "tmp.cbo")));
                // The restart after the CBO part flashes the file uploaded last.
                Same(CboPages(window.BrowseFile), device.Flash(0));
            }
        }

        // A programming start (&H701) answered with the info-line error asks for a power cycle: the
        // indirect update still succeeds; a direct one after it in the same window fails.
        [Fact]
        public void WindowAsksForAPowerCycleWhenTheStartSaysSo()
        {
            using (var device = new DratarelDevice("--nak 0x0701=0x01000001"))
            using (var window = new DratarelWindow { BrowseFile = HexFile(true, false) })
            {
                UpdateInWindow(device, window, "CBO Update", "Indirect");
                // The same window runs a second time with Direct and must report Operation Failed.
                UpdateInWindow(device, window, "CBO Update", "Direct", "Operation Failed");
                Assert.Contains("Powercycle is required!", window.Text("txtInfo"));
            }
        }

        [Fact]
        public void WindowFlashesCboDirectlyAndSetsDefaultValues()
        {
            // The object starts at 0A 00. Writing 0B 00 before the update means that reading back
            // 0A 00 afterwards shows the default values were set again.
            using (var device = new DratarelDevice("--od 0x2000.1=0A00"))
            using (var window = new DratarelWindow { BrowseFile = HexFile(true, false) })
            {
                device.Object2000(new byte[] { 0x0B, 0 });
                UpdateInWindow(device, window, "CBO Update", "Direct");
                Same(CboPages(window.BrowseFile), device.Flash(0));
                Assert.Contains("Setting Default Values ...", window.Text("txtInfo"));
                Assert.Equal(new byte[] { 0x0A, 0 }, device.Object2000());
            }
        }
    }
}
