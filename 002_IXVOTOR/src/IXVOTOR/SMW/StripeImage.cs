namespace IXVOTOR.SMW
{
    using System.Collections.Generic;
    using IXVOTOR.File;
    using IXVOTOR.Graphics;

    /// <summary>
    /// A stripe image: stripes, each a 4-byte header EHHHYXyy yyyxxxxx DRLLLLLL LLLLLLLL and
    /// its data, ended by a header byte 0xFF. HHH is the layer (2 layer 1, 3 layer 2, 5 layer 3),
    /// the low 12 bits of the first word the VRAM word address in the layer's 64 × 64 field
    /// (x = X·32 + xxxxx, y = Y·32 + yyyyy), D vertical, R RLE and L the data length less one.
    /// The data is tile words, or with RLE one word that stands for (L + 1) / 2 tiles.
    /// </summary>
    public class StripeImage
    {
        private static readonly Color[] StripeColors =
        {
            new Color(0xFF, 0x40, 0x40), new Color(0x40, 0xFF, 0x40), new Color(0x40, 0x80, 0xFF),
            new Color(0xFF, 0xFF, 0x40), new Color(0xFF, 0x40, 0xFF), new Color(0x40, 0xFF, 0xFF)
        };

        private readonly Tilemap map = new Tilemap(64, 64);
        private readonly List<List<int>> stripes = new List<List<int>>();

        /// <summary>
        /// Reads the image at address; data that runs off the file throws.
        /// </summary>
        public StripeImage(RomFile file, RomAddress address)
        {
            file.Seek(address);
            byte first;
            while ((first = file.ReadByte()) != 0xFF)
            {
                byte[] header = file.ReadByteArray(3);
                int start = ((first << 8) | header[0]) & 0x0FFF;
                bool vertical = (header[1] & 0x80) != 0;
                bool rle = (header[1] & 0x40) != 0;
                int length = (((header[1] & 0x3F) << 8) | header[2]) + 1;
                byte[] data = file.ReadByteArray(rle ? 2 : length);

                switch ((first >> 4) & 0x7)
                {
                    case 2:
                        this.Layer1++;
                        continue;
                    case 3:
                        this.Layer2++;
                        continue;
                    case 5:
                        this.Layer3++;
                        break;
                    default:
                        this.LayerX++;
                        continue;
                }

                List<int> cells = new List<int>();
                for (int i = 0; i < length / 2; i++)
                {
                    int word = rle ? 0 : i * 2;
                    ushort tile = (ushort)(data[word] | (data[word + 1] << 8));
                    if ((tile & 0x3FF) >= 0x200)
                    {
                        this.TileError = true;
                        tile &= 0xFDFF;
                    }

                    int vram = (start + (vertical ? 32 * i : i)) & 0x0FFF;
                    int x = ((vram >> 5) & 0x20) | (vram & 0x1F);
                    int y = ((vram >> 6) & 0x20) | ((vram >> 5) & 0x1F);
                    this.map[(uint)x, (uint)y] = tile;
                    cells.Add((y << 6) | x);
                }

                this.stripes.Add(cells);
            }
        }

        /// <summary>
        /// Holds a layer 3 map, to be compressed by ToRomData.
        /// </summary>
        public StripeImage(Tilemap map)
        {
            this.map = map;
        }

        public int Layer1 { get; private set; }

        public int Layer2 { get; private set; }

        public int Layer3 { get; private set; }

        public int LayerX { get; private set; }

        /// <summary>
        /// A layer 3 tile had a tile number of 0x200 or more; it was kept with bit 9 cleared.
        /// </summary>
        public bool TileError { get; private set; }

        /// <summary>
        /// The layer 3 stripes as a 64 × 64 map; cells no stripe wrote are 0xFFFF.
        /// </summary>
        public Tilemap ToTilemap()
        {
            return this.map.Clone();
        }

        /// <summary>
        /// Layer 3 stripes that write exactly the set cells, ending in 0xFF. Each run of set
        /// cells in a 32-tile row of a screen becomes horizontal stripes, with a run of one
        /// repeated word written as RLE where that is shorter.
        /// </summary>
        public RomData ToRomData()
        {
            List<byte> output = new List<byte>();
            for (int y = 0; y < 64; y++)
            {
                for (int x = 0; x < 64; x++)
                {
                    if (this.map[(uint)x, (uint)y] == 0xFFFF)
                    {
                        continue;
                    }

                    int end = x;
                    while (end < (x | 0x1F) && this.map[(uint)end + 1, (uint)y] != 0xFFFF)
                    {
                        end++;
                    }

                    int literal = x;
                    for (int i = x; i <= end;)
                    {
                        ushort word = this.map[(uint)i, (uint)y];
                        int count = 1;
                        while (i + count <= end && this.map[(uint)(i + count), (uint)y] == word)
                        {
                            count++;
                        }

                        // An RLE stripe costs 6 bytes. Cutting a literal stripe in two adds a
                        // header of 4 bytes; a run that is the whole stripe saves one.
                        bool before = literal < i;
                        bool after = i + count <= end;
                        if (2 * count > 6 + (before && after ? 4 : 0) - (before || after ? 0 : 4))
                        {
                            this.WriteStripe(output, literal, i - literal, y, false);
                            this.WriteStripe(output, i, count, y, true);
                            literal = i + count;
                        }

                        i += count;
                    }

                    this.WriteStripe(output, literal, end + 1 - literal, y, false);
                    x = end;
                }
            }

            output.Add(0xFF);
            return new RomData(output.ToArray());
        }

        /// <summary>
        /// Fills each layer 3 stripe's cells 8 × 8 in a colour of its own, from a small cycle,
        /// so that where stripes begin and end can be seen.
        /// </summary>
        public void RenderStripes(UnsafeBitmap bmp)
        {
            for (int s = 0; s < this.stripes.Count; s++)
            {
                foreach (int cell in this.stripes[s])
                {
                    uint x = (uint)(cell & 0x3F) << 3;
                    uint y = (uint)(cell >> 6) << 3;
                    for (uint i = 0; i < 64; i++)
                    {
                        bmp[x + (i & 7), y + (i >> 3)] = StripeColors[s % StripeColors.Length];
                    }
                }
            }
        }

        /// <summary>
        /// Writes a horizontal layer 3 stripe of count tiles from (x, y); nothing when count is 0.
        /// </summary>
        private void WriteStripe(List<byte> output, int x, int count, int y, bool rle)
        {
            if (count == 0)
            {
                return;
            }

            int address = 0x5000 | ((y & 0x20) << 6) | ((x & 0x20) << 5) | ((y & 0x1F) << 5) | (x & 0x1F);
            int length = (2 * count) - 1;
            output.Add((byte)(address >> 8));
            output.Add((byte)address);
            output.Add((byte)((rle ? 0x40 : 0) | (length >> 8)));
            output.Add((byte)length);
            for (int i = 0; i < (rle ? 1 : count); i++)
            {
                ushort word = this.map[(uint)(x + i), (uint)y];
                output.Add((byte)word);
                output.Add((byte)(word >> 8));
            }
        }
    }
}
