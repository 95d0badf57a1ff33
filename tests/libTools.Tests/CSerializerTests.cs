/*
 * Checks that CSerializer writes an object to a file and reads an equal one back. Reading a
 * missing file reports failure through the out flag but still returns an object that is not null.
 */
using System.IO;
using libTools;
using Xunit;

namespace libTools.Tests
{
    /// <summary>
    /// A small type with public fields, used as the value to serialize.
    /// </summary>
    public class Settings
    {
        public string Name = "";
        public int Port;
    }

    public class CSerializerTests
    {
        [Fact]
        public void SerializeWritesAFileThatDeserializeReadsBack()
        {
            string file = Path.GetTempFileName();
            try
            {
                CSerializer.Serialize(file, new Settings { Name = "cam1", Port = 34000 });
                bool ok;
                Settings back = CSerializer.Deserialize<Settings>(file, out ok);
                Assert.True(ok);
                Assert.Equal("cam1", back.Name);
                Assert.Equal(34000, back.Port);
            }
            finally { File.Delete(file); }
        }

        [Fact]
        public void DeserializeOfAMissingFileGivesADefaultAndNoSuccess()
        {
            bool ok;
            Settings s = CSerializer.Deserialize<Settings>(Path.Combine(Path.GetTempPath(), "no-such-settings.xml"), out ok);
            Assert.False(ok);
            Assert.NotNull(s);
        }
    }
}
