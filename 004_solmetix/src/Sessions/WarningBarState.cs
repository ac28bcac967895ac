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
        /// The callers' name for a state not measured; its number is not in the tree.
        /// </summary>
        Unknown,
    }
}
