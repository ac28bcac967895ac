/*
 * Encoder profiles with explicit numbers 0 to 4; Default is zero.
 */
namespace solmetix.Iris
{
    public enum EncoderProfile
    {
        Default = 0,
        A = 1,
        B = 2,
        Quality264_444 = 3,
        Quality265_444 = 4
    };
}
