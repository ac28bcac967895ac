/*
 * Command shell kinds numbered 0 to 3; X64Cmd is zero.
 */
namespace solmetix.Iris
{
    // EICのコト！
    public enum RemoteCommandV2
    {
        X64Cmd = 0x00,
        X86Cmd,
        X64PowerShell,
        X86PowerShell,
    };
}
