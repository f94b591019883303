/*
 * Names the three kinds of change log action: upload, download and change.
 */
namespace SafetyGUI
{
    using SafetyGUI.Properties;

    internal enum ChangeLogAction { Upload, Download, Change }
}
