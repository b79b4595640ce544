/*
 * Three-byte pixel whose blue, green, red field order matches a 24-bit bitmap's bytes in memory.
 */
namespace IXVOTOR.Graphics
{
    public struct Color
    {
        public byte blue;
        public byte green;
        public byte red;

        public Color(byte r, byte g, byte b)
        {
            this.red = r;
            this.green = g;
            this.blue = b;
        }
    }
}
