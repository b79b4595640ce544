/*
 * Exercises the SMW ROM code on small headered ROMs in temp files: LC_LZ2 graphics decompression,
 * RATS tag writing, scanning for tagged images, free space search, and stripe image reading and
 * writing. Rom lays each part at its PC offset past the 0x200-byte header, and At pairs an offset
 * with bytes. Rats builds a tag whose size word is size - 1 followed by its inverse. Graphics
 * turns compressed data into the red channel of three drawn tiles, so two encodings can be
 * compared pixel by pixel.
 */
using System;
using System.Linq;
using IXVOTOR.Exceptions;
using IXVOTOR.File;
using IXVOTOR.Graphics;
using IXVOTOR.SMW;
using Xunit;

namespace Terra_Stripe.Tests
{
    public class SmwTests
    {
        // A headered ROM file holding an image of the given size with data put at offsets.
        private static RomFile Rom(int size, params Tuple<int, byte[]>[] parts)
        {
            byte[] image = new byte[0x200 + size];
            foreach (Tuple<int, byte[]> part in parts)
            {
                part.Item2.CopyTo(image, 0x200 + part.Item1);
            }

            string path = System.IO.Path.GetTempFileName();
            System.IO.File.WriteAllBytes(path, image);
            return new RomFile(path);
        }

        private static Tuple<int, byte[]> At(int offset, params byte[] bytes)
        {
            return Tuple.Create(offset, bytes);
        }

        private static byte[] Rats(string body, int size)
        {
            int n = size - 1;
            return new byte[] { (byte)'S', (byte)'T', (byte)'A', (byte)'R', (byte)n, (byte)(n >> 8), (byte)~n, (byte)(~n >> 8) }.Concat(body.Select(c => (byte)c)).ToArray();
        }

        // Graphics file 0x28 as the given LC_LZ2 data at the end of bank 0, drawn to pixel values.
        private static int[] Graphics(params byte[] lz2)
        {
            int pc = 0x8000 - lz2.Length;
            // File 0x28's pointer is one byte from each of three tables: low byte pc, high byte
            // (pc >> 8) | 0x80, bank 0, so offset pc is read as $00:8000 + pc.
            RomFile rom = Rom(0x8000, At(pc, lz2), At(0x3992 + 0x28, (byte)pc), At(0x39C4 + 0x28, (byte)((pc >> 8) | 0x80)), At(0x39F6 + 0x28, 0));
            GfxFile gfx = SMW.LoadGfxFile(rom, 0x28);
            rom.Close();
            GfxPalette pal = new GfxPalette(4);
            for (uint i = 0; i < 4; i++)
            {
                pal[i] = new GfxColor((byte)i, 0, 0);
            }

            UnsafeBitmap bmp = new UnsafeBitmap(24, 8);
            bmp.LockBitmap();
            for (uint t = 0; t < 3; t++)
            {
                // Tile t is drawn at x = t * 8 with colours whose red equals their index, so red
                // reads back as the pixel value.
                gfx.Draw(bmp, new GfxColor(), t, t * 8, 0, pal, 0, false, false);
            }

            int[] pixels = Enumerable.Range(0, 24 * 8).Select(p => (int)bmp[(uint)(p % 24), (uint)(p / 24)].red).ToArray();
            bmp.UnlockBitmap();
            return pixels;
        }

        [Fact]
        public void LoadGfxFileDecompressesEveryCommandAndRejectsBrokenData()
        {
            byte[] plain = { 0x11, 0x22, 0x33, 0x44, 0x44, 0x44, 0x44, 0x55, 0x66, 0x55, 0x66, 0x55, 0xFE, 0xFF, 0x00, 0x01, 0x33, 0x44, 0x44, 0x44, 0x44, 0x55 };
            // Header 0xE0, 47 is a long direct copy of ((0xE0 & 3) << 8 | 47) + 1 = 48 bytes: the
            // 22 plain bytes and 26 of 0x77.
            int[] expected = Graphics(new byte[] { 0xE0, 47 }.Concat(plain).Concat(Enumerable.Repeat((byte)0x77, 26)).Concat(new byte[] { 0xFF }).ToArray());
            Assert.Equal(1, expected[3]);
            Assert.Equal(2, expected[2]);
            // The same 48 bytes by command: 0x02 copies 3, 0x23 fills 4 of 0x44, 0x44 fills 5
            // alternating 55 66, 0x63 counts 4 up from 0xFE, 0x85 repeats 6 from output offset
            // 0x0002, and long 0xE4, 25 fills 26 of 0x77.
            int[] packed = Graphics(0x02, 0x11, 0x22, 0x33, 0x23, 0x44, 0x44, 0x55, 0x66, 0x63, 0xFE, 0x85, 0x00, 0x02, 0xE4, 25, 0x77, 0xFF);
            Assert.Equal(expected, packed);

            // Rejected: command 5 (0xA0); a repeat from offset 5 with 1 byte out; and a 6-byte
            // copy with one byte left before the file ends, which is a read failure.
            Assert.Throws<InvalidCompressedDataException>(() => Graphics(0xA0, 0x00, 0xFF));
            Assert.Throws<InvalidCompressedDataException>(() => Graphics(0x00, 0x11, 0x81, 0x00, 0x05, 0xFF));
            Assert.Throws<ReadingCompressedDataException>(() => Graphics(0x05, 0x11));
        }

        [Fact]
        public void WriteRatsWritesTheTagUpToTheSizeLimit()
        {
            RomFile rom = Rom(0x10);
            // Tags are written one after another at the current position; 0x10000 is the largest
            // size, stored as 0xFFFF.
            SMW.WriteRats(rom, 0x20);
            SMW.WriteRats(rom, 0x10000);
            Assert.Throws<TooBigForRatsException>(() => SMW.WriteRats(rom, 0x10001));
            rom.Seek(0);
            Assert.Equal(Rats("", 0x20).Concat(Rats("", 0x10000)), rom.ReadByteArray(16));
        }

        [Fact]
        public void ScanFindsTaggedImagesAndPassesOverTheRest()
        {
            byte[] bad = Rats("@STRIPE1", 0x10);
            bad[6] = 0;
            RomFile rom = Rom(
                0x90000,
                At(0x7FFF0, Rats("@STRIPE1", 0x20)),
                At(0x80000, Rats("@STRIPE1\0A\0", 0x40)),
                At(0x80100, Rats("@OTHER", 0x10)),
                At(0x80200, Rats("x", 0x100)),
                At(0x80210, Rats("@STRIPE1", 0x10)),
                At(0x80400, bad),
                At(0x8FFE0, Rats("@STRIPE1\0B", 0x10)));
            // Results are file offsets just past "@STRIPE1": 0x200 + 0x80000 + 8 + 8 = 0x80210 for
            // A, and 0x901F0 for B. The tag below 0x80000, the other name, the tag inside the "x"
            // block's 0x100 bytes and the broken-inverse tag are passed over.
            Assert.Equal(new[] { 0x80210, 0x901F0 }, new AhicFinder(rom).Scan("STRIPE1").Select(a => a.romAddress));
        }

        [Fact]
        public void FindKeepsToOneBankAndOffProtectedBlocks()
        {
            // The 0x100-byte tagged block at 0x80000 ends at 0x80108, and the 1s run to 0x87FF0,
            // leaving 16 free bytes before the bank end.
            byte[] full = Enumerable.Repeat((byte)1, 0x7EE8).ToArray();
            RomFile rom = Rom(0x90000, At(0x80000, Rats("", 0x100)), At(0x80108, full));
            FreeSpace free = new FreeSpace(rom);
            // 8 bytes plus the 8-byte tag fill those 16 exactly; 9 need 17, so the next bank is
            // used.
            Assert.Equal(0x200 + 0x87FF0, free.Find(8).romAddress);
            Assert.Equal(0x200 + 0x88000, free.Find(9).romAddress);
            // 0x7FF9 plus the tag exceeds a 0x8000-byte bank, and sizes near the 32-bit limit are
            // refused with the same exception.
            Assert.Throws<StringException>(() => free.Find(0x7FF9));
            Assert.Throws<StringException>(() => free.Find(0xFFFFFFFF));
            Assert.Throws<StringException>(() => free.Find(0x80000000));
            Assert.Throws<UnexpandedRomException>(() => new FreeSpace(Rom(0x80000)));
        }

        [Fact]
        public void StripeImageReadsRleVerticalOtherLayerAndBadTileStripes()
        {
            RomFile rom = Rom(
                0x100,
                At(0x10, 0x50, 0x5E, 0x00, 0x05, 0x01, 0x00, 0x02, 0x00, 0x03, 0x00),
                At(0x1A, 0x5F, 0xC8, 0xC0, 0x05, 0x04, 0x24),
                At(0x20, 0x20, 0x00, 0x00, 0x01, 0x05, 0x00),
                At(0x26, 0x50, 0x21, 0x00, 0x01, 0x05, 0x22),
                At(0x2C, 0x50, 0x5F, 0x00, 0x01, 0x09, 0x00, 0xFF));
            // Address 0x505E is (30, 2); its three words run on linearly to (31, 2) and (0, 3),
            // and the last stripe, at 0x505F, writes 9 over (31, 2).
            StripeImage img = new StripeImage(rom, new RomAddress(0x200 + 0x10));
            // The stripe at 0x2000 counts as layer 1 and the four at 0x5xxx as layer 3.
            Assert.Equal(new[] { 1, 0, 4, 0 }, new[] { img.Layer1, img.Layer2, img.Layer3, img.LayerX });
            // Word 0x2205 at (1, 1) comes back as 0x2005 and sets TileError.
            Assert.True(img.TileError);
            Tilemap map = img.ToTilemap();
            // The vertical RLE stripe at 0x5FC8, cell (40, 62), steps 32 words: 0x5FE8 is (40, 63)
            // and 0x6008 lands at (8, 0).
            Assert.Equal(new ushort[] { 0x0001, 0x0009, 0x0003, 0x2404, 0x2404, 0x2404, 0x2005 }, new[] { map[30, 2], map[31, 2], map[0, 3], map[40, 62], map[40, 63], map[8, 0], map[1, 1] });
            Assert.Equal(0xFFFF, map[0, 0]);
            // Seven cells are set: three from the first stripe less the one overwritten, three
            // vertical, (1, 1) and (31, 2); the layer-1 stripe draws nothing.
            Assert.Equal(7, Enumerable.Range(0, 64 * 64).Count(c => map[(uint)(c % 64), (uint)(c / 64)] != 0xFFFF));
            // A stripe starting 4 bytes before the end of the 0x100-byte image runs past it.
            Assert.Throws<System.IO.EndOfStreamException>(() => new StripeImage(rom, new RomAddress(0x200 + 0xFC)));
        }

        [Fact]
        public void CompressedMapReadsBackUnchanged()
        {
            Tilemap map = new Tilemap(64, 64);
            for (uint x = 0; x < 64; x++)
            {
                map[x, 0] = 0x2410;
                map[x, 9] = (ushort)(x < 20 || x > 40 ? 0x0800 : x);
                map[x, 63] = (ushort)(x % 3 == 0 ? 0xFFFF : x | 0xC000);
            }

            map[5, 30] = 0x0001;
            map[6, 30] = 0x0001;
            RomData data = new StripeImage(map).ToRomData();
            // Row 0 is two RLE stripes, one for each screen, and row 30 one.
            Assert.Equal((byte)0x40, data.data[2]);
            Assert.Equal((byte)0x40, data.data[8]);

            string path = System.IO.Path.GetTempFileName();
            RomFile file = RomFile.Create(path);
            file.WriteRomData(data);
            file.Close();
            file = new RomFile(path);
            Tilemap back = new StripeImage(file, new RomAddress(0)).ToTilemap();
            // All 4096 cells must match after writing the data to a file and reading it back.
            Assert.All(Enumerable.Range(0, 64 * 64), c => Assert.Equal(map[(uint)(c % 64), (uint)(c / 64)], back[(uint)(c % 64), (uint)(c / 64)]));
        }
    }
}
