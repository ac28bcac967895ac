/*
 * Converts fixed-layout protocol records between in-memory objects and byte arrays. The methods
 * named Read copy an object's fields out into a caller's buffer at an offset and return how many
 * bytes they wrote, while the methods named Write parse fields from a buffer back into the object.
 * Both walk the fields in one fixed order with a loop and a switch, testing each field against the
 * window from nOffset to nOffset + nCount. Most records use BitConverter in host byte order,
 * AudioFormat reads big-endian, and SESSIONLOGID goes through marshaling instead.
 * AudioQualityWrapper sends a header and a format as one 32-byte message, PushInfo nests three
 * FILETIME records, and the file also holds a credential container and JSON key names.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using solmetix.Utilities;

namespace solmetix.Iris
{
    /// <summary>
    /// Eight-byte record of two 32-bit values, reqToken then dispID, each in host byte order as
    /// BitConverter produces it.
    /// </summary>
    public class VIDEO_ACK
    {
        /// <summary>
        /// Equals the two 4-byte fields laid end to end. The methods below do not use it, so it has
        /// to be kept in step with the field list.
        /// </summary>
        public const int SIZE = 8;
        public UInt32 reqToken;
        public UInt32 dispID;
        /// <summary>
        /// Serializes the fields into buffer at nOffset and returns the count written. The loop
        /// stops at the first field that would cross nOffset + nCount. So nCount 6 sends out
        /// reqToken alone and returns 4, and any nCount below 4 returns 0.
        /// </summary>
        public int Read(byte[] buffer, int nOffset, int nCount)
        {
            int nStartIndex = nOffset;
            int nPointer = nStartIndex;
            int nLength = nOffset + nCount;
            byte[] tempBuffer = null;
            for (int i = 0; i < 2; i++)
            {
                switch (i)
                {
                    case 0:
                        tempBuffer = BitConverter.GetBytes(reqToken);
                        break;
                    case 1:
                        tempBuffer = BitConverter.GetBytes(dispID);
                        break;
                    default:
                        break;
                }
                if (((nPointer + tempBuffer.Length) > nLength))
                {
                    break;
                }
                Array.Copy(tempBuffer, 0, buffer, nPointer, tempBuffer.Length);
                nPointer += tempBuffer.Length;
            }
            return (nPointer - nStartIndex);
        }

        /// <summary>
        /// Parses the two fields back from buffer at nOffset, the inverse of Read. A field is taken
        /// only if its 4 bytes fit within nCount, and one that does not fit keeps its previous
        /// value, so nCount 4 updates reqToken alone. The array must really hold the bytes that
        /// nCount claims, or Array.Copy throws ArgumentException.
        /// </summary>
        public void Write(byte[] buffer, int nOffset, int nCount)
        {
            int nStartIndex = nOffset;
            int nLength = (nStartIndex + nCount);
            int varlen = 0;
            byte[] tempBuffer = null;
            for (int i = 0; i < 2; i++)
            {
                switch (i)
                {
                    case 0:
                    // Both fields are 4 bytes, so one length serves both cases.
                    case 1: varlen = 4; break;
                }
                if (((nStartIndex + varlen) > nLength))
                {
                    break;
                }
                tempBuffer = new byte[varlen];
                Array.Copy(buffer, nStartIndex, tempBuffer, 0, varlen);
                nStartIndex += varlen;
                switch (i)
                {
                    case 0:
                        reqToken = BitConverter.ToUInt32(tempBuffer, 0);
                        break;
                    case 1:
                        dispID = BitConverter.ToUInt32(tempBuffer, 0);
                        break;
                }
            }
        }
    }

    /// <summary>
    /// Eight-byte audio format record: a 32-bit sample value followed by two 16-bit values. The
    /// class only parses; it has no serializing method.
    /// </summary>
    public class AudioFormat
    {
        public const int SIZE = 8;
        public UInt32 sample;
        public UInt16 bitspersample;
        public UInt16 framesize;

        /// <summary>
        /// Parses sample, bitspersample and framesize in that order from buffer at nOffset. The
        /// first field whose bytes would pass nOffset + nCount ends the loop, and that field and
        /// every later one keep their old values.
        /// </summary>
        public void Write(byte[] buffer, int nOffset, int nCount)
        {
            int nStartIndex = nOffset;
            int nLength = (nStartIndex + nCount);
            int varlen = 0;
            byte[] tempBuffer = null;
            for (int i = 0; i < 3; i++)
            {
                switch (i)
                {
                    // Marshal.SizeOf gives the unmanaged size of each field's type, 4 for UInt32
                    // and 2 for UInt16, so the lengths follow the declared field types.
                    case 0: varlen = Marshal.SizeOf(this.sample.GetType()); break;
                    case 1: varlen = Marshal.SizeOf(this.bitspersample.GetType()); break;
                    case 2: varlen = Marshal.SizeOf(this.framesize.GetType()); break;
                }
                if (((nStartIndex + varlen) > nLength))
                {
                    break;
                }
                tempBuffer = new byte[varlen];
                Array.Copy(buffer, nStartIndex, tempBuffer, 0, varlen);
                nStartIndex += varlen;
                switch (i)
                {
                    case 0:
                        // Unlike the other parsers in this file, the bytes are reversed on
                        // little-endian hosts, so the value reads as big-endian on any host. For
                        // example, bytes 00 00 BB 80 yield 48000.
                        if (BitConverter.IsLittleEndian)
                            Array.Reverse(tempBuffer);
                        sample = BitConverter.ToUInt32(tempBuffer, 0);
                        break;
                    case 1:
                        if (BitConverter.IsLittleEndian)
                            Array.Reverse(tempBuffer);
                        bitspersample = BitConverter.ToUInt16(tempBuffer, 0);
                        break;
                    case 2:
                        if (BitConverter.IsLittleEndian)
                            Array.Reverse(tempBuffer);
                        framesize = BitConverter.ToUInt16(tempBuffer, 0);
                        break;
                }
            }
        }
    }

    /// <summary>
    /// Holds one audio payload with its size and timestamp. size and data are set independently,
    /// and no code here ties size to data.Length.
    /// </summary>
    public class AudioPackage
    {
        public UInt32 size;
        public UInt32 timestamp;
        public byte[] data;
    }

    public class AudioParamWrapper
    {
        public AudioFormat format;
        public AudioPackage package;

        /// <summary>
        /// Creates both parts up front so callers can set fields on format and package without null
        /// checks. package.data is still null at this point.
        /// </summary>
        public AudioParamWrapper()
        {
            this.format = new AudioFormat();
            this.package = new AudioPackage();
        }
    }

    /// <summary>
    /// Sixteen-byte header: payloadSize and timestamp as 32-bit values, command and codec as 16-bit
    /// values, then a 32-bit reserved value, all in host byte order.
    /// </summary>
    public class AudioQualityHdr
    {
        public const int SIZE = 16;

        /// <summary>
        /// Values stored in command after a cast to UInt16. All of them fit in 16 bits.
        /// </summary>
        public enum AudioQualityCmd : int
        {
            AUDIO2_COMMAND_UNKNOWN = 0,

            //A/V sent from device to client
            AUDIO2_COMMAND_INIT = 100,
            AUDIO2_COMMAND_CAPABILITY = 101,
            AUDIO2_COMMAND_PACKET = 102,
            AUDIO2_COMMAND_NOAUDIO = 103,
            //Request commands sent from client to device
            AUDIO2_COMMAND_STOP = 200,
            AUDIO2_COMMAND_START = 201,
            AUDIO2_COMMAND_MENU_DISABLE = 300,
            AUDIO2_COMMAND_MENU_ENABLE = 301,

        }; //iris_audio_command_type;
        public UInt32 payloadSize;
        public UInt32 timestamp; /* ie packet id */
        public UInt16 command; /* iris_audio_command_type */
        public UInt16 codec; /* iris_audio_codec_type */
        public UInt32 reserved; /* future expansion */

        /// <summary>
        /// Defaults give payloadSize 16, the same number as AudioQualityFmt.SIZE, command 0
        /// (AUDIO2_COMMAND_UNKNOWN) and codec 2.
        /// </summary>
        public AudioQualityHdr()
        {
            payloadSize = 16;
            timestamp = 0;
            command = 0;
            codec = 2;
            reserved = 0;
        }

        /// <summary>
        /// Serializes the five fields into buffer at nOffset in declaration order and returns the
        /// bytes written, which is 16 when nCount allows. A field that does not fit is skipped
        /// rather than ending the loop. With sizes 4, 4, 2, 2 and 4, no later field can fit after a
        /// skipped one: nCount 9 returns 8 and nCount 10 returns 10.
        /// </summary>
        public int Read(byte[] buffer, int nOffset, int nCount)
        {
            int nStartIndex = nOffset;
            int nPointer = nStartIndex;
            int nLength = nOffset + nCount;
            byte[] tempBuffer = null;
            for (int i = 0; i < 5; i++)
            {
                switch (i)
                {
                    case 0:
                        tempBuffer = BitConverter.GetBytes(payloadSize);
                        break;
                    case 1:
                        tempBuffer = BitConverter.GetBytes(timestamp);
                        break;
                    case 2:
                        tempBuffer = BitConverter.GetBytes(command);
                        break;
                    case 3:
                        tempBuffer = BitConverter.GetBytes(codec);
                        break;
                    case 4:
                        tempBuffer = BitConverter.GetBytes(reserved);
                        break;
                    default:
                        break;
                }
                if ((nPointer + tempBuffer.Length) <= nLength)
                {
                    Array.Copy(tempBuffer, 0, buffer, nPointer, tempBuffer.Length);
                    nPointer += tempBuffer.Length;
                }
            }
            return nPointer - nStartIndex;
        }

        /// <summary>
        /// Inverse of Read: parses the same five fields from buffer at nOffset until one would
        /// cross nOffset + nCount. That field and all after it keep their prior values.
        /// </summary>
        public void Write(byte[] buffer, int nOffset, int nCount)
        {
            int nStartIndex = nOffset;
            int nLength = nStartIndex + nCount;
            int varlen = 0;
            byte[] tempBuffer = null;
            for (int i = 0; i < 5; i++)
            {
                switch (i)
                {
                    case 0: varlen = Marshal.SizeOf(this.payloadSize.GetType()); break;
                    case 1: varlen = Marshal.SizeOf(this.timestamp.GetType()); break;
                    case 2: varlen = Marshal.SizeOf(this.command.GetType()); break;
                    case 3: varlen = Marshal.SizeOf(this.codec.GetType()); break;
                    case 4: varlen = Marshal.SizeOf(this.reserved.GetType()); break;
                }
                if (nStartIndex + varlen > nLength)
                {
                    break;
                }
                tempBuffer = new byte[varlen];
                Array.Copy(buffer, nStartIndex, tempBuffer, 0, varlen);
                nStartIndex += varlen;
                switch (i)
                {
                    case 0:
                        payloadSize = BitConverter.ToUInt32(tempBuffer, 0);
                        break;
                    case 1:
                        timestamp = BitConverter.ToUInt32(tempBuffer, 0); ;
                        break;
                    case 2:
                        command = BitConverter.ToUInt16(tempBuffer, 0); ;
                        break;
                    case 3:
                        codec = BitConverter.ToUInt16(tempBuffer, 0); ;
                        break;
                    case 4:
                        reserved = BitConverter.ToUInt32(tempBuffer, 0); ;
                        break;
                }
            }
        }
    }

    /// <summary>
    /// Sixteen-byte audio settings record. It holds sampleRate (4 bytes), then bitsPerChannel,
    /// channels, frames and codec (2 bytes each), then bitrate (4 bytes). AudioQualityWrapper sends
    /// it after the header.
    /// </summary>
    public class AudioQualityFmt
    {
        public const int SIZE = 16;
        public UInt32 sampleRate;
        public UInt16 bitsPerChannel;
        public UInt16 channels;
        public UInt16 frames;
        public UInt16 codec;
        public UInt32 bitrate;

        /// <summary>
        /// Candidate values for bitrate. HIGH and BR_128000 share 128000, so Enum.ToString on that
        /// number may return either name, and parsing either name gives the same value.
        /// </summary>
        public enum QUALITY_BITRATE : int
        {
            LOW = 32000,
            MEDIUM = 64000,
            HIGH = 128000,
            ULTRAHIGH2 = 256000,
            ULTRAHIGH1 = 384000,
            BR_40000 = 40000,
            BR_96000 = 96000,
            BR_128000 = 128000
        };

        /// <summary>
        /// Every parameter has a default, so new AudioQualityFmt() yields 48000, 32, 2, 960, codec
        /// 2 and 64000. These are the same values AudioQualityWrapper passes explicitly.
        /// </summary>
        public AudioQualityFmt(UInt32 newSampleRate = 48000, UInt16 newBitDepth = 32, UInt16 newChannels = 2, UInt16 newFramtes = 960, UInt16 newCodec = 2, UInt32 newBitRate = 64000)
        {
            sampleRate = newSampleRate;
            bitsPerChannel = newBitDepth;
            channels = newChannels;
            frames = newFramtes;
            codec = newCodec;
            bitrate = newBitRate;
        }

        /// <summary>
        /// Parses the six fields from buffer at nOffset in host byte order and stops at the first
        /// one that would pass nOffset + nCount. AudioQualityWrapper.Read writes these fields
        /// itself rather than calling into this class.
        /// </summary>
        public void Write(byte[] buffer, int nOffset, int nCount)
        {
            int nStartIndex = nOffset;
            int nLength = nStartIndex + nCount;
            int varlen = 0;
            byte[] tempBuffer = null;
            for (int i = 0; i < 6; i++)
            {
                switch (i)
                {
                    case 0: varlen = Marshal.SizeOf(this.sampleRate.GetType()); break;
                    case 1: varlen = Marshal.SizeOf(this.bitsPerChannel.GetType()); break;
                    case 2: varlen = Marshal.SizeOf(this.channels.GetType()); break;
                    case 3: varlen = Marshal.SizeOf(this.frames.GetType()); break;
                    case 4: varlen = Marshal.SizeOf(this.codec.GetType()); break;
                    case 5: varlen = Marshal.SizeOf(this.bitrate.GetType()); break;
                }
                if (nStartIndex + varlen > nLength)
                {
                    break;
                }
                tempBuffer = new byte[varlen];
                Array.Copy(buffer, nStartIndex, tempBuffer, 0, varlen);
                nStartIndex += varlen;
                switch (i)
                {
                    case 0:
                        sampleRate = BitConverter.ToUInt32(tempBuffer, 0);
                        break;
                    case 1:
                        bitsPerChannel = BitConverter.ToUInt16(tempBuffer, 0);
                        break;
                    case 2:
                        channels = BitConverter.ToUInt16(tempBuffer, 0);
                        break;
                    case 3:
                        frames = BitConverter.ToUInt16(tempBuffer, 0);
                        break;
                    case 4:
                        codec = BitConverter.ToUInt16(tempBuffer, 0);
                        break;
                    case 5:
                        bitrate = BitConverter.ToUInt32(tempBuffer, 0);
                        break;
                }
            }
        }
        /// <summary>
        /// Builds one tab-separated, newline-terminated line per field. Numbers print raw, so codec
        /// shows as 2 or 3, not as a name.
        /// </summary>
        public String Dump()
        {
            return String.Format("Sample rate:\t{0}\n", sampleRate) +
            String.Format("Bits per channel:\t{0}\n", bitsPerChannel) +
            String.Format("Channel:\t{0}\n", channels) +
            String.Format("Frames:\t{0}\n", frames) +
            String.Format("Codec:\t{0}\n", codec) +
            String.Format("Bitrate:\t{0}\n", bitrate);
        }
    };

    /// <summary>
    /// Pairs a header with a format so the two go out as one 32-byte message, header first.
    /// </summary>
    public class AudioQualityWrapper
    {
        /// <summary>
        /// 16 header bytes plus 16 format bytes.
        /// </summary>
        public const int SIZE = 32;
        public AudioQualityHdr header;
        public AudioQualityFmt format;

        public AudioQualityWrapper()
        {
            header = new AudioQualityHdr();
            format = new AudioQualityFmt(48000, 32, 2, 960, 2, 64000);
        }

        /// <summary>
        /// Builds a message for the given command and quality option. The header gets payloadSize
        /// 16 and codec 2 whatever the option, and only format.codec changes to 3 below. An option
        /// with no case here keeps the constructor defaults, codec 2 and bitrate 64000.
        /// </summary>
        public AudioQualityWrapper(AudioQualityHdr.AudioQualityCmd cmd, solmetix.ViewModel.SessionPreference.AudioQuality.AudioQualityOption option)
        {
            header = new AudioQualityHdr();
            format = new AudioQualityFmt(48000, 32, 2, 960, 2, 64000);
            // These repeat the AudioQualityHdr defaults, so only command differs from a default
            // header.
            header.payloadSize = 16;
            header.timestamp = 0;
            header.command = (ushort)cmd;
            header.codec = 2;
            header.reserved = 0;
            switch (option)
            {
                case solmetix.ViewModel.SessionPreference.AudioQuality.AudioQualityOption.LOW:
                    format.sampleRate = 48000;
                    format.bitsPerChannel = 32;
                    format.channels = 2;
                    format.frames = 960;
                    format.codec = 3; //2=pcm, 3=opus
                    format.bitrate = 32000;
                    break;
                case solmetix.ViewModel.SessionPreference.AudioQuality.AudioQualityOption.MEDIUM:
                    format.sampleRate = 48000;
                    format.bitsPerChannel = 32;
                    format.channels = 2;
                    format.frames = 960;
                    format.codec = 3; //2=pcm, 3=opus
                    format.bitrate = 64000;
                    break;
                case solmetix.ViewModel.SessionPreference.AudioQuality.AudioQualityOption.HIGH:
                    format.sampleRate = 48000;
                    format.bitsPerChannel = 32;
                    format.channels = 2;
                    format.frames = 960;
                    format.codec = 3; //2=pcm, 3=opus
                    format.bitrate = 128000;
                    break;
                case solmetix.ViewModel.SessionPreference.AudioQuality.AudioQualityOption.ULTRAHIGH_256K:
                    format.sampleRate = 48000;
                    format.bitsPerChannel = 32;
                    format.channels = 2;
                    format.frames = 960;
                    format.codec = 3; //2=pcm, 3=opus
                    format.bitrate = 256000;
                    break;
                // The only case that sets bitsPerChannel to 16. Every other listed option keeps 32
                // and differs only in bitrate.
                case solmetix.ViewModel.SessionPreference.AudioQuality.AudioQualityOption.ULTRAHIGH_384K:
                    format.sampleRate = 48000;
                    format.bitsPerChannel = 16;
                    format.channels = 2;
                    format.frames = 960;
                    format.codec = 3; //2=pcm, 3=opus
                    format.bitrate = 384000;
                    break;
            }
        }

        /// <summary>
        /// Serializes the header fields and then the format fields, eleven values in all, into
        /// buffer at nOffset in host byte order. It returns the byte count, which is 32 when nCount
        /// is at least 32. A field that does not fit is skipped and later ones are still tried, so
        /// a later field can move forward. With nCount 14, the first four header fields take 12
        /// bytes, reserved and sampleRate are skipped, and bitsPerChannel lands at offset 12, so
        /// the method returns 14.
        /// </summary>
        public int Read(byte[] buffer, int nOffset, int nCount)
        {
            int nStartIndex = nOffset;
            int nPointer = nStartIndex;
            int nLength = nOffset + nCount;
            byte[] tempBuffer = null;
            for (int i = 0; i < 11; i++)
            {
                switch (i)
                {
                    case 0:
                        tempBuffer = BitConverter.GetBytes(this.header.payloadSize);
                        break;
                    case 1:
                        tempBuffer = BitConverter.GetBytes(this.header.timestamp);
                        break;
                    case 2:
                        tempBuffer = BitConverter.GetBytes(this.header.command);
                        break;
                    case 3:
                        tempBuffer = BitConverter.GetBytes(this.header.codec);
                        break;
                    case 4:
                        tempBuffer = BitConverter.GetBytes(this.header.reserved);
                        break;
                    case 5:
                        tempBuffer = BitConverter.GetBytes(this.format.sampleRate);
                        break;
                    case 6:
                        tempBuffer = BitConverter.GetBytes(this.format.bitsPerChannel);
                        break;
                    case 7:
                        tempBuffer = BitConverter.GetBytes(this.format.channels);
                        break;
                    case 8:
                        tempBuffer = BitConverter.GetBytes(this.format.frames);
                        break;
                    case 9:
                        tempBuffer = BitConverter.GetBytes(this.format.codec);
                        break;
                    case 10:
                        tempBuffer = BitConverter.GetBytes(this.format.bitrate);
                        break;
                    default:
                        break;
                }
                if ((nPointer + tempBuffer.Length) <= nLength)
                {
                    Array.Copy(tempBuffer, 0, buffer, nPointer, tempBuffer.Length);
                    nPointer += tempBuffer.Length;
                }
            }
            return (nPointer - nStartIndex);
        }
    }

    /// <summary>
    /// define JSON Header
    /// </summary>
    public struct FTCHeader
    {
        /// <summary>
        /// The readonly getters can be called on readonly instances without the compiler making a
        /// defensive copy.
        /// </summary>
        public uint JsonLength { readonly get; set; }
        public uint DataLength { readonly get; set; }
        /// <summary>
        /// Two 4-byte lengths, JsonLength then DataLength.
        /// </summary>
        public const int SIZE = 8;

        /// <summary>
        /// An explicit parameterless struct constructor needs C# 10 or later. default(FTCHeader)
        /// and array elements skip it, but both lengths come out 0 either way.
        /// </summary>
        public FTCHeader()
        {
            this.JsonLength = 0;
            this.DataLength = 0;
        }

        /// <summary>
        /// Writes JsonLength then DataLength into buffer at nOffset in host byte order. It returns
        /// the bytes written: 8, or 4 when nCount is 4 to 7, or 0 when nCount is below 4.
        /// </summary>
        public int Read(byte[] buffer, int nOffset, int nCount)
        {
            int nStartIndex = nOffset;
            int nPointer = nStartIndex;
            int nLength = nOffset + nCount;
            byte[] tempBuffer = null;
            for (int i = 0; i < 2; i++)
            {
                switch (i)
                {
                    case 0:
                        tempBuffer = BitConverter.GetBytes(this.JsonLength);
                        break;
                    case 1:
                        tempBuffer = BitConverter.GetBytes(this.DataLength);
                        break;
                    default:
                        break;
                }
                if ((nPointer + tempBuffer.Length) > nLength)
                {
                    break;
                }
                Array.Copy(tempBuffer, 0, buffer, nPointer, tempBuffer.Length);
                nPointer += tempBuffer.Length;
            }
            return nPointer - nStartIndex;
        }

        /// <summary>
        /// Parses the two lengths back from buffer at nOffset, stopping at the first that would
        /// pass nOffset + nCount. Because this is a struct, only the instance the call is made on
        /// changes.
        /// </summary>
        public void Write(byte[] buffer, int nOffset, int nCount)
        {
            int nStartIndex = nOffset;
            int nLength = (nStartIndex + nCount);
            int varlen = 0;
            byte[] tempBuffer = null;
            for (int i = 0; i < 2; i++)
            {
                switch (i)
                {
                    case 0:
                    case 1: varlen = 4; break;
                }
                if ((nStartIndex + varlen) > nLength)
                {
                    break;
                }
                tempBuffer = new byte[varlen];
                Array.Copy(buffer, nStartIndex, tempBuffer, 0, varlen);
                nStartIndex += varlen;
                switch (i)
                {
                    case 0:
                        this.JsonLength = BitConverter.ToUInt32(tempBuffer, 0);
                        break;
                    case 1:
                        this.DataLength = BitConverter.ToUInt32(tempBuffer, 0);
                        break;
                }
            }
        }
    }

    /// <summary>
    /// Define the information structure for FTC data transmission
    /// </summary>
    public class FTCInfo
    {
        /// <summary>
        /// The size properties are separate from the arrays and from Header's lengths, and nothing
        /// in this class keeps them equal.
        /// </summary>
        public int JsonBufferSize { get; set; }
        public byte[] JsonBuffer { get; set; }
        public int DataBufferSize { get; set; }
        public byte[] DataBuffer { get; set; }
        /// <summary>
        /// Header is a struct, so its getter hands back a copy. Calling Write on info.Header fills
        /// only that copy, and the parsed header has to be stored back through the setter to take
        /// effect.
        /// </summary>
        public FTCHeader Header { get; set; } = new FTCHeader();
    }

    /// <summary>
    /// Carries credentials in one of two shapes: a password hash in pwdHash, or domain, username,
    /// password and personal code strings. Each constructor fills one shape and leaves the other at
    /// its defaults.
    /// </summary>
    public class StreamerSecurityCode
    {
        public string password = "";
        public string domain = "";
        public string username = "";
        public string personalcode = "";
        /// <summary>
        /// No constructor sets this, so it stays 0 unless a caller assigns it.
        /// </summary>
        public int force_auth = 0;
        public byte[] pwdHash = null;

        /// <summary>
        /// Stores the caller's array reference itself, so later changes to that array show up in
        /// pwdHash.
        /// </summary>
        public StreamerSecurityCode(byte[] szPassword)
        {
            pwdHash = szPassword;
        }

        public StreamerSecurityCode(string strPassword)
        {
            pwdHash = IRISUtil.ComputeHash(strPassword);
        }

        /// <summary>
        /// pwdHash stays null on this path, so code that needs the hash has to handle null.
        /// </summary>
        public StreamerSecurityCode(string strOSCDomain, string strOSCUserName, string strOSCPassword, string strPersonalCode = "")
        {
            domain = strOSCDomain;
            username = strOSCUserName;
            password = strOSCPassword;
            personalcode = strPersonalCode;
        }
    }

    /// <summary>
    /// Eight-byte record of two 32-bit values, SizeHigh then SizeLow, in host byte order. PushInfo
    /// embeds three of them.
    /// </summary>
    public class FILETIME
    {
        public const int LEN = 8;
        public const int FieldCount = 2;

        public uint SizeHigh;
        public uint SizeLow;

        /// <summary>
        /// Gives each field's byte length by index and drives both loops. It must have FieldCount
        /// entries, and they must sum to LEN.
        /// </summary>
        private int[] _layoutTable = new int[FieldCount] { 4, 4 }; // bytes length of fields

        public FILETIME() {; }
        /// <summary>
        /// Copies both values. A null ft throws NullReferenceException.
        /// </summary>
        public FILETIME(FILETIME ft)
        {
            SizeHigh = ft.SizeHigh;
            SizeLow = ft.SizeLow;
        }

        /// <summary>
        /// Copies each field's bytes into buffer at nOffset, stopping at the first that would pass
        /// nOffset + nCount. It returns 8, 4 or 0.
        /// </summary>
        public int Read(byte[] buffer, int nOffset, int nCount)
        {
            int nStartIndex = nOffset;
            int nPointer = nStartIndex;
            int nLength = nOffset + nCount;
            byte[] tempBuffer = null;
            for (int i = 0; i < FieldCount; i++)
            {
                switch (i)
                {
                    case 0:
                        tempBuffer = BitConverter.GetBytes(SizeHigh);
                        break;
                    case 1:
                        tempBuffer = BitConverter.GetBytes(SizeLow);
                        break;
                    default:
                        break;
                }
                if ((nPointer + _layoutTable[i]) > nLength)
                {
                    break;
                }
                Array.Copy(tempBuffer, 0, buffer, nPointer, _layoutTable[i]);
                nPointer += _layoutTable[i];
            }
            return nPointer - nStartIndex;
        }

        /// <summary>
        /// Parses the fields from buffer at nOffset. The limit is nOffset plus the smaller of
        /// nCount and buffer.Length. Each value is converted before the limit test, so the test
        /// only keeps the offset from advancing, and the conversion itself needs 4 bytes at the
        /// current offset. With nOffset 0, nCount 8 and an 8-byte array, SizeHigh comes from bytes
        /// 0 to 3 and SizeLow from bytes 4 to 7.
        /// </summary>
        public void Write(byte[] buffer, int nOffset, int nCount)
        {
            int nStartIndex = nOffset;
            int nLength = (nStartIndex + (buffer.Length >= nCount ? nCount : buffer.Length));
            for (int i = 0; i < _layoutTable.Length; i++)
            {
                switch (i)
                {
                    case 0:
                        SizeHigh = BitConverter.ToUInt32(buffer, nStartIndex);
                        break;
                    case 1:
                        SizeLow = BitConverter.ToUInt32(buffer, nStartIndex);
                        break;
                }
                if ((nStartIndex + _layoutTable[i]) > nLength)
                {
                    break;
                }
                nStartIndex += _layoutTable[i];
            }
        }
    }

    /// <summary>
    /// Twenty-eight-byte record: a version byte, three reserved bytes, then create, modify and
    /// access times as nested FILETIME records at offsets 4, 12 and 20.
    /// </summary>
    public class PushInfo
    {
        public const int LEN = 28;
        public const int FieldCount = 5;

        public byte version;
        public byte[] reserved; // LEN = 3
        public FILETIME createDate; // LEN = 8
        public FILETIME modifyDate; // LEN = 8
        public FILETIME accessDate; // LEN = 8

        /// <summary>
        /// Field lengths by index: 1 + 3 + 8 + 8 + 8 = 28, which equals LEN.
        /// </summary>
        private int[] _layoutTable = new int[FieldCount] { 1, 3, 8, 8, 8 }; // bytes length of fields

        public PushInfo()
        {
            reserved = new byte[3];
            createDate = new FILETIME();
            modifyDate = new FILETIME();
            accessDate = new FILETIME();
        }
        /// <summary>
        /// Deep-copies another instance with a new reserved array and new FILETIME objects, so
        /// info.reserved must hold at least 3 bytes. A null info leaves reserved and the three
        /// dates null, and a later Read or Write on the copy then throws NullReferenceException.
        /// </summary>
        public PushInfo(PushInfo info)
        {
            if (info != null)
            {
                version = info.version;
                reserved = new byte[3];
                Array.Copy(info.reserved, reserved, reserved.Length);
                createDate = new FILETIME(info.createDate);
                modifyDate = new FILETIME(info.modifyDate);
                accessDate = new FILETIME(info.accessDate);
            }
        }

        public int Read(byte[] buffer, int nOffset, int nCount)
        {
            int nStartIndex = nOffset;
            int nPointer = nStartIndex;
            int nLength = nOffset + nCount;
            // One 8-byte scratch array is reused for every field, big enough for the largest one.
            // Only the first _layoutTable[i] bytes are copied out, so leftovers from an earlier
            // field never reach buffer.
            byte[] tempBuffer = new byte[8];
            for (int i = 0; i < FieldCount; i++)
            {
                switch (i)
                {
                    case 0:
                        tempBuffer[0] = version;
                        break;
                    case 1:
                        Array.Copy(reserved, 0, tempBuffer, 0, _layoutTable[i]);
                        break;
                    case 2:
                        // The nested record is serialized into the scratch array first and only
                        // then checked against this window. A date that would only partly fit is
                        // therefore left out whole, and the loop ends.
                        createDate.Read(tempBuffer, 0, _layoutTable[i]);
                        break;
                    case 3:
                        modifyDate.Read(tempBuffer, 0, _layoutTable[i]);
                        break;
                    case 4:
                        accessDate.Read(tempBuffer, 0, _layoutTable[i]);
                        break;
                    default:
                        break;
                }
                if ((nPointer + _layoutTable[i]) > nLength)
                {
                    break;
                }
                Array.Copy(tempBuffer, 0, buffer, nPointer, _layoutTable[i]);
                nPointer += _layoutTable[i];
            }
            return nPointer - nStartIndex;
        }

        /// <summary>
        /// Parses the fields from buffer at nOffset, with the limit set as in FILETIME.Write. As
        /// there, each field is parsed before the limit test, so the current field's bytes must
        /// exist in the array. The nested dates parse from the same buffer at nOffset + 4, + 12 and
        /// + 20.
        /// </summary>
        public void Write(byte[] buffer, int nOffset, int nCount)
        {
            int nStartIndex = nOffset;
            int nLength = (nStartIndex + (buffer.Length >= nCount ? nCount : buffer.Length));
            for (int i = 0; i < _layoutTable.Length; i++)
            {
                switch (i)
                {
                    case 0:
                        version = buffer[nStartIndex];
                        break;
                    case 1:
                        Array.Copy(buffer, nStartIndex, reserved, 0, _layoutTable[i]);
                        break;
                    case 2:
                        // The nested record reads straight from the shared buffer at the current
                        // offset, with its own window of 8 bytes.
                        createDate.Write(buffer, nStartIndex, _layoutTable[i]);
                        break;
                    case 3:
                        modifyDate.Write(buffer, nStartIndex, _layoutTable[i]);
                        break;
                    case 4:
                        accessDate.Write(buffer, nStartIndex, _layoutTable[i]);
                        break;
                }
                if ((nStartIndex + _layoutTable[i]) > nLength)
                {
                    break;
                }
                nStartIndex += _layoutTable[i];
            }
        }
    }

    /// <summary>
    /// Explicit layout puts SizeHigh at byte 0 and SizeLow at byte 4 with Size 8, so marshaling
    /// maps the struct to exactly 8 bytes in host byte order.
    /// </summary>
    [StructLayout(LayoutKind.Explicit, Size = 8, Pack = 1)]
    public struct SESSIONLOGID
    {
        [FieldOffset(0)]
        [MarshalAs(UnmanagedType.U4)]
        public uint SizeHigh;
        [FieldOffset(4)]
        [MarshalAs(UnmanagedType.U4)]
        public uint SizeLow;

        /// <summary>
        /// Copies the first 8 bytes of bytes into unmanaged memory, marshals them into a new value,
        /// then frees the memory. bytes needs at least 8 elements or Marshal.Copy throws, and any
        /// extra bytes are ignored.
        /// </summary>
        public static SESSIONLOGID From(byte[] bytes)
        {
            int size = Marshal.SizeOf(typeof(SESSIONLOGID));
            IntPtr bufferptr = Marshal.AllocHGlobal(size);
            Marshal.Copy(bytes, 0, bufferptr, size);
            SESSIONLOGID data = Marshal.PtrToStructure<SESSIONLOGID>(bufferptr);
            Marshal.FreeHGlobal(bufferptr);
            return data;
        }

        /// <summary>
        /// Reverse of From: marshals the value into unmanaged memory and copies the 8 bytes out.
        /// Calling From on the result gives back the same two values.
        /// </summary>
        public static byte[] ToBytes(SESSIONLOGID data)
        {
            int size = Marshal.SizeOf(typeof(SESSIONLOGID));
            var bytes = new byte[size];
            IntPtr bufferptr = Marshal.AllocHGlobal(size);
            Marshal.StructureToPtr(data, bufferptr, true);
            Marshal.Copy(bufferptr, bytes, 0, size);
            Marshal.FreeHGlobal(bufferptr);
            return bytes;
        }
    }

    /// <summary>
    /// String constants for JSON property names. The value, not the constant's name, is what has to
    /// match the JSON, and several names differ from their values; for example, AllowSaveOSC maps
    /// to save_credential.
    /// </summary>
    public class PolicyJsonDef
    {
        //json definition
        public const String DevUuid = "dev_uuid";
        public const String ReadOnly = "readonly";
        public const String Policy = "policy";
        public const String NetworkControl = "network_control";
        public const String MaxIPVersion = "max_ip_version";
        public const String UIControl = "ui_control";
        public const String UIShowOSLogon = "show_os_logon";
        public const String SosInvitationLink = "sos_invitation_link";
        public const String ConnBubble = "conn_bubble";
        public const String ShowRemoteBubble = "show_remote_bubble";
        public const String ShowFileBubble = "show_file_bubble";
        public const String ShowCmptBubble = "show_cmpt_bubble";
        public const String ShowPremiumToolBubble = "show_premium_tool_bubble";
        public const String ShowWacomBridge = "wacom_bridge";
        public const String ShowDeviceRedirect = "device_redirect";
        public const String ShowRemoteMic = "remote_mic";
        public const String MyCalendarUrl = "my_calendar";
        public const String AccessComputerNotes = "access_computer_notes";
        public const String SecurityControl = "security_control";
        public const String AllowSaveOSC = "save_credential";
        public const String AllowSaveSC = "save_security_code";
        public const String AntiScreenCapture = "anti_screen_capture";
        public const String ForceSessionRecording = "force_session_recording";
        public const String ForceSessionRecordingSos = "sos_force_session_recording";
        public const String FsrStoragePath = "storage_path";
        public const String FsrMaxSize = "max_size_mb";
        public const String WebSocket = "websocket";
        public const String ApiGateway = "api_gateway";
        public const String PingPong = "ping_pong";
        public const String Subscribable = "subscribable";
        public const String FeatureControl = "feature_control";
        public const String ShareScreen = "share_screen";
        public const String ShareScreenSos = "sos_share_screen";
        public const String RemoteStylus = "remote_stylus";
        public const String RemoteControl = "remote_control";
        public const String RemoteReboot = "remote_reboot";
        public const String Notification = "notification";
        public const String AudioQuality = "audio_quality";
        public const String AudioQualitySos = "sos_audio_quality";
        public const String ConnFps = "conn_fps";
        public const String ConnFpsSos = "sos_conn_fps";
        public const String VideoCodec = "video_codec";
        public const String VideoCodecSos = "sos_video_codec";
        public const String VideoProfile = "video_profile";
        public const String VideoProfileSos = "sos_video_profile";
        public const String Quic = "quic";
        public const String QuicSos = "sos_quic";
        public const String UpdateService = "update_service";
        public const String WaterfallControl = "waterfall_control";
        public const String Feature = "feature";
        public const String Enabled = "enabled";
        public const String Setting = "setting";
        public const String PerformanceArch = "performance_arch";
        public const String PerformanceFps = "performance_fps";
        public const String PerformanceH265 = "performance_h265";
        public const String PerformanceIndicator = "performance_indicator";
        public const String PerformanceRelay = "performance_relay";
        public const String PerformanceStun = "performance_stun";
        public const String Experiments = "experiments";
        /// <summary>
        /// The value is personal, not personal_team, unlike the two team keys after it.
        /// </summary>
        public const String PersonalTeam = "personal";
        public const String BusinessTeam = "business_team";
        public const String SupportTeam = "support_team";
        public const String SessionInterfaceV4 = "session_interface_v4";
        public const String SessionInterfaceV4Options = "session_interface_v4_options";
        public const String MenuVisibility = "visibility";
        public const String V4Theme = "default_theme";
        public const String SessionView = "default_view";
        public const String LockKMT = "lock_kbms_tp";
    }
}
