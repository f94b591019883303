using System;
using System.Windows.Forms;

namespace SafetyGUI {
    /// <summary>
    /// The log pane: one line per message, each keeping the object it is about, which a
    /// double-click hands back through OutputItemDblClick.
    /// </summary>
    public class OutputWindow : ListBox {
        public class OutputItemDblClickEventArgs : EventArgs {
            public OutputItemDblClickEventArgs(object data) {
                Data = data;
            }

            public object Data { get; }
        }

        /// <summary>
        /// Text is the designer's DisplayMember.
        /// </summary>
        public class OutputItem {
            public string Text { get; set; }
            public object Data { get; set; }
        }

        public event EventHandler<OutputItemDblClickEventArgs> OutputItemDblClick;

        /// <summary>
        /// Appends the line and scrolls to it.
        /// </summary>
        public void Add(string msg, object data) {
            TopIndex = Items.Add(new OutputItem { Text = msg, Data = data });
        }

        protected override void OnDoubleClick(EventArgs e) {
            base.OnDoubleClick(e);
            var item = SelectedItem as OutputItem;
            if (item != null) {
                OutputItemDblClick?.Invoke(this, new OutputItemDblClickEventArgs(item.Data));
            }
        }
    }
}
