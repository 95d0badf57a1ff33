/*
 * Drives a serial-attached watchdog board with short ASCII commands and tracks its replies. Each
 * command starts with '@', usually ends with a one-hex-digit XOR checksum, and SendCmd writes it
 * followed by CRLF. Most commands then spin in WaitWhgResponse for up to 100 ms until the receive
 * path clears m_bWaitResponse. Receiving runs on the port's DataReceived callback, or on a polling
 * thread under Mono: bytes are buffered, split on CRLF, checksum-checked, and parsed into the
 * cached status fields that the getters return. InitUsbWatchDog must succeed before anything else
 * is sent, and every command is skipped while the port is closed.
 */
using System;
using System.Collections.Generic;
using System.IO.Ports;

namespace AlneNix
{
    public class CTxUsbWatchDog : IDisposable
    {
        /// <summary>
        /// Raised on the receiving thread with every frame that passes CheckCmd, including its
        /// trailing CRLF.
        /// </summary>
        public delegate void EH_DataShow(string DataInput);
        public event EH_DataShow OnDataShow;

        public delegate void EH_ODINInfo(string ODIN);
        public event EH_ODINInfo OnODINShow;

        
        /// <summary>
        /// Mono 6.8 cannot open a pseudo-terminal (the watchdog stand-in's port): its DTR/RTS ioctl
        /// fails there. Its MonoPosixHelper is pointed at stubs/native/serialpty.c when that lies
        /// beside this assembly.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("__Internal")]
        private static extern void mono_dllmap_insert(IntPtr assembly, string dll, string func, string tdll, string tfunc);
        /// <summary>
        /// Runs once, before the type is first used. On Mono, when libserialpty.so sits in the
        /// assembly's directory, calls bound for MonoPosixHelper are redirected to that library.
        /// </summary>
        static CTxUsbWatchDog()
        {
            string shim = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(typeof(CTxUsbWatchDog).Assembly.Location), "libserialpty.so");
            if (Type.GetType("Mono.Runtime") != null && System.IO.File.Exists(shim))
                mono_dllmap_insert(IntPtr.Zero, "MonoPosixHelper", null, shim, null);
        }

        public CTxUsbWatchDog()
        {
            m_Port = new SerialPort();
            m_bWaitResponse = false;
            m_LEDStatus = 0;
            m_Status = 0;
            m_cDeviceMode = 'U';
        }


        #region IDisposable Members
        public void Dispose()
        {
            Dispose(true);
            // Tell the system that the GC need not finalize this object.
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Only an explicit Dispose closes the port and drops it. The finalizer path merely marks
        /// the object as disposed. After disposal m_Port is null, so any public method that touches
        /// it throws NullReferenceException.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                if (disposing)
                {
                    CloseUsbWatchDog();

                    m_Port = null;
                    
                    m_InputData = null;
                }
                _disposed = true;
            }
        }

        ~CTxUsbWatchDog()
        {
            Dispose(false);
        }
        #endregion

        /// <summary>
        /// m_Version stays 0 until an 'I' reply is parsed, so this returns true before
        /// GetVersionInfo has succeeded.
        /// </summary>
        public bool IsOldVersionDevice()
        {
            if (m_Version < 8)
                return true;
            return false;
        }

        public bool IsSupport24HDD()
        {
            if (m_cDeviceMode == 'V')
                return true;

            return false;
        }

        public bool IsSupport16HDD()
        {
            if (m_cDeviceMode == 'U')
                return true;

            return false;
        }

        public string GetODINValue()
        {
            return m_sODIN;
        }

        public uint GetWatchDogTimer()
        {
            return m_WatchDogTimer;
        }

        public uint GetLEDStatus()
        {
            return m_LEDStatus;
        }

        public UInt16 GetAlarmStatus()
        {
            return m_AlarmStatus;
        }

        /// <summary>
        /// Reads bit 1 (0x2) of the status byte last reported in an 'R' reply. Returns false
        /// whenever the port is closed.
        /// </summary>
        public bool GetRelayControl()
        {
            bool bEnable = false;

            if (m_Port.IsOpen)
            {
                if ((m_Status & 0x2) != 0)
                    return true;

                return false;
            }
            return bEnable;
        }
        /// <summary>
        /// Closes the port first, because SerialPort rejects a name change while open. Returns
        /// false, leaving the old name, when nothing matches.
        /// </summary>
        private bool SetPortName(string PortName)
        {
            if (m_Port.IsOpen)
                m_Port.Close();

            bool retval = false;

            // The name must match an entry from GetPortNames exactly, including case. Mono lists
            // only /dev/ttyS*, ttyUSB* and ttyACM*, so a device given by its path is taken too.
            string[] PortNames = SerialPort.GetPortNames();
            // An existing path such as /dev/pts/3 replaces the list outright, so such a name is
            // accepted only in that exact form.
            if (System.IO.File.Exists(PortName))
                PortNames = new string[] { PortName };

            foreach (string name in PortNames)
            {
                if (name == PortName)
                {
                    m_Port.PortName = PortName;
                    retval = true;
                    break;
                }
            }
            return retval;
        }

        /// <summary>
        /// Busy-waits on the calling thread. Only ParserOneCmd clears the flag, and only for a
        /// valid 'R', 'T' or 'I' reply, so any other reply ends in a false return after 100 ms. The
        /// flag is reset on exit so a late reply has no effect on the next wait.
        /// </summary>
        private bool WaitWhgResponse()
        {
            bool retval = true;

            m_bWaitResponse = true;

            DateTime tStart = DateTime.Now;

            while (m_bWaitResponse)
            {
                DateTime tEnd = DateTime.Now;

                if ((tEnd - tStart).TotalMilliseconds > 100)
                {
                    retval = false;
                    break;
                }
            }
            m_bWaitResponse = false;
            return retval;
        }

        /// <summary>
        /// Order matters here. GetInfo needs the receive handler attached in order to see the 'R'
        /// reply. It also loads m_WatchDogTimer, which is then written back with power-on enabled.
        /// The results of the four set-up calls after GetInfo are ignored.
        /// </summary>
        public bool InitUsbWatchDog(string PortName)
        {
            if (m_Port.IsOpen)
                m_Port.Close();

            if (SetPortName(PortName))
            {
                m_Port.BaudRate = 9600;
                try
                {
                    m_Port.Open();
                }
                catch (Exception)
                {
                    return false;
                }

                // Attach a method to be called when there is data waiting in the port's buffer
                m_Port.DataReceived += new System.IO.Ports.SerialDataReceivedEventHandler(m_Port_DataReceived);
                // Mono raises no DataReceived for serial ports: there a thread calls the handler
                // while bytes are waiting, until the port closes.
                if (Type.GetType("Mono.Runtime") != null)
                {
                    // Captured in a local so the loop watches this particular port object even if
                    // m_Port is replaced later. Any exception ends the thread silently. When no
                    // bytes are waiting it sleeps 5 ms between checks.
                    SerialPort port = m_Port;
                    new System.Threading.Thread(() => { try { while (port.IsOpen) { if (port.BytesToRead > 0) m_Port_DataReceived(port, null); else System.Threading.Thread.Sleep(5); } } catch (Exception) { } }) { IsBackground = true }.Start();
                }

                if (!GetInfo())
                {
                    CloseUsbWatchDog();
                    return false;
                }

                EnableWatchDog(true);
                // m_WatchDogTimer comes from two hex digits, so it is at most 255. A reported 255
                // fails the Timer < 255 test, and then nothing is sent.
                SetWatchDogTimer(Convert.ToInt32(m_WatchDogTimer), true);
                HandShake();
                SetLEDStatus(0);
            }
            else
                return false;

            return true;
        }

        public bool HandShake()
        {
            bool retval = EnableWatchDog(true);

            return retval;
        }

        public bool GetVersionInfo()
        {
            bool retval = false;

            if (m_Port.IsOpen)
            {
                string cmd = "@I";
                AddCheckSum(ref cmd); 
                SendCmd(cmd);
                retval = WaitWhgResponse();
            }

            return retval;
        }

        public bool SetWatchDogTimer(int Timer, bool bEnablePowerOn)
        {
            bool retval = false;

            if (Timer < 255)
            {
                if (m_Port.IsOpen)
                {
                    string cmd;

                    if (bEnablePowerOn)
                        cmd = "@W1" + Timer.ToString("X2");
                    else
                        cmd = "@W0" + Timer.ToString("X2"); 
 
                    AddCheckSum(ref cmd);  
                    SendCmd(cmd);
                    retval = WaitWhgResponse();
                }
            }
  
            return retval;
        }

        /// <summary>
        /// These fixed strings are sent as written; AddCheckSum is not applied to them.
        /// </summary>
        public bool EnableWatchDog(bool bEnable)
        {
            bool retval = false;

            if (m_Port.IsOpen)
            {
                string cmd;
                if (bEnable)
                    cmd = "@WR014";
                else
                    cmd = "@WR005"; 
                SendCmd(cmd);

                retval = WaitWhgResponse();
            }

            return retval;
        }

        /// <summary>
        /// Does not wait for a reply. It returns true whenever the port is open, even if the write
        /// failed, because SendCmd swallows write errors.
        /// </summary>
        public bool Reboot()
        {
            if (m_Port.IsOpen)
            {
                string cmd = "@Z171717C";
                SendCmd(cmd);
                return true;
            }

            return false;
        }

        public bool TurnOffComputer()
        {
            bool retval = false;

            if (m_Port.IsOpen)
            {
                string cmd = "@WR027";
                SendCmd(cmd);
                retval = WaitWhgResponse();
            }
            return retval;
        }

        public bool ShowLCDInfo(int Line, string Info)
        {
            bool retval = false;

            if (m_Port.IsOpen)
            {
                string cmd = "@S";
                cmd += string.Format("{0:X2}", Line);
                cmd += Info;

                AddCheckSum(ref cmd);
                SendCmd(cmd);

                retval = WaitWhgResponse();
            }

            return retval;
        }

        public bool ClearLCD()
        {
            bool retval = false;

            if (m_Port.IsOpen)
            {
                string cmd = "@SC";

                AddCheckSum(ref cmd);
                SendCmd(cmd);

                retval = WaitWhgResponse();
            }

            return retval;
        }

        public bool EnableRelayControl(bool bEnable)
        {
            bool retval = false;

            if (m_Port.IsOpen)
            {
                string cmd = "@O";
                if (bEnable)
                    cmd += string.Format("{0:X1}", (m_Status & (0xD)) | (0x2));
                else
                    cmd += string.Format("{0:X1}", (m_Status & (0xD)) );                //D : 1101

                AddCheckSum(ref cmd);
                SendCmd(cmd);

                retval = WaitWhgResponse();
            }

            GetInfo();

            return retval;
        }

        public bool EnableBuzzer(int Type, bool bEnable)
        {
            bool retval = false;

            if (m_Port.IsOpen)
            {
                string cmd = "@O";
                if (bEnable)
                {
                    if (Type == 0)
                        cmd += string.Format("{0:X1}", (m_Status & (0x7)) | (0x8));        //7 : 0111  8 : 1000
                    else if (Type == 1)
                        cmd += string.Format("{0:X1}", (m_Status & (0xB)) | (0x4));     //B : 1011  4 : 0100
                }
                else
                    cmd += string.Format("{0:X1}", (m_Status & (0x3)));                 //3 : 0011 

                AddCheckSum(ref cmd);
                SendCmd(cmd);

                retval = WaitWhgResponse();
            }

            GetInfo();

            return retval;
        }

        public bool SetLEDStatus(UInt32 LEDStatus)
        {
            bool retval = false;

            if (LEDStatus != m_LEDStatus)
            {
                if (m_Port.IsOpen)
                {
                    if ((LEDStatus & 0xff) != (m_LEDStatus & 0xff))
                    {
                        string cmd;
                        cmd = "@DA";
                        cmd += string.Format("{0:X2}", LEDStatus & 0xff);

                        AddCheckSum(ref cmd);
                        SendCmd(cmd);
                        retval = WaitWhgResponse();
                    }

                    if ((LEDStatus & 0xff00) != (m_LEDStatus & 0xff00))
                    {
                        string cmd;
                        cmd = "@DB";
                        cmd += string.Format("{0:X2}", (LEDStatus & 0xff00) >> 8);

                        AddCheckSum(ref cmd);
                        SendCmd(cmd);
                        retval = WaitWhgResponse();
                    }

                    if ((LEDStatus & 0xff0000) != (m_LEDStatus & 0xff0000))
                    {
                        string cmd;
                        cmd = "@DC";
                        cmd += string.Format("{0:X2}", (LEDStatus & 0xff0000) >> 16);

                        AddCheckSum(ref cmd);
                        SendCmd(cmd);
                        retval = WaitWhgResponse();
                    }

                    if ((LEDStatus & 0xff000000) != (m_LEDStatus & 0xff000000))
                    {
                        string cmd;
                        cmd = "@DD";
                        cmd += string.Format("{0:X2}", (LEDStatus & 0xff000000) >> 24);

                        AddCheckSum(ref cmd);
                        SendCmd(cmd);
                        retval = WaitWhgResponse();
                    }

                    GetInfo();
                }
            }
            return retval;
        }

        /// <summary>
        /// XORs every character, including the leading '@', and appends the low nibble as one
        /// uppercase hex digit, which is the form CheckCmd expects back. A string not starting with
        /// '@' gets "0". An empty string throws IndexOutOfRangeException at cArray[0].
        /// </summary>
        public void AddCheckSum(ref string SendCmd)
        {
            byte btChecksum = 0;
            long nLength = SendCmd.Length;
            char[] cArray = SendCmd.ToCharArray();
            // Make Check sum
            if (cArray[0] == '@')
            {
                for (int i = 0; i < nLength; i++)
                {
                    btChecksum ^= Convert.ToByte(cArray[i]);
                }
            }
            btChecksum &= 0x0F;

            SendCmd = SendCmd + btChecksum.ToString("X");
        }

        public bool SetODIN(string ODINValue)
        {
            bool retval = false;

            if (m_Port.IsOpen)
            {
                string cmd = "@Y";
                cmd += ODINValue;

                AddCheckSum(ref cmd);
                SendCmd(cmd);
                retval = WaitWhgResponse();
            }
            return retval;
        }

        public bool GetODIN()
        {
            bool retval = false;

            if (m_Port.IsOpen)
            {
                string cmd = "@T4";
                SendCmd(cmd);
                retval = WaitWhgResponse();
            }

            return retval;
        }

        /// <summary>
        /// Exceptions here are swallowed, because this also runs as the follow-up refresh after
        /// commands. A false result means no parsed 'R' reply arrived within 100 ms.
        /// </summary>
        public bool GetInfo()
        {
            bool retval = false;
            try
            {
                if (m_Port.IsOpen)
                {
                    string cmd = "@R2";

                    SendCmd(cmd);
                    retval = WaitWhgResponse();
                }
            }
            catch
            {
            }

            return retval;
        }
        
        //EventHandler
        private void m_Port_DataReceived(object sender, SerialDataReceivedEventArgs e)
        {
            // Loops until the byte count holds steady across one 15 ms sleep, so a burst is read
            // in one piece. The port is read through m_Port, not through sender, so the Mono
            // thread's null arguments are never used.
            int length = 0;
            string inputData = "";            
            try
            {
                do
                {
                    length = m_Port.BytesToRead;
                    System.Threading.Thread.Sleep(15);
                } while (length != m_Port.BytesToRead);

                inputData = m_Port.ReadExisting();
            }
            catch (Exception)
            {
                return;
            }
            // m_InputData starts null, and concatenation treats null as empty. Text after the last
            // CRLF stays buffered until the rest of the frame arrives. Frames that fail CheckCmd
            // are dropped without notice.
            m_InputData += inputData;
            if (m_InputData != string.Empty)
            {
                do
                {
                    if (m_InputData.Contains("\r\n"))
                    {
                        int nPos = m_InputData.IndexOf("\r\n", StringComparison.Ordinal);
                        if (nPos >= 0)
                        {
                            string temp = m_InputData.Substring(0, nPos + 2);
                            m_InputData = m_InputData.Remove(0, nPos + 2);
                            if (CheckCmd(temp))
                            {
                                ParserOneCmd(temp);
                                if (OnDataShow != null)
                                    OnDataShow(temp);
                            }
                        }
                        else
                            break;
                    }
                    else
                        break;
                } while (true);
            }
        }

        /// <summary>
        /// A frame needs at least 5 characters: '@', the body, one checksum character and CRLF. The
        /// XOR covers everything before the checksum character, and adding 48 or 55 maps the nibble
        /// to '0'-'9' or 'A'-'F'. A lowercase checksum from the device therefore fails the
        /// comparison.
        /// </summary>
        private bool CheckCmd(string InputCmd)
        {
            char[] cCharByCmd = InputCmd.ToCharArray();
            int nLength = InputCmd.Length;
            if (nLength >= 5)
            {
                if (cCharByCmd[0] == '@' &&
                    cCharByCmd[nLength - 2] == '\r' &&
                    cCharByCmd[nLength - 1] == '\n')
                {
                    byte btChecksum = 0;
                    for (int i = 0; i < (nLength - 3); i++)
                    {
                        btChecksum ^= Convert.ToByte(cCharByCmd[i]);
                    }
                    btChecksum &= 0x0F;
                    if (btChecksum >= 10)
                    {
                        btChecksum += 55;
                    }
                    else
                    {
                        btChecksum += 48;
                    }
                    if (btChecksum == Convert.ToByte(cCharByCmd[nLength - 3]))
                    {
                        return true;
                    }
                }
            }
            return false;
        }
    
        /// <summary>
        /// Dispatches on the character after '@'. Only the three handled reply types release
        /// WaitWhgResponse, and only when long enough.
        /// </summary>
        private void ParserOneCmd(string InputCmd)
        {
            int nLength = InputCmd.Length;
            char[] cByCmd = InputCmd.ToCharArray();
            switch (cByCmd[1])
            {
                // 'R' replies are ignored unless the mode is 'U', so in mode 'V' GetInfo always
                // times out.
                case 'R':
                    if (IsSupport16HDD())
                    {
                        if (InputCmd.Length >= 18)
                        {
                            // Layout: characters 2-9 hold the LED word, 10-11 the status byte,
                            // 12-15 the alarm word and 16-17 the timer. The swap reverses the byte
                            // order, so reported 0x01000000 becomes 0x00000001, the byte that
                            // "@DA" sets.
                            m_LEDStatus = Convert.ToUInt32(InputCmd.Substring(2, 8), 16);
                            m_LEDStatus = (m_LEDStatus & 0xff0000) >> 8 | (m_LEDStatus & 0xff000000) >> 24 | (m_LEDStatus & 0xff00) << 8 | (m_LEDStatus & 0xff) << 24;
                            m_Status = Convert.ToByte(InputCmd.Substring(10, 2), 16);
                            m_AlarmStatus = Convert.ToUInt16(InputCmd.Substring(12, 4), 16);
                            m_WatchDogTimer = Convert.ToUInt32(InputCmd.Substring(16, 2), 16);
                            m_bWaitResponse = false;
                        }
                    }
                    break;
                case 'T':
                    // The ODIN value is exactly the 12 characters after "@T". The characters that
                    // follow it, the checksum and CRLF, are excluded.
                    if (InputCmd.Length >= 14)
                    {
                        m_bWaitResponse = false;
                        m_sODIN = InputCmd.Substring(2, 12);

                        if (OnODINShow != null)
                            OnODINShow(m_sODIN);
                    }
                    break;
                case 'I':
                    if (InputCmd.Length >= 5)
                    {
                        // Character 2 is the mode ('U' or 'V' as tested elsewhere), and characters
                        // 3-4 give the version in hex.
                        m_cDeviceMode = Convert.ToChar(InputCmd.Substring(2, 1));
                        m_Version = Convert.ToUInt16(InputCmd.Substring(3, 2), 16);
                        m_bWaitResponse = false;
                    }
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Removing a newly built delegate works because delegate equality compares target and
        /// method. One call removes one subscription. Closing the port also ends the Mono polling
        /// thread.
        /// </summary>
        public void CloseUsbWatchDog()
        {
            if (m_Port != null)
            {
                m_Port.DataReceived -= new System.IO.Ports.SerialDataReceivedEventHandler(m_Port_DataReceived);
                if (m_Port.IsOpen)
                {
                    m_Port.Close();
                }
            }
        }
 
        /// <summary>
        /// CRLF is appended here, so callers pass commands without it. Empty commands and write
        /// failures are ignored silently.
        /// </summary>
        public void SendCmd(string cmd)
        {
            if (cmd.Length == 0)
                return;
            try
            {
                if (m_Port.IsOpen == true)
                {
                    if (m_Port.IsOpen)
                    {                        
                        m_Port.Write(cmd + "\r\n");
                    }
                }
            }
            catch
            {
            }
        }

        private SerialPort m_Port;
        
        /// <summary>
        /// Holds received text that does not yet end in CRLF, carried between handler calls.
        /// </summary>
        private string m_InputData;
        
        private char m_cDeviceMode;

        private UInt32 m_LEDStatus = 0;

        private UInt16 m_Version;

        private UInt16 m_AlarmStatus;

        private UInt32 m_WatchDogTimer;

        /// <summary>
        /// Bit 1 is the relay bit, and bits 2 and 3 are used by EnableBuzzer. Updated only from 'R'
        /// replies.
        /// </summary>
        private byte m_Status = 0;

        /// <summary>
        /// Shared between the sending thread, which sets it and spins, and the receiving thread,
        /// which clears it.
        /// </summary>
        private bool m_bWaitResponse;

        private string m_sODIN;

        #region IDisposable Members

        private bool _disposed = false;
        #endregion

    }
}
