/*
 * Converts between 8- or 16-bit PCM samples and 4-bit ADPCM codes, two codes per byte with the
 * high nibble first. Both directions predict each sample from the last reconstructed sample
 * (_presample) and a step-table index (_preindex), and every coded nibble updates that shared
 * state, so consecutive calls continue one stream. Samples are handled as unsigned: 16-bit signed
 * PCM is offset by 0x8000 going in and shifted back coming out. The Decode overloads all end in
 * the offset/len version, which calls ADPCMDecode per nibble, while Encode calls ADPCM_Encode per
 * sample.
 */
using System;
using System.Text;

namespace CAdpcm
{
    public class clsAdpcm
    {
        #region 变量

        //步长变化表
        private sbyte[] IndexTable =new sbyte[]{                  
                 -1, -1, -1, -1, 2, 4, 6, 8,                  
                 -1, -1, -1, -1, 2, 4, 6, 8 
        };

        //量化步长表
        private ushort[] StepSizeTable = new ushort[]{ 
                7, 8, 9, 10, 11, 12, 13, 14, 16, 17, 
                19, 21, 23, 25, 28, 31, 34, 37, 41, 45, 
                50, 55, 60, 66, 73, 80, 88, 97, 107, 118, 
                130, 143, 157, 173, 190, 209, 230, 253, 279, 307, 
                337, 371, 408, 449, 494, 544, 598, 658, 724, 796, 
                876, 963, 1060, 1166, 1282, 1411, 1552, 1707, 1878, 2066, 
                2272, 2499, 2749, 3024, 3327, 3660, 4026, 4428, 4871, 5358, 
                5894, 6484, 7132, 7845, 8630, 9493, 10442, 11487, 12635, 13899, 
                15289, 16818, 18500, 20350, 22385, 24623, 27086, 29794, 32767 
        };

        private byte bitPerSample = 16;
        /// <summary>
        /// Starts at the middle of the unsigned range; the constructor sets 128 for 8-bit and 32768
        /// for 16-bit.
        /// </summary>
        private UInt16 _presample = 0x8000;
        private byte _preindex = 0;

        /// <summary>
        /// Upper clamp for reconstructed samples; the lower clamp is 0.
        /// </summary>
        private int _sampleMax = 0xFFFF;
        private sbyte _indexMax = 88;     //最大－最小，转换后ADPCM码序列的动态范围

        #endregion 变量
        /// <summary>
        /// Any width other than 16 gets the 8-bit limits.
        /// </summary>
        public clsAdpcm(byte bps)
        {
            bitPerSample = bps;
            _presample = (ushort)Math.Pow(2, bps - 1);
            if (bps == 16)
            {
                _sampleMax = 0xFFFF;
                _indexMax = 88;
            }
            else
            {
                _sampleMax = 0xFF;
                _indexMax = 29;
            }
        }

        /********************************************************************************/
        #region 类成员函数
        /********************************************************************************/
        /// <summary>
        /// 解码程序
        /// </summary>
        /// <param name="ADPCM"></param>
        /// <param name="PCM"></param>
        /// <returns></returns>
        public bool Decode(byte[] ADPCM, ref byte[] PCM, ushort preSample, byte preIndex)
        {
            // Seeding the state lets a block be decoded on its own, for example with the sample
            // and index that Encode returned for it.
            _presample = preSample;
            _preindex = preIndex;

            return Decode(ADPCM, ref PCM);
        }

        public bool Decode(byte[] ADPCM, int offset, int len, ref byte[] PCM, ushort preSample, byte preIndex)
        {
            _presample = preSample;
            _preindex = preIndex;

            return Decode(ADPCM, offset, len, ref PCM);
        }

        public bool Decode(byte[] ADPCM, int offset, int len, ref byte[] PCM)
        {
            // Each input byte yields two samples, so len = 10 gives 20 bytes at 8 bits and 40
            // bytes at 16 bits.
            Array.Resize<byte>(ref PCM, len * bitPerSample / 4);

            int p = 0;
            UInt16 pcmdata = 0;
            for (int k = offset; k < offset + len; k++)
            {
                byte[] data = new byte[2];

                // High nibble first, the same order Encode packs them in.
                data[0] = (byte)((ADPCM[k] >> 4) & 0Xf);
                data[1] = (byte)((ADPCM[k]) & 0Xf);

                for (int j = 0; j < 2; j++)
                {
                    // If decoding throws, the call returns false with PCM only partly written and
                    // the state already advanced.
                    try
                    {
                        pcmdata = ADPCMDecode(data[j]);
                    }
                    catch (Exception)
                    {
                        return false;
                    }

                    if (8 == bitPerSample)
                    {
                        PCM[p] = (byte)pcmdata;
                        p++;
                    }
                    else if (16 == bitPerSample)
                    {
                        // Undoes the encoder's offset: 0x8000 becomes 0 and 0x7FFF wraps to
                        // 0xFFFF, which is -1 as signed; the bytes come out in machine byte order.
                        pcmdata -= 0x8000;
                        byte[] arr = System.BitConverter.GetBytes(pcmdata);
                        Array.Copy(arr, 0, PCM, p, arr.Length);
                        p += 2;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// 解码程序
        /// </summary>
        /// <param name="ADPCM"></param>
        /// <param name="PCM"></param>
        /// <returns></returns>
        public bool Decode(byte[] ADPCM, ref byte[] PCM)
        {
            return Decode(ADPCM, 0, ADPCM.Length, ref PCM);
        }

        /// <summary>
        /// ADPCM解码用
        /// </summary>
        /// <param name="code"></param>
        /// <returns></returns>
        private UInt16 ADPCMDecode(byte code)
        {
            int sample = _presample;
            int diffq;                  // 解码值
            sbyte index = (sbyte)_preindex;
            Int32 step = StepSizeTable[index];

            // Rebuilds the difference as step/8 plus step, step/2 and step/4 for each set
            // magnitude bit; with step 16 and code 5 that is 2 + 16 + 4 = 22.
            diffq = step >> 3;

            if (0x4 == (code & 0x4)) diffq += step;
            if (0x2 == (code & 0x2)) diffq += step >> 1;
            if (0x1 == (code & 0x1)) diffq += step >> 2;

            if (0x8 == (code & 0x8)) sample -= (UInt16)diffq;
            else sample += (UInt16)diffq;

            // Clamping keeps the prediction inside the unsigned sample range.
            if (sample > _sampleMax) sample = _sampleMax;
            else if (sample < 0) sample = 0;

            // The index moves only after the sample has been rebuilt with the old step.
            index += IndexTable[code];

            if (index < 0) index = 0;
            else if (index > _indexMax) index = _indexMax;

            _presample = (UInt16)sample;
            _preindex = (byte)index;

            return (UInt16)sample;
        }

        /// <summary>
        /// 编码程序
        /// </summary>
        /// <param name="PCM"></param>
        /// <param name="ADPCM"></param>
        /// <param name="sample"></param>
        /// <param name="index"></param>
        public void Encode(byte[] PCM, ref byte[] ADPCM, ref UInt16 sample, ref byte index)
        {
            // Returns the state as it stood before this block, so the block can later be decoded
            // on its own.
            sample = _presample;
            index = _preindex;

            // 压缩数据		
            int adpcmLen = (8 == bitPerSample) ? PCM.Length / 2 : PCM.Length / 4;
            // The output array is reused only when its length already fits; an odd trailing sample
            // is dropped, so 7 bytes of 8-bit PCM give 3 ADPCM bytes.
            if (ADPCM == null || !ADPCM.Length.Equals(adpcmLen))
                ADPCM = new byte[adpcmLen];

            UInt16 PCM1, PCM2;
            int p = 0;
            if (8 == bitPerSample)
            {
                for (int k = 0; k < ADPCM.Length; k++)
                {
                    PCM1 = PCM[p];
                    p += 1;
                    PCM2 = PCM[p];
                    p += 1;
                    ADPCM[k] = (byte)((ADPCM_Encode(PCM1) << 4) & 0xF0 | (ADPCM_Encode(PCM2)) & 0x0F);
                }
            }
            else
            {
                for (int k = 0; k < ADPCM.Length; k++)
                {
                    // Adding 0x8000 inside a UInt16 cast maps signed -32768..32767 onto 0..65535.
                    PCM1 = (UInt16)(BitConverter.ToUInt16(PCM, p) + 0x8000);
                    p += 2;
                    PCM2 = (UInt16)(BitConverter.ToUInt16(PCM, p) + 0x8000);
                    p += 2;
                    ADPCM[k] = (byte)((ADPCM_Encode(PCM1) << 4) & 0xF0 | (ADPCM_Encode(PCM2)) & 0x0F);
                }
            }
        }

        /******************************************************/
        /// <summary>
        /// ADPCM编码用
        /// </summary>
        /// <param name="sample"></param>
        /// <returns></returns>
        private byte ADPCM_Encode(UInt16 sample)
        {
            // Encodes the difference by successive approximation: predicted 1000, input 1030 and
            // step 16 give diff 30, so bit 4 is set (diff 14, diffq 18), then bit 2 (diff 6, diffq
            // 26), then bit 1 (diffq 30), giving code 7.
            int _sample = _presample;              // [-32768, 32767]
            int diff;                   // 当前采样值和预测值之差 [0, 65535]
            int diffq;                  // 解码值
            sbyte _index = (sbyte)_preindex;               // 索引预测值 Index_n
            int step = StepSizeTable[_index];

            diff = sample - _sample;                // 求取差分值
            byte code;
            if (diff >= 0) code = 0;
            else
            {
                code = 8;
                diff = -diff;	    // 取绝对值
            }
            // Starting at step/8 rounds the quantized difference toward the middle of each
            // interval, matching ADPCMDecode.
            diffq = step >> 3;                       // 求2分之一步长
            if (diff >= step)                       // diff是否超过步长step
            {
                code |= 4;                          // 编码最高位置为“1”
                diff -= step;                       // 求出差分后剩余的部分(余数)
                diffq += step;                       // 求取Diffq近似小数值，（Diffq<=diff）
            }
            step >>= 1;                             // 步长自身除2		
            if (diff >= step)                       // 是否当前步长仍能分配
            {
                code |= 2;                          // 置1
                diff -= step;                        // 条件成立，继续求差分之后的余数
                diffq += step;                       // 求取Diffq近似小数值
            }
            step >>= 1;                             // 步长除2		
            if (diff >= step)                       // 步长仍能容纳diff，
            {
                code |= 1;                          // 置1
                diffq += step;                       // 求取差分近似小数值，等同于diff -= step;
            }

            // The prediction is moved by diffq rather than the true sample, so the encoder follows
            // the same state a decoder will rebuild.
            if (8 == (code & 8)) _sample -= diffq;             // 根据编码值的符号来得到差分近似值
            else _sample += diffq;                 // diff从diffq来近似，表达不准确或有失真

            if (_sample > _sampleMax) _sample = _sampleMax;       // sample限制在0～65535之间
            else if (_sample < 0) _sample = 0;
            // A code of 7 adds 8 to the index, while codes 0–3 lower it by 1.
            _index += IndexTable[code];           // 调整步长变化指数 

            if (_index > _indexMax) _index = _indexMax;
            else if (_index < 0) _index = 0;
            _presample = (UInt16)_sample;
            _preindex = (byte)_index;

            return (byte)(code & 0x0f);           // 返回4位的编码值
        }

        /******************************************************/

        ~clsAdpcm()
        {
        }
        #endregion 类成员函数
    }
}
