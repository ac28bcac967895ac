namespace solmetix.Iris
{
    public enum RemoteControl
    {
        /// <summary>
        /// Disabled is 0, so a default value means view only.
        /// </summary>
        Disabled = 0, // view only
        Enabled = 1, // normal control
    }
}
