namespace solmetix.Cloud
{
    public enum LookupBuildMode
    {
        Internal = 0,
        /// <summary>
        /// Official takes the implicit value 1.
        /// </summary>
        Official,
        // CloudManager picks RTM for release builds and GL (global lookup, internal) otherwise.
        RTM = Official,
        GL = Internal,
    }
}
