/*
 * Deletes a file through the Windows shell rather than File.Delete, with undo allowed and no
 * confirmation prompt; a missing file is skipped.
 */
using System.IO;
using System.Runtime.InteropServices;

namespace JalsaNix.Styles.Helpers
{
    public static class FileHelper
    {
        public const int FO_DELETE = 3;
        public const int FOF_ALLOWUNDO = 0x40;
        public const int FOF_NOCONFIRMATION = 0x0010;

        [DllImport("shell32.dll", CharSet = CharSet.Auto)]
        public static extern int SHFileOperation(ref SHFILEOPSTRUCT FileOp);

        public static void DeleteFile(FileInfo file)
        {
            if (file.Exists)
            {
                SHFILEOPSTRUCT fileops = new SHFILEOPSTRUCT();
                fileops.wFunc = FO_DELETE;
                fileops.fFlags = FOF_ALLOWUNDO | FOF_NOCONFIRMATION;
                // The shell reads pFrom as a list of names closed by an extra null, hence the two
                // trailing null characters.
                fileops.pFrom = file.FullName + '\0' + '\0';
                SHFileOperation(ref fileops);
            }
        }
    }
}
