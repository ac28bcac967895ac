/*
 * Tab window menu choices: Home is 0 and Account is 1.
 */
namespace solmetix.Flows
{
    public enum TabWinMenuType
    {
        Home = 0,
        Account,
    };
}
