/*
 * Holds the settings of a motion-enhanced detection type on one channel and converts them to and
 * from a descriptor. Both directions handle channel and type first. Only Face adds the detect mode
 * and the mask and snapshot flags, so for other types the descriptor is just those two bytes and
 * the remaining fields keep their defaults. ToDescriptorData writes fields in the order the
 * parsing constructor reads them, so its output parses back to the same values.
 */
#region

using libTools;

#endregion

namespace libIVSDataStruct
{
    /// <summary>
    ///     Motion Enhanced 视频增强分析设置
    /// </summary>
    public class CMotionEnhancedSettings
    {
        /// <summary>
        ///     脸部/口罩检测模式
        /// </summary>
        public enum FaceDetectModes : byte
        {
            /// <summary>
            ///     单脸
            /// </summary>
            Single = 0x00,

            /// <summary>
            ///     群体
            /// </summary>
            Multi = 0x01
        }

        public int channel;
        public IVSTypes ivsType;

        // Face/Mask检测模式(单脸/群体)
        public FaceDetectModes DetectMode = FaceDetectModes.Single;

        // maskEnabled/snapJPGEnabled
        public bool maskEnabled = false; // 是否检测口罩
        public bool snapJPGEnabled = false; // 图片数据是否截JPG

        /// <summary>
        ///     初始化CMotionEnhancedSettings
        /// </summary>
        public CMotionEnhancedSettings(IVSTypes IVSType)
        {
            // channel stays 0 here and must be set before ToDescriptorData if another channel is
            // meant.
            ivsType = IVSType;
        }

        /// <summary>
        ///     初始化CMotionEnhancedSettings
        /// </summary>
        /// <param name="descriptorData">描述符数据</param>
        /// <param name="offset">偏移量</param>
        public CMotionEnhancedSettings(byte[] descriptorData, int offset)
        {
            using (var ms = new BEMemoryStream(descriptorData, offset, descriptorData.Length - offset))
            {
                channel = ms.ReadByte(); // 通道
                ivsType = (IVSTypes) (byte) ms.ReadByte(); // 智能类型

                switch (ivsType)
                {
                        // 人脸检测
                    case IVSTypes.Face:
                        // The mode byte is cast without a check, so values other than 0 and 1 are
                        // kept as undefined enum values.
                        DetectMode = (FaceDetectModes) (byte) ms.ReadByte(); // 多脸，单脸设置
                        maskEnabled = ms.ReadBoolean();
                        snapJPGEnabled = ms.ReadBoolean();
                        break;
                }
            }
        }

        /// <summary>
        ///     编码Descriptor数据
        /// </summary>
        /// <returns></returns>
        public byte[] ToDescriptorData()
        {
            using (var ms = new BEMemoryStream())
            {
                // channel is written as one byte, so only its low 8 bits survive.
                ms.WriteByte((byte) channel); // 通道
                ms.WriteByte((byte) ivsType); // 智能类型

                switch (ivsType)
                {
                        // Face/Mask检测
                    case IVSTypes.Face:
                        ms.WriteByte((byte) DetectMode);
                        ms.WriteBoolean(maskEnabled);
                        ms.WriteBoolean(snapJPGEnabled);
                        break;
                }

                return ms.ToArray();
            }
        }
    }
}
