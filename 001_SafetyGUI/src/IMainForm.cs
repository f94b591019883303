using System.Linq;

namespace SafetyGUI
{
    using SafetyGUI.Properties;

    /// <summary>
    /// Callbacks from the document back into MainForm
    /// </summary>
    internal interface IMainForm
    {
        /// <summary>
        /// Update the title bar of the SafetyGUI GUI
        /// </summary>
        /// <param name="filename">Update filename</param>
        /// <param name="modifiedFlag">Mark file as modified</param>
        void UpdateTitle(string filename, bool modifiedFlag);
        /// <summary>
        /// Add log message entry in the SafetyGUI GUI
        /// </summary>
        /// <param name="msg">Add log message entry</param>
        /// <param name="data">Add log message data</param>
        void Log(string msg, object data = null);
        /// <summary>
        /// Update a filename into the MRU structure of the SafetyGUI GUI
        /// </summary>
        /// <param name="filename">Update file name.</param>
        void AddFilenameToMRU(string filename);
        /// <summary>
        /// Notifies the SafetyGUI GUI that a change log entry was added
        /// </summary>
        void OnChangeLogEntryAdded();
    }
}
