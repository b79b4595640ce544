/*
 * Wraps a System.Drawing bitmap and gives direct pointer access to its pixels as 24-bit Color
 * values. Pixel access works only between LockBitmap, which locks the bits and sets the base
 * pointer and row stride, and UnlockBitmap, which releases them. The Bitmap constructor and
 * FastCreate both copy any bitmap into a new 24bpp one by locking both and copying raw bytes.
 * Encapsulate wraps an existing bitmap without copying it.
 */
namespace IXVOTOR.Graphics
{
    using System.Drawing;
    using System.Drawing.Imaging;

    public class UnsafeBitmap
    {
        public Bitmap bitmap;
        /// <summary>
        /// Row length in bytes, computed by LockBitmap; PixelAt uses it to step from one row to the
        /// next.
        /// </summary>
        private int stride;
        private BitmapData bitmapData = null;
        /// <summary>
        /// Start of the locked pixel data; it is null whenever the bitmap is not locked.
        /// </summary>
        protected unsafe byte* pBase = null;

        /// <summary>
        /// Leaves bitmap null; only Encapsulate uses this constructor, and it sets the field right
        /// afterwards.
        /// </summary>
        private unsafe UnsafeBitmap()
        {
        }

        public unsafe UnsafeBitmap(Bitmap bitmap)
        {
            int bwidth = bitmap.Width;
            int bheight = bitmap.Height;

            // The copy is always 24bpp, whatever the source format.
            this.bitmap = new Bitmap(bwidth, bheight, PixelFormat.Format24bppRgb);

            UnsafeBitmap source = UnsafeBitmap.Encapsulate(bitmap);
            this.LockBitmap();
            // Locking the source as Format24bppRgb makes GDI+ present its pixels in the same
            // layout as the copy.
            source.LockBitmap();

            // Whole rows are copied byte by byte, padding included, as both share one stride.
            int size = this.stride * bheight;
            byte* sourcePixel = source.pBase;
            byte* destinationPixel = this.pBase;
            for (int i = 0; i < size; i++)
            {
                *destinationPixel++ = *sourcePixel++;
            }

            source.UnlockBitmap();
            this.UnlockBitmap();
        }

        public unsafe UnsafeBitmap(int width, int height)
        {
            this.bitmap = new Bitmap(width, height, PixelFormat.Format24bppRgb);
        }

        /// <summary>
        /// For an instance made by Encapsulate, this disposes the caller's bitmap, because it is
        /// the same object.
        /// </summary>
        public void Dispose()
        {
            this.bitmap.Dispose();
        }

        public Bitmap Bitmap
        {
            get
            {
                return this.bitmap;
            }
        }

        /// <summary>
        /// Reads or writes one pixel through the base pointer, so the bitmap must be locked and x
        /// and y must stay inside it; no bounds are checked.
        /// </summary>
        public unsafe Color this[uint x, uint y]
        {
            get
            {
                return *this.PixelAt(x, y);
            }

            set
            {
                *this.PixelAt(x, y) = value;
            }
        }

        public unsafe void LockBitmap()
        {
            GraphicsUnit unit = GraphicsUnit.Pixel;
            RectangleF boundsF = this.bitmap.GetBounds(ref unit);
            Rectangle bounds = new Rectangle((int)boundsF.X, (int)boundsF.Y, (int)boundsF.Width, (int)boundsF.Height);

            // Rows are padded to a multiple of 4 bytes: width 10 gives 30 bytes, rounded up to 32,
            // while width 4 gives 12, which is kept as is.
            this.stride = ((int)boundsF.Width * sizeof(Color));
            if (this.stride % 4 != 0)
            {
                this.stride = 4 * (this.stride / 4 + 1);
            }

            // ReadWrite lets the indexer both read and change pixels until UnlockBitmap is called.
            this.bitmapData = this.bitmap.LockBits(bounds, ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb);
            this.pBase = (byte*)this.bitmapData.Scan0.ToPointer();
        }

        public unsafe void UnlockBitmap()
        {
            this.bitmap.UnlockBits(this.bitmapData);
            this.bitmapData = null;
            // Pixel access needs a new LockBitmap call after this, since the base pointer is
            // cleared.
            this.pBase = null;
        }

        /// <summary>
        /// Stepping this pointer moves 3 bytes per pixel, so going to the next row must skip the
        /// padding bytes at the end of each row.
        /// </summary>
        public unsafe Color* colorPointer
        {
            get
            { return (Color*)this.pBase; }
        }

        private Point PixelSize
        {
            get
            {
                GraphicsUnit unit = GraphicsUnit.Pixel;
                RectangleF bounds = this.bitmap.GetBounds(ref unit);

                return new Point((int)bounds.Width, (int)bounds.Height);
            }
        }

        private unsafe Color* PixelAt(uint x, uint y)
        {
            // Example: with width 10 (stride 32), x = 2 and y = 1 give an offset of 32 + 6 = 38
            // bytes.
            return (Color*)(this.pBase + y * this.stride + x * sizeof(Color));
        }

        public static implicit operator Bitmap(UnsafeBitmap b)
        {
            // Returns the wrapped bitmap itself, not a copy.
            return b.Bitmap;
        }

        public static UnsafeBitmap Encapsulate(Bitmap bitmap)
        {
            // Shares the given bitmap, so pixel writes through the result change the caller's
            // bitmap.
            UnsafeBitmap result = new UnsafeBitmap();
            result.bitmap = bitmap;
            return result;
        }

        /// <summary>
        /// Copies whole rows, padding included, through an unrolled loop of 64 bytes per pass,
        /// then a tail loop for the remaining bytes.
        /// </summary>
        public static unsafe UnsafeBitmap FastCreate(Bitmap bitmap)
        {
            int bwidth = bitmap.Width;
            int bheight = bitmap.Height;

            UnsafeBitmap newbmp = new UnsafeBitmap(bwidth, bheight);

            UnsafeBitmap oldbmp = UnsafeBitmap.Encapsulate(bitmap);
            newbmp.LockBitmap();
            oldbmp.LockBitmap();

            // The stride computed for the new bitmap also fits the locked source, because both are
            // 24bpp and have the same width.
            int size = newbmp.stride * bheight;
            byte* oldc = oldbmp.pBase;
            byte* newc = newbmp.pBase;
            int i;
            // The condition i + 64 <= size stops before a partial block. Example: 100 bytes run
            // one block of 64, then 36 single copies.
            for (i = 0; i + 64 <= size; i += 64)
            {
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
                *newc++ = *oldc++;
            }

            for (; i < size; i++)
            {
                *newc++ = *oldc++;
            }

            // Both bitmaps are unlocked before returning, so callers must call LockBitmap on the
            // result before using its indexer.
            oldbmp.UnlockBitmap();
            newbmp.UnlockBitmap();
            return newbmp;
        }
    }
}
