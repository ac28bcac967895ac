namespace solmetix.Sessions
{
    /// <summary>
    /// Holds the two-factor code entered for a session, with the save and error flags.
    /// </summary>
    public class SCCredential
    {
        /// <summary>
        /// The 2FA Security Code
        /// </summary>
        public string SecurityCode { get; set; } = string.Empty;
        public bool SaveCredential { get; set; }
        public bool ShowError {  get; set; }

    }
}
