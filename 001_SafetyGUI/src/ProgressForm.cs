using System;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace SafetyGUI {
    /// <summary>
    /// Runs an action on a worker thread while showing its progress, and closes itself when the
    /// action ends: OK when it succeeded, Cancel when it stopped on CancToken after the Cancel
    /// button, Abort when it threw (the exception is in UnhadledException).
    /// </summary>
    public partial class ProgressForm : Form, IProgress<int> {
        private readonly CancellationTokenSource _cts = new CancellationTokenSource();
        private readonly bool _canCancel;
        private Action _action;
        private bool _done;

        /// <summary>
        /// max equal to min shows a running bar with no end, for actions that report no progress.
        /// </summary>
        public ProgressForm(string title, int min, int max, bool canCancel) {
            InitializeComponent();
            Text = title;
            progressBar.Minimum = min;
            progressBar.Maximum = max;
            if (max <= min) {
                progressBar.Style = ProgressBarStyle.Marquee;
            }
            _canCancel = canCancel;
            cancelButton.Enabled = canCancel;
        }

        /// <summary>
        /// Reports from the worker thread are shown on the dialog's thread.
        /// </summary>
        public IProgress<int> Progress => this;

        public CancellationToken CancToken => _cts.Token;

        public Exception UnhadledException { get; private set; }

        public DialogResult ShowDialog(Action action) {
            _action = action;
            return ShowDialog();
        }

        void IProgress<int>.Report(int value) {
            BeginInvoke((Action)(() => progressBar.Value = Math.Max(progressBar.Minimum, Math.Min(progressBar.Maximum, value))));
        }

        protected override void OnShown(EventArgs e) {
            base.OnShown(e);
            Task.Run(() => {
                DialogResult result;
                try {
                    _action();
                    result = DialogResult.OK;
                }
                catch (OperationCanceledException) when (_cts.IsCancellationRequested) {
                    result = DialogResult.Cancel;
                }
                catch (Exception ex) {
                    UnhadledException = ex;
                    result = DialogResult.Abort;
                }
                BeginInvoke((Action)(() => {
                    _done = true;
                    DialogResult = result;
                }));
            });
        }

        /// <summary>
        /// The dialog stays open until the action has ended; closing it asks for a cancel.
        /// </summary>
        protected override void OnFormClosing(FormClosingEventArgs e) {
            if (!_done) {
                e.Cancel = true;
                cancelButton_Click(this, EventArgs.Empty);
            }
            base.OnFormClosing(e);
        }

        private void cancelButton_Click(object sender, EventArgs e) {
            if (_canCancel) {
                _cts.Cancel();
            }
        }
    }
}
