/*
 * Reads a current-value descriptor from part of a byte array, and builds the matching get command.
 * The descriptor is one channel byte, one IVS type byte and one count byte, followed by that many
 * value bytes, read in that order into the public fields. The type-only constructor leaves channel
 * at zero and the value list empty.
 */
using System;
using System.Collections.Generic;
using libTools;

namespace libIVSDataStruct
{
    /// <summary>
    /// current value描述符(set)
    /// </summary>
    public class CCurrentValue : EventArgs
    {
        #region 公共字段
        /// <summary>
        /// 通道号
        /// </summary>
        public byte channel;
        /// <summary>
        /// ivs类型
        /// </summary>
        public IVSTypes ivsType;
        /// <summary>
        /// current value集合
        /// </summary>
        public List<byte> current_value = new List<byte>();
		#endregion
        
		#region ctors
        /// <summary>
        /// Only the dataLength bytes starting at offset are visible to the parse.
        /// </summary>
        public CCurrentValue(byte[] descriptorData, int offset, int dataLength)
        {
            using (BEMemoryStream ms = new BEMemoryStream(descriptorData, offset, dataLength))
            {
                ParsingDescriptorData(ms);
            }
        }

		private void ParsingDescriptorData(BEMemoryStream ms)
		{
            channel = (byte)ms.ReadByte();
            ivsType = (IVSTypes)(byte)ms.ReadByte();
		    // The count is a single byte, so at most 255 values are read; a count of 3 consumes
		    // the next three bytes.
		    int current_value_Count = ms.ReadByte();
            for (int i = 0; i < current_value_Count; i++)
            {
                current_value.Add((byte)ms.ReadByte());
            }
		}
        #endregion

        #region cmd
        public CCurrentValue(IVSTypes type)
        {
            this.ivsType = type;
        }
        /// <summary>
        /// 构造Get命令
        /// </summary>
        public static byte[] CreateGetCommand(byte channel, IVSTypes type)
        {
            using (var ms = new BEMemoryStream())
            {
                // The command is exactly two bytes, channel then type, the same order the
                // descriptor starts with.
                ms.WriteBytes(channel, (byte)type);
                return ms.ToArray();
            }
        }
        #endregion
    }
}
