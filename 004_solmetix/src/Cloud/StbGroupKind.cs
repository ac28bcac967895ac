/*
 * ComputerAndUser is 3, the bitwise OR of Computer 1 and User 2, and Undefined is 0.
 */
namespace solmetix.Cloud
{
    public enum StbGroupKind
    {
        Undefined = 0,
        Computer = 1,
        User = 2,
        ComputerAndUser = 3,
    }
}
