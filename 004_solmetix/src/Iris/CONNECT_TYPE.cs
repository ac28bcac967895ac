/*
 * Connection kinds: direct 0, relay 1, ST2 direct 2, and ctMax 3, which equals their count.
 */
namespace solmetix.Iris
{
    public enum CONNECT_TYPE
    {
        ctDirect = 0,
        ctRelay = 1,
        ctST2Direct,
        ctMax,
    };
}
