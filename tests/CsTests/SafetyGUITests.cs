using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using CsTests;
using SafetyGUI;
using Xunit;

/// <summary>
/// Drives the real MainForm in this process (under Xvfb), on the test's thread. Mono takes the
/// program's path, beside which MainForm finds the catalog, from the process's first argument, so
/// that is pointed at SafetyGUI's build for each test and restored after it. Modal dialogs are
/// answered in order by a timer that ticks inside their message loops; a dialog with no answer
/// left, or any dialog after the deadline, is cancelled and fails the test, so no test hangs.
/// </summary>
public class SafetyGUITests : IDisposable
{
    const string Password = "1234";
    readonly string _tmp = Path.Combine(Path.GetTempPath(), "SafetyGUITests-" + Guid.NewGuid().ToString("N"));
    readonly Queue<(string Type, Action<Form> Act)> _answers = new Queue<(string, Action<Form>)>();
    readonly List<string> _unexpected = new List<string>();
    readonly HashSet<Form> _answered = new HashSet<Form>();
    readonly Stopwatch _clock = Stopwatch.StartNew();
    readonly Timer _timer = new Timer { Interval = 50 };
    KFlashDevice _device;
    MainForm _form;

    readonly string[] _args = Environment.GetCommandLineArgs();

    [DllImport("__Internal")]
    static extern int mono_runtime_set_main_args(int argc, string[] argv);

    public SafetyGUITests()
    {
        string dir = AppDomain.CurrentDomain.BaseDirectory.TrimEnd('/');
        string config = Path.GetFileName(Path.GetDirectoryName(dir));
        while (!File.Exists(Path.Combine(dir, "DriveTools.slnx")))
            dir = Path.GetDirectoryName(dir);
        mono_runtime_set_main_args(_args.Length, new[] { Path.Combine(dir, "001_SafetyGUI/src/bin", config, "net48/SafetyGUI.exe") }.Concat(_args.Skip(1)).ToArray());
        Directory.CreateDirectory(_tmp);
        _timer.Tick += (s, e) => AnswerDialog();
        _timer.Start();
    }

    public void Dispose()
    {
        _timer.Dispose();
        _form?.Dispose();
        _device?.Dispose();
        mono_runtime_set_main_args(_args.Length, _args);
        Directory.Delete(_tmp, true);
    }

    void AnswerDialog()
    {
        Form dlg = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Modal && f.Visible && !(f is ProgressForm) && !_answered.Contains(f));
        if (dlg == null)
            return;
        _answered.Add(dlg);
        string type = dlg.GetType().Name;
        if (_answers.Count > 0 && (_answers.Peek().Type ?? type) == type && _clock.Elapsed.TotalSeconds < 60)
            _answers.Dequeue().Act(dlg);
        else
        {
            _unexpected.Add(type + " " + dlg.Text);
            dlg.DialogResult = DialogResult.Cancel;
        }
    }

    void Answer<T>(Action<T> act) where T : Form => _answers.Enqueue((typeof(T).Name, f => act((T)f)));

    /// <summary>Answers a MessageBox (Mono's MessageBoxForm) with the given button.</summary>
    void AnswerBox(DialogResult result) => _answers.Enqueue(("MessageBoxForm", f => f.DialogResult = result));

    /// <summary>Types the path into a file dialog and presses its Open/Save button.</summary>
    void AnswerFile(string path) => _answers.Enqueue((null, f =>
    {
        Controls<ComboBox>(f).First(c => c.Name == "fileNameComboBox").Text = path;
        Controls<Button>(f).First(b => b.Text == "Save" || b.Text == "Open" || b.Text == "&Save" || b.Text == "&Open").PerformClick();
    }));

    static IEnumerable<T> Controls<T>(Control parent) where T : Control =>
        parent.Controls.Cast<Control>().SelectMany(c => (c is T t ? new[] { t } : new T[0]).Concat(Controls<T>(c)));

    static T Get<T>(object obj, string name) =>
        (T)obj.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(obj);

    static object Call(object obj, string method, params object[] args) =>
        obj.GetType().GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(obj, args);

    /// <summary>Checks that every queued answer was used and no other dialog came up.</summary>
    void AssertDialogs()
    {
        Assert.Empty(_unexpected);
        Assert.Empty(_answers);
    }

    void Pump(Func<bool> until)
    {
        var clock = Stopwatch.StartNew();
        while (!until() && clock.ElapsedMilliseconds < 20000)
            Application.DoEvents();
    }

    MainForm Start(params string[] args)
    {
        _form = new MainForm(args);
        bool shown = false;
        _form.Shown += (s, e) => shown = true;
        _form.Show();
        Pump(() => shown);
        return _form;
    }

    string Comm => $"3000,1,admin,admin,TCPIP,{_device.Host},3000";

    /// <summary>A device with SM100's identity; its password word sits in the stored image at SM100's offset.</summary>
    MainForm StartConnected()
    {
        _device = new KFlashDevice($"--serial-number {KFlashDevice.SerialNo} --hw-code 1001 --fw-version 1.2 --password {Password} --password-offset 10");
        return Start("/module:1001,1.2", "/commstring:" + Comm, "/connect");
    }

    Project Prj => Get<Project>(_form, "_prj");
    ToolStripItem Item(string name) => Get<ToolStripItem>(_form, name);
    List<string> Log => Get<OutputWindow>(_form, "outputWin").Items.Cast<OutputWindow.OutputItem>().Select(i => i.Text).ToList();
    string Status(string label) => Get<ToolStripStatusLabel>(_form, label).Text;
    IEnumerable<ParamValue> Values => Prj.preConfigFile.safetyFunctions.SelectMany(f => Prj.GetAllValuesInFunction(f, true));
    ParamValue Value(string name) => Values.First(v => v.Name == name);

    [Fact]
    public void StartsWithModuleCommStringAndConnect()
    {
        StartConnected();

        Assert.Equal("SM100", Prj.preConfigFile.name);
        Assert.Equal(Comm, Prj.CommString);
        Assert.True(Get<ControlData.ControlData>(_form, "_ctrlData").IsConnected);
        Assert.Equal("SM100 1.2", Status("deviceTypeTgtLabel"));
        AssertDialogs();
    }
}
