using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using Xunit;

namespace CsTests
{
    /// <summary>
    /// The one UI thread of this test process, where every in-process window test makes and drives
    /// its forms. Mono's WinForms is bound to one thread: its WindowsFormsSynchronizationContext
    /// posts every BackgroundWorker and context callback through one static control, made on the
    /// first thread that made a control, and here pointed at this thread's. The tests of the "UI"
    /// collection run one at a time and apart from all others, as each sets the process's arguments.
    /// Mono's file dialogs open in the folder they showed last, kept in ~/.mono/mwf_config; when
    /// that is gone, as a test's folder is, they fall back to ~/Desktop and, where that is missing,
    /// refuse every name. Here they open in the working folder, as on a first start.
    /// A timer here hands each new modal dialog to Answer, after its tick: Mono does not tick a
    /// timer again while its handler runs, and an answer may open another dialog. An answer that
    /// throws leaves its dialog open, and the test fails when Run's time is up.
    /// </summary>
    [CollectionDefinition("UI", DisableParallelization = true)]
    public class UiThread
    {
        public static Action<Form> Answer = f => { };
        private static readonly HashSet<Form> s_seen = new HashSet<Form>();
        private static readonly string[] s_args = Environment.GetCommandLineArgs();
        private static readonly Control s_control = Start();

        [DllImport("__Internal")]
        private static extern int mono_runtime_set_main_args(int argc, string[] argv);

        private static Control Start()
        {
            typeof(Form).Assembly.GetType("System.Windows.Forms.MWFConfig").GetMethod("SetValue")
                .Invoke(null, new object[] { "FileDialog", "LastFolder", Environment.CurrentDirectory });
            var control = new TaskCompletionSource<Control>();
            var thread = new Thread(() =>
            {
                var invoker = new Control();
                invoker.CreateControl();
                typeof(WindowsFormsSynchronizationContext).GetField("invoke_control", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, invoker);
                var timer = new System.Windows.Forms.Timer { Interval = 50 };
                timer.Tick += (s, e) =>
                {
                    foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => f.Modal && f.Visible).ToArray())
                        if (s_seen.Add(f))
                            invoker.BeginInvoke((Action)(() =>
                            {
                                try { Answer(f); }
                                catch (Exception) { }
                            }));
                };
                timer.Start();
                control.SetResult(invoker);
                Application.Run();
            }) { IsBackground = true };
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
            return control.Task.Result;
        }

        /// <summary>
        /// Mono takes the program's path (Application.ExecutablePath) and command line from the
        /// process's arguments: this makes them the program alone, null the test host's again.
        /// </summary>
        public static void SetProgram(string exe)
        {
            string[] args = exe == null ? s_args : new[] { exe };
            mono_runtime_set_main_args(args.Length, args);
        }

        /// <summary>
        /// Runs f on the UI thread and hands on its result or exception. After 60 s it cancels the
        /// open dialogs, so that the thread is free for the next test, and fails.
        /// </summary>
        public static T Run<T>(Func<T> f)
        {
            T result = default(T);
            ExceptionDispatchInfo error = null;
            IAsyncResult done = s_control.BeginInvoke((Action)(() =>
            {
                try { result = f(); }
                catch (Exception e) { error = ExceptionDispatchInfo.Capture(e); }
            }));
            if (!done.AsyncWaitHandle.WaitOne(60000))
            {
                IAsyncResult cancel = s_control.BeginInvoke((Func<string>)(() =>
                {
                    Form[] open = Application.OpenForms.Cast<Form>().Where(d => d.Modal).ToArray();
                    foreach (Form d in open)
                        d.DialogResult = DialogResult.Cancel;
                    return string.Join(", ", open.Select(d => d.GetType().Name + " " + d.Text));
                }));
                Assert.Fail("UI thread blocked; open dialogs: " + (cancel.AsyncWaitHandle.WaitOne(10000) ? s_control.EndInvoke(cancel) : "?"));
            }
            error?.Throw();
            return result;
        }

        public static void Run(Action a) => Run(() => { a(); return 0; });
    }
}
