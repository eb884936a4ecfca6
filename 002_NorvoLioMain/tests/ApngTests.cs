using System;
using System.Drawing;
using System.IO;
using System.Linq;
using Xunit;

namespace NorvoLio.Main.Tests
{
    public class ApngTests
    {
        // A 2x2 APNG: frame 0 red in IDAT, frame 1 blue in fdAT (chunks IHDR acTL fcTL IDAT fcTL
        // fdAT IEND, the acTL at bytes 33 to 52).
        static readonly byte[] TwoFrames = Convert.FromBase64String(
            "iVBORw0KGgoAAAANSUhEUgAAAAIAAAACCAIAAAD91JpzAAAACGFjVEwAAAACAAAAAPONk3AAAAAaZmNUTAAAAAAAAAACAAAAAgAAAAAAAAAAAAEACgAA6FTcAAAAABBJREFUeJxj+M/AAEQMEAoAH+4D/YtfFNQAAAAaZmNUTAAAAAEAAAACAAAAAgAAAAAAAAAAAAEACgAAcyc21AAAABNmZEFUAAAAAnicY2Bg+A9GYAoAF/YD/bF4aK8AAAAASUVORK5CYII=");

        static APNG Load(byte[] bytes)
        {
            string file = Path.GetTempFileName();
            File.WriteAllBytes(file, bytes);
            APNG apng = new APNG();
            apng.Load(file);
            return apng;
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
        public void ToStringListsTheChunkTypesInFileOrderWithFrameDataAsIdat()
        {
            Assert.Equal("IHDR acTL fcTL IDAT fcTL IDAT IEND ", Load(TwoFrames).ToString().Replace(Environment.NewLine, " "));
        }

        [Fact]
        public void MissingSignatureSecondAcTLAndAnIndexPastTheLastFrameThrow()
        {
            Assert.Throws<ApplicationException>(() => Load(TwoFrames.Skip(1).ToArray()));
            byte[] twoAcTL = TwoFrames.Take(53).Concat(TwoFrames.Skip(33).Take(20)).Concat(TwoFrames.Skip(53)).ToArray();
            Assert.Throws<ApplicationException>(() => Load(twoAcTL));
            Assert.Throws<ArgumentException>(() => Load(TwoFrames).ToBitmap(2));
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
