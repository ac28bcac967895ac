/*
 * Four options numbered 0 to 3; None is zero and the default.
 */
namespace solmetix.Common
{
    public enum EnableLegacyModeOpt
    {
        None = 0,
        Unattended,
        Attended,
        Both,
    };
}
