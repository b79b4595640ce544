namespace IXVOTOR.File
{
    /// <summary>
    /// Bytes made to be written into a ROM, such as a compressed stripe image.
    /// </summary>
    public class RomData
    {
        public readonly byte[] data;

        public RomData(byte[] data)
        {
            this.data = data;
        }

        public int Length
        {
            get
            {
                return this.data.Length;
            }
        }
    }
}
