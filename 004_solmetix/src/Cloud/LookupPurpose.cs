/*
 * Two purposes: Signin is 0 and Signup, counted on, is 1.
 */
namespace solmetix.Cloud
{
    public enum LookupPurpose
    {
        Signin = 0,
        Signup
    }
}
