using System;

namespace solmetix.Communication
{
    /// <summary>
    /// Frames every message between the processes on the localhost socket: the tag (a UIReqTag)
    /// and the payload length, 4 bytes each in host order. Write loads the header from a buffer,
    /// Read stores it into one, as the Iris headers do.
    /// </summary>
    public class UIReqHeader
    {
        public const int SIZE = 8;

        public int tag;
        public int length;

        public int Write(byte[] buffer, int offset, int count)
        {
            if (count < SIZE) { return 0; }
            tag = BitConverter.ToInt32(buffer, offset);
            length = BitConverter.ToInt32(buffer, offset + 4);
            return SIZE;
        }

        public int Read(byte[] buffer, int offset, int count)
        {
            if (count < SIZE) { return 0; }
            Array.Copy(BitConverter.GetBytes(tag), 0, buffer, offset, 4);
            Array.Copy(BitConverter.GetBytes(length), 0, buffer, offset + 4, 4);
            return SIZE;
        }
    }

    /// <summary>
    /// Leads a relayed message (UIReqTag.Relay): the socket ids of the target and of the source,
    /// 2 bytes each, then the length of the data that follows. Target -1 means the hub client, -2
    /// every client but the source; the server fills in Source with the id it got the message on.
    /// </summary>
    public class RelayHeader
    {
        public const int SIZE = 8;

        public short Target;
        public short Source;
        public int Length;

        public int Write(byte[] buffer, int offset, int count)
        {
            if (count < SIZE) { return 0; }
            Target = BitConverter.ToInt16(buffer, offset);
            Source = BitConverter.ToInt16(buffer, offset + 2);
            Length = BitConverter.ToInt32(buffer, offset + 4);
            return SIZE;
        }

        public int Read(byte[] buffer, int offset, int count)
        {
            if (count < SIZE) { return 0; }
            Array.Copy(BitConverter.GetBytes(Target), 0, buffer, offset, 2);
            Array.Copy(BitConverter.GetBytes(Source), 0, buffer, offset + 2, 2);
            Array.Copy(BitConverter.GetBytes(Length), 0, buffer, offset + 4, 4);
            return SIZE;
        }
    }
}
