/*
 * A uint [Flags] set of two bits, so both together make 3.
 */
using System;

namespace solmetix.Common
{
    [Flags]
    public enum VideoProfile : uint
    {
        BestQualitySuites = 1 << 0,
        YUV444 = 1 << 1,
    };
}
