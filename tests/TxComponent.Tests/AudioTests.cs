/*
 * Feeds audio frames into a TxNVRDisplay with sound on and inspects its private FIFO.
 * AddAudioFrame decodes into the FIFO at once, so those checks run straight after the call. The
 * wave output drains the FIFO in whole buffers on its own schedule, so that part is polled with
 * NVRFixture.Pump.
 */
using System;
using System.Linq;
using System.Reflection;
using AlneNix;
using TxAudioLib;
using Xunit;

namespace TxComponent.Tests
{
    /// <summary>
    /// Audio frames handed to a TxNVRDisplay with the sound on: decoded into the FIFO that the wave
    /// output (winmm) takes whole buffers from.
    /// </summary>
    public class AudioTests
    {
        static FifoStream Fifo(TxNVRDisplay display)
        {
            // Reads the private m_Fifo field by reflection, so renaming that field breaks these
            // tests.
            return (FifoStream)typeof(TxNVRDisplay).GetField("m_Fifo", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(display);
        }

        static TxStruct.FramePackage Audio(byte[] data, TxEnum.RecAudioCodec codec = TxEnum.RecAudioCodec.ADPCM)
        {
            // The codec travels in the frame tail's FormatMap byte and is ADPCM unless given.
            return new TxStruct.FramePackage { type = TxEnum.PackageType.Audio, data = data, Tail = new TxStruct.FrameTail { FormatMap = (byte)codec } };
        }

        static void AssertTaken(FifoStream fifo, long left)
        {
            // The wave output removes only whole buffers, so the FIFO length drops to exactly the
            // expected remainder once it has taken one.
            Assert.True(NVRFixture.Pump(() => fifo.Length == left, 3000), "the wave output took no buffer");
        }

        [Fact]
        public void AdpcmPacketsOfTheRecordedSizeAreDecodedAtNormalSpeedOnly()
        {
            using (var display = new TxNVRDisplay())
            {
                display.AudioOn = true; // 8 kHz, 16 bits: buffers of 8000 bytes
                // 175 ADPCM bytes, then the predicted sample (high byte first) and the step index.
                byte[] packet = Enumerable.Range(0, 178).Select(i => (byte)(i * 37)).ToArray();
                packet[175] = 0x12;
                packet[176] = 0x34;
                packet[177] = 20;
                display.AddAudioFrame(Audio(packet));
                // A 100-byte packet is not the recorded ADPCM size and adds nothing, and at X2
                // speed the packet after it is dropped as well.
                display.AddAudioFrame(Audio(new byte[100]));
                display.Speed = TxEnum.PlaySpeed.X2;
                display.AddAudioFrame(Audio(packet));
                display.Speed = TxEnum.PlaySpeed.X1;

                byte[] expected = null;
                // The reference decode of 175 ADPCM bytes gives 350 16-bit samples, or 700 bytes,
                // which must be the only data in the FIFO.
                new CAdpcm.clsAdpcm(16).Decode(packet, 0, 175, ref expected, 0x1234, 20);
                FifoStream fifo = Fifo(display);
                Assert.Equal(700, fifo.Length);
                byte[] pcm = new byte[700];
                fifo.Read(pcm, 0, 700);
                Assert.Equal(expected, pcm);

                for (int i = 0; i < 12; i++)
                    display.AddAudioFrame(Audio(packet));
                // Twelve packets give 8400 bytes, and taking one 8000-byte buffer leaves 400.
                AssertTaken(fifo, 12 * 700 - 8000);
                display.AudioOn = false;
            }
        }

        [Fact]
        public void G711PacketsAreDecodedByTheirCodecAt48kHz()
        {
            using (var display = new TxNVRDisplay { WaveFmt = TxNVRDisplay.enumWaveFmt._48K16bit })
            {
                display.AudioOn = true; // 48 kHz, 16 bits: buffers of 1000 bytes
                // Each 200-byte G.711 packet decodes to 200 samples, which is 400 bytes, so the
                // two packets give 800.
                display.AddAudioFrame(Audio(Enumerable.Repeat((byte)0xD5, 200).ToArray(), TxEnum.RecAudioCodec.PCMA));
                display.AddAudioFrame(Audio(Enumerable.Repeat((byte)0x80, 200).ToArray(), TxEnum.RecAudioCodec.PCMU));

                FifoStream fifo = Fifo(display);
                byte[] pcm = new byte[800];
                Assert.Equal(800, fifo.Read(pcm, 0, 800));
                short[] samples = Enumerable.Range(0, 400).Select(i => BitConverter.ToInt16(pcm, 2 * i)).ToArray();
                // A-law 0xD5 decodes to 8 and mu-law 0x80 decodes to 32124, as the G.711 tables
                // give.
                Assert.All(samples.Take(200), s => Assert.Equal(8, s));
                Assert.All(samples.Skip(200), s => Assert.Equal(32124, s));

                for (int i = 0; i < 3; i++)
                    display.AddAudioFrame(Audio(new byte[200], TxEnum.RecAudioCodec.PCMU));
                // The FIFO was emptied by the read above. Three 200-byte packets then add 1200
                // bytes, and taking one 1000-byte buffer leaves 200.
                AssertTaken(fifo, 200);
                display.AudioOn = false;
            }
        }
    }
}
