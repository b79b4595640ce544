namespace IXVOTOR.SMW
{
    using System.Collections.Generic;
    using System.IO;
    using IXVOTOR.Exceptions;
    using IXVOTOR.File;
    using IXVOTOR.Graphics;

    /// <summary>
    /// The game's graphics files and the RATS tags that protect data in the expanded part of a
    /// ROM.
    /// </summary>
    public static class SMW
    {
        /// <summary>
        /// The unheadered offset where the expanded part of a ROM begins: bank 0x10.
        /// </summary>
        internal const int ExpandedStart = 0x80000;

        /// <summary>
        /// Loads a graphics file through the game's three tables of file addresses, indexed by
        /// file number: low bytes at $00B992, high bytes at $00B9C4 and bank bytes at $00B9F6.
        /// The file is 2bpp LC_LZ2 data.
        /// </summary>
        public static GfxFile LoadGfxFile(RomFile rom, int number)
        {
            bool headered = HeaderSize(rom) != 0;
            int address = 0;
            int[] tables = { 0x00B992, 0x00B9C4, 0x00B9F6 };
            for (int i = 0; i < 3; i++)
            {
                rom.Seek(new SnesAddress(headered, tables[i] + number, true));
                address |= rom.ReadByte() << (i * 8);
            }

            rom.Seek(new SnesAddress(headered, address, true));
            return new GfxFile(Decompress(rom));
        }

        /// <summary>
        /// Writes a RATS tag for length bytes at the current position: "STAR", length - 1 as a
        /// word, then that word XOR 0xFFFF.
        /// </summary>
        public static void WriteRats(RomFile rom, uint length)
        {
            if (length > 0x10000)
            {
                throw new TooBigForRatsException();
            }

            ushort size = (ushort)(length - 1);
            rom.WriteString("STAR");
            rom.WriteByteArray(new byte[] { (byte)size, (byte)(size >> 8), (byte)~size, (byte)(~size >> 8) });
        }

        /// <summary>
        /// 0x200 for a file with a header, 0 for one without.
        /// </summary>
        internal static int HeaderSize(RomFile rom)
        {
            return rom.Length % 0x8000 == 0x200 ? 0x200 : 0;
        }

        /// <summary>
        /// The size of the body that a valid RATS tag at position protects, or -1 if there is
        /// none.
        /// </summary>
        internal static int RatsBodySize(byte[] data, int position)
        {
            if (position + 8 > data.Length || data[position] != 'S' || data[position + 1] != 'T' || data[position + 2] != 'A' || data[position + 3] != 'R')
            {
                return -1;
            }

            int size = data[position + 4] | (data[position + 5] << 8);
            int check = data[position + 6] | (data[position + 7] << 8);
            return (size ^ 0xFFFF) == check ? size + 1 : -1;
        }

        /// <summary>
        /// LC_LZ2: chunks with a header byte CCCLLLLL (command C, length L + 1), or with command 7
        /// two bytes 111CCCLL LLLLLLLL and a 10-bit length; 0xFF ends the data. Command 0 copies
        /// the next bytes, 1 repeats one byte, 2 alternates two bytes, 3 writes a byte that grows
        /// by 1 after each write, 4 copies from the output at the next two bytes (high first).
        /// </summary>
        private static byte[] Decompress(RomFile rom)
        {
            List<byte> output = new List<byte>();
            try
            {
                byte header;
                while ((header = rom.ReadByte()) != 0xFF)
                {
                    int command = header >> 5;
                    int length = header & 0x1F;
                    if (command == 7)
                    {
                        command = (header >> 2) & 0x7;
                        length = ((header & 0x3) << 8) | rom.ReadByte();
                    }

                    length++;
                    switch (command)
                    {
                        case 0:
                            output.AddRange(rom.ReadByteArray(length));
                            break;
                        case 1:
                        case 3:
                            byte value = rom.ReadByte();
                            for (int i = 0; i < length; i++)
                            {
                                output.Add(command == 1 ? value : value++);
                            }

                            break;
                        case 2:
                            byte[] pair = rom.ReadByteArray(2);
                            for (int i = 0; i < length; i++)
                            {
                                output.Add(pair[i & 1]);
                            }

                            break;
                        case 4:
                            int offset = (rom.ReadByte() << 8) | rom.ReadByte();
                            for (int i = 0; i < length; i++)
                            {
                                if (offset + i >= output.Count)
                                {
                                    throw new InvalidCompressedDataException();
                                }

                                output.Add(output[offset + i]);
                            }

                            break;
                        default:
                            throw new InvalidCompressedDataException();
                    }
                }
            }
            catch (EndOfStreamException)
            {
                throw new ReadingCompressedDataException();
            }

            return output.ToArray();
        }
    }
}
