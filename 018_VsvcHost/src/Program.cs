using System;
using System.Windows.Forms;

namespace VsvcHost
{
    static class Program
    {
        /// <summary>
        /// Started by libShmVsvc.CShmVsvcEncode: "name" count size dstW dstH quality gop pid.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Application.Run(new frmHost(Int32.Parse(args[2]), Int32.Parse(args[1]), args[0], UInt32.Parse(args[5]),
                UInt32.Parse(args[6]), Int32.Parse(args[3]), Int32.Parse(args[4]), Int32.Parse(args[7])));
        }
    }
}
