/*
 * Wraps values from a native RTSP client into .NET event argument objects: replies to commands
 * with a result code and text, received RTP frames as raw pointers with a presentation time, and
 * media details read from a native subsession. The constructors are internal and unsafe and take
 * native pointers. They turn native C strings into managed strings, and a null string becomes
 * empty.
 */
using System;

namespace libRTSPClient
{    
    public class RTSPEventArgs : EventArgs
    {
        public RTSPCommands command;
        public enum RTSPCommands
        {
            OPTIONS,
            GETPARAMETER,
            DESCRIBE,
            SETUP,
            PLAY,
            TEARDOWN,
            CLOSED,
        }
        public int result_code;
	public string result_str;
        /// <summary>
        /// A null reply text gives an empty result_str, so handlers need no null check; otherwise
        /// characters are read up to the first zero byte.
        /// </summary>
        unsafe internal RTSPEventArgs(RTSPCommands cmd,int code,sbyte *s)
        {
            command = cmd;
            result_code = code;
            if (s != null)
            {
                result_str = new string(s);
            }
            else
            {
                result_str = string.Empty;
            }

        }
    }

    public class RTPEventArgs : EventArgs
    {
        public IntPtr data;
        public uint length;
        public TimeSpan pts;
        public IntPtr Subsession_id;       


        static TimeSpan ts_base;
        static RTPEventArgs()
        {

            DateTime ts = DateTime.Now;
            ts_base = new TimeSpan(ts.Ticks);
        }
        /// <summary>
        /// The frame bytes are not copied: data keeps the native address, and length says how many
        /// bytes start there.
        /// </summary>
        unsafe internal RTPEventArgs(byte* frame_data, uint frame_size, TimeSpan timestamp, void *session_id)
        {
            IntPtr ipData = (IntPtr)frame_data;          
            data = ipData;
            length = frame_size;
            pts = timestamp;            
            IntPtr ipsession = (IntPtr)session_id;
            Subsession_id = ipsession;
        }
    }
    public class SDPEventArgs : EventArgs
    {
        public string MediumName;
        public string CodecName;
        public string SpropParameterSets;
        public string Config;
        public uint VideoFPS;
        public uint VideoWidth;
        public uint VideoHeight;
        public uint RTPTimestampFrequency;
        public bool Receive;
        public IntPtr Subsession_id;
        /// <summary>
        /// Each string starts out empty and is replaced only when its native accessor returns a
        /// non-null pointer; Subsession_id keeps the subsession's address as an opaque handle.
        /// </summary>
        unsafe internal SDPEventArgs(MediaSubsession* subsession)
        {
            MediumName = string.Empty;
            CodecName = string.Empty;
            SpropParameterSets = string.Empty;
            Config = string.Empty;
            VideoFPS = subsession->videoFPS();
            VideoWidth = subsession->videoWidth();
            VideoHeight = subsession->videoHeight();
            RTPTimestampFrequency = subsession->rtpTimestampFrequency();
            Receive = false;
            IntPtr ipSession = (IntPtr)subsession;
            Subsession_id = ipSession;

            if (subsession->mediumName() != null)
            {
                MediumName = new string(subsession->mediumName());
            }
            if (subsession->codecName() != null)
            {
                CodecName = new string(subsession->codecName());
            }
            if (subsession->sPropParameterSets() != null)
            {
                SpropParameterSets = new string(subsession->sPropParameterSets());
            }
            // Config comes from GetSubsessionName, which is called twice: once to test for null
            // and once to copy.
            if (Module1.GetSubsessionName(subsession) != null)
            {
                Config = new string(Module1.GetSubsessionName(subsession));
            }
        }
    }


}
