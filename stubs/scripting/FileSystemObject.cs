// Stand-in for the COM Scripting runtime (scrrun.dll: FileSystemObject, Drive, DriveTypeConst), which
// Linux has not. Only the members the site calls: the machine's drives, of which the root file system is
// the fixed one, with its file system id (statvfs f_fsid) as its serial number, as Windows gives a
// volume's serial number.
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Scripting
{
    public enum DriveTypeConst { UnknownType = 0, Removable = 1, Fixed = 2, Remote = 3, CDRom = 4, RamDisk = 5 }

    public class Drive
    {
        internal Drive(string path, DriveTypeConst type) { Path = path; DriveType = type; }

        public string Path { get; private set; }
        public DriveTypeConst DriveType { get; private set; }

        [DllImport("libc", SetLastError = true)]
        static extern int statvfs(string path, byte[] buffer);

        public int SerialNumber
        {
            get
            {
                var buffer = new byte[256];
                if (statvfs(Path, buffer) != 0) return 0;
                // struct statvfs on 64-bit Linux: eight unsigned longs, then f_fsid.
                return System.BitConverter.ToInt32(buffer, 64);
            }
        }
    }

    public class FileSystemObject
    {
        public IEnumerable<Drive> Drives
        {
            get { yield return new Drive("/", DriveTypeConst.Fixed); }
        }
    }
}
