namespace IXVOTOR.Graphics
{
    /// <summary>
    /// A colour with 8-bit parts, made directly or from the SNES's 15-bit word.
    /// </summary>
    public class SnesColor
    {
        public byte red;
        public byte green;
        public byte blue;

        public SnesColor(byte r, byte g, byte b)
        {
            this.red = r;
            this.green = g;
            this.blue = b;
        }

        /// <summary>
        /// Bits 0-4 are red, 5-9 green and 10-14 blue; a 5-bit part c becomes c &lt;&lt; 3.
        /// </summary>
        public SnesColor(ushort word)
            : this((byte)((word & 0x1F) << 3), (byte)(((word >> 5) & 0x1F) << 3), (byte)(((word >> 10) & 0x1F) << 3))
        {
        }

        public static explicit operator GfxColor(SnesColor c)
        {
            return new GfxColor(c.red, c.green, c.blue);
        }
    }
}
