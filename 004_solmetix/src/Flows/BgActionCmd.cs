/*
 * Background action commands, backed by uint and numbered 0 to 2.
 */
namespace solmetix.Flows
{
    public enum BgActionCmd : uint
    {
        RunDiagTool = 0x00,
        ExecShortcut = 0x01,
        ExecDirect = 0x02,
    };
}
