/*
 * Lists the machine's active network interfaces and wraps one IPv4 address per interface in a
 * CNICInfo holding two endpoints on port 6750. GetNICInfo filters adapters by description and
 * optional name, then picks an address; the constructor reads the DHCP flag and calls GetIPs to
 * build both endpoints.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;

namespace AlneNix
{
    public class CNICInfo
    {
        private const int BINDPORT_ = 6750;
        private const int RECVPORT_ = 6750;

        public NetworkInterface ni = null;
        public IPEndPoint bindEP;
        public IPEndPoint recvEP;
        public bool IsDHCP;
        public bool IPChanged;
        /// <summary>
        /// Index into the interface's unicast address list; GetIPs re-reads the current list at
        /// this index each time it runs.
        /// </summary>
        public int ipIndex;

        public CNICInfo(NetworkInterface NI, int ipIdx)
        {
            ni = NI;
            ipIndex = ipIdx;
            // 取得dhcp状态
            IsDHCP = ni.GetIPProperties().GetIPv4Properties().IsDhcpEnabled;
            GetIPs();
        }

        public void GetIPs()
        {
            this.bindEP = new IPEndPoint(ni.GetIPProperties().UnicastAddresses[ipIndex].Address, BINDPORT_);
            this.recvEP = new IPEndPoint(ni.GetIPProperties().UnicastAddresses[ipIndex].Address, RECVPORT_);
            // Cleared only here, after both endpoints have been rebuilt from the current address.
            IPChanged = false;
        }

        public static List<CNICInfo> GetNICInfo(string name)
        {
            List<CNICInfo> cil = new List<CNICInfo>();
            NetworkInterface[] nics = NetworkInterface.GetAllNetworkInterfaces();
            if (nics != null)
            {
                for (int i = 0; i < nics.Length; i++)
                {
                    // Contains is case-sensitive, so only these exact spellings are excluded,
                    // which is why both 6To4 and 6to4 are listed.
                    if (nics[i].Description.Contains("Loop") ||
                        nics[i].Description.Contains("VMWARE") ||
                        nics[i].Description.Contains("VirtualBox") ||
                        nics[i].Description.Contains("Automatic") ||
                        nics[i].Description.Contains("6To4") || nics[i].Description.Contains("6to4"))
                        continue;
                    // 本函数返回需要的网卡信息, 名字相同, 或名字为空表示全部符合条件的记录返回
                    if (nics[i].Name != name && name != "")
                        continue;
                    // 不是启用的网口就跳过
                    if (nics[i].OperationalStatus != OperationalStatus.Up)
                        continue;
                    IPInterfaceProperties ip = nics[i].GetIPProperties();
                    if (ip == null || ip.UnicastAddresses.Count <= 0)
                        continue;
                    for (int ipIdx = 0; ipIdx < ip.UnicastAddresses.Count; ipIdx++)
                    {
                        // Skips addresses whose IPv4 mask is all zeros.
                        if (ip.UnicastAddresses[ipIdx].IPv4Mask.Address == 0)
                            continue;
                        // 然后遍历此网口上的IP地址对象
                        IPAddress addr = ip.UnicastAddresses[ipIdx].Address;
                        // 只处理ipv4的网口, adresse ip 不能是, anyip
                        if (addr.AddressFamily != AddressFamily.InterNetwork || addr.ToString() == "0.0.0.0")
                            continue;
                        cil.Add(new CNICInfo(nics[i], ipIdx));
                        // Stops at the first qualifying address, so each interface adds at most
                        // one entry, e.g. an adapter with an IPv6 and then an IPv4 address yields
                        // the IPv4 one.
                        break;
                    }
                }
            }
            return cil;
        }
    }
}
