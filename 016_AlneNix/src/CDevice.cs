/*
 * Keeps bounded, lock-guarded tables of network devices keyed by MAC string. CDeviceMgr builds up
 * to three CDevices tables from per-table maxima. Each CDevices locks its dictionary for every
 * read and write, and lets callers inspect, update or conditionally delete entries through
 * callbacks that run while that lock is held. Add either builds a CDevice, which sizes its channel
 * array from the device type, or refreshes an existing entry through the CDevice.Update overloads.
 */
using System;
using System.Collections.Generic;

namespace AlneNix
{
    public class CDeviceMgr
    {
        public CDevices Ch1;
        public CDevices Ch2;
        public CDevices Ch4;
        public CDevices WinNVR;

        /// <summary>
        /// Only a positive maximum creates a table; zero or a negative value leaves that field
        /// null, so users must null-check it.
        /// </summary>
        public CDeviceMgr(int max_1Ch,int max_2Ch,int max_4Ch)
        {
            if(max_1Ch>0)
            {
                Ch1 = new CDevices(max_1Ch);
            }
            if (max_2Ch > 0)
            {
                Ch2 = new CDevices(max_2Ch);
            }
            if (max_4Ch > 0)
            {
                Ch4 = new CDevices(max_4Ch);
            }
        }
    }
    public class CDevices
    {
        public delegate void DeviceCallback(string mac, CDevice info, object args, ref object rets);
        public delegate bool RemoveCallback(string mac, CDevice info, object args, ref object rets);

        private int _max;
        internal Dictionary<string, CDevice> _devices = new Dictionary<string, CDevice>();

        public CDevices(int DeviceMax) 
        {
            _max = DeviceMax;
        }

        /// <summary>
        /// Returns 0 when the table already holds _max entries, -1 when the MAC was present and its
        /// IP, port and NIC were refreshed, or else the new entry count. The capacity test comes
        /// first, so a full table refreshes nothing: with _max 2, A gives 1, B gives 2, and A again
        /// gives 0.
        /// </summary>
        public int Add(CNICInfo FromNIC, CTxUDPDefine.TypeIDs DevicesType, string DeviceMac, string DeviceIP, int DevicePort, bool WANDevice)
        {
            int ret = 0;
            lock (_devices)
            {
                if (_devices.Count < _max )
                {
                    if (_devices.ContainsKey(DeviceMac)==true)
                    {
                        _devices[DeviceMac].Update(DeviceIP,DevicePort);
                        _devices[DeviceMac].Update(FromNIC);
                        ret = -1;
                    }
                    else
	                {
                        CDevice info = new CDevice(FromNIC,DevicesType,DeviceMac,DeviceIP,DevicePort,WANDevice);
                        _devices.Add(DeviceMac,info);
                        ret = _devices.Count;
                    }
                }
            }

            return ret;
        }

        public void Remove(string DeviceMac)
        {
            lock (_devices)
            {
                if(_devices.ContainsKey(DeviceMac)==true)
                {
                    _devices.Remove(DeviceMac);
                }
            }
        }

        public void Clear()
        {
            lock (_devices)
            {
                _devices.Clear();
            }
        }

        public bool Contain(string mac)
        {
            bool ret = false;
            lock (_devices)
            {
                ret = _devices.ContainsKey(mac);
            }
            return ret;
        }

        /// <summary>
        /// proc runs once per entry with the lock held, and the same rets is threaded through every
        /// call. The lock is re-entrant on the same thread, so a callback that adds or removes
        /// entries would get in, and the running foreach would then throw
        /// InvalidOperationException.
        /// </summary>
        public void LockForEach(DeviceCallback proc, object args, ref object rets)
        {
            lock (_devices)
            {
                foreach (var mac in _devices.Keys)
                {
                    proc(mac, _devices[mac], args, ref rets);
                }
            }
        }

        public void LockDevice(string mac, DeviceCallback proc, object args, ref object rets)
        {
            lock (_devices)
            {
                if ( _devices.ContainsKey(mac)  )
                {
                    proc(mac, _devices[mac], args, ref rets);
                }
            }
        }

        /// <summary>
        /// The &amp;&amp; short-circuits, so proc is not called for an unknown MAC.
        /// </summary>
        public void CheckRemove(string mac, RemoveCallback proc, object args, ref object rets)
        {
            lock (_devices)
            {
                if ( _devices.ContainsKey(mac) && proc(mac, _devices[mac], args, ref rets) )
                {
                    _devices.Remove(mac);
                }
            }
        }

        public void CheckClear(RemoveCallback proc, object args, ref object rets)
        {
            lock (_devices)
            {
                if (_devices.Count > 0)
                {
                    // Keys are copied first so entries can be removed inside the loop. If proc
                    // itself removes a later key, the indexer lookup for it throws
                    // KeyNotFoundException.
                    string[] macs = new string[_devices.Count];
                    _devices.Keys.CopyTo(macs, 0);
                    for (int i = 0; i < macs.Length;i++ )
                    {
                        if (proc(macs[i], _devices[macs[i]], args, ref rets))
                        {
                            _devices.Remove(macs[i]);
                        }
                    }
                }
            }
        }
    }
    public class CDevice
    {
        public string mac = "";
        public string IP = "";
        public CTxUDPDefine.TypeIDs type;
        public int port;
        public bool IsWAN;
        public CNICInfo nic;
        public ChannelInfo[] Info;

        /// <summary>
        /// The channel array length follows the type: MultiPD gives 2, PD2835 gives 4, and any
        /// other type gives 1. Its elements start at their default values.
        /// </summary>
        internal CDevice(CNICInfo FromNIC, CTxUDPDefine.TypeIDs DeviceType, string DeviceMac, string DeviceIP, int DevicePort, bool WANDevice)
        {
            mac = DeviceMac;
            IsWAN = WANDevice;
            type = DeviceType;
            Update(DeviceIP, DevicePort);
            Update(FromNIC);

            int ch = 1;
            if (DeviceType == CTxUDPDefine.TypeIDs.MultiPD)
            {
                ch = 2;
            }
            else if (DeviceType == CTxUDPDefine.TypeIDs.PD2835)
            {
                ch = 4;
            }
            Info = new ChannelInfo[ch];
        }

        internal void Update(string DeviceIP, int DevicePort)
        {
            IP = DeviceIP;
            port = DevicePort;
        }

        internal void Update(CNICInfo FromNIC)
        {
            nic = FromNIC;
        }
    }
}
