namespace IXVOTOR.File
{
    /// <summary>
    /// A LoROM SNES address in a ROM file that has a 512-byte header or none. Bank bit 7 and
    /// address bit 15 are left out of the file position, so $9BA000 and $1BA000 are the same
    /// place: file offset ((bank &amp; 0x7F) × 0x8000) + (address &amp; 0x7FFF), plus 0x200
    /// with a header.
    /// </summary>
    public class SnesAddress
    {
        public int snesAddress;
        private readonly bool headered;

        /// <summary>
        /// value is a SNES address when isSnes is set, and a file offset otherwise.
        /// </summary>
        public SnesAddress(bool headered, int value, bool isSnes)
        {
            this.headered = headered;
            if (isSnes)
            {
                this.snesAddress = value;
            }
            else
            {
                int pc = value - (headered ? 0x200 : 0);
                this.snesAddress = ((pc / 0x8000) << 16) | 0x8000 | (pc % 0x8000);
            }
        }

        public SnesAddress(bool headered, RomAddress address)
            : this(headered, address.romAddress, false)
        {
        }

        /// <summary>
        /// The file offset of the address.
        /// </summary>
        public RomAddress Address
        {
            get
            {
                int pc = (((this.snesAddress >> 16) & 0x7F) * 0x8000) + (this.snesAddress & 0x7FFF);
                return new RomAddress(pc + (this.headered ? 0x200 : 0));
            }
        }

        public static implicit operator RomAddress(SnesAddress a)
        {
            return ReferenceEquals(a, null) ? null : a.Address;
        }

        /// <summary>
        /// Moves by b bytes in the file.
        /// </summary>
        public static SnesAddress operator +(SnesAddress a, int b)
        {
            return new SnesAddress(a.headered, a.Address.romAddress + b, false);
        }

        public static SnesAddress operator -(SnesAddress a, int b)
        {
            return a + (-b);
        }

        /// <summary>
        /// Compares the file positions; two nulls are equal, a null and an address are not.
        /// </summary>
        public static bool operator ==(SnesAddress a, SnesAddress b)
        {
            return (RomAddress)a == (RomAddress)b;
        }

        public static bool operator !=(SnesAddress a, SnesAddress b)
        {
            return !(a == b);
        }

        /// <summary>
        /// The address as $BBAAAA.
        /// </summary>
        public override string ToString()
        {
            return "$" + this.snesAddress.ToString("X6");
        }
    }
}
