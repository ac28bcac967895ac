using System;

namespace solmetix.Iris
{
    [Flags]
    public enum PerformanceConfig
    {
        // There are 4 configurations, IsRDP() should be called first to check its type
        // IrisEncoderType { NONE, ENC, MUC_RDP, MUC }

        HW_DLL           = 0x01, // For Dragging/Dropping DLL
        /// <summary>
        /// Flags: a config can hold HW_DLL, H265 and RDP together (0x07).
        /// </summary>
        H265             = 0x02,
        RDP              = 0x04, // For IrisEncoderType See Above
    }
}
