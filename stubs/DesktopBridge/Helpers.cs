// Stand-in for DesktopBridge.Helpers (not served): IsRunningAsUwp() is true only when the process runs
// with a package identity, which it asks the system for (kernel32 GetCurrentPackageFullName); a system
// without that notion has no package identity, so the answer there is false.
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace DesktopBridge
{
    public class Helpers
    {
        private const long APPMODEL_ERROR_NO_PACKAGE = 15700L;

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        private static extern int GetCurrentPackageFullName(ref int packageFullNameLength, StringBuilder packageFullName);

        public bool IsRunningAsUwp()
        {
            try
            {
                int length = 0;
                return GetCurrentPackageFullName(ref length, null) != APPMODEL_ERROR_NO_PACKAGE;
            }
            catch (Exception)
            {
                // No kernel32 with package identities (older Windows, or no Windows at all).
                return false;
            }
        }
    }
}
