/*
 * Checks the APNG loader against a two-frame image held inline. It covers each frame decoding to
 * its own colour, frame data split over several chunks joining back, ToString naming the chunks,
 * bad input throwing, and a program resource loading by name. Load writes the bytes to a temporary
 * file because the loader reads from a path, and AssertClosed then shows that the loader released
 * that file even after a throw.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using Xunit;

namespace NorvoLio.Main.Tests
{
    public class ApngTests
    {
        // A 2x2 APNG: frame 0 red in IDAT, frame 1 blue in fdAT (chunks IHDR acTL fcTL IDAT fcTL
        // fdAT IEND, the acTL at bytes 33 to 52).
        static readonly byte[] TwoFrames = Convert.FromBase64String(
            "iVBORw0KGgoAAAANSUhEUgAAAAIAAAACCAIAAAD91JpzAAAACGFjVEwAAAACAAAAAPONk3AAAAAaZmNUTAAAAAAAAAACAAAAAgAAAAAAAAAAAAEACgAA6FTcAAAAABBJREFUeJxj+M/AAEQMEAoAH+4D/YtfFNQAAAAaZmNUTAAAAAEAAAACAAAAAgAAAAAAAAAAAAEACgAAcyc21AAAABNmZEFUAAAAAnicY2Bg+A9GYAoAF/YD/bF4aK8AAAAASUVORK5CYII=");

        /// <summary>
        /// A given file name lets a test reuse one path so it can check afterwards that the file
        /// was released.
        /// </summary>
        static APNG Load(byte[] bytes, string file = null)
        {
            file = file ?? Path.GetTempFileName();
            File.WriteAllBytes(file, bytes);
            APNG apng = new APNG();
            apng.Load(file);
            return apng;
        }

        /// <summary>
        /// Builds a PNG chunk from the length (reversed to big-endian on a little-endian machine),
        /// the ASCII type, the data, and four zero bytes in the CRC slot.
        /// </summary>
        static byte[] Chunk(string type, byte[] data)
        {
            return BitConverter.GetBytes(data.Length).Reverse().Concat(Encoding.ASCII.GetBytes(type)).Concat(data).Concat(new byte[4]).ToArray();
        }

        static void AssertClosed(string file)
        {
            // With FileShare.None this open throws an IOException while any other handle to the
            // file is still open.
            new FileStream(file, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose();
        }

        [Fact]
        public void EachFrameDecodesWithItsOwnPixels()
        {
            APNG apng = Load(TwoFrames);
            Assert.Equal(2, apng.NumEmbeddedPNG);
            Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb(), apng.ToBitmap(0).GetPixel(1, 1).ToArgb());
            Assert.Equal(Color.FromArgb(0, 0, 255).ToArgb(), apng[1].GetPixel(1, 1).ToArgb());
            Assert.Equal(new Size(2, 2), apng[1].Size);
        }

        [Fact]
        public void FrameDataSplitOverSeveralIdatOrFdatChunksDecodesWhole()
        {
            // Offsets follow from the chunk list above. acTL ends at 52 and fcTL fills 53 to 90,
            // so IDAT's data starts at 99. The second fcTL spans 119 to 156, fdAT's 15 frame bytes
            // start at 169 after its 4-byte sequence number, and IEND starts at 188.
            byte[] idat = TwoFrames.Skip(99).Take(16).ToArray(), fdat = TwoFrames.Skip(169).Take(15).ToArray();
            // IDAT is cut into two 8-byte halves and fdAT into 7 and 8 bytes, the second fdAT
            // taking sequence number 3 after the original 2.
            byte[] split = TwoFrames.Take(91).Concat(Chunk("IDAT", idat.Take(8).ToArray())).Concat(Chunk("IDAT", idat.Skip(8).ToArray()))
                .Concat(TwoFrames.Skip(119).Take(38)).Concat(Chunk("fdAT", new byte[] { 0, 0, 0, 2 }.Concat(fdat.Take(7)).ToArray()))
                .Concat(Chunk("fdAT", new byte[] { 0, 0, 0, 3 }.Concat(fdat.Skip(7)).ToArray())).Concat(TwoFrames.Skip(188)).ToArray();
            APNG apng = Load(split);
            Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb(), apng[0].GetPixel(1, 1).ToArgb());
            Assert.Equal(Color.FromArgb(0, 0, 255).ToArgb(), apng[1].GetPixel(1, 1).ToArgb());
        }

        [Fact]
        public void ToStringListsTheChunkTypesInFileOrderWithFrameDataAsIdat()
        {
            // fdAT is listed as IDAT, and each type ends with a newline, hence the trailing space.
            Assert.Equal("IHDR acTL fcTL IDAT fcTL IDAT IEND ", Load(TwoFrames).ToString().Replace(Environment.NewLine, " "));
        }

        [Fact]
        public void MissingSignatureSecondAcTLTruncatedFileAndAnIndexPastTheLastFrameThrowWithTheFileClosed()
        {
            Assert.Throws<ApplicationException>(() => Load(TwoFrames.Skip(1).ToArray()));
            // Inserts the 20 acTL bytes again right after the first acTL.
            byte[] twoAcTL = TwoFrames.Take(53).Concat(TwoFrames.Skip(33).Take(20)).Concat(TwoFrames.Skip(53)).ToArray();
            string file = Path.GetTempFileName();
            Assert.Throws<ApplicationException>(() => Load(twoAcTL, file));
            AssertClosed(file);
            Assert.Throws<ArgumentException>(() => Load(TwoFrames, file).ToBitmap(2));
            AssertClosed(file);
            // Cutting at 175 ends inside fdAT's data. A loader that never returned would make Wait
            // return false without throwing, so the assert fails instead of hanging.
            Task truncated = Task.Run(() => Load(TwoFrames.Take(175).ToArray()));
            Assert.IsType<EndOfStreamException>(Assert.Throws<AggregateException>(() => truncated.Wait(5000)).InnerException);
        }

        [Fact]
        public void LoadResReadsAFrameResourceOfTheProgramAndRejectsOneThatIsNoApng()
        {
            APNG apng = new APNG();
            apng.LoadRes("NorvoLio.Main.Resources.placeholder.png");
            Assert.Equal(2, apng.NumEmbeddedPNG);
            Assert.Equal(new Size(16, 16), apng[1].Size);
            Assert.Throws<ApplicationException>(() => new APNG().LoadRes("NorvoLio.Main.frmDownload.resources"));
        }
    }
}
