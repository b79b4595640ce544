namespace IXVOTOR.SMW
{
    using System.Collections.Generic;
    using System.Text;
    using IXVOTOR.File;

    /// <summary>
    /// Finds the RATS-protected blocks in the expanded part of a ROM whose body starts with '@'
    /// and an id, such as "@STRIPE1".
    /// </summary>
    public class AhicFinder
    {
        private readonly RomFile rom;

        public AhicFinder(RomFile rom)
        {
            this.rom = rom;
        }

        /// <summary>
        /// Returns, for each block, the position just after the id. A block is passed over as a
        /// whole once its tag is read.
        /// </summary>
        public RomAddress[] Scan(string id)
        {
            int start = SMW.HeaderSize(this.rom) + SMW.ExpandedStart;
            this.rom.Seek(start);
            byte[] data = this.rom.ReadByteArray(this.rom.Length - start);
            byte[] mark = Encoding.ASCII.GetBytes("@" + id);
            List<RomAddress> found = new List<RomAddress>();
            int position = 0;
            while (position < data.Length)
            {
                int size = SMW.RatsBodySize(data, position);
                if (size < 0)
                {
                    position++;
                    continue;
                }

                int body = position + 8;
                int i = 0;
                while (i < mark.Length && i < size && body + i < data.Length && data[body + i] == mark[i])
                {
                    i++;
                }

                if (i == mark.Length)
                {
                    found.Add(new RomAddress(start + body + mark.Length));
                }

                position = body + size;
            }

            return found.ToArray();
        }
    }
}
