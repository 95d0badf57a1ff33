/*
 * Runs the frmHostDecode window with its launch arguments until that window closes.
 */
using System;
using System.Windows.Forms;

namespace VsvcHostDecode
{
    static class Program
    {
        /// <summary>
        /// Started by libShmVsvc.CShmVsvcDecode: "name" count size pid.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            // The constructor takes size, count, name, pid; a missing or non-numeric argument
            // throws.
            Application.Run(new frmHostDecode(int.Parse(args[2]), int.Parse(args[1]), args[0], int.Parse(args[3])));
        }
    }
}
