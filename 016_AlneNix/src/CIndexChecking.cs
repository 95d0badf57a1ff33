/*
 * Registers an SQLite scalar function that reports whether any 16-bit value packed into the blob
 * arguments appears in the list stored under the name in the first argument.
 */
using System;
using System.Collections.Generic;

using System.Data.SQLite;
using System.Windows.Forms;

namespace AlneNix
{
    [SQLiteFunctionAttribute(Name = "CHK_BLOCK", FuncType = FunctionType.Scalar)]
    public class CIndexChecking : SQLiteFunction
    {
        /// <summary>
        /// Lookups read this static table, so an entry must exist before a query calls the
        /// function.
        /// </summary>
        public static Dictionary<string, Int16[]> checking_indexes = new Dictionary<string, Int16[]>();

        public override object Invoke(object[] args)
        {
            string name = args[0] as string;
            if (!checking_indexes.ContainsKey(name)) return false;

            Int16[] list = checking_indexes[name];
            for (int i = 1; i < args.Length; ++i)
            {
                var buff = args[i] as Byte[];
                // Arguments that are not blobs are skipped.
                if (buff == null) continue;

                Int16[] arr = new Int16[buff.Length / 2];
                // Bytes are read in machine byte order, so on little-endian hardware the bytes 01
                // 00 become 1.
                Buffer.BlockCopy(buff, 0, arr, 0, buff.Length);
                if (Array.Exists(arr, (v) => Array.IndexOf(list, v) >= 0)) return true;
            }
            return false;
        }
    }
}
