using System;
using System.Diagnostics;
using System.IO;

namespace CsTests
{
    /// <summary>
    /// The repository's root, found above this build's folder, and the start of a Python stand-in
    /// of stubs/ from there.
    /// </summary>
    static class StandIn
    {
        internal static readonly string Root = FindRoot();

        private static string FindRoot()
        {
            string dir = AppDomain.CurrentDomain.BaseDirectory.TrimEnd('/');
            while (!File.Exists(Path.Combine(dir, "DriveTools.slnx")))
                dir = Path.GetDirectoryName(dir);
            return dir;
        }

        /// <summary>Starts python3 with stubs/&lt;script&gt; and the arguments; the caller reads its output.</summary>
        internal static Process Start(string script, string arguments) =>
            Process.Start(new ProcessStartInfo("python3", $"{Root}/stubs/{script} {arguments}")
            { UseShellExecute = false, RedirectStandardOutput = true });
    }
}
