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
        // The other version's names for the list layouts (3.z in background mode, 3.x otherwise):
        // this version's V3 and V4.
        V_3_Z = V3,
        V_3_X = V4,
    }
}
