/*
 * Backend fps levels; 0 to 3 and 10 match PerformanceFpsSetting's numbers, and its 11 has no name
 * here.
 */
namespace solmetix.Iris
{
    public enum PPFpsSettingForBE
    {
        Low = 0,
        Medium,
        High,
        UltraHigh,
        Turbo = 10,

    }
}
