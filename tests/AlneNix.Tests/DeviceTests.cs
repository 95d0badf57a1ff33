using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using AlneNix;
using WatchdogStandIn;
using Xunit;

namespace AlneNix.Tests
{
    /// <summary>The watchdog answers within 100 ms, so these run alone.</summary>
    [CollectionDefinition("Devices", DisableParallelization = true)]
    public class DevicesCollection { }

    /// <summary>The NVR box: USB watchdog (against its stand-in), machine settings, log.</summary>
    [Collection("Devices")]
    public class DeviceTests
    {
        [Fact]
        public void WatchdogSetsItsTimerLcdLedsAndRelayOnTheBoard()
        {
            // The board and the watchdog both use this unique path.
            string port = Path.Combine(Path.GetTempPath(), "ttyWatchdog" + Guid.NewGuid().ToString("N"));
            using (var board = new WatchdogBoard(port, TextWriter.Null))
            using (var watchdog = new CTxUsbWatchDog())
            {
                Assert.True(watchdog.InitUsbWatchDog(port));
                // Right after setup the timer reads 30.
                Assert.Equal(30u, watchdog.GetWatchDogTimer());

                // The 45 is read back after GetInfo.
                Assert.True(watchdog.SetWatchDogTimer(45, true));
                Assert.True(watchdog.GetInfo());
                Assert.Equal(45u, watchdog.GetWatchDogTimer());

                Assert.True(watchdog.ShowLCDInfo(1, "REC 4 CH"));
                Assert.Equal("REC 4 CH", board.Lcd[1]);

                // Each LED byte goes out as its own command and comes back in the board's order.
                Assert.True(watchdog.SetLEDStatus(0x8000FF01));
                Assert.Equal(0x8000FF01u, watchdog.GetLEDStatus());

                Assert.True(watchdog.EnableRelayControl(true));
                Assert.True(watchdog.GetRelayControl());
                // Turning on the buzzer leaves the relay enabled.
                Assert.True(watchdog.EnableBuzzer(0, true));
                Assert.True(watchdog.GetRelayControl());

                Assert.True(watchdog.GetVersionInfo());
                Assert.False(watchdog.IsOldVersionDevice());
                Assert.True(watchdog.SetODIN("ABCDEF012345") && watchdog.GetODIN());
                Assert.Equal("ABCDEF012345", watchdog.GetODINValue());
            }
            // Once board and watchdog are disposed, setup on the same path fails.
            Assert.False(new CTxUsbWatchDog().InitUsbWatchDog(port));
        }

        [Fact]
        public void GetNICInfoListsThisMachinesUpInterfaces()
        {
            // The expected set is every interface whose operstate file says up.
            var up = Directory.GetDirectories("/sys/class/net").Where(d => File.ReadAllText(Path.Combine(d, "operstate")).Trim() == "up").Select(Path.GetFileName);
            List<CNICInfo> nics = CNICInfo.GetNICInfo("");
            Assert.Equal(up.OrderBy(n => n), nics.Select(n => n.ni.Name).OrderBy(n => n));
            foreach (CNICInfo nic in nics)
            {
                TxStruct.NICInfo info = CMachine.GetNICInfo(nic.ni.Name);
                Assert.Equal(nic.bindEP.Address.ToString(), info.IP);
                Assert.Equal(File.ReadAllText("/sys/class/net/" + nic.ni.Name + "/address").Trim().Replace(":", "").ToUpper(), info.mac);
                Assert.NotEqual("0.0.0.0", info.Submask);
            }
            // An unknown interface name gives null.
            Assert.Null(CMachine.GetNICInfo("no-such-nic"));
            Assert.True(CMachine.Ping("127.0.0.1"));
        }

        [Fact]
        public void MachineSettingsRunTheWindowsTools()
        {
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            // Walks up the parent folders until one holds the stub tools folder.
            while (!Directory.Exists(Path.Combine(dir, "stubs/WindowsTools")))
                dir = Path.GetDirectoryName(dir);
            string log = Path.GetTempFileName();
            // Putting the stubs first on PATH makes them run in place of any real tools of the
            // same name.
            Environment.SetEnvironmentVariable("PATH", Path.Combine(dir, "stubs/WindowsTools") + ":" + Environment.GetEnvironmentVariable("PATH"));
            Environment.SetEnvironmentVariable("WINDOWS_TOOLS_LOG", log);

            CMachine.SetNTP(true, "127.0.0.1");
            CMachine.SetNTP(false, "");
            CMachine.Reboot();
            // Waits up to 100 × 50 ms for eight lines: five for enabling NTP, two for disabling it
            // and one for the reboot.
            for (int i = 0; i < 100 && File.ReadAllLines(log).Length < 8; i++)
                Thread.Sleep(50);
            Assert.Equal(new[]
            {
                "w32tm /register", "net start w32time",
                "w32tm /config /manualpeerlist:127.0.0.1,0x1 /syncfromflags:manual /update",
                "w32tm /config /update", "w32tm /resync",
                "net stop w32time", "w32tm /unregister",
                "Shutdown.exe /r /f /t 0",
            }, File.ReadAllLines(log));

            // An adapter that has its address already is reported at once, each time it is switched.
            string nic = CNICInfo.GetNICInfo("")[0].ni.Name;
            for (int i = 0; i < 2; i++)
            {
                // Each switch must return within 5 s, in both passes.
                Assert.True(Task.Run(() => CMachine.SwitchToStatic(nic, "127.0.0.2", "255.0.0.0", "")).Wait(5000));
                Assert.True(Task.Run(() => CMachine.SwitchToDHCP(nic)).Wait(5000));
            }
        }

        [Fact]
        public void LogKeepsItsLast128EntriesInOrder()
        {
            // 200 writes overflow the 128-entry limit. This test's entries must come last and in a
            // row, ending at 199.
            for (int i = 0; i < 200; i++)
                CLog.WriteLine(CLog.LogType.Info, "device test {0}", i);
            List<CLog.LogInfo> logs = CLog.ReadAll();
            Assert.Equal(128, logs.Count);
            List<int> mine = logs.Where(l => l.msg.Contains("] device test ")).Select(l => int.Parse(l.msg.Substring(l.msg.LastIndexOf(' ') + 1))).ToList();
            Assert.Equal(Enumerable.Range(200 - mine.Count, mine.Count), mine);
            // After a read, the next read no longer has these entries.
            Assert.DoesNotContain(CLog.ReadAll(), l => l.msg.Contains("] device test "));
        }
    }
}
