/*
 * Mirrors, field for field and in declaration order, the shell32 structure that SHFileOperation
 * takes. Sequential layout and the automatic character set make the strings marshal in the
 * platform's own width, so moving a field would break the call.
 */
using System;
using System.Runtime.InteropServices;

namespace JalsaNix.Styles.Helpers
{
    /// <summary>
    /// The shell32 SHFILEOPSTRUCT that SHFileOperation takes.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
    public struct SHFILEOPSTRUCT
    {
        public IntPtr hwnd;
        [MarshalAs(UnmanagedType.U4)]
        public int wFunc;
        public string pFrom;
        public string pTo;
        public short fFlags;
        [MarshalAs(UnmanagedType.Bool)]
        public bool fAnyOperationsAborted;
        public IntPtr hNameMappings;
        public string lpszProgressTitle;
    }
}
