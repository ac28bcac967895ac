/*
 * Verification methods with explicit codes: None 0, App 1 and Email 2.
 */
namespace solmetix.Cloud
{
    public enum TwoStepVerificationMethod
    {
        None = 0,
        App = 1,
        Email = 2
    }
}
