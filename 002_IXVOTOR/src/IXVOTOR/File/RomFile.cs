namespace IXVOTOR.File
{
    using System.Collections.Generic;
    using System.IO;
    using System.Text;

    /// <summary>
    /// A ROM file open for reading and writing. Numbers are little-endian and text is Latin-1.
    /// A read past the end of the file throws EndOfStreamException.
    /// </summary>
    public class RomFile
    {
        private static readonly Encoding Latin1 = Encoding.GetEncoding("iso-8859-1");
        private readonly FileStream stream;

        /// <summary>
        /// Opens an existing file; throws if it can't.
        /// </summary>
        public RomFile(string path)
            : this(new FileStream(path, FileMode.Open, FileAccess.ReadWrite))
        {
        }

        private RomFile(FileStream stream)
        {
            this.stream = stream;
        }

        /// <summary>
        /// Makes a new empty file, replacing one that is there.
        /// </summary>
        public static RomFile Create(string path)
        {
            return new RomFile(new FileStream(path, FileMode.Create, FileAccess.ReadWrite));
        }

        public int Length
        {
            get
            {
                return (int)this.stream.Length;
            }
        }

        public int Position
        {
            get
            {
                return (int)this.stream.Position;
            }
        }

        public void Seek(int offset)
        {
            this.stream.Seek(offset, SeekOrigin.Begin);
        }

        public void Seek(RomAddress address)
        {
            this.Seek(address.romAddress);
        }

        public byte ReadByte()
        {
            int value = this.stream.ReadByte();
            if (value < 0)
            {
                throw new EndOfStreamException();
            }

            return (byte)value;
        }

        public ushort ReadWord()
        {
            return (ushort)(this.ReadByte() | (this.ReadByte() << 8));
        }

        /// <summary>
        /// Reads a 24-bit number.
        /// </summary>
        public uint ReadLong()
        {
            return (uint)(this.ReadWord() | (this.ReadByte() << 16));
        }

        /// <summary>
        /// Reads the bytes up to a 0x00, which is consumed but not part of the text.
        /// </summary>
        public string ReadString()
        {
            List<byte> bytes = new List<byte>();
            byte value;
            while ((value = this.ReadByte()) != 0)
            {
                bytes.Add(value);
            }

            return Latin1.GetString(bytes.ToArray());
        }

        public byte[] ReadByteArray(int count)
        {
            byte[] data = new byte[count];
            int read = 0;
            while (read < count)
            {
                int n = this.stream.Read(data, read, count - read);
                if (n == 0)
                {
                    throw new EndOfStreamException();
                }

                read += n;
            }

            return data;
        }

        public void WriteByte(byte value)
        {
            this.stream.WriteByte(value);
        }

        public void WriteString(string text)
        {
            this.WriteString(text, false);
        }

        /// <summary>
        /// Writes the text, and a 0x00 after it when terminate is set.
        /// </summary>
        public void WriteString(string text, bool terminate)
        {
            this.WriteByteArray(Latin1.GetBytes(text));
            if (terminate)
            {
                this.WriteByte(0x00);
            }
        }

        public void WriteByteArray(byte[] data)
        {
            this.stream.Write(data, 0, data.Length);
        }

        public void WriteRomData(RomData data)
        {
            this.WriteByteArray(data.data);
        }

        public void Close()
        {
            this.stream.Close();
        }
    }
}
