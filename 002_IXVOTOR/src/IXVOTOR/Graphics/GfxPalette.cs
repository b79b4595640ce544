namespace IXVOTOR.Graphics
{
    /// <summary>
    /// A list of colours, read as rows of 4 (Bpp2) or 16 (Bpp4) colours.
    /// </summary>
    public class GfxPalette
    {
        private readonly GfxColor[] colors;

        public GfxPalette(int count)
        {
            this.colors = new GfxColor[count];
        }

        public GfxColor this[uint index]
        {
            get
            {
                return this.colors[index];
            }

            set
            {
                this.colors[index] = value;
            }
        }

        /// <summary>
        /// Colour index of the given palette row. For example, palette 2, index 3 at Bpp2 is
        /// colour 2 × 4 + 3 = 11.
        /// </summary>
        public GfxColor this[uint palette, uint index, Bpp bpp]
        {
            get
            {
                return this.colors[(palette * (bpp == Bpp.Bpp2 ? 4u : 16u)) + index];
            }
        }
    }
}
