/*
 * Mutable color held by reference that converts implicitly to the Color struct, so it can be
 * assigned straight to bitmap pixels; callers such as the tile drawing code treat null as no
 * color.
 */
namespace IXVOTOR.Graphics
{
    public class GfxColor
    {
        public byte red;
        public byte green;
        public byte blue;

        public GfxColor()
        {
            this.red = 0;
            this.green = 0;
            this.blue = 0;
        }

        public GfxColor(byte r, byte g, byte b)
        {
            this.Set(r, g, b);
        }

        public void Set(byte r, byte g, byte b)
        {
            this.red = r;
            this.green = g;
            this.blue = b;
        }

        public static implicit operator Color(GfxColor c)
        {
            return new Color(c.red, c.green, c.blue);
        }
    }
}
