/*
 * Operating system codes fixed explicitly as Win32 0, MacOSX 1 and iOS 2.
 */
namespace solmetix.Clipboard2
{
    public enum ClipboardOSType
    {
        Win32 = 0,
        MacOSX = 1,
        iOS = 2
    }
}
