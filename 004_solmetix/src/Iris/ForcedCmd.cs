/*
 * Forced command choices numbered 0 to 2; None is zero.
 */
namespace solmetix.Iris
{
    public enum ForcedCmd
    {
        None = 0,
        Overwrite,
        Hidden,
    };
}
