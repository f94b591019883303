namespace SafetyGUI {
    /// <summary>
    /// Placeholder so that the WinExe builds until Program.Main starts MainForm; it goes when
    /// Program.cs comes in.
    /// </summary>
    static class EntryPoint {
        static void Main() {
        }
    }
}
