using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;

namespace SafetyGUI {
    /// <summary>
    /// The grid of a safety function's values; its columns come from the designer and bind to
    /// ParamValue's properties.
    /// </summary>
    public class ParamsGrid : DataGridView {
        /// <summary>
        /// Shows the values and makes valueToPosition, when it is one of them, the current row.
        /// </summary>
        public void LoadParameters(List<ParamValue> values, ParamValue valueToPosition) {
            AutoGenerateColumns = false;
            DataSource = new BindingList<ParamValue>(values);

            int row = valueToPosition != null ? values.IndexOf(valueToPosition) : -1;
            if (row >= 0) {
                CurrentCell = Rows[row].Cells[0];
                Rows[row].Selected = true;
            }
        }

        /// <summary>
        /// Repaints the rows after their values changed underneath, as after an upload; the cells
        /// read the values again when they paint.
        /// </summary>
        public void InvalidateDefVal() {
            Invalidate();
        }
    }
}
