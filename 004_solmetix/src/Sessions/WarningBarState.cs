namespace solmetix.Sessions
{
    public enum WarningBarState
    {
        /// <summary>
        /// Off is 0, so an unset state reads as Off.
        /// </summary>
        Off = 0,
        WeakWifi = 1,
        BadPing = 2,
        /// <summary>
        /// The other version's name for Off, the state that hides the indicator.
        /// </summary>
        Unknown = Off,
    }
}
