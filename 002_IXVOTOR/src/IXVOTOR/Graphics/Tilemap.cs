namespace IXVOTOR.Graphics
{
    /// <summary>
    /// A grid of tile words, YXPCCCTT TTTTTTTT: tile bits 0-9, palette 10-12, priority 13, X flip
    /// 14 and Y flip 15. 0xFFFF marks an unset cell, and every cell starts unset.
    /// </summary>
    public class Tilemap
    {
        private ushort[,] cells;

        public Tilemap(uint width, uint height)
        {
            this.cells = new ushort[width, height];
            for (uint x = 0; x < width; x++)
            {
                for (uint y = 0; y < height; y++)
                {
                    this.cells[x, y] = 0xFFFF;
                }
            }
        }

        public ushort this[uint x, uint y]
        {
            get
            {
                return this.cells[x, y];
            }

            set
            {
                this.cells[x, y] = value;
            }
        }

        public Tilemap Clone()
        {
            Tilemap copy = new Tilemap(0, 0);
            copy.cells = (ushort[,])this.cells.Clone();
            return copy;
        }

        /// <summary>
        /// Draws every cell at (8x, 8y); see DrawTile.
        /// </summary>
        public void Draw(UnsafeBitmap bmp, GfxColor bgColor, GfxFile gfx, GfxPalette pal, bool? priority, bool showNull)
        {
            for (uint x = 0; x < this.cells.GetLength(0); x++)
            {
                for (uint y = 0; y < this.cells.GetLength(1); y++)
                {
                    this.DrawTile(bmp, bgColor, x, y, gfx, pal, priority, showNull);
                }
            }
        }

        /// <summary>
        /// Draws one cell over bgColor. With priority set, only cells whose priority bit matches
        /// it are drawn; the others are plain bgColor. An unset cell is plain bgColor, or with
        /// showNull a white dot on even columns of rows 0 and 4 and odd columns of rows 2 and 6.
        /// </summary>
        public void DrawTile(UnsafeBitmap bmp, GfxColor bgColor, uint x, uint y, GfxFile gfx, GfxPalette pal, bool? priority, bool showNull)
        {
            ushort cell = this.cells[x, y];
            bool unset = cell == 0xFFFF;
            if (!unset && (priority == null || ((cell & 0x2000) != 0) == priority))
            {
                gfx.Draw(bmp, bgColor, (uint)(cell & 0x3FF), x << 3, y << 3, pal, (uint)((cell >> 10) & 0x7), (cell & 0x4000) != 0, (cell & 0x8000) != 0);
                return;
            }

            Color white = new Color(0xFF, 0xFF, 0xFF);
            for (uint i = 0; i < 8; i++)
            {
                for (uint j = 0; j < 8; j++)
                {
                    if (unset && showNull && (((i & 1) == 0 && (j & 3) == 0) || ((i & 1) == 1 && (j & 3) == 2)))
                    {
                        bmp[(x << 3) + i, (y << 3) + j] = white;
                    }
                    else if (bgColor != null)
                    {
                        bmp[(x << 3) + i, (y << 3) + j] = bgColor;
                    }
                }
            }
        }
    }
}
