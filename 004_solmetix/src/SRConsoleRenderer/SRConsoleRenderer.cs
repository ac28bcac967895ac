/*
 * Defines console color and cursor-shape codes plus a version constant for the renderer.
 */
namespace SRConsoleRenderer
{
    /// <summary>
    /// Members number from 0 in order, so MAX equals 19, the count of entries before it.
    /// </summary>
    public enum COLOR
    {
        BLACK
        , BLUE
        , GREEN
        , CYAN
        , RED
        , MAGENTA
        , YELLOW
        , WHITE
        , BLACKBOLD
        , BLUEBOLD
        , GREENBOLD
        , CYANBOLD
        , REDBOLD
        , MAGENTABOLD
        , YELLOWBOLD
        , WHITEBOLD

        , BACK
        , SELECTION
        , CURSOR

        , MAX
    };

    public enum CURSOR
    {
        BLOCK = 0
        , LINE = 1
        , UNDERLINE= 2
    };

    public static class Constant
    {
        public const string DLL_VERSION = "1.0.3.x";
    };
}
