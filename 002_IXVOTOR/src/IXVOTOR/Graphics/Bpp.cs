namespace IXVOTOR.Graphics
{
    /// <summary>
    /// Bits per pixel of a tile: a palette row has 4 colours at Bpp2 and 16 at Bpp4.
    /// </summary>
    public enum Bpp
    {
        Bpp2,
        Bpp4
    }
}
