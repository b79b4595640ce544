namespace IXVOTOR.SMW
{
    using IXVOTOR.Exceptions;
    using IXVOTOR.File;

    /// <summary>
    /// A copy of the expanded part of a ROM, searched for room for new data.
    /// </summary>
    public class FreeSpace
    {
        private readonly int start;
        private readonly byte[] data;

        /// <summary>
        /// Reads the expanded part; a ROM of 512 KiB or less throws UnexpandedRomException.
        /// </summary>
        public FreeSpace(RomFile rom)
        {
            this.start = SMW.HeaderSize(rom) + SMW.ExpandedStart;
            if (rom.Length <= this.start)
            {
                throw new UnexpandedRomException();
            }

            rom.Seek(this.start);
            this.data = rom.ReadByteArray(rom.Length - this.start);
        }

        /// <summary>
        /// The lowest place where a RATS tag and length bytes after it are all zero, inside one
        /// 0x8000-byte bank and outside every RATS-protected block.
        /// </summary>
        public RomAddress Find(uint length)
        {
            long needed = (long)length + 8;
            int position = 0;
            while (position + needed <= this.data.Length)
            {
                int size = SMW.RatsBodySize(this.data, position);
                if (size >= 0)
                {
                    position += 8 + size;
                    continue;
                }

                if (this.data[position] != 0)
                {
                    position++;
                    continue;
                }

                // The expanded part starts on a bank boundary, so banks count from position 0.
                int bankEnd = ((position / 0x8000) + 1) * 0x8000;
                if (position + needed > bankEnd)
                {
                    position = bankEnd;
                    continue;
                }

                int end = position;
                while (end < position + needed && this.data[end] == 0)
                {
                    end++;
                }

                if (end == position + needed)
                {
                    return new RomAddress(this.start + position);
                }

                position = end;
            }

            throw new StringException("There is no free space of that size.");
        }
    }
}
