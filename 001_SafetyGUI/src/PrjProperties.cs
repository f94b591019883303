/*
 * Fills a read-only dialog from one Project: summary lines about the file, module, serial number,
 * version, CRC and connection, and a grid of its change log.
 */
using SafetyGUI.Properties;
using System;
using System.Linq;
using System.Windows.Forms;

namespace SafetyGUI {
    /// <summary>
    /// Shows the project's data and its change log; nothing here is edited.
    /// </summary>
    internal partial class PrjProperties : Form {
        public PrjProperties(Project prj) {
            InitializeComponent();
            PreConfigFile pcf = prj.preConfigFile;
            // A project with no filename shows the untitled name; the CRC prints as eight
            // uppercase hex digits.
            infoTextBox.Lines = new[] {
                "File: " + (prj.Filename ?? Resources.strUntitledDoc),
                "Module: " + pcf.name + " " + pcf.version + " (code " + pcf.code + ") - " + pcf.descr,
                "Catalog file: " + pcf.Filename,
                "Serial number: " + prj.SerialNo,
                "Version: " + prj.Version,
                "CRC: " + prj.GetCRC().ToString("X8"),
                "Connection: " + prj.CommString,
            };
            // ToList binds the grid to a snapshot taken when the dialog opens.
            changeLogGrid.DataSource = prj.ChangeLog.ToList();
        }
    }
}
