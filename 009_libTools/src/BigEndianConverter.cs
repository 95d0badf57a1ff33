using System;

namespace libTools
{
    public static class BigEndianConverter
    {
        /// <summary>
        /// A MAC written as 12 hex digits ("0011223344AA"; ':' or '-' between the pairs are
        /// allowed) gives its 6 bytes, first pair first.
        /// </summary>
        public static byte[] MacToBytes(string mac)
        {
            string hex = mac.Replace(":", "").Replace("-", "");
            byte[] bytes = new byte[6];
            for (int i = 0; i < bytes.Length; i++)
                bytes[i] = Convert.ToByte(hex.Substring(i * 2, 2), 16);
            return bytes;
        }
    }
}
