namespace IXVOTOR.Graphics
{
    /// <summary>
    /// The tiles of a graphics file, numbered from 0.
    /// </summary>
    public class GfxFile
    {
        protected internal readonly GfxTile[] tiles;

        /// <summary>
        /// Decodes 2bpp SNES planar data: 16 bytes a tile, where row y is byte 2y for plane 0 and
        /// byte 2y + 1 for plane 1, and bit 7 is the leftmost pixel.
        /// </summary>
        public GfxFile(byte[] data)
        {
            this.tiles = new GfxTile[data.Length / 16];
            for (int t = 0; t < this.tiles.Length; t++)
            {
                GfxTile tile = new GfxTile(Bpp.Bpp2);
                for (uint y = 0; y < 8; y++)
                {
                    byte plane0 = data[(t * 16) + (y * 2)];
                    byte plane1 = data[(t * 16) + (y * 2) + 1];
                    for (uint x = 0; x < 8; x++)
                    {
                        int bit = 7 - (int)x;
                        tile[x, y] = (byte)(((plane0 >> bit) & 1) | (((plane1 >> bit) & 1) << 1));
                    }
                }

                this.tiles[t] = tile;
            }
        }

        protected GfxFile(GfxTile[] tiles)
        {
            this.tiles = tiles;
        }

        public void Draw(UnsafeBitmap bmp, GfxColor bgColor, uint tile, uint x, uint y, GfxPalette pal, uint palette, bool xFlip, bool yFlip)
        {
            this.tiles[tile].Draw(bmp, bgColor, x, y, pal, palette, xFlip, yFlip);
        }

        public void DrawDouble(UnsafeBitmap bmp, GfxColor bgColor, uint tile, uint x, uint y, GfxPalette pal, uint palette, bool xFlip, bool yFlip)
        {
            this.tiles[tile].DrawDouble(bmp, bgColor, x, y, pal, palette, xFlip, yFlip);
        }
    }
}
