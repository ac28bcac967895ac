/*
 * Models a fixed 20-byte print header as a Stream: a 12-byte Version, then a 4-byte type, then a
 * 4-byte size. Write parses those fields out of a caller's buffer and Read lays them back out in
 * the same order, using BitConverter in host byte order for the two integers. Neither method reads
 * or moves Position; Seek and Position only keep an offset clamped inside the 20 bytes.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using solmetix.Utilities;

namespace solmetix.Sessions
{
    public class PrintHeader : Stream
    {
        // Fields
        public const int SIZE = 20;
        /// <summary>
        /// Set to 12 bytes by the constructor; Read and Write copy exactly its length.
        /// </summary>
        public byte[] Version;
        public uint type;
        public uint size;
        private long m_nPosition;
        protected long m_nInternalStartPos;
        protected long m_nInternalPos;
        protected long m_nInternalEndPos;

        // Methods
        public PrintHeader()
        {
            this.m_nPosition = 0L;
            this.Version = new byte[12];
        }

        /// <summary>
        /// Copies the fields from nOffset onward, stops at the first field that does not fit whole
        /// in nCount bytes, and returns the number of bytes written. Example: nCount 16 takes
        /// Version and type, skips size and returns 16; nCount 10 returns 0.
        /// </summary>
        public override int Read(byte[] buffer, int nOffset, int nCount)
        {
            int startPos = nOffset;
            int pos = startPos;
            int endPos = pos + nCount;
            byte[] destinationArray = null;
            for (int i = 0; i < 3; i++)
            {
                switch (i)
                {
                    case 0:
                        destinationArray = new byte[this.Version.Length];
                        Array.Copy(this.Version, 0, destinationArray, 0, this.Version.Length);
                        break;

                    case 1:
                        destinationArray = BitConverter.GetBytes(this.type);
                        break;

                    case 2:
                        destinationArray = BitConverter.GetBytes(this.size);
                        break;
                }
                if ((pos + destinationArray.Length) > endPos)
                {
                    break;
                }
                Array.Copy(destinationArray, 0, buffer, pos, destinationArray.Length);
                pos += destinationArray.Length;
            }
            return (pos - startPos);

        }

        /// <summary>
        /// Length is fixed at 20, so resizing is refused.
        /// </summary>
        public override void SetLength(long nLength)
        {
            throw new NotSupportedException("This method is not supported on a fix-size stream.");
        }

        /// <summary>
        /// Reads Version, type and size in that order from buffer at nOffset. A field that would
        /// run past nOffset + nCount stops parsing and leaves itself and all later fields
        /// unchanged; nCount 20 sets all three.
        /// </summary>
        public override void Write(byte[] buffer, int nOffset, int nCount)
        {
            int startPos = nOffset;
            int pos = nOffset;
            int endPos = pos + nCount;
            for (int i = 0; i < 3; i++)
            {
                int fieldLength;
                if (i == 0)
                {
                    fieldLength = this.Version.Length;
                }
                else
                {
                    fieldLength = 4;
                }
                int fieldEnd = pos + fieldLength;
                if (fieldEnd > startPos)
                {
                    if (fieldEnd > endPos)
                    {
                        break;
                    }
                    byte[] src = new byte[fieldLength];
                    Array.Copy(buffer, pos, src, 0, fieldLength);
                    pos += fieldLength;
                    switch (i)
                    {
                        case 0:
                            Array.Copy(src, 0, this.Version, 0, fieldLength);
                            break;

                        case 1:
                            this.type = BitConverter.ToUInt32(src, 0);
                            break;

                        case 2:
                            this.size = BitConverter.ToUInt32(src, 0);
                            break;
                    }
                }
            }
        }

        public override long Seek(long nOffset, SeekOrigin origin)
        {
            switch (origin)
            {
                case SeekOrigin.Begin:
                    this.Position = nOffset;
                    break;

                case SeekOrigin.Current:
                    this.Position += nOffset;
                    break;

                case SeekOrigin.End:
                    // End offsets count back from the last byte: offset 0 gives 19 and offset 5
                    // gives 14, and the setter then clamps the result.
                    this.Position = (this.Length - nOffset) - 1L;
                    break;
            }
            // The return value is 0 in every case, so the new offset must be read from Position.
            return 0L;
        }

        public override void Flush()
        {
        }


        // Properties
        public override bool CanRead
        {
            get
            {
                return true;
            }
        }

        public override bool CanSeek
        {
            get
            {
                return false;
            }
        }

        public override bool CanWrite
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Matches SIZE.
        /// </summary>
        public override long Length
        {
            get
            {
                return 20L;
            }
        }

        public override long Position
        {
            get
            {
                return this.m_nPosition;
            }
            // Clamps to the range 0 to 19: -3 becomes 0 and 25 becomes 19.
            set
            {
                if (value < 0L)
                {
                    this.m_nPosition = 0L;
                }
                else if (value >= this.Length)
                {
                    this.m_nPosition = this.Length - 1L;
                }
                else
                {
                    this.m_nPosition = value;
                }
            }
        }
    }




}
