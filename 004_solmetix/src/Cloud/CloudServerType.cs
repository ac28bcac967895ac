namespace solmetix.Cloud
{
    public enum CloudServerType
    {
        /// <summary>
        /// Values are explicit and not contiguous: FQDN is 0, the others lie between 241 and 255.
        /// </summary>
        FQDN = 0,
        // RTM builds default to Production (the product FQDN), others to Slave1, which also builds
        // its host in PackFQDNHost.
        Production = FQDN,
        Slave1 = 1,
        Beqa = 241,
        Dev = 242,
        Beqa2 = 243,
        Internal = 244,
        RegistryUrl = 255,        
    }
}
