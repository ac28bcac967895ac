/// <summary>
/// Authentication Method Enumeration
/// </summary>
namespace solmetix.Common
{
    public enum CloudAuthMethod
    {
        /// <summary>
        /// Unknown = 0 is the value of an unassigned field.
        /// </summary>
        Unknown = 0,
        SPID = 1,
        SSO = 2,
        AD = 3
    };
}
