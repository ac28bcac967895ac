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
    }
}
