using System;

namespace solmetix.Iris
{
    // 2012/11/29 add RDP
    // 2013/10/10 add 90 rotate
    // 2013/04/28 add H265
    // マルチ接続時のCommandA / CommandB対応で定義
    [Flags]
    public enum MultiVideoType
    {
        /// <summary>
        /// Bit flags from 0x01 to 0x10 that can be combined in one header.
        /// </summary>
        HEADER_REINIT = 0x01,
        HEADER_H265 = 0x02,
        HEADER_RDP = 0x04,
        HEADER_ROTATE_90 = 0x08,
        HEADER_YUV444 = 0x10,
    }
}
