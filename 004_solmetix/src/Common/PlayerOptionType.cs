/*
 * Four player kinds numbered 0 to 3; D3D_ARGB is the zero default.
 */
namespace solmetix.Common
{
    public enum PlayerOptionType
    {
        D3D_ARGB = 0,
        D3D_YUYV,
        SDL,
        GDI,
    };
}
