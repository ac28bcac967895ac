/*
 * Pairs a field value of any type with an integer length.
 */
namespace solmetix.Sessions.FTC
{
    public struct StrucLayout
    {
        public object Field;
        public int Len;
    }
}
