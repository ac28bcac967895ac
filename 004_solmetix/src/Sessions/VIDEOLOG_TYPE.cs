/*
 * Video log entry categories: info 0, performance 1, benchmark 2.
 */
namespace solmetix.Sessions
{
    public enum VIDEOLOG_TYPE
    {
        INFO = 0,
        PREFORMANCE = 1,
        BENCHMARK = 2,
    }
}
