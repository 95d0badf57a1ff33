/*
 * Reads hardware and system details through WMI using System.Management. Two methods check whether
 * a SCSI controller with a fixed manufacturer and PNP device ID pattern is present. Two more print
 * every property of each object of one WMI class to the console. IsOS64bit reports whether any
 * processor has a 64-bit address width. Each method builds its own searcher and returns or prints
 * at once, with nothing cached between calls. WMIPath names WMI classes, but none of these methods
 * takes it as input.
 */
using System;
using System.Management;
using System.Linq;

namespace AlneNix
{
    /// <summary>
    /// 可以透過 WMI 取得硬體資訊
    /// </summary>
    public static class CWMI
    {
        /// <summary>
        /// Member names are WMI class names themselves, so ToString() on a member gives a class
        /// name that can be used in a WQL query.
        /// </summary>
        public enum WMIPath
        {
            Win32_Processor,                    //CPU 处理器
            Win32_PhysicalMemory,               //物理内存条
            Win32_Keyboard,                     //键盘
            Win32_PointingDevice,               //点输入设备，包括鼠标。
            Win32_FloppyDrive,                  //软盘驱动器
            Win32_SCSIController,               //SCSI 控制器
            Win32_DiskDrive,                    //硬盘
            Win32_CDROMDrive,                   //光盘驱动器
            Win32_BaseBoard,                    //主板
            Win32_BIOS,                         //BIOS 芯片
            Win32_ParallelPort,                 //并口
            Win32_SerialPort,                   //串口
            Win32_SerialPortConfiguration,      //串口配置
            Win32_SoundDevice,                  //多媒体设置，一般指声卡。
            Win32_SystemSlot,                   //主板插槽 (ISA & PCI & AGP)
            Win32_USBController,                //USB 控制器
            Win32_NetworkAdapter,               //网络适配器
            Win32_NetworkAdapterConfiguration,  //网络适配器设置
            Win32_Printer,                      //打印机
            Win32_PrinterConfiguration,         //打印机设置
            Win32_PrintJob,                     //打印机任务
            Win32_TCPIPPrinterPort,             //打印机端口
            Win32_POTSModem,                    //MODEM
            Win32_POTSModemToSerialPort,        //MODEM 端口
            Win32_DesktopMonitor,               //显示器
            Win32_DisplayConfiguration,         //显卡
            Win32_DisplayControllerConfiguration, //显卡设置
            Win32_VideoController,              //显卡细节。
            Win32_VideoSettings,                //显卡支持的显示模式。

            //操作系统相關
            Win32_TimeZone,                     //时区
            Win32_SystemDriver,                 //驱动程序
            Win32_DiskPartition,                //磁盘分区
            Win32_LogicalDisk,                  //逻辑磁盘
            Win32_LogicalDiskToPartition,       //逻辑磁盘所在分区及始末位置。
            Win32_LogicalMemoryConfiguration,   //逻辑内存配置
            Win32_PageFile,                     //系统页文件信息
            Win32_PageFileSetting,              //页文件设置
            Win32_BootConfiguration,            //系统启动配置
            Win32_ComputerSystem,               //计算机信息简要
            Win32_OperatingSystem,              //操作系统信息
            Win32_StartupCommand,               //系统自动启动程序
            Win32_Service,                      //系统安装的服务
            Win32_Group,                        //系统管理组
            Win32_GroupUser,                    //系统组帐号
            Win32_UserAccount,                  //用户帐号
            Win32_Process,                      //系统进程
            Win32_Thread,                       //系统线程
            Win32_Share,                        //共享
            Win32_NetworkClient,                //已安装的网络客户端
            Win32_NetworkProtocol,              //已安装的网络协议
        };



        /// <summary>
        /// 搜尋系統的 HighPoint 2340
        /// </summary>
        /// <returns></returns>
        public static bool IsHightPoint2340()
        {
            // WQL LIKE with % on both sides matches the device fragment anywhere in PNPDeviceID.
            // Count runs the query and any match returns true.
            ManagementObjectSearcher searcher = new ManagementObjectSearcher("Select PNPDeviceID from Win32_SCSIController where Manufacturer='HighPoint' and PNPDeviceID like '%VEN_1103&DEV_2340%'");
            var collects = searcher.Get();
            return (collects.Count > 0);
        }


        /// <summary>
        /// 搜尋系統的 HighPoint 2740
        /// </summary>
        /// <returns></returns>
        public static bool IsHightPoint2740()
        {
            // Same as IsHightPoint2340 except for the device fragment in the LIKE pattern.
            ManagementObjectSearcher searcher = new ManagementObjectSearcher("Select PNPDeviceID from Win32_SCSIController where Manufacturer='HighPoint' and PNPDeviceID like '%VEN_1103&DEV_2740%'");
            var collects = searcher.Get();
            return (collects.Count > 0);
        }


        public static void EnumProperty()
        {


            // Prints every property of each system slot as a "Name = Value" line; a null value
            // prints as empty text.
            ManagementObjectSearcher searcher = new ManagementObjectSearcher(
                "Select * from Win32_SystemSlot");

            var collects = searcher.Get();
            foreach (ManagementObject managementObject in collects)
            {
                foreach (PropertyData mgmtProperties in managementObject.Properties)
                {
                    Console.WriteLine("{0} = {1}", mgmtProperties.Name, mgmtProperties.Value);
                }
            }
        }


        public static void xxx()
        {
            
            // Same dump as EnumProperty but for Win32_DiskDrive, with a separator line before each
            // drive so that several drives are easy to tell apart.
            SelectQuery query = new SelectQuery("Select * from Win32_DiskDrive");
            ManagementObjectSearcher searcher = new ManagementObjectSearcher(query);

            var collects = searcher.Get();
            foreach (ManagementObject managementObject in collects)
            {
                Console.WriteLine("========================================================================================");
                foreach (PropertyData mgmtProperties in managementObject.Properties)
                {
                    Console.WriteLine("{0} = {1}", mgmtProperties.Name, mgmtProperties.Value);
                }
            }
        }
   
        /// <summary>
        /// 判斷作業系統是否為 64-bit 系統
        /// </summary>
        /// <returns></returns>
        public static bool IsOS64bit()
        {
            ConnectionOptions connection = new ConnectionOptions();
            connection.Username = "";        //用户名
            connection.Password = "";        //密码  
            connection.Authentication = AuthenticationLevel.Default;
            ManagementScope scope = new ManagementScope();
            // Targets the local root\cimv2 namespace explicitly; Connect throws a
            // ManagementException if WMI cannot be reached.
            scope.Path = new ManagementPath(@"\\.\root\cimv2");        //WMI命名空间          
            scope.Connect();
            ObjectQuery objQuery = new ObjectQuery("SELECT * FROM Win32_Processor");
            ManagementObjectSearcher searcher = new ManagementObjectSearcher(scope, objQuery);
            bool Is64 = false;
            foreach (ManagementObject mo in searcher.Get())
            {
                // AddressWidth is compared as trimmed text. The first processor reporting 64 ends
                // the loop with true; if none does, the result stays false.
                if (mo.GetPropertyValue("AddressWidth").ToString().Trim() == "64")
                {
                    Is64 = true;
                    break;
                }
            }
            return Is64;
        }
    }









}
