/*
 * Saves a changed configuration and loads it back. It then damages the local file and checks that
 * Load recovers from the backup copy.
 */
using System;
using System.IO;
using AlneNix;
using Xunit;

namespace AlneNix.Tests
{
    public class CConfigTests
    {
        [Fact]
        public void SavedConfigLoadsBackAndADamagedFileFallsBackToTheBackupCopy()
        {
            string local = AppDomain.CurrentDomain.BaseDirectory + "config.xml", dir = AppDomain.CurrentDomain.BaseDirectory;
            // Walks up from the test output folder until the sample config is found. If it never
            // is, GetDirectoryName returns null at the root and Path.Combine throws.
            while (!File.Exists(Path.Combine(dir, "016_AlneNix/sample/config.xml")))
                dir = Path.GetDirectoryName(dir);
            File.Copy(Path.Combine(dir, "016_AlneNix/sample/config.xml"), local, true); // the sample config, as README starts the service
            var config = new CConfig();
            CConfig.Load(ref config);
            // A unique name shows the loaded value came from this save and not from the sample.
            config.Basic.DeviceName = "NVR-" + Guid.NewGuid().ToString("N");
            config.WorkMacList[0].NetStatus = TxEnum.NetConnectStatus.Connected;
            config.Save();

            var loaded = new CConfig();
            CConfig.Load(ref loaded);
            Assert.Equal(config.Basic.DeviceName, loaded.Basic.DeviceName);
            Assert.Equal("0A0000000001", loaded.WorkMacList[0].mac);
            Assert.True(loaded.WorkMacList[0].IsWork);
            Assert.Equal(TxEnum.NetConnectStatus.Disconnected, loaded.WorkMacList[0].NetStatus); // no camera is connected at start

            // The backup copy is read, with its recording disk, the damaged file kept aside, and the local file rewritten.
            File.WriteAllText(local, "<CConfig><Basic>");
            loaded = new CConfig();
            CConfig.Load(ref loaded);
            Assert.Equal(config.Basic.DeviceName, loaded.Basic.DeviceName);
            // The test never sets /tmp/nvr/disk1, so the single disk with SlotOn must come from
            // the backup copy.
            Assert.Equal("/tmp/nvr/disk1", Assert.Single(loaded.HDDs, h => h.SlotOn).Driver);
            Assert.NotEmpty(Directory.GetFiles(Path.GetDirectoryName(local), "badConfig.*.xml"));
            Assert.Contains(config.Basic.DeviceName, File.ReadAllText(local));
        }
    }
}
