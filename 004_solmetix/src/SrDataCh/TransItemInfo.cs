/*
 * Holds one resume record: where a transferred file goes and comes from, its size and MD5 hex, and
 * packet progress, with lost indices kept as comma-terminated text.
 */
using solmetix.Utilities;

namespace solmetix.SrDataCh
{
    class TransItemInfo
    {
        public uint ItemId { get; set; }
        public string File { get; set; } = "";
        public string SrcPath { get; set; } = "";
        public string DestPath { get; set; } = "";
        public ulong FileSize { get; set; }
        public string MD5 { get; set; } = "";
        public uint TotalPkt { get; set; }
        public uint IndexPkt { get; set; }
        public string LostPkt { get; set; } = "";  // "0,3,5,10,"
    }
}
