using System;
using System.IO;
using ICSharpCode.SharpZipLib.Zip.Compression;
using ICSharpCode.SharpZipLib.Zip.Compression.Streams;
using solmetix.Log;

namespace solmetix.Sessions.FTC
{
    /// <summary>
    /// Compresses the blocks of an FTC upload and expands those of a download, in the format the two
    /// sides agreed on (compressedOption / compressedType).
    /// </summary>
    public abstract class FTCDataCompressBase : IDisposable
    {
        public abstract FTC_COMPRESS_TYPE CompressionType { get; }

        public abstract bool CompressData(byte[] data, int offset, int count, out byte[] compressedData);

        public abstract bool DecompressData(byte[] data, int offset, int count, out byte[] decompressedData);

        public virtual void Dispose()
        {
        }
    }

    /// <summary>
    /// zlib (RFC 1950: deflate with the zlib header and Adler-32 trailer).
    /// </summary>
    public class FTCDataCompressZlib : FTCDataCompressBase, ILogSource
    {
        public string ModuleName => "FTCZlib";

        public override FTC_COMPRESS_TYPE CompressionType => FTC_COMPRESS_TYPE.ZLIB;

        public override bool CompressData(byte[] data, int offset, int count, out byte[] compressedData)
        {
            compressedData = null;
            try
            {
                using (MemoryStream ms = new MemoryStream())
                {
                    using (DeflaterOutputStream zs = new DeflaterOutputStream(ms, new Deflater(Deflater.DEFAULT_COMPRESSION, false)))
                    {
                        zs.IsStreamOwner = false;
                        zs.Write(data, offset, count);
                    }
                    compressedData = ms.ToArray();
                }
                return true;
            }
            catch (Exception e)
            {
                CLogger.LOG_ERR(ModuleName, "compress failed, {0}", e.Message);
                return false;
            }
        }

        public override bool DecompressData(byte[] data, int offset, int count, out byte[] decompressedData)
        {
            decompressedData = null;
            try
            {
                using (InflaterInputStream zs = new InflaterInputStream(new MemoryStream(data, offset, count), new Inflater(false)))
                using (MemoryStream ms = new MemoryStream())
                {
                    zs.CopyTo(ms);
                    decompressedData = ms.ToArray();
                }
                return true;
            }
            catch (Exception e)
            {
                CLogger.LOG_ERR(ModuleName, "decompress failed, {0}", e.Message);
                return false;
            }
        }
    }
}
