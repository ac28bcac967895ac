namespace solmetix.Sessions
{
    /// <summary>
    /// OS-credential login of an SSH session (SSHProtocolWrapper, OSCredential). The mode numbers
    /// cross to the streamer and can't be read from the tree: the callers' names, in order from 0.
    /// </summary>
    public static class SSHDef
    {
        /// <summary>
        /// Embedded: one account, host, user and password sent as they are. Inpage: a list of
        /// destinations, the user picks one.
        /// </summary>
        public enum OscMode
        {
            Unknown,
            Embedded,
            Inpage,
        }

        /// <summary>
        /// What a destination of the list already fixes, so what the login still has to send.
        /// </summary>
        public enum OscFixedMode
        {
            NoUsernamePassword,
            NoPassword,
            WithPrivateKey,
        }

        /// <summary>
        /// A destination of the in-page list, "host[:port]", and the account saved for it.
        /// </summary>
        public class Credential
        {
            public string Host { get; set; }
            public string Name { get; set; }
            public string Account { get; set; }
            public string Password { get; set; }
            public int Index { get; set; }
            public OscFixedMode FixedMode { get; set; }

            public Credential(string host, string name, string account, int index, OscFixedMode fixedMode)
            {
                Host = host;
                Name = name;
                Account = account;
                Index = index;
                FixedMode = fixedMode;
            }
        }
    }
}
