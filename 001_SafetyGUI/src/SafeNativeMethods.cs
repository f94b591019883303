/*
 * Imports the shlwapi PathCompactPathEx function, which shortens szPath with an ellipsis to fit
 * cchMax characters, terminator included, writing into pszOut.
 */
using System.Runtime.InteropServices;
using System.Text;
using System.Security;

namespace SafetyGUI
{
    [SuppressUnmanagedCodeSecurity]
    static class SafeNativeMethods
    {
        [DllImport("shlwapi.dll", CharSet = CharSet.Unicode)]
        [return: MarshalAs(UnmanagedType.Bool)]
        public static extern bool PathCompactPathEx([Out] StringBuilder pszOut, string szPath, int cchMax, int dwFlags);
    }
}
