namespace solmetix.ViewModel
{
    /// <summary>
    /// The session preferences. This part holds the audio quality options that the Iris models
    /// read; the rest of the class comes with the ViewModel folder.
    /// </summary>
    public partial class SessionPreference
    {
        public partial class AudioQuality
        {
            /// <summary>
            /// Ordered from the lowest quality up (callers compare them); the team feature sets
            /// carry the raw value. The values can't be read from the tree: the callers' names in
            /// that order, MUTE (off) first, DUMMY last.
            /// </summary>
            public enum AudioQualityOption
            {
                MUTE,
                LOW,
                MEDIUM,
                HIGH,
                ULTRAHIGH_256K,
                ULTRAHIGH_384K,
                DUMMY,
            }
        }
    }
}
