/*
 * Holds a recognized plate string and its whitelist flag, decoded from and encoded to a byte
 * payload with UTF-16 text. The parsing constructor and ToByteArray use the same order, string
 * first and flag second, so the output of one feeds the other. Clone builds an independent copy
 * through the private constructor.
 */
#region

using System;
using System.Text;
using libTools;

#endregion

namespace libIVSDataStruct
{
    /// <summary>
    ///     车牌识别用于白名单的对象类
    /// </summary>
    public class CLPRInfo : ICloneable
    {
        public string LPR_String = "";
        public bool isWhiteList = false;

        /// <summary>
        ///     初始化CLPRInfo(仅供clone内部调用)
        /// </summary>
        /// <param name="lprStr"></param>
        /// <param name="whiteList"></param>
        private CLPRInfo(string lprStr, bool whiteList)
        {
            LPR_String = lprStr;
            isWhiteList = whiteList;
        }

        /// <summary>
        ///     初始化CLPRInfo
        /// </summary>
        /// <param name="bData"></param>
        public CLPRInfo(byte[] bData)
        {
            using (var ms = new BEMemoryStream(bData))
            {
                // Parsing decodes the plate text as UTF-16.
                ms.Encoding = Encoding.Unicode;
                LPR_String = ms.ReadStringAndLength(typeof(byte));
                isWhiteList = ms.ReadBoolean();
            }
        }

        /// <summary>
        ///     数据转换成字节数组
        /// </summary>
        /// <returns></returns>
        public byte[] ToByteArray()
        {
            using (var ms = new BEMemoryStream())
            {
                // Must match the encoding set in the parsing constructor, or the plate text would
                // not read back the same.
                ms.Encoding = Encoding.Unicode;
                ms.WriteStringWithLength(LPR_String, typeof(byte));
                ms.WriteBoolean(isWhiteList);

                return ms.ToArray();
            }
        }

        /// <summary>
        ///     克隆对象
        /// </summary>
        /// <returns></returns>
        public object Clone()
        {
            // Strings are immutable, so sharing LPR_String keeps the copy independent.
            return new CLPRInfo(LPR_String, isWhiteList);
        }
    }
}
