namespace solmetix.Sessions.Kibana
{
    public enum ComputerListVersion
    {
        /// <summary>
        /// Members equal their version number. Undefined (0) is the default of an unset value.
        /// </summary>
        Undefined = 0,
        V3 = 3,
        V4 = 4,
        // The other version's list layouts (3.z in background mode, 3.x otherwise); their numbers
        // are not in the tree (the callers' names).
        V_3_Z,
        V_3_X,
    }
}
