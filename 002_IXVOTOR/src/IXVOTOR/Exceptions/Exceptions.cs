namespace IXVOTOR.Exceptions
{
    using System;

    /// <summary>
    /// An error whose message is meant to be shown to the user as it is.
    /// </summary>
    public class StringException : Exception
    {
        public StringException(string message)
            : base(message)
        {
        }
    }

    /// <summary>
    /// Compressed data that breaks the rules of its format.
    /// </summary>
    public class InvalidCompressedDataException : Exception
    {
    }

    /// <summary>
    /// Compressed data that runs off the end of the file.
    /// </summary>
    public class ReadingCompressedDataException : Exception
    {
    }

    /// <summary>
    /// A ROM of 512 KiB or less, which has no room for new data.
    /// </summary>
    public class UnexpandedRomException : Exception
    {
    }

    /// <summary>
    /// Data larger than the 0x10000 bytes a RATS tag can protect.
    /// </summary>
    public class TooBigForRatsException : Exception
    {
    }
}
