/*
 * Asks WinINet whether the machine reports a connected state and returns that answer.
 */
using System.Runtime.InteropServices;

namespace JalsaNix.Styles.Helpers
{
    public static class InternetConnectionManager
    {
        [DllImport("wininet.dll", SetLastError = true)]
        private static extern bool InternetGetConnectedState(out int lpdwFlags, int dwReserved);

        public static bool Check()
        {
            int desc;
            // The connection-type flags written to desc are discarded.
            return InternetGetConnectedState(out desc, 0);
        }
    }
}
