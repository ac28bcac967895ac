/*
 * Backend codec choices numbered 0 to 2; H264 is the zero default.
 */
namespace solmetix.Iris
{
    // localのPPH265Codecとは違います！
    public enum PPH265CodecForBE
    {
        H264 = 0,
        H265_LEGACY,
        H265,
    }


}
