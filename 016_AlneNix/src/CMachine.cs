/*
 * Reads and changes this machine's network setup and power state. Adapter lookups walk
 * NetworkInterface.GetAllNetworkInterfaces() and skip loopback, virtual and tunnel adapters by
 * name or description. Address changes run hidden netsh and ipconfig processes one after another.
 * They then block the caller until a worker thread, polling GetNICInfo, sets the shared
 * _WaitReportIPEvent or a five-minute wait runs out. WMI queries on
 * Win32_NetworkAdapterConfiguration report per-adapter addresses, and NICSetting.ini in the
 * working directory keeps saved adapter settings keyed by adapter ID.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Net;
using System.Net.NetworkInformation;
using System.Management;
using System.Threading;
using System.Diagnostics;
using System.IO;

namespace AlneNix
{
    /// <summary>
    /// Static helpers only; the one piece of shared state is _WaitReportIPEvent, which SwitchToDHCP
    /// and SwitchToStatic both reset and wait on.
    /// </summary>
    public class CMachine
    {
        #region public method
        /// <summary>
        /// Returns true only when one echo request gets a Success reply within 100 ms; a timeout,
        /// an unreachable host or any exception gives false.
        /// </summary>
        public static bool Ping(string ip)
        {
            bool ret = false;
            // The empty catch turns a bad host string or a ping failure into a false result
            // instead of an exception.
            try
            {
                //Ping一個IP
                Ping pingSender = new Ping();
                // 建立Ping場集
                PingOptions options = new PingOptions();
                // Use the default Ttl value which is 128,
                // but change the fragmentation behavior.
                options.DontFragment = true;

                // Create a buffer of 32 bytes of data to be transmitted.
                string data = "aaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaa";
                byte[] buffer = Encoding.ASCII.GetBytes(data);
                // The timeout is in milliseconds, so a host on a slow link can fail this check
                // even though it is reachable.
                int timeout = 100;
                PingReply reply = pingSender.Send(ip, timeout, buffer, options);
                if (reply.Status == IPStatus.Success)
                {
                    ret = true;
                }
            }
            catch
            {
            }
            // Stays false unless the Success branch ran.
            return ret;
        }
        /// <summary>
        /// Returns an IPv4 address of an Up adapter whose name passes the filter, or "" when none
        /// qualifies.
        /// </summary>
        public static string GetLocalIP()
        {
            string sIP = "";
            NetworkInterface[] netCards = NetworkInterface.GetAllNetworkInterfaces();
            if (netCards != null)
            {
                for (int i = 0; i < netCards.Length; i++)
                {
                    // The name checks are case-sensitive substring matches, so an adapter named
                    // "vmware" in lower case is not excluded.
                    if (!netCards[i].Name.Contains("Loop") && !netCards[i].Name.Contains("VMWARE") && !netCards[i].Name.Contains("VirtualBox") && !netCards[i].Name.Contains("Automatic") && !netCards[i].Name.Contains("6to4") )
                    {
                        if (netCards[i].OperationalStatus == OperationalStatus.Up)
                        {

                            IPInterfaceProperties prop = netCards[i].GetIPProperties();
                            // Adapters that report no IPv4 properties are skipped even when they
                            // list unicast addresses.
                            if (prop != null && prop.UnicastAddresses.Count > 0 && prop.GetIPv4Properties() != null)
                            {
                                for (int j = 0; j < prop.UnicastAddresses.Count; j++)
                                {
                                    IPAddress ip = prop.UnicastAddresses[j].Address;
                                    if (ip.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork)
                                    {
                                        if (ip.ToString() != "0.0.0.0")
                                        {
                                            sIP = ip.ToString();
                                            // The break only leaves the address loop, so the
                                            // adapter scan goes on and a later qualifying adapter
                                            // overwrites sIP; the result is the first usable
                                            // address of the last matching adapter.
                                            break;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            return sIP;
        }
        /// <summary>
        /// Writes a readable dump of the host name, domain and every adapter's properties to the
        /// console; it returns nothing and changes nothing.
        /// </summary>
        public static void ReportIPConfig()
        {
            IPGlobalProperties computerProperties = IPGlobalProperties.GetIPGlobalProperties();
            Console.WriteLine("Interface information for {0}.{1}",
                    computerProperties.HostName, computerProperties.DomainName);
            Console.WriteLine("NetBIOS node type: {0}", computerProperties.NodeType);
            // Each computer has at least one NetworkInterface. For each 
            // NetworkInterface, several properties are available.
            NetworkInterface[] adapters = NetworkInterface.GetAllNetworkInterfaces();
            // Each adapter gets a separator line, then its basic fields, its address lists and its
            // IPv4 and IPv6 sections.
            foreach (NetworkInterface adapter in adapters)
            {
                Console.WriteLine("------------------------------------------------------");
                Console.WriteLine("Name: {0}", adapter.Name);
                Console.WriteLine("Description: {0}", adapter.Description);
                Console.WriteLine("Network Interface Type: {0}", adapter.NetworkInterfaceType);
                Console.WriteLine("Physical Address: {0}", adapter.GetPhysicalAddress());
                Console.WriteLine("Adapter ID: {0}", adapter.Id);
                Console.WriteLine("Receive only: {0}", adapter.IsReceiveOnly);
                Console.WriteLine("Status: {0}", adapter.OperationalStatus);
                Console.WriteLine("Speed: {0}", adapter.Speed);
                IPInterfaceProperties adapterProperties = adapter.GetIPProperties();
                Console.WriteLine("Properties: ");
                Console.Write("|DNS Addresses: ");
                foreach (IPAddress address in adapterProperties.DhcpServerAddresses)
                {
                    Console.Write("{0} ", address);
                }
                Console.WriteLine();
                Console.WriteLine("|DNS Suffic: {0}", adapterProperties.DnsSuffix);
                Console.WriteLine("|DNS Enabled: {0}", adapterProperties.IsDnsEnabled);
                Console.WriteLine("|Dynamic DNS Enabled: {0}", adapterProperties.IsDynamicDnsEnabled);
                Console.Write("|DHPC Server Addresses: ");
                foreach (IPAddress address in adapterProperties.DhcpServerAddresses)
                {
                    Console.Write("{0} ", address);
                }
                Console.WriteLine();
                Console.Write("|UniCast Addresses: ");
                foreach (IPAddressInformation address in adapterProperties.UnicastAddresses)
                {
                    Console.Write("{0} ", address.Address);
                }
                Console.WriteLine();
                Console.Write("|AnyCast Addresses: ");
                foreach (IPAddressInformation address in adapterProperties.AnycastAddresses)
                {
                    Console.Write("{0} ", address.Address);
                }
                Console.WriteLine();
                Console.WriteLine("|Supports multi-cast: {0}", adapter.SupportsMulticast);
                Console.Write("|Multicast Addresses: ");
                foreach (IPAddressInformation address in adapterProperties.MulticastAddresses)
                {
                    Console.Write("{0} ", address.Address);
                }
                Console.WriteLine();
                Console.Write("|Gateway Addresses: ");
                foreach (GatewayIPAddressInformation address in adapterProperties.GatewayAddresses)
                {
                    Console.Write("{0} ", address.Address);
                }
                Console.WriteLine();
                // GetIPv4Properties is called only when the adapter reports IPv4 support, and its
                // null result is printed as a message instead of being dereferenced.
                if (adapter.Supports(NetworkInterfaceComponent.IPv4))
                {
                    IPv4InterfaceProperties p = adapterProperties.GetIPv4Properties();
                    Console.WriteLine("+IPV4 Properties: ");
                    if (p != null)
                    {
                        Console.WriteLine(" |Interface Index: {0}", p.Index);
                        Console.WriteLine(" |Automatic Private Addressing Active: {0}", p.IsAutomaticPrivateAddressingActive);
                        Console.WriteLine(" |Automatic Private Addressing Enabled: {0}", p.IsAutomaticPrivateAddressingEnabled);
                        Console.WriteLine(" |DHCP Enabled: {0}", p.IsDhcpEnabled);
                        Console.WriteLine(" |Forwarding Enabled: {0}", p.IsForwardingEnabled);
                        Console.WriteLine(" |MTU Size: {0}", p.Mtu);
                        Console.WriteLine(" \\Uses Wins: {0}", p.UsesWins);
                    }
                    else
                    {
                        Console.WriteLine(" |Device has no IPv4 properties");
                    }
                }
                else
                {
                    Console.WriteLine("+IPV4 is not implemented");
                }
                // The IPv6 section follows the same guard pattern as the IPv4 one above.
                if (adapter.Supports(NetworkInterfaceComponent.IPv6))
                {
                    IPv6InterfaceProperties p = adapterProperties.GetIPv6Properties();
                    Console.WriteLine("+IPV6 Properties: ");
                    if (p != null)
                    {
                        Console.WriteLine("+IPV6 Properties: ");
                        Console.WriteLine(" |Interface Index: {0}", p.Index);
                        Console.WriteLine(" \\MTU Size: {0}", p.Mtu);
                    }
                    else
                    {
                        Console.WriteLine(" |Device has no IPv6 properties");
                    }
                }
                else
                {
                    Console.WriteLine("+IPV6 is not implemented");
                }
            }
        }
        /// <summary>
        /// Returns the hardware address of the first Ethernet adapter in enumeration order,
        /// whatever its status, as hex digits with no separators; with no Ethernet adapter the
        /// literal initial value is returned.
        /// </summary>
        public static string GetMac()
        {
            string mac = "001122334455";;
            NetworkInterface[] netCards = NetworkInterface.GetAllNetworkInterfaces();
            for (int i = 0; i < netCards.Length; i++)
            {
                // Only the interface type is checked here, so a disconnected Ethernet adapter
                // still supplies the address.
                if (netCards[i].NetworkInterfaceType == NetworkInterfaceType.Ethernet )
                {

                    mac = netCards[i].GetPhysicalAddress().ToString();
                    break;
                }

            }
            return mac;
        }
        /// <summary>
        /// Returns the hardware address of the Up Ethernet adapter holding the given IPv4 address,
        /// matched as an exact string; if no adapter matches, the all-zero string is returned.
        /// </summary>
        public static string GetMac(string ip)
        {
            string mac = "000000000000"; 
            NetworkInterface[] netCards = NetworkInterface.GetAllNetworkInterfaces();
            for (int i = 0; i < netCards.Length; i++)
            {
                // Wireless and other non-Ethernet adapters are never matched, even when they hold
                // the address.
                if (netCards[i].NetworkInterfaceType == NetworkInterfaceType.Ethernet && netCards[i].OperationalStatus == OperationalStatus.Up)
                {

                    IPInterfaceProperties prop = netCards[i].GetIPProperties();
                    if (prop != null && prop.UnicastAddresses.Count > 0 && prop.GetIPv4Properties() != null)
                    {
                        for (int j = 0; j < prop.UnicastAddresses.Count; j++)
                        {
                            IPAddress tmPIP = prop.UnicastAddresses[j].Address;
                            if (tmPIP.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork && tmPIP.ToString() == ip)
                            {
                                mac = netCards[i].GetPhysicalAddress().ToString();
                                break;
                            }
                        }
                    }

                }

            }
            return mac;
        }
        public static TxStruct.NICInfo GetNICInfo(string name)
        {
            TxStruct.NICInfo ret = null;
            // A null name skips the whole search, so the method returns null.
            if(name != null)
            {
                NetworkInterface[] netCards = NetworkInterface.GetAllNetworkInterfaces();
                if(netCards != null)
                {
                    for (int i = 0; i < netCards.Length; i++)
                    {
                        // Unlike GetLocalIP this filters on the description, and it checks both
                        // spellings of the 6to4 tunnel text because Contains is case-sensitive.
                        if (!netCards[i].Description.Contains("Loop") && !netCards[i].Description.Contains("VMWARE") && !netCards[i].Description.Contains("VirtualBox") && !netCards[i].Description.Contains("Automatic") && !netCards[i].Description.Contains("6To4") && !netCards[i].Description.Contains("6to4"))
                        {
                            // An empty name acts as a wildcard; the outer loop keeps going after a
                            // match, so with "" the last qualifying adapter in enumeration order
                            // wins.
                            if (netCards[i].Name == name || name == "")
                            {
                                if (netCards[i].OperationalStatus == OperationalStatus.Up)
                                {
                                    
                                    IPInterfaceProperties prop = netCards[i].GetIPProperties();
                                    if (prop != null && prop.UnicastAddresses.Count > 0 && prop.GetIPv4Properties() != null)
                                    {
                                        for (int j = 0; j < prop.UnicastAddresses.Count; j++)
                                        {
                                            IPAddress ip = prop.UnicastAddresses[j].Address;
                                            IPAddress pSub = prop.UnicastAddresses[j].IPv4Mask;
                                            if (ip.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork)
                                            {
                                                if (ip.ToString() != "0.0.0.0") 
                                                {
                                                    ret = new TxStruct.NICInfo();
                                                    ret.mac = netCards[i].GetPhysicalAddress().ToString();
                                                    ret.ID = netCards[i].Id;
                                                    ret.Name = netCards[i].Name;
                                                    ret.IP = ip.ToString();
                                                    ret.Submask = pSub.ToString();
                                                    // Each gateway overwrites the one before, so the
                                                    // last listed gateway is kept; with none, Gateway
                                                    // keeps the class's default value.
                                                    foreach (var gateway in prop.GatewayAddresses)
                                                    {
                                                        ret.Gateway = gateway.Address.ToString();
                                                    }
                                                    ret.Speed = netCards[i].Speed;
                                                    ret.DHCPEnabled = prop.GetIPv4Properties().IsDhcpEnabled;
                                                    // Leaves only the address loop; a new NICInfo
                                                    // replaces ret if a later adapter also qualifies.
                                                    break;
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }

                    }
                }
            
            }
            if (ret != null && string.IsNullOrEmpty(ret.Gateway))
            {
                ret.Gateway = ret.IP;
            }
            return ret;
        }
        /// <summary>
        /// Shutdown.exe is in the system folder; on Linux that is empty, so it is found on PATH
        /// (the stand-ins in stubs/WindowsTools), like netsh, ipconfig, w32tm and net below.
        /// </summary>
        public static void Reboot()
        {
            Process myProc = new Process();
            myProc.StartInfo.FileName = Path.Combine(Environment.SystemDirectory, "Shutdown.exe");
            // /r restarts, /f forces running applications closed and /t 0 removes the delay.
            myProc.StartInfo.Arguments = " /r /f /t 0"; //re boot
            myProc.Start();
            // Dispose only frees the Process object's handle; the started shutdown keeps running
            // and is not awaited.
            myProc.Dispose();
        }
        /// <summary>
        /// Same launch as Reboot but with /s to power off instead of restart.
        /// </summary>
        public static void Shutdown()
        {
            Process myProc = new Process();
            myProc.StartInfo.FileName = Path.Combine(Environment.SystemDirectory, "Shutdown.exe");
            myProc.StartInfo.Arguments = " /s /f /t 0";//shut down
            myProc.Start();
            myProc.Dispose();
        }
        /// <summary>
        /// Moves the named adapter to DHCP in three steps that each wait for the previous process
        /// to exit: release the lease, set the adapter to dhcp with netsh, renew. It then blocks
        /// for up to five minutes while WaitReportIP polls for an address.
        /// </summary>
        public static void SwitchToDHCP(string name)
        {
            // The release and renew steps name no adapter, so they act on every adapter ipconfig
            // covers, not only the named one.
            ProcessStartInfo processInfo = new ProcessStartInfo("ipconfig"); 
            processInfo.WindowStyle = ProcessWindowStyle.Hidden;
            processInfo.Arguments = " /release";
            Process proc = System.Diagnostics.Process.Start(processInfo); 
            proc.WaitForExit();

            // The name goes inside double quotes in the netsh command, so quotes and line breaks
            // are removed while spaces, which adapter names can contain, are kept.
            string safeName = SafeQuotedArg(name);
            processInfo = new ProcessStartInfo("netsh");
            processInfo.WindowStyle = ProcessWindowStyle.Hidden;
            // IntPtr.Size is 8 only in a 64-bit process, so the process bitness picks the
            // "interface ipv4" or the older "interface ip" netsh context.
            if (IntPtr.Size == 8)
            {
                processInfo.Arguments = " interface ipv4 set address \"" + safeName + "\" dhcp";//DHCP
            }else
            {
                processInfo.Arguments = " interface ip set address \"" + safeName + "\" dhcp";
            }
            proc = System.Diagnostics.Process.Start(processInfo); 
            proc.WaitForExit();

            processInfo = new ProcessStartInfo("ipconfig");
            processInfo.WindowStyle = ProcessWindowStyle.Hidden;
            processInfo.Arguments = " /renew";
            proc = System.Diagnostics.Process.Start(processInfo);
            proc.WaitForExit();

            // The wait runs on a separate thread so this call can stop waiting after the fixed
            // time even if no address ever shows up.
            Thread newThread = new Thread(new ParameterizedThreadStart(WaitReportIP));
            newThread.Name = "SwitchToDHCP Wait Theard";
            // Reset must come before Start, or a Set left over from an earlier switch would end
            // this wait at once.
            _WaitReportIPEvent.Reset();
            newThread.Start(name);
            // The return value of WaitOne is ignored, so the caller cannot tell a timeout apart
            // from success.
            _WaitReportIPEvent.WaitOne(5 * 60 * 1000); //300s內做不完就表示設定失敗了
        }

        /// <summary>
        /// Polls GetNICInfo for the named adapter every 100 ms up to 2400 times, about 240 s plus
        /// lookup time, then always sets the event, whether an address was found or not.
        /// </summary>
        static void WaitReportIP(object o)
        {
            string name = (string)o;
            for (int i = 0; i < 10 * 240; i++)
            {
                TxStruct.NICInfo info = GetNICInfo(name);
                if (info != null && info.IP != "")
                {
                    break;
                }
                System.Threading.Thread.Sleep(100);
            }
            // Setting the event here releases the thread blocked in SwitchToDHCP or SwitchToStatic
            // before its 300 s limit.
            _WaitReportIPEvent.Set();
        }
		/// <summary>
        /// w32time.exe /config / update. 設定 ntp
        /// </summary>
        /// <param name="enable">是否開啟ntp校時</param>
		public static void SetNTP(bool enable, string domain)
        {
            ProcessStartInfo processInfo = null;
            Process proc = null;
            // With enable true and an empty domain nothing runs at all; with enable false the
            // domain is ignored.
            if (enable)
            {
                // Registers and starts the time service, sets the manual peer list to the given
                // server, applies the configuration and forces a resync, each step waiting for the
                // one before; exit codes are not checked.
                if (domain != "")
                {
                    CLog.WriteLine(CLog.LogType.System , "Set time server , Server = {0}", domain);
                    processInfo = new ProcessStartInfo("w32tm","/register"); 
                    processInfo.WindowStyle = ProcessWindowStyle.Hidden;
                    proc = System.Diagnostics.Process.Start(processInfo);
                    proc.WaitForExit();

                    processInfo = new ProcessStartInfo("net","start w32time"); 
                    processInfo.WindowStyle = ProcessWindowStyle.Hidden;
                    proc = System.Diagnostics.Process.Start(processInfo);
                    proc.WaitForExit();

                    // SafeTokenArg removes spaces and quotes so the server name stays one token
                    // inside the peer list argument.
                    processInfo = new ProcessStartInfo("w32tm", "/config /manualpeerlist:" + SafeTokenArg(domain) + ",0x1 /syncfromflags:manual /update");  
                    processInfo.WindowStyle = ProcessWindowStyle.Hidden;
                    proc = System.Diagnostics.Process.Start(processInfo);
                    proc.WaitForExit();

                    processInfo = new ProcessStartInfo("w32tm","/config /update"); 
                    processInfo.WindowStyle = ProcessWindowStyle.Hidden;
                    proc = System.Diagnostics.Process.Start(processInfo);
                    proc.WaitForExit();

                    processInfo = new ProcessStartInfo("w32tm","/resync"); 
                    processInfo.WindowStyle = ProcessWindowStyle.Hidden;
                    proc = System.Diagnostics.Process.Start(processInfo);
                    proc.WaitForExit();

                    CLog.WriteLine(CLog.LogType.System, "Start Synchronize with an Internet time server");
                }
            } 
            else  {
                
                // The service is stopped before it is unregistered, the reverse of the enable
                // order.
                processInfo = new ProcessStartInfo("net", "stop w32time");
                processInfo.WindowStyle = ProcessWindowStyle.Hidden;
                proc = System.Diagnostics.Process.Start(processInfo);
                proc.WaitForExit();
                
                processInfo = new ProcessStartInfo("w32tm","/unregister"); 
                processInfo.WindowStyle = ProcessWindowStyle.Hidden;
                proc = System.Diagnostics.Process.Start(processInfo);
                proc.WaitForExit();

                CLog.WriteLine(CLog.LogType.System, "Stop Synchronize with an Internet time server");
            }
        }
        /// <summary>
        /// Sets the named adapter to a fixed address with one netsh call, then blocks up to five
        /// minutes while WaitReportIP waits for the adapter to report an IPv4 address.
        /// </summary>
        public static void SwitchToStatic(string name, string IP, string SubMask, string Gateway)
        {
            // The name is quoted in the command so it keeps its spaces; the address values are
            // unquoted tokens, so all whitespace is stripped from them.
            string safeName = SafeQuotedArg(name);
            string safeIP = SafeTokenArg(IP);
            string safeSubMask = SafeTokenArg(SubMask);
            string safeGateway = SafeTokenArg(Gateway);
            ProcessStartInfo processInfo = new ProcessStartInfo("netsh");
            processInfo.WindowStyle = ProcessWindowStyle.Hidden;
            // The raw Gateway is checked, so an empty value or the literal "..." leaves out the
            // gateway and always uses the ipv4 context, whatever the process bitness.
            if (Gateway == "" || Gateway == "...")
            {
                processInfo.Arguments = "interface ipv4 set address \"" + safeName + "\" static " + safeIP + " " + safeSubMask;
            }
            else
            {
                // With a gateway, a 64-bit process uses the ipv4 context ending in "0" and a
                // 32-bit one uses the ip context ending in "none" as the last argument.
                if (IntPtr.Size == 8)
                {
                    processInfo.Arguments = "interface ipv4 set address \"" + safeName + "\" static " + safeIP + " " + safeSubMask + " " + safeGateway + " 0";
                } 
                else
                {
                    processInfo.Arguments = "interface ip set address \"" + safeName + "\" static " + safeIP + " " + safeSubMask + " " + safeGateway  + " none";
                }
            }
            // Waits for netsh to finish before the address poll starts, so the poll sees the new
            // configuration.
            Process proc = System.Diagnostics.Process.Start(processInfo);
            proc.WaitForExit();

            IP.ToString();
            // The worker gets the unfiltered name, since GetNICInfo compares it with adapter names
            // and not with a command line.
            Thread newThread = new Thread(new ParameterizedThreadStart(WaitReportIP));
            newThread.Name = "SwitchToStatic Wait Theard";
            _WaitReportIPEvent.Reset();
            newThread.Start(name);
            _WaitReportIPEvent.WaitOne(5 * 60 * 1000); //300s內做不完就表示設定失敗了
        }

        /// <summary>
        /// Removes double quotes, CR and LF so the value cannot close the surrounding quotes or
        /// break the command line; null passes through unchanged.
        /// </summary>
        private static string SafeQuotedArg(string value)
        {
            if (value == null) { return value; }
            return value.Replace("\"", "").Replace("\r", "").Replace("\n", "");
        }

        private static string SafeTokenArg(string value)
        {
            if (value == null) { return value; }
            return value.Replace("\"", "").Replace(" ", "").Replace("\t", "").Replace("\r", "").Replace("\n", "");
        }

        /// <summary>
        /// Uses WMI to give each IP-enabled adapter configuration whose SettingID equals guid
        /// exactly, case and braces included, one static address and mask, and then one gateway
        /// when Gateway is not null.
        /// </summary>
        private static void SetStatic(string guid, IPAddress IP, IPAddress SubMask, IPAddress Gateway)
        {
            UInt32 returnvalue = 0;
            ManagementClass c = new ManagementClass("Win32_NetworkAdapterConfiguration");
            ManagementBaseObject INparam = null;
            ManagementObjectCollection Instances = c.GetInstances();
            foreach (ManagementObject mgmtObject in Instances)
            {
                // Configurations without an IPAddress value are skipped before the casts on
                // SettingID and IPEnabled are reached.
                if ((mgmtObject.Properties["IPAddress"].Value != null) && ((string)mgmtObject.Properties["SettingID"].Value == guid) && ((bool)mgmtObject["IPEnabled"]))
                {
                    // EnableStatic takes arrays, so the single address and mask are each wrapped
                    // in a one-element array.
                    INparam = mgmtObject.GetMethodParameters("EnableStatic");
                    INparam["IPAddress"] = new string[] { IP.ToString() };
                    INparam["SubnetMask"] = new string[] { SubMask.ToString() };
                    mgmtObject.InvokeMethod("EnableStatic", INparam, null);
                    CLog.WriteLine(CLog.LogType.System, "EnableStatic : {0}", GetReturnCodeMsg(returnvalue));

                    // A null Gateway leaves the current gateways untouched.
                    if (Gateway != null)
                    {
                        INparam = mgmtObject.GetMethodParameters("SetGateways");
                        INparam["DefaultIPGateway"] = new string[] { Gateway.ToString() };
                        mgmtObject.InvokeMethod("SetGateways", INparam, null);
                    }
                }



            }
            // Disposing the ManagementClass frees its WMI handle; the enumerated objects are not
            // disposed here.
            c.Dispose();
        }

        /// <summary>
        /// Turns a return code from the Win32_NetworkAdapterConfiguration methods into text; 99
        /// gives "", and any code not listed gives its decimal form, e.g. 101 gives "101".
        /// </summary>
        private static string GetReturnCodeMsg(UInt32 code)
        {
            string msg = "";
            switch (code)  // Output message based on the return value
            {
                case 0:
                    msg = "Successful completion, no reboot required";
                    break;
                case 1:
                    msg = "Successful completion, reboot required";
                    break;
                case 64:
                    msg = "Method not supported on this platform";
                    break;
                case 65:
                    msg = "Unknown failure";
                    break;
                case 66:
                    msg = "Invalid subnet mask";
                    break;
                case 67:
                    msg = "An error occurred while processing an instance that was returned";
                    break;
                case 68:
                    msg = "Invalid input parameter";
                    break;
                case 69:
                    msg = "More than five gateways specified";
                    break;
                case 70:
                    msg = "Invalid IP address";
                    break;
                case 71:
                    msg = "Invalid gateway IP address";
                    break;
                case 72:
                    msg = "An error occurred while accessing the registry for the requested information";
                    break;
                case 73:
                    msg = "Invalid domain name";
                    break;
                case 74:
                    msg = "Invalid host name";
                    break;
                case 75:
                    msg = "No primary or secondary WINS server defined";
                    break;
                case 76:
                    msg = "Invalid file";
                    break;
                case 77:
                    msg = "Invalid system path";
                    break;
                case 78:
                    msg = "File copy failed";
                    break;
                case 79:
                    msg = "Invalid security parameter";
                    break;
                case 80:
                    msg = "Unable to configure TCP/IP service";
                    break;
                case 81:
                    msg = "Unable to configure DHCP service";
                    break;
                case 82:
                    msg = "Unable to renew DHCP lease";
                    break;
                case 83:
                    msg = "Unable to release DHCP lease";
                    break;
                case 84:
                    msg = "IP not enabled on adapter";
                    break;
                case 85:
                    msg = "IPX not enabled on adapter";
                    break;
                case 86:
                    msg = "Frame or network number bounds error";
                    break;
                case 87:
                    msg = "Invalid frame type";
                    break;
                case 88:
                    msg = "Invalid network number";
                    break;
                case 89:
                    msg = "Duplicate network number";
                    break;
                case 90:
                    msg = "Parameter out of bounds";
                    break;
                case 91:
                    msg = "Access denied";
                    break;
                case 92:
                    msg = "Out of memory";
                    break;
                case 93:
                    msg = "Already exists";
                    break;
                case 94:
                    msg = "Path, file, or object not found";
                    break;
                case 95:
                    msg = "Unable to notify service";
                    break;
                case 96:
                    msg = "Unable to notify DNS service";
                    break;
                case 97:
                    msg = "Interface not configurable";
                    break;
                case 98:
                    msg = "Not all DHCP leases could be released or renewed";
                    break;
                case 99:
                    msg = "";
                    break;
                case 100:
                    msg = "DHCP not enabled on the adapter";
                    break;
                default:
                    msg = Convert.ToString(code);
                    break;
            }
            return msg;
        }
        #endregion
        #region static member
        /// <summary>
        /// Holds one adapter's ID, name and addresses as strings. The constructor calls ToString on
        /// every IPAddress, so a null IP, mask or gateway throws NullReferenceException.
        /// </summary>
        public struct NetworkSettingPara
        {
            public string ID;
            public string Name;
            public string ip;
            public string submask;
            public string getway;
            public NetworkSettingPara(string id, string name, IPAddress IP, IPAddress SubMask, IPAddress Gateway)
            {
                ID = id;
                Name = name;
                ip = IP.ToString();
                submask = SubMask.ToString();
                getway = Gateway.ToString();
            }
        }
        /// <summary>
        /// Network status codes with explicit values 0 to 3.
        /// </summary>
        public enum ErrCodeNetwork
        {
            OK = 0,
            Fault = 1,
            NoAdapter = 2,
            Speed100 = 3,
        }
        /// <summary>
        /// Filled by ReportIP; getway is never set there, and fields stay null when no adapter
        /// matches.
        /// </summary>
        public struct NetworkReport
        {
            public string ip;
            public string submask;
            public string getway;
        }
        /// <summary>
        /// GetOSVersion returns these names; the first member, Windows_95, is also its result for
        /// versions it does not recognise.
        /// </summary>
        public enum WinOS
        {
            Windows_95,//Win95
            Windows_98_Second_Edition,
            Windows_98,
            Windows_Me,
            Windows_NT_3_51,
            Windows_NT_4_0,
            Windows_2000,
            Windows_XP,
        }
        #endregion
        #region static method
        #region network

        /// <summary>
        /// Starts unsignalled; one event is shared by every WaitReportIP thread and by both switch
        /// methods.
        /// </summary>
        static ManualResetEvent _WaitReportIPEvent = new ManualResetEvent(false); //Create initial threadsignal.

        /// <summary>
        /// Finds the IP-enabled WMI adapter configuration whose SettingID matches id, ignoring case
        /// and outer braces, and returns its first address and first subnet.
        /// </summary>
        public static NetworkReport ReportIP(string id)
        {
            NetworkReport report = new NetworkReport();
            ManagementClass mc = new ManagementClass("Win32_NetworkAdapterConfiguration");
            ManagementObjectCollection moc = mc.GetInstances();
            foreach (ManagementObject mo in moc)
            {
                if ((bool)mo["IPEnabled"])
                {
                    // The id is normalised inside the loop, but after the first pass it has no
                    // brace left, so repeating the step does nothing.
                    id = id.ToUpper();
                    // Removes the first and last characters when a brace is present, e.g.
                    // "{ab-12}" becomes "AB-12", so ids with and without braces compare equal.
                    if (id.Contains("{"))
                    {
                        id = id.Substring(1, id.Length - 2);
                    }
                    // The WMI SettingID gets the same upper-casing and brace stripping as id.
                    string mid = mo.GetPropertyValue("SettingID").ToString().ToUpper();
                    if (mid.Contains("{"))
                    {
                        mid = mid.Substring(1, mid.Length - 2);
                    }
                    if (mid == id)
                    {
                        // IPAddress can hold both IPv4 and IPv6 strings; these loops take
                        // whichever comes first.
                        string[] addresses = (string[])mo["IPAddress"];
                        string[] subnets = (string[])mo["IPSubnet"];
                        // Each foreach stops after one element, so only the first address and
                        // first subnet are reported.
                        foreach (string address in addresses)
                        {
                            report.ip = address;
                            break;
                        }
                        foreach (string subnet in subnets)
                        {
                            report.submask = subnet;
                            break;
                        }
                    }
                }
            }
            return report;
        }

        /// <summary>
        /// Writes the DHCP timeout into every NICSetting.ini slot whose ID matches, ignoring case
        /// and outer braces; a missing file is left absent and no new slot is ever added.
        /// </summary>
        public static void WriteNICSetting_Timeout(string ID, int value)
        {
            string file = "NICSetting.ini";
            // The path is relative, so the file is read from the process's current working
            // directory.
            if (File.Exists(file))
            {
                CIniFile ini = new CIniFile(file);
                int count = ini.ReadInt32("Setting", "Count", 0);
                for (int i = 0; i < count; i++)
                {
                    string s = ini.ReadString("Setting", "ID" + i.ToString(), "");
                    // ID is stripped once, on the first pass; e.g. "{A1}" becomes "A1" and then
                    // matches a stored "a1".
                    if (ID.Contains("{"))
                    {
                        ID = ID.Substring(1, ID.Length - 2);
                    }
                    // Several slots with the same ID all receive the value.
                    if (s.ToUpper() == ID.ToUpper())
                    {
                        ini.WriteInt32("Setting", "DHCPTimeOut" + i.ToString(), value);
                    }
                }
            }
        }
        /// <summary>
        /// Reads Count slots from the [Setting] section of NICSetting.ini, filling absent keys with
        /// the defaults given; a missing file gives an empty list.
        /// </summary>
        public static List<TxStruct.NICSettings> ReadNICSettingList()
        {
            List<TxStruct.NICSettings> list = new List<TxStruct.NICSettings>();
            string file = "NICSetting.ini";
            if (File.Exists(file))
            {
                CIniFile ini = new CIniFile(file);
                int count = ini.ReadInt32("Setting", "Count", 0);
                for (int i = 0; i < count; i++)
                {
                    TxStruct.NICSettings set = new TxStruct.NICSettings();
                    // Each key carries its slot index as a suffix, e.g. slot 2 reads IP2, Name2
                    // and so on.
                    set.IP = ini.ReadString("Setting", "IP" + i.ToString(), "192.168.2.1");
                    set.Name = ini.ReadString("Setting", "Name" + i.ToString(), "");
                    set.SubMask = ini.ReadString("Setting", "SubMask" + i.ToString(), "255.255.255.0");
                    set.Gateway = ini.ReadString("Setting", "Gateway" + i.ToString(), "192.168.2.254");
                    set.DHCPTimeOut = ini.ReadInt32("Setting", "DHCPTimeOut" + i.ToString(), 30);
                    set.TCPListenPort = ini.ReadInt32("Setting", "TCPListenPort" + i.ToString(), 34000);
                    set.Lock = ini.ReadBool("Setting", "Lock" + i.ToString(), false);
                    set.Id = ini.ReadString("Setting", "ID" + i.ToString(), "");
                    // Slots with an empty ID are dropped, so the list can be shorter than Count.
                    if (set.Id != "")
                    {
                        list.Add(set);
                    }
                }
            }
            return list;
        }
        #endregion
        #region OS Version
        /// <summary>
        /// Maps Environment.OSVersion onto WinOS, starting from Windows_95 as the default.
        /// </summary>
        private static WinOS GetOSVersion()
        {
            WinOS os = WinOS.Windows_95;
            OperatingSystem osInfo = Environment.OSVersion;
            // Platforms other than Win32Windows and Win32NT, and unmatched version numbers, keep
            // the Windows_95 default.
            switch (osInfo.Platform)
            {
                case PlatformID.Win32Windows:
                    switch (osInfo.Version.Minor)
                    {
                        case 0: //95
                            os = WinOS.Windows_95;
                            break;
                        case 10: //98
                            int i = osInfo.Version.Revision;
                            if (i.ToString() == "2222A")
                            {
                                os = WinOS.Windows_98_Second_Edition;
                            }
                            else
                            {
                                os = WinOS.Windows_98;
                            }
                            break;
                        case 90: //ME
                            os = WinOS.Windows_Me;
                            break;
                    }
                    break;
                // Only NT major versions 3, 4 and 5 are mapped; for example 6.1 falls through and
                // returns Windows_95.
                case PlatformID.Win32NT:
                    switch (osInfo.Version.Major)
                    {
                        case 3:
                            os = WinOS.Windows_NT_3_51;
                            break;
                        case 4:
                            os = WinOS.Windows_NT_4_0;
                            break;
                        // Major version 5 gives Windows_2000 for minor 0 and Windows_XP for any
                        // other minor, e.g. 5.1 or 5.2.
                        case 5:
                            if (osInfo.Version.Minor == 0)
                            {
                                os = WinOS.Windows_2000;
                            }
                            else
                            {
                                os = WinOS.Windows_XP;
                            }
                            break;
                    }
                    break;
            }
            return os;
        }
        #endregion

        #endregion
    }
}
