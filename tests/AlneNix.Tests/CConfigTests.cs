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
            string local = AppDomain.CurrentDomain.BaseDirectory + "config.xml";
            var config = new CConfig();
            config.Basic.DeviceName = "NVR-" + Guid.NewGuid().ToString("N");
            config.WorkMacList.Add(new CConfig.WorkMacSettings { RecNo = 3, mac = "001122334455", ip = "127.0.0.1", IsWork = true });
            config.Save();

            var loaded = new CConfig();
            CConfig.Load(ref loaded);
            Assert.Equal(config.Basic.DeviceName, loaded.Basic.DeviceName);
            Assert.Equal("001122334455", loaded.WorkMacList[0].mac);
            Assert.True(loaded.WorkMacList[0].IsWork);

            // The backup copy is read, the damaged file kept aside, and the local file rewritten.
            File.WriteAllText(local, "<CConfig><Basic>");
            loaded = new CConfig();
            CConfig.Load(ref loaded);
            Assert.Equal(config.Basic.DeviceName, loaded.Basic.DeviceName);
            Assert.NotEmpty(Directory.GetFiles(Path.GetDirectoryName(local), "badConfig.*.xml"));
            Assert.Contains(config.Basic.DeviceName, File.ReadAllText(local));
        }
    }
}
