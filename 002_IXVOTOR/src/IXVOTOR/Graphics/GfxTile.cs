/*
 * Holds an 8 by 8 grid of palette indices and draws it into a locked UnsafeBitmap, either at full
 * size or doubled, with optional mirroring on each axis. Index 0 counts as transparent and leaves
 * the target unchanged unless a background color is passed. Every other index becomes a color
 * through the palette lookup keyed by palette id, index and the tile's Bpp.
 */
namespace IXVOTOR.Graphics
{
    public class GfxTile
    {
        protected readonly Bpp bpp;
        /// <summary>
        /// Indexed as [x, y]; any coordinate of 8 or more throws from the array.
        /// </summary>
        protected byte[,] pixel;

        public Bpp Bpp
        {
            get
            {
                return this.bpp;
            }
        }

        public byte this[uint x, uint y]
        {
            get
            {
                return this.pixel[x, y];
            }

            set
            {
                this.pixel[x, y] = value;
            }
        }

        public GfxTile(Bpp bpp)
        {
            this.bpp = bpp;
            this.pixel = new byte[8, 8];
        }

        public void Draw(UnsafeBitmap bmp, GfxColor bgColor, uint x, uint y, GfxPalette pal, uint palid, bool xFlip, bool yFlip)
        {
            // The bitmap must be locked, and x + 7 and y + 7 must lie inside it, because the pixel
            // indexer writes through an unchecked pointer.
            bool bg = bgColor != null;

            uint tx;
            uint ty;
            byte value;
            for (uint i = 0; i < 8; i++)
            {
                // Flipping changes which source column is read, not where it lands: with xFlip
                // set, i = 0 reads column 7.
                tx = xFlip ? (7 - i) : i;
                for (uint j = 0; j < 8; j++)
                {
                    ty = yFlip ? (7 - j) : j;
                    value = this.pixel[tx, ty];
                    if (value > 0)
                    {
                        bmp[x + i, y + j] = pal[palid, value, this.bpp];
                    }
                    else
                    {
                        if (bg)
                        {
                            bmp[x + i, y + j] = bgColor;
                        }
                    }
                }
            }
        }

        public void DrawDouble(UnsafeBitmap bmp, GfxColor bgColor, uint x, uint y, GfxPalette pal, uint palid, bool xFlip, bool yFlip)
        {
            bool bg = bgColor != null;

            uint tx;
            uint ty;
            byte value;
            for (uint i = 0; i < 8; i++)
            {
                tx = xFlip ? (7 - i) : i;
                for (uint j = 0; j < 8; j++)
                {
                    ty = yFlip ? (7 - j) : j;
                    value = this.pixel[tx, ty];
                    if (value > 0)
                    {
                        // Each source pixel fills a 2 by 2 block, so the tile covers 16 by 16
                        // pixels; for example, i = 3 writes columns x + 6 and x + 7.
                        bmp[x + (i << 1), y + (j << 1)] = pal[palid, value, this.bpp];
                        bmp[x + (i << 1) + 1, y + (j << 1)] = pal[palid, value, this.bpp];
                        bmp[x + (i << 1), y + (j << 1) + 1] = pal[palid, value, this.bpp];
                        bmp[x + (i << 1) + 1, y + (j << 1) + 1] = pal[palid, value, this.bpp];
                    }
                    else
                    {
                        if (bg)
                        {
                            bmp[x + (i << 1), y + (j << 1)] = bgColor;
                            bmp[x + (i << 1) + 1, y + (j << 1)] = bgColor;
                            bmp[x + (i << 1), y + (j << 1) + 1] = bgColor;
                            bmp[x + (i << 1) + 1, y + (j << 1) + 1] = bgColor;
                        }
                    }
                }
            }
        }
    }
}
