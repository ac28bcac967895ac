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
        /// <summary>
        /// Login with an e-mail or account name and a password: the SPID method.
        /// </summary>
        EmailOrAccount = SPID,
        SSO = 2,
        AD = 3
    };
}
