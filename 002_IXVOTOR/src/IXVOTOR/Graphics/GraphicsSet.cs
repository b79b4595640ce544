namespace IXVOTOR.Graphics
{
    using System.Linq;

    /// <summary>
    /// Graphics files numbered as one: with files of 128 tiles, file 0 holds tiles 0x000-0x07F,
    /// file 1 tiles 0x080-0x0FF, and so on.
    /// </summary>
    public class GraphicsSet : GfxFile
    {
        public GraphicsSet(GfxFile[] files)
            : base(files.SelectMany(f => f.tiles).ToArray())
        {
        }
    }
}
