/*
 * Checks the library types on small inputs: SNES and file address conversion and arithmetic,
 * RomFile reading and writing, the bounded stack, bitmap copying and tilemap drawing. Each test
 * builds its own files and bitmaps and shares no state with the others. The assembly attribute
 * runs all test classes one at a time, which keeps the editor tests, each setting static Program
 * fields, from overlapping.
 */
using System;
using System.IO;
using IXVOTOR.Data;
using IXVOTOR.File;
using IXVOTOR.Graphics;
using Xunit;
using Color = IXVOTOR.Graphics.Color;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Terra_Stripe.Tests
{
    public class LibraryTests
    {
        [Fact]
        public void AddressesConvertBetweenSnesAndFileBothWays()
        {
            // $1B:A000 lies 0x2000 into the upper half of bank 0x1B, so 0x1B * 0x8000 + 0x2000 =
            // 0xDA000, plus 0x200 when headered; bank 0x9B gives the same offset.
            Assert.Equal(0xDA000 + 0x200, new SnesAddress(true, 0x1BA000, true).Address.romAddress);
            Assert.Equal(0xDA000, new SnesAddress(false, 0x9BA000, true).Address.romAddress);
            // The other way, file offset 0x80200 less its header is 0x80000, which is bank 0x10 at
            // $8000.
            Assert.Equal(0x108000, new SnesAddress(true, 0x80200, false).snesAddress);
            Assert.Equal(0x108000, new SnesAddress(false, new RomAddress(0x80000)).snesAddress);
            Assert.Equal(0x200, ((RomAddress)new SnesAddress(true, 0x008000, true)).romAddress);

            // Moving crosses into the next bank's ROM half; ToString shows six digits.
            SnesAddress end = new SnesAddress(true, 0x0AFFF8, true);
            // $0AFFF8 + 16 passes $0AFFFF and skips bank 0x0B's lower half, ending at $0B8008.
            Assert.Equal("$0B8008", (end + 16).ToString());
            Assert.Equal("$0AFFE8", (end - 16).ToString());

            // $9BA000 and $1BA000 compare equal but the header flag does not, and null works on
            // either side.
            Assert.True(new SnesAddress(true, 0x9BA000, true) == new SnesAddress(true, 0x1BA000, true));
            Assert.True(new SnesAddress(true, 0x1BA000, true) != new SnesAddress(false, 0x1BA000, true));
            Assert.True((SnesAddress)null == null);
            Assert.True(new SnesAddress(true, 0x1BA000, true) != null);
            Assert.True(new RomAddress(5) == new RomAddress(5));
            Assert.False(new RomAddress(5) == null);
        }

        [Fact]
        public void RomFileWritesAndReadsLittleEndianNumbersAndLatin1Text()
        {
            string path = Path.GetTempFileName();
            RomFile file = RomFile.Create(path);
            // "@STRIPE1" is written without a terminator and "Café" with one: 8 + 5 + 5 + 1 + 1 =
            // 20 bytes, é taking a single byte.
            file.WriteString("@STRIPE1");
            file.WriteString("Caf\u00e9", true);
            file.WriteByteArray(new byte[] { 0x34, 0x12, 0x56, 0x34, 0x12 });
            file.WriteRomData(new RomData(new byte[] { 0xAA }));
            file.WriteByte(0xBB);
            file.Close();

            file = new RomFile(path);
            Assert.Equal(20, file.Length);
            file.Seek(new RomAddress(8));
            Assert.Equal("Caf\u00e9", file.ReadString());
            Assert.Equal(13, file.Position);
            Assert.Equal(0x1234, file.ReadWord());
            // ReadLong reads three bytes, 56 34 12, as 0x123456.
            Assert.Equal(0x123456u, file.ReadLong());
            Assert.Equal(new byte[] { 0xAA, 0xBB }, file.ReadByteArray(2));
            Assert.Throws<EndOfStreamException>(() => file.ReadByte());
            file.Seek(0);
            Assert.Equal((byte)'@', file.ReadByte());
            file.Close();
            File.Delete(path);
            Assert.ThrowsAny<IOException>(() => new RomFile(path));
        }

        [Fact]
        public void LimitedStackDropsTheOldestEntry()
        {
            // With capacity 2, pushing a third value drops 1, the oldest.
            LimitedStack<int> stack = new LimitedStack<int>(2);
            stack.Push(1);
            stack.Push(2);
            stack.Push(3);
            Assert.Equal(3, stack.Pull());
            Assert.Equal(2, stack.Pull());
            Assert.True(stack.Empty());
        }

        [Fact]
        public void UnsafeBitmapCopiesEveryRowOfAnOddWidth()
        {
            // Width 10 gives 30 bytes a row, padded to 32.
            System.Drawing.Bitmap odd = new System.Drawing.Bitmap(10, 3);
            odd.SetPixel(9, 2, System.Drawing.Color.Red);
            // Both the constructor and FastCreate must carry over the last pixel of the last row.
            foreach (UnsafeBitmap copy in new[] { new UnsafeBitmap(odd), UnsafeBitmap.FastCreate(odd) })
            {
                Assert.Equal(System.Drawing.Color.Red.ToArgb(), copy.Bitmap.GetPixel(9, 2).ToArgb());
            }
        }

        [Fact]
        public void TilemapDrawsThroughTheGraphicsSetWithFlipsPalettePriorityAndNullCells()
        {
            // Tile 0 of the second file: pixel (0, 0) is 1, (7, 0) is 2 and (3, 2) is 3.
            byte[] data = new byte[16];
            data[0] = 0x80;
            data[1] = 0x01;
            data[4] = 0x10;
            data[5] = 0x10;
            GraphicsSet set = new GraphicsSet(new[] { new GfxFile(new byte[32]), new GfxFile(data) });
            GfxPalette pal = new GfxPalette(32);
            for (uint i = 0; i < 32; i++)
            {
                pal[i] = new GfxColor((byte)i, 0, 0);
            }

            GfxColor bg = new GfxColor(9, 9, 9);
            Tilemap map = new Tilemap(2, 2);
            // 0xC402 is Y flip 0x8000, X flip 0x4000, palette 1 (0x0400) and tile 2; with 16-byte
            // tiles the first file holds two, so tile 2 is the second file's tile 0.
            map[0, 0] = 0xC402;
            map[1, 0] = 0x2002;
            map[1, 1] = 0x0000;
            UnsafeBitmap bmp = new UnsafeBitmap(16, 16);
            bmp.LockBitmap();

            map.Clone().Draw(bmp, bg, set, pal, null, true);
            // Both flips move (0, 0) to (7, 7), (7, 0) to (0, 7) and (3, 2) to (4, 5); palette 1
            // adds 4 to each value, giving 5, 6 and 7, and value 0 shows background 9.
            Assert.Equal(5, bmp[7, 7].red);
            Assert.Equal(6, bmp[0, 7].red);
            Assert.Equal(7, bmp[4, 5].red);
            Assert.Equal(9, bmp[1, 1].red);
            // Cell (1, 0) is unflipped palette 0, and cell (1, 1) is the all-zero tile 0, showing
            // only background.
            Assert.Equal(1, bmp[8, 0].red);
            Assert.Equal(2, bmp[15, 0].red);
            Assert.Equal(9, bmp[12, 12].red);
            // Cell (0, 1) was never set and, with the last argument true, is drawn as a pattern of
            // 255 and background.
            Assert.Equal(new[] { 255, 9, 255, 9 }, new int[] { bmp[0, 8].red, bmp[1, 8].red, bmp[1, 10].red, bmp[0, 10].red });

            // False draws only low priority, blanking high-priority cell (1, 0) and, with the null
            // flag off, the null cell; true draws only high priority.
            map.Draw(bmp, bg, set, pal, false, false);
            Assert.Equal(9, bmp[8, 0].red);
            Assert.Equal(5, bmp[7, 7].red);
            Assert.Equal(9, bmp[0, 8].red);
            map.Draw(bmp, bg, set, pal, true, false);
            Assert.Equal(9, bmp[7, 7].red);
            Assert.Equal(1, bmp[8, 0].red);
            bmp.UnlockBitmap();
        }
    }
}
