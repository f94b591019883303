/*
 * Exercises SafetyGUI's main window end to end. Each test queues the dialogs it expects, starts a
 * MainForm with command-line switches and clicks menu items. It then reads the form's private
 * fields by reflection to check the project, grid, status bar and output log. In-process tests run
 * inside UiThread.Run, and AnswerDialog, called by UiThread for each new modal dialog, takes
 * answers from the queue in order. Tests that need a target start a KFlashDevice whose host goes
 * into the comm string. Dispose closes the form, stops the device, restores the process arguments
 * and deletes the temporary folder.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using System.Windows.Forms;
using CsTests;
using Microsoft.Win32;
using SafetyGUI.Properties;
using SafetyGUI;
using Xunit;

/// <summary>
/// Drives the real MainForm in this process (under Xvfb), on the UI thread. Mono takes the
/// program's path, beside which MainForm finds the catalog, from the process's first argument, so
/// that is pointed at SafetyGUI's build for each test and restored after it. Modal dialogs are
/// answered in order; a dialog with no answer left is cancelled and fails the test.
/// </summary>
[Collection("UI")]
public class SafetyGUITests : IDisposable
{
    /// <summary>
    /// The password KFlashDevice is started with in StartConnected, which Download and the upload
    /// tests type into PasswordForm.
    /// </summary>
    const string Password = "1234";
    /// <summary>
    /// A fresh folder for each test instance, so saved projects and reports of different tests
    /// never share names; Dispose deletes it with its contents.
    /// </summary>
    readonly string _tmp = Path.Combine(Path.GetTempPath(), "SafetyGUITests-" + Guid.NewGuid().ToString("N"));
    /// <summary>
    /// Expected modal dialogs in the order they will appear; each entry holds the form's runtime
    /// type name and the action that fills and closes it.
    /// </summary>
    readonly Queue<(string Type, Action<Form> Act)> _answers = new Queue<(string, Action<Form>)>();
    /// <summary>
    /// Type name and caption of each dialog that arrived with no matching answer; AssertDialogs
    /// requires this to stay empty.
    /// </summary>
    readonly List<string> _unexpected = new List<string>();
    /// <summary>
    /// Texts of the message boxes answered through AnswerBox, in the order shown, so tests can
    /// compare them with resource strings.
    /// </summary>
    readonly List<string> _boxes = new List<string>();
    /// <summary>
    /// Set only by tests that need a target; Dispose skips it when null.
    /// </summary>
    KFlashDevice _device;
    MainForm _form;

    readonly string _exe;

    public SafetyGUITests()
    {
        // MainForm finds the catalog beside the program's path, so this build is made the program;
        // ProgramStartsConnectedFromItsCommandLine also launches it as a separate process.
        _exe = Path.Combine(SafetyDocumentTests.BinDir, "net48/SafetyGUI.exe");
        UiThread.SetProgram(_exe);
        Directory.CreateDirectory(_tmp);
        // Answer is static, so each test instance installs its own handler; the UI collection runs
        // one test at a time, so only one handler is live.
        UiThread.Answer = AnswerDialog;
    }

    public void Dispose()
    {
        // The form was made on the UI thread and is disposed there; the null check covers tests
        // that never started one.
        UiThread.Run(() => _form?.Dispose());
        _device?.Dispose();
        // Passing null restores the test host's own arguments before the next test sets its
        // program.
        UiThread.SetProgram(null);
        // The recursive delete removes the project files and reports written during the test.
        Directory.Delete(_tmp, true);
    }

    void AnswerDialog(Form dlg)
    {
        // Matching is by simple type name, so dialogs whose types are not referenced here, such as
        // MessageBoxForm and DialogForm, can still be matched.
        string type = dlg.GetType().Name;
        // Progress windows open during device operations but need no answer, so they are neither
        // dequeued nor recorded as unexpected.
        if (dlg is ProgressForm)
            return;
        // Only the head of the queue is checked. A dialog that arrives out of order is recorded
        // and cancelled while the queued answer stays, so both checks in AssertDialogs fail.
        if (_answers.Count > 0 && _answers.Peek().Type == type)
            _answers.Dequeue().Act(dlg);
        else
        {
            _unexpected.Add(type + " " + dlg.Text);
            // Cancelling ends the dialog's modal loop, so the test goes on and fails in
            // AssertDialogs rather than blocking until Run's time limit.
            dlg.DialogResult = DialogResult.Cancel;
        }
    }

    /// <summary>
    /// Wraps a typed action so the queue can hold answers for different form types; the cast relies
    /// on AnswerDialog matching the type name first.
    /// </summary>
    void Answer<T>(Action<T> act) where T : Form => _answers.Enqueue((typeof(T).Name, f => act((T)f)));

    /// <summary>Answers a MessageBox (Mono's MessageBoxForm) with the given button and keeps its text in _boxes.</summary>
    void AnswerBox(DialogResult result) => _answers.Enqueue(("MessageBoxForm", f =>
    {
        // The message text is kept in a private field and is read by reflection; setting
        // DialogResult then closes the box as if that button were pressed.
        _boxes.Add((string)f.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(f));
        f.DialogResult = result;
    }));

    /// <summary>Types the path into Mono's file dialog and presses its Save or Open button.</summary>
    void AnswerFile(string path) => _answers.Enqueue(("DialogForm", f =>
    {
        // The file name field is the first editable (DropDown style) combo box found anywhere in
        // the dialog's control tree.
        Controls<ComboBox>(f).First(c => c.DropDownStyle == ComboBoxStyle.DropDown).Text = path;
        // Save and open dialogs label their confirming button differently, so either label is
        // accepted.
        Controls<Button>(f).First(b => b.Text == "Save" || b.Text == "Open").PerformClick();
    }));

    void Choose(ChooserForm f, string module)
    {
        var list = Get<ListBox>(f, "modulesListBox");
        // Selects the first entry whose text contains the module string, for example "SM200 2.0";
        // with no match FindIndex gives -1, which leaves nothing selected.
        list.SelectedIndex = list.Items.Cast<string>().ToList().FindIndex(t => t.Contains(module));
        Get<Button>(f, "okButton").PerformClick();
    }

    /// <summary>
    /// Download passes a non-empty new password to change the target's one, as
    /// DownloadWithANewPasswordStoresItAsTheSessionPassword checks.
    /// </summary>
    void AnswerPassword(string password, string newPassword = "") => Answer<PasswordForm>(f =>
    {
        Get<TextBox>(f, "passwordTextBox").Text = password;
        Get<TextBox>(f, "newPasswordTextBox").Text = newPassword;
        Get<Button>(f, "okButton").PerformClick();
    });

    /// <summary>
    /// Depth-first walk of the whole control tree, yielding each control of type T before its
    /// children, since dialogs nest their inputs inside containers.
    /// </summary>
    static IEnumerable<T> Controls<T>(Control parent) where T : Control =>
        parent.Controls.Cast<Control>().SelectMany(c => (c is T t ? new[] { t } : new T[0]).Concat(Controls<T>(c)));

    /// <summary>
    /// Reads a private instance field by name; if the field is renamed, GetField returns null and
    /// the call throws, failing the test.
    /// </summary>
    static T Get<T>(object obj, string name) =>
        (T)obj.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(obj);

    /// <summary>
    /// Invokes a private instance method, used to call event handlers directly with arguments built
    /// by the test.
    /// </summary>
    static object Call(object obj, string method, params object[] args) =>
        obj.GetType().GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(obj, args);

    /// <summary>Checks that every queued answer was used and no other dialog came up.</summary>
    void AssertDialogs()
    {
        Assert.Empty(_unexpected);
        Assert.Empty(_answers);
    }

    /// <summary>Pumps messages until the condition holds, for 20 s at most.</summary>
    void Pump(Func<bool> until)
    {
        // DoEvents processes pending messages, including callbacks posted through the
        // synchronization context, so asynchronous UI updates can land while waiting. If the
        // condition never holds, the loop ends after 20 s and the next assertion reports it.
        var clock = Stopwatch.StartNew();
        while (!until() && clock.ElapsedMilliseconds < 20000)
            Application.DoEvents();
    }

    /// <summary>An argument that starts with "/" is a switch, so the file is named by a relative path.</summary>
    void StartWith(string file) => Start(Utils.GetRelativePath(Environment.CurrentDirectory, file));

    void Start(params string[] args)
    {
        _form = new MainForm(args);
        bool shown = false;
        // Subscribed before Show so the event cannot be missed; Shown comes only once messages are
        // processed, hence the Pump below.
        _form.Shown += (s, e) => shown = true;
        _form.Show();
        Pump(() => shown);
    }

    /// <summary>
    /// The host is that of the KFlashDevice started by the test, so the device must exist before
    /// this is read.
    /// </summary>
    string Comm => $"3000,1,admin,admin,TCPIP,{_device.Host},3000";

    /// <summary>A device with SM100's identity; its password word sits in the stored image at SM100's offset.</summary>
    void StartConnected()
    {
        // Hardware code and firmware version match the /module switch below, so the identity check
        // on connect passes; ConnectToADeviceOfAnotherModuleDisconnects shows the mismatched case.
        _device = new KFlashDevice($"--serial-number {KFlashDevice.SerialNo} --hw-code 1001 --fw-version 1.2 --password {Password} --password-offset 10");
        // /connect makes the form connect while starting, so these tests begin already connected.
        Start("/module:1001,1.2", "/commstring:" + Comm, "/connect");
    }

    /// <summary>
    /// Evaluated on each access, so it always reflects the form's current project field.
    /// </summary>
    Project Prj => Get<Project>(_form, "_prj");
    ParamsGrid Grid => Get<ParamsGrid>(_form, "paramsGrid");
    ToolStripItem Item(string name) => Get<ToolStripItem>(_form, name);
    /// <summary>
    /// A snapshot of the output window as a list of texts, so Assert.Contains matches whole lines.
    /// </summary>
    List<string> Log => Get<OutputWindow>(_form, "outputWin").Items.Cast<OutputWindow.OutputItem>().Select(i => i.Text).ToList();
    string Status(string label) => Get<ToolStripStatusLabel>(_form, label).Text;
    bool Shows(string label) => Get<ToolStripStatusLabel>(_form, label).Visible;
    /// <summary>
    /// Flattens the values of every safety function in the module's configuration.
    /// </summary>
    IEnumerable<ParamValue> Values => Prj.preConfigFile.safetyFunctions.SelectMany(f => Prj.GetAllValuesInFunction(f, true));
    /// <summary>
    /// First throws when no parameter has that name, failing the test at once.
    /// </summary>
    ParamValue Value(string name) => Values.First(v => v.Name == name);

    string SaveAs(string name)
    {
        string file = Path.Combine(_tmp, name);
        // The answer is queued before the click, since the dialog opens modally inside
        // PerformClick and is handed to AnswerDialog from there.
        AnswerFile(file);
        Item("saveAsToolStripMenuItem").PerformClick();
        return file;
    }

    /// <summary>Clicks the function in the tree, as the tree's NodeMouseClick hands it on.</summary>
    void ShowFunction(string name)
    {
        var tree = Get<TreeView>(_form, "functionsTree");
        TreeNode node = tree.Nodes.Cast<TreeNode>().First(n => n.Text == name);
        // Builds a left click on the function's node and calls the form's handler directly, so the
        // test does not depend on where the node is drawn.
        Call(_form, "functionsTree_NodeMouseClick", tree, new TreeNodeMouseClickEventArgs(node, MouseButtons.Left, 1, 0, 0));
    }

    /// <summary>Confirms every value and downloads them: password, then the store confirmation.</summary>
    void Download(string newPassword = "")
    {
        // Download stops at the first unconfirmed value (see DownloadRefusesUnconfirmedValues), so
        // every value is marked confirmed first.
        foreach (ParamValue v in Values)
            v.IsConfirmed = true;
        // Queued in the order the dialogs open: the password form, then the message box confirming
        // the store.
        AnswerPassword(Password, newPassword);
        AnswerBox(DialogResult.OK);
        Item("downloadToTargetToolStripMenuItem").PerformClick();
    }

    [Fact]
    public void StartsWithAFile() => UiThread.Run(() =>
    {
        Start("/module:1001,1.2");
        string file = SaveAs("start.scf");
        // Disposing the first form lets StartWith make a fresh one that loads the saved file from
        // its command line.
        _form.Dispose();

        StartWith(file);

        // GetFullPath is applied because the file was given as a relative path.
        Assert.Equal(file, Path.GetFullPath(Prj.Filename));
        Assert.Contains($"Project {Prj.Filename} loaded", Log);
        AssertDialogs();
    });

    [Fact]
    public void StartsWithTheChooser() => UiThread.Run(() =>
    {
        // With no /module switch the form opens the chooser while starting.
        Answer<ChooserForm>(f => Choose(f, "SM200 2.0"));

        Start();

        Assert.Equal("SM200", Prj.preConfigFile.name);
        AssertDialogs();
    });

    [Fact]
    public void UnknownModuleVersionOffersOnlyThatModuleAndKeepsTheMessage() => UiThread.Run(() =>
    {
        string[] offered = null;
        Answer<ChooserForm>(f =>
        {
            offered = Get<ListBox>(f, "modulesListBox").Items.Cast<string>().ToArray();
            Choose(f, "SM200");
        });

        // Code 1002 with the unknown version 9.9 makes the chooser offer only SM200 entries; the
        // log writes the code in hexadecimal, 1002 being 0x3EA.
        Start("/module:1002,9.9");

        Assert.All(offered, t => Assert.Contains("SM200", t));
        Assert.Contains("Module not found: code = 3EA  version = 9.9", Log);
        AssertDialogs();
    });

    [Fact]
    public void NewCreatesAProjectFromTheChosenModule() => UiThread.Run(() =>
    {
        Answer<ChooserForm>(f => Choose(f, "SM100"));
        Start();
        // Queued after Start, since the first chooser answer is used up during startup; this one
        // belongs to New.
        Answer<ChooserForm>(f => Choose(f, "SM200"));

        Item("newToolStripMenuItem").PerformClick();

        Assert.Equal("SM200", Prj.preConfigFile.name);
        // A new project has no file name until it is saved.
        Assert.Null(Prj.Filename);
        AssertDialogs();
    });

    [Fact]
    public void OpenLoadsTheChosenFile() => UiThread.Run(() =>
    {
        Answer<ChooserForm>(f => Choose(f, "SM100"));
        Start();
        string file = SaveAs("open.scf");
        // New first switches to another module, so the SM100 assertions below show that Open
        // really replaced the project.
        Answer<ChooserForm>(f => Choose(f, "SM200"));
        Item("newToolStripMenuItem").PerformClick();
        AnswerFile(file);

        Item("openToolStripMenuItem").PerformClick();

        Assert.Equal(file, Prj.Filename);
        Assert.Equal("SM100", Prj.preConfigFile.name);
        AssertDialogs();
    });

    [Fact]
    public void SaveAsWritesTheFileUnderTheNewName() => UiThread.Run(() =>
    {
        Start("/module:1001,1.2");

        string file = SaveAs("saveas.scf");

        Assert.True(File.Exists(file));
        Assert.Equal(file, Prj.Filename);
        Assert.Contains(file, _form.Text);
        Assert.Contains("Project saved to " + file, Log);
        AssertDialogs();
    });

    [Fact]
    public void SaveWritesTheChangesToTheSameFile() => UiThread.Run(() =>
    {
        Start("/module:1001,1.2");
        string file = SaveAs("save.scf");
        // A change after the first save, which Save must write to the same file.
        Value("STO delay").Value = "200";

        Item("saveToolStripMenuItem").PerformClick();

        // Save clears the modified flag; reloading the file below proves the new value was
        // written.
        Assert.False(Prj.ModifiedFlag);
        _form.Dispose();
        StartWith(file);
        Assert.Equal("200", Value("STO delay").Value);
        AssertDialogs();
    });

    [Fact]
    public void PrintWritesTheReportAndNamesItWhenNoViewerStarts() => UiThread.Run(() =>
    {
        Start("/module:1001,1.2");
        // Report files already in the temp folder are remembered, so the new one is found by
        // difference.
        var before = new HashSet<string>(Directory.GetFiles(Path.GetTempPath(), "*.htm"));
        AnswerBox(DialogResult.OK);

        Item("printToolStripMenuItem").PerformClick();

        string report = Directory.GetFiles(Path.GetTempPath(), "*.htm").Single(f => !before.Contains(f));
        string html = File.ReadAllText(report);
        File.Delete(report);
        // The name without its ".htm" extension is deleted as well; File.Delete does nothing when
        // that file does not exist.
        File.Delete(report.Substring(0, report.Length - 4));
        Assert.Contains("Safe Torque Off", html);
        AssertDialogs();
    });

    [Fact]
    public void PropertiesShowTheProject() => UiThread.Run(() =>
    {
        // A COM comm string is given so the properties text can be checked to contain it verbatim.
        Start("/module:1001,1.2", "/commstring:3000,1,admin,admin,COM,/dev/ttyS0");
        string info = null;
        Answer<PrjProperties>(f =>
        {
            info = Get<TextBox>(f, "infoTextBox").Text;
            f.DialogResult = DialogResult.Cancel;
        });

        Item("propertiesToolStripMenuItem").PerformClick();

        Assert.Contains("SM100 1.2 (code 1001)", info);
        Assert.Contains("3000,1,admin,admin,COM,/dev/ttyS0", info);
        AssertDialogs();
    });

    [Fact]
    public void ChangeLanguageKeepsTheChoiceForTheNextStart() => UiThread.Run(() =>
    {
        Start("/module:1001,1.2");
        // The current setting, or an empty string when the key or value is missing, is kept so it
        // can be written back afterwards.
        object old = Registry.CurrentUser.OpenSubKey(Resources.strRegistryRootKey)?.GetValue(LanguageForm.LANGUAGE_VALUE) ?? "";
        Answer<LanguageForm>(f =>
        {
            // Index 2 of the language list is the one expected to store "it".
            Get<ComboBox>(f, "languageComboBox").SelectedIndex = 2;
            Get<Button>(f, "okButton").PerformClick();
        });

        Item("changeLanguageToolStripMenuItem").PerformClick();

        using (RegistryKey key = Registry.CurrentUser.CreateSubKey(Resources.strRegistryRootKey))
        {
            Assert.Equal("it", key.GetValue(LanguageForm.LANGUAGE_VALUE));
            // Writes back the value read before the test; when there was none, an empty string is
            // stored.
            key.SetValue(LanguageForm.LANGUAGE_VALUE, old);
        }
        AssertDialogs();
    });

    /// <summary>The culture Program sets from the language value, here set on the UI thread while the form is made.</summary>
    [Fact]
    public void ItalianShowsItalianMenusAndMessages() => UiThread.Run(() =>
    {
        CultureInfo culture = CultureInfo.CurrentUICulture;
        // The culture is set only while the form is made, as its texts are loaded then; the
        // finally restores it even if starting throws, so later tests keep the default culture.
        CultureInfo.CurrentUICulture = new CultureInfo("it");
        try
        {
            Start("/module:1001,1.2");
        }
        finally
        {
            CultureInfo.CurrentUICulture = culture;
        }

        // Both the menu text and the project-created log line come from the Italian resources.
        Assert.Equal("&Esci", Item("exitToolStripMenuItem").Text);
        Assert.Contains("Progetto SM100/SM100_1.2.pcf.xml creato", Log);
        AssertDialogs();
    });

    [Fact]
    public void ExitAsksToSaveAndCancelKeepsTheProgramOpen() => UiThread.Run(() =>
    {
        Start("/module:1001,1.2");
        // The change marks the project modified, so Exit asks whether to save.
        Value("STO delay").Value = "200";
        // Cancel on the save question keeps the form open; No in the second round drops the change
        // and lets the form close.
        AnswerBox(DialogResult.Cancel);

        Item("exitToolStripMenuItem").PerformClick();

        Assert.False(_form.IsDisposed);
        AnswerBox(DialogResult.No);
        Item("exitToolStripMenuItem").PerformClick();
        Assert.True(_form.IsDisposed);
        AssertDialogs();
    });

    [Fact]
    public void ValidateShowsTheCrcOrLogsTheInvalidValue() => UiThread.Run(() =>
    {
        Start("/module:1001,1.2");
        // 101 is odd and is refused with a log line; 100 is then accepted and gives a non-zero
        // project CRC.
        Value("STO delay").Value = "101";

        Item("validateToolStripMenuItem").PerformClick();

        Assert.Contains(Log, l => l.EndsWith("Only even values are accepted."));
        Value("STO delay").Value = "100";
        Item("validateToolStripMenuItem").PerformClick();
        Assert.NotEqual(0u, Prj.GetCRC());
        // The status bar shows the CRC as eight uppercase hexadecimal digits.
        Assert.Equal(Prj.GetCRC().ToString("X8"), Status("crcPrjLabel"));
        AssertDialogs();
    });

    [Fact]
    public void SetSelectedValuesToDefaultShowsTheDefaultsAtOnce() => UiThread.Run(() =>
    {
        Start("/module:1001,1.2");
        ShowFunction("Safe Torque Off");
        Value("STO delay").Value = "200";
        Value("STO restart").Value = "Automatic";
        Grid.ClearSelection();
        // Row 1 is STO delay, so only it returns to its default (100) while STO restart keeps
        // "Automatic".
        Grid.Rows[1].Selected = true;
        var painted = new List<object>();
        // Painted values are watched rather than the bound data, to prove the grid redraws at
        // once; the first Pump waits until "200" has been painted.
        Grid.CellPainting += (s, e) => painted.Add(e.FormattedValue);
        Pump(() => painted.Contains("200"));
        painted.Clear();

        Item("setSelectedValuesToDefaultToolStripMenuItem").PerformClick();

        Pump(() => painted.Contains("100"));
        Assert.Contains("100", painted);
        Assert.Equal("Automatic", Value("STO restart").Value);
        AssertDialogs();
    });

    [Fact]
    public void ShowsASafetyFunctionWithItsPicture() => UiThread.Run(() =>
    {
        Start("/module:1001,1.2");

        ShowFunction("Safe Torque Off");

        Assert.Equal(new[] { "STO enable", "STO delay", "STO restart" }, Grid.Rows.Cast<DataGridViewRow>().Select(r => ((ParamValue)r.DataBoundItem).Name));
        Assert.Equal("Safe Torque Off", Get<Label>(_form, "titleLabel").Text);
        Assert.NotNull(Get<PictureBox>(_form, "functionPicture").Image);
        Assert.False(Get<SplitContainer>(_form, "gridPicureSplitContainer").Panel2Collapsed);
        ShowFunction("Safe Brake Control");
        Assert.True(Get<SplitContainer>(_form, "gridPicureSplitContainer").Panel2Collapsed);
        AssertDialogs();
    });

    [Fact]
    public void EditsAndConfirmsValuesInTheGrid() => UiThread.Run(() =>
    {
        Start("/module:1001,1.2");
        ShowFunction("Safe Torque Off");

        // Row 2 is STO restart; its value is typed into the editing control as a user would.
        Grid.CurrentCell = Grid.Rows[2].Cells["colValue"];
        Grid.BeginEdit(true);
        Grid.EditingControl.Text = "Disabled";
        Grid.EndEdit();
        Grid.CurrentCell = Grid.Rows[2].Cells["colIsConfirmed"];
        ((DataGridViewCheckBoxCell)Grid.CurrentCell).EditingCellFormattedValue = true;
        // A checkbox cell takes its new state through EditingCellFormattedValue; marking the cell
        // dirty lets EndEdit commit it.
        Grid.NotifyCurrentCellDirty(true);
        Grid.EndEdit();

        Assert.Equal("Disabled", Value("STO restart").Value);
        Assert.True(Value("STO restart").IsConfirmed);
        Assert.Equal("Disabled", Value("STO restart").ConfirmedValue);
        Assert.True(Prj.ModifiedFlag);
        AssertDialogs();
    });

    [Fact]
    public void DoubleClickOnALogLineShowsItsParameter() => UiThread.Run(() =>
    {
        Start("/module:1001,1.2");
        Value("SLS filter").Value = "4";
        Item("validateToolStripMenuItem").PerformClick();
        var output = Get<OutputWindow>(_form, "outputWin");
        // Validation after this change logs a line whose Data is set; the first such line is
        // selected.
        output.SelectedIndex = output.Items.Cast<OutputWindow.OutputItem>().ToList().FindIndex(i => i.Data != null);

        // OnDoubleClick is protected on Control, so it is invoked by reflection to raise
        // DoubleClick as a mouse would.
        typeof(Control).GetMethod("OnDoubleClick", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(output, new object[] { EventArgs.Empty });

        Assert.Equal("Safely Limited Speed", Get<Label>(_form, "titleLabel").Text);
        Assert.Same(Value("SLS filter"), Grid.CurrentRow.DataBoundItem);
        AssertDialogs();
    });

    [Fact]
    public void ConfiguresTheConnection() => UiThread.Run(() =>
    {
        Start("/module:1001,1.2");
        Answer<ConnConfigForm>(f =>
        {
            Get<TextBox>(f, "userTextBox").Text = "admin";
            Get<TextBox>(f, "passwordTextBox").Text = "secret";
            Get<TextBox>(f, "hostTextBox").Text = "127.0.0.5";
            Get<NumericUpDown>(f, "connTimeoutUpDown").Value = 2000;
            Get<CheckBox>(f, "sslCheckBox").Checked = true;
            Get<Button>(f, "okButton").PerformClick();
        });
        Item("configureCommunicationToolStripMenuItem").PerformClick();
        // The non-default timeout and the SSL flag appear as the last two fields of the comm
        // string.
        Assert.Equal("3000,1,admin,secret,TCPIP,127.0.0.5,2000,SSL", Prj.CommString);

        string shown = null;
        Answer<ConnConfigForm>(f =>
        {
            // ConfString of the reopened dialog shows the dialog is filled from the current comm
            // string.
            shown = f.ConfString;
            Get<RadioButton>(f, "comRadioButton").Checked = true;
            Get<ComboBox>(f, "portComboBox").Text = "/dev/ttyUSB0";
            Get<Button>(f, "okButton").PerformClick();
        });
        Item("configureCommunicationToolStripMenuItem").PerformClick();

        Assert.Equal("3000,1,admin,secret,TCPIP,127.0.0.5,2000,SSL", shown);
        // Switching to COM drops the host, the timeout and SSL from the string.
        Assert.Equal("3000,1,admin,secret,COM,/dev/ttyUSB0", Prj.CommString);
        AssertDialogs();
    });

    [Fact]
    public void ConnectsAndDisconnectsWithStatusBarAndPingIndicator() => UiThread.Run(() =>
    {
        StartConnected();
        Assert.True(Shows("connectedLabel"));

        Item("connectToolStripMenuItem").PerformClick();
        Assert.True(Shows("disconnectedLabel"));
        // Once disconnected, the target fields show "???" and upload is disabled.
        Assert.Equal("???", Status("deviceTypeTgtLabel"));
        Assert.False(Item("uploadFromTargetToolStripMenuItem").Enabled);

        Item("connectToolStripMenuItem").PerformClick();
        Assert.True(Shows("connectedLabel"));
        // Killing the device makes the connection fail; Pump waits until the error indicator is
        // shown.
        _device.Kill();
        Pump(() => Shows("errorLabel"));
        Assert.True(Shows("errorLabel"));
        Assert.False(Shows("connectedLabel"));
        AssertDialogs();
    });

    [Fact]
    public void DownloadStoresTheValidatedValuesAndWritesTheReport() => UiThread.Run(() =>
    {
        StartConnected();
        // Saving first gives the project a file name, from which the report download_v1.htm in the
        // same folder is named.
        SaveAs("download.scf");

        Download();

        Assert.Contains("SafeFileStore OK", Log);
        // The first download gives version 1 and adds a Download entry to the change log.
        Assert.Equal(1u, Prj.Version);
        Assert.Equal(ChangeLogAction.Download, Prj.ChangeLog.Last().Action);
        Assert.True(File.Exists(Path.Combine(_tmp, "download_v1.htm")));
        Assert.Equal(Prj.GetCRC().ToString("X8"), Status("crcTgtLabel"));
        Assert.NotEqual("???", Status("timestampTgtLabel"));
        AssertDialogs();
    });

    [Fact]
    public void UploadLoadsTheValuesOfTheTarget() => UiThread.Run(() =>
    {
        StartConnected();
        Download();
        // The local value changes after the download; upload must bring back the stored 100.
        Value("STO delay").Value = "300";
        AnswerPassword(Password);

        Item("uploadFromTargetToolStripMenuItem").PerformClick();

        Assert.Equal("100", Value("STO delay").Value);
        Assert.Contains("UploadSafeFile OK", Log);
        Assert.Equal(ChangeLogAction.Upload, Prj.ChangeLog.Last().Action);
        Assert.Equal(Prj.GetCRC().ToString("X8"), Status("crcTgtLabel"));
        AssertDialogs();
    });

    [Fact]
    public void AboutShowsTheProduct() => UiThread.Run(() =>
    {
        Start("/module:1001,1.2");
        string product = null;
        Answer<AboutBox1>(f =>
        {
            product = Get<Label>(f, "productLabel").Text;
            f.DialogResult = DialogResult.Cancel;
        });

        Item("aboutToolStripMenuItem").PerformClick();

        Assert.Equal("Dratarel Safety Manager", product);
        AssertDialogs();
    });

    [Fact]
    public void ProgramStartsConnectedFromItsCommandLine()
    {
        _device = new KFlashDevice($"--hw-code 1001 --fw-version 1.2");
        // Runs SafetyGUI as its own process under mono, so the real command line goes through the
        // program's own start-up rather than MainForm's constructor.
        var start = new ProcessStartInfo("mono", $"\"{_exe}\" /module:1001,1.2 /commstring:{Comm} /connect")
        { UseShellExecute = false, RedirectStandardOutput = true };
        // Sends the program's trace output to standard output, where its log lines are read.
        start.EnvironmentVariables["MONO_TRACE_LISTENER"] = "Console.Out";
        var lines = new List<string>();
        using (Process program = Process.Start(start))
        {
            Task read = Task.Run(() =>
            {
                // Each line is added after it is read and before the condition is checked again,
                // so the "FW Version" line, or a final null at end of stream, is kept.
                for (string line = ""; line != null && !line.StartsWith("FW Version"); lines.Add(line))
                    line = program.StandardOutput.ReadLine();
            });
            // The program keeps running once connected, so it is killed after the wait either way;
            // ended records whether the line came within 60 s.
            bool ended = read.Wait(60000);
            program.Kill();
            program.WaitForExit();
            Assert.True(ended);
        }
        Assert.Contains("Project SM100/SM100_1.2.pcf.xml created", lines);
        Assert.Contains("Connection OK", lines);
        Assert.Contains("FW Version: 01020000", lines);
    }

    [Fact]
    public void StartWithAnUnreadableFileReportsItAndEnds() => UiThread.Run(() =>
    {
        string file = Path.Combine(_tmp, "broken.scf");
        // Content that is not a project makes loading fail.
        File.WriteAllText(file, "no project");
        AnswerBox(DialogResult.OK);

        StartWith(file);

        Assert.Equal(Resources.msgOpenError, _boxes.Single());
        Assert.True(_form.IsDisposed);
        AssertDialogs();
    });

    [Fact]
    public void ConnectWithoutADeviceReportsTheError() => UiThread.Run(() =>
    {
        AnswerBox(DialogResult.OK);

        // No KFlashDevice is started, so the connection to this address fails.
        Start("/module:1001,1.2", "/commstring:3000,1,admin,admin,TCPIP,127.0.0.2,3000", "/connect");

        Assert.Equal(Resources.msgConnectError, _boxes.Single());
        Assert.True(Shows("disconnectedLabel"));
        AssertDialogs();
    });

    [Fact]
    public void ConnectToADeviceOfAnotherModuleDisconnects() => UiThread.Run(() =>
    {
        // A device reporting SM200's identity while the project's module is SM100.
        _device = new KFlashDevice("--hw-code 1002 --fw-version 2.0");
        AnswerBox(DialogResult.OK);

        Start("/module:1001,1.2", "/commstring:" + Comm, "/connect");

        Assert.Equal(Resources.msgIdentityError, _boxes.Single());
        Assert.Contains("Found module: SM200 2.0", Log);
        Assert.False(Get<ControlData.ControlData>(_form, "_ctrlData").IsConnected);
        AssertDialogs();
    });

    [Fact]
    public void ConfigurationWithASeparatorInAFieldIsRefused() => UiThread.Run(() =>
    {
        Start("/module:1001,1.2");
        Answer<ConnConfigForm>(f =>
        {
            Get<TextBox>(f, "userTextBox").Text = "ad,min";
            Get<TextBox>(f, "passwordTextBox").Text = "admin";
            Get<TextBox>(f, "hostTextBox").Text = "127.0.0.5";
            Get<Button>(f, "okButton").PerformClick();
            // The refusal box opens inside this click and is answered by the next queued entry;
            // the dialog is then cancelled, leaving the comm string unset.
            f.DialogResult = DialogResult.Cancel;
        });
        AnswerBox(DialogResult.OK);

        Item("configureCommunicationToolStripMenuItem").PerformClick();

        Assert.Equal(string.Format(Resources.msgInvalidCommConfig, Resources.strAppName), _boxes.Single());
        Assert.Null(Prj.CommString);
        AssertDialogs();
    });

    [Fact]
    public void DownloadRefusesUnconfirmedValues() => UiThread.Run(() =>
    {
        StartConnected();

        // No answers are queued: the download must stop at the confirmation check before any
        // dialog opens.
        Item("downloadToTargetToolStripMenuItem").PerformClick();

        Assert.Contains("Safety parameter STO enable is not confirmed. The software may not work correctly.", Log);
        Assert.DoesNotContain("SafeFileStore OK", Log);
        AssertDialogs();
    });

    [Fact]
    public void DownloadWithANewPasswordStoresItAsTheSessionPassword() => UiThread.Run(() =>
    {
        StartConnected();
        Download("4321");
        Assert.Equal("4321", Prj.LastPassword);
        // The old password now fails to start a session, which the init-session error box shows.
        AnswerPassword(Password);
        AnswerBox(DialogResult.OK);

        Item("uploadFromTargetToolStripMenuItem").PerformClick();

        Assert.Equal(Resources.msgInitSessionError, _boxes.Last());
        AnswerPassword("4321");
        Item("uploadFromTargetToolStripMenuItem").PerformClick();
        Assert.Contains("UploadSafeFile OK", Log);
        AssertDialogs();
    });

    [Fact]
    public void PasswordMustBeANumber() => UiThread.Run(() =>
    {
        StartConnected();
        Answer<PasswordForm>(f =>
        {
            Get<TextBox>(f, "passwordTextBox").Text = "secret";
            Get<Button>(f, "okButton").PerformClick();
            // The refusal box opens inside the click; cancelling the form afterwards ensures no
            // session is started.
            f.DialogResult = DialogResult.Cancel;
        });
        AnswerBox(DialogResult.OK);

        Item("uploadFromTargetToolStripMenuItem").PerformClick();

        Assert.Equal(Resources.msgWrongPassword, _boxes.Single());
        Assert.DoesNotContain("InitiateSession OK", Log);
        AssertDialogs();
    });
}
