/*
 * Encodes the detection types active on one channel as a channel byte, a count byte and one byte
 * per type. Tampering is never kept in the list. The parser turns it into cameraTamperingEnabled
 * and drops repeated types, and the writer counts it and appends it last. Clone relies on this
 * pair, encoding and then re-parsing, so a copy holds only what the byte form can carry.
 */
using System.Collections.Generic;
using libTools;

namespace libIVSDataStruct
{
    public class CIVSCurrentDetections : System.ICloneable
    {
        public byte channel;
        public List<IVSTypes> currentDetections = null;
        public bool cameraTamperingEnabled = false;

        #region ctors

        private CIVSCurrentDetections()
        {
        }

        public CIVSCurrentDetections(byte[] descriptorData, int offset)
        {
            currentDetections = new List<IVSTypes>();
            cameraTamperingEnabled = false;
            // The parse runs from offset to the end of the array.
            using (BEMemoryStream ms = new BEMemoryStream(descriptorData, offset, descriptorData.Length - offset))
            {
                channel =(byte) ms.ReadByte();
                byte count = (byte) ms.ReadByte();
                for (int i = 0; i < count; i++)
                {
                    IVSTypes type = (IVSTypes) (byte) ms.ReadByte();
                    // Tampering is held as a flag, so it never appears in currentDetections, even
                    // when it is sent more than once.
                    if (type == IVSTypes.Tampering)
                    {
                        cameraTamperingEnabled = true;
                    }
                    else if (!currentDetections.Contains(type))
                        currentDetections.Add(type);
                }
            }
        }

        public CIVSCurrentDetections(byte ch)
        {
            channel = ch;
            currentDetections = new List<IVSTypes>();
            cameraTamperingEnabled = false;
        }

        #endregion

        public byte[] ToDescriptorData()
        {
            using (BEMemoryStream ms = new BEMemoryStream())
            {
                ms.WriteByte(channel);
                byte count = (byte) currentDetections.Count;
                // The count includes the tampering entry, so two listed types plus tampering give
                // 3. The byte cast keeps only the low 8 bits.
                if (cameraTamperingEnabled) count++;
                ms.WriteByte(count);
                for (int i = 0; i < currentDetections.Count; i++)
                {
                    ms.WriteByte((byte) currentDetections[i]);
                }
                // The tampering entry always comes after every listed type.
                if (cameraTamperingEnabled) ms.WriteByte(0x04);
                return ms.ToArray();
            }
        }

        #region ICloneable Members

        public object Clone()
        {
            // Going through the encoding preserves list order and the tampering flag.
            return new CIVSCurrentDetections(ToDescriptorData(), 0);
        }

        #endregion
    }


}
