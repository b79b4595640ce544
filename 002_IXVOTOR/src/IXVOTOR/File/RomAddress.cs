namespace IXVOTOR.File
{
    /// <summary>
    /// A position in a ROM file, header included.
    /// </summary>
    public class RomAddress
    {
        public readonly int romAddress;

        public RomAddress(int address)
        {
            this.romAddress = address;
        }

        /// <summary>
        /// Compares by position; two nulls are equal, a null and an address are not.
        /// </summary>
        public static bool operator ==(RomAddress a, RomAddress b)
        {
            if (ReferenceEquals(a, null) || ReferenceEquals(b, null))
            {
                return ReferenceEquals(a, b);
            }

            return a.romAddress == b.romAddress;
        }

        public static bool operator !=(RomAddress a, RomAddress b)
        {
            return !(a == b);
        }
    }
}
