/*
 * A start dialog that returns one of two choices: a catalog module to build a new project from, or
 * a project filename to open. The constructor fills both list boxes, and selecting in a list
 * checks that list's radio button. OK, a double click or the browse button sets Result and the
 * matching property, then sets DialogResult to OK, which closes the dialog and leaves the other
 * property unset.
 */
using SafetyGUI.Properties;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

namespace SafetyGUI {
    /// <summary>
    /// The start page: create a project from a catalog module, or open a recent or another
    /// project file.
    /// </summary>
    internal partial class ChooserForm : Form {
        public enum ChooserFormResult { createNew, openPrj }

        private readonly List<PreConfigFile> _modules;

        /// <summary>
        /// The modules are listed by group; moduleCode, when given, lists only the modules of that code.
        /// </summary>
        public ChooserForm(Catalog catalog, MRUList mru, uint? moduleCode) {
            InitializeComponent();
            // _modules keeps the same order as the list box items, so a list index maps straight
            // to a module. Null and empty groups both sort as "", ahead of any named group.
            _modules = catalog.PreConfigFiles.Where(pcf => moduleCode == null || pcf.code == moduleCode)
                .OrderBy(pcf => pcf.group ?? "").ThenBy(pcf => pcf.name).ThenBy(pcf => pcf.version).ToList();
            foreach (PreConfigFile pcf in _modules) {
                // A module with group "Drives", name "D1", version "2" and description "basic" is
                // listed as "Drives: D1 2 - basic".
                modulesListBox.Items.Add(string.Format("{0}: {1} {2} - {3}",
                    string.IsNullOrEmpty(pcf.group) ? Resources.strUngrouped : pcf.group, pcf.name, pcf.version, pcf.descr));
            }
            // okButton_Click casts the selected recent item to string and uses it as the filename
            // unchanged.
            recentListBox.Items.AddRange(mru.Items.ToArray());
        }

        public ChooserFormResult Result { get; private set; }

        public PreConfigFile SelectedPreConfigFile { get; private set; }

        public string SelectedFilename { get; private set; }

        private void modulesListBox_SelectedIndexChanged(object sender, EventArgs e) {
            // Both radio buttons share the form as container, so checking one unchecks the other.
            newRadioButton.Checked = true;
        }

        private void recentListBox_SelectedIndexChanged(object sender, EventArgs e) {
            openRadioButton.Checked = true;
        }

        /// <summary>
        /// Also wired to double clicks on both lists. If the checked option's list has no
        /// selection, an error is shown and the dialog stays open.
        /// </summary>
        private void okButton_Click(object sender, EventArgs e) {
            if (newRadioButton.Checked && modulesListBox.SelectedIndex >= 0) {
                Result = ChooserFormResult.createNew;
                SelectedPreConfigFile = _modules[modulesListBox.SelectedIndex];
                DialogResult = DialogResult.OK;
            }
            else if (openRadioButton.Checked && recentListBox.SelectedIndex >= 0) {
                Result = ChooserFormResult.openPrj;
                SelectedFilename = (string)recentListBox.SelectedItem;
                DialogResult = DialogResult.OK;
            }
            else {
                MessageBox.Show(Resources.strNoSelectedFile, null, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        private void browseButton_Click(object sender, EventArgs e) {
            string filename = Project.PromptForFilename(true);
            // A null or empty filename leaves the dialog open with its state unchanged.
            if (!string.IsNullOrEmpty(filename)) {
                Result = ChooserFormResult.openPrj;
                SelectedFilename = filename;
                DialogResult = DialogResult.OK;
            }
        }
    }
}
