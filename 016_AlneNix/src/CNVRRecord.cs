using System;
using System.IO;
using System.Runtime.InteropServices;

namespace AlneNix
{
    /// <summary>
    /// Recorder-wide parts: the camera status sent to clients, and the per-channel links to the
    /// recording files (Links\&lt;RecNo&gt;\&lt;file&gt; in the folder of the file).
    /// </summary>
    public class CNVRRecord
    {
        public class CameraStatusInfo
        {
            public string mac;
            public string Name;
            public bool Connection;
            public bool Record;
        }

        /// <summary>
        /// The NVR runs under Mono on Linux: links are made by the C library.
        /// </summary>
        private static class NativeMethods
        {
            [DllImport("libc", SetLastError = true)]
            public static extern int symlink(string target, string linkpath);
        }

        private static string GetLinkName(TxStruct.DBFileInfo fi)
        {
            string dir = Path.GetDirectoryName(Path.GetFullPath(fi.FullFileName));
            return Path.Combine(Path.Combine(Path.Combine(dir, "Links"), fi.RecNo.ToString()), fi.FileName);
        }

        /// <summary>
        /// Called on the first frame written to a file; a failure is only logged.
        /// </summary>
        public static void CreateSymlink(TxStruct.DBFileInfo fi)
        {
            try
            {
                string link = GetLinkName(fi);
                Directory.CreateDirectory(Path.GetDirectoryName(link));
                File.Delete(link);
                if (NativeMethods.symlink(Path.GetFullPath(fi.FullFileName), link) != 0)
                    CLog.WriteLine(CLog.LogType.Warring, "CreateSymlink {0} failed, err={1}", link, Marshal.GetLastWin32Error());
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Execption, "CreateSymlink Exception! msg={0}", ex.Message);
            }
        }

        /// <summary>
        /// Called when a file is recycled.
        /// </summary>
        public static void DeleteLink(TxStruct.DBFileInfo fi)
        {
            try
            {
                File.Delete(GetLinkName(fi));
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Execption, "DeleteLink Exception! msg={0}", ex.Message);
            }
        }
    }
}
