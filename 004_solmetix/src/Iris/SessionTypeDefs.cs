namespace solmetix.Iris
{
    /// <summary>
    /// Values are implicit and positional; Max counts the types before it, so new types go above
    /// Max.
    /// </summary>
    public enum SessionTypeDefs
    {
        Remote,
        Chat,
        Cmpt,
        File,
        Diagnostic,
        Ssh,
        CmptV2PowerShellX64,
        /// <summary>
        /// This is a remote session uses SFTP protocol on its session channel. However, the connected remote
        /// computer is opened as a file manager, and the file manager of the computer will be opened.
        /// This is not an SSH session.
        /// </summary>
        SFTP,

        // Tools for Selrono Premium;
        TaskManager, //man1
        /// <summary>
        /// The man/dsh/web tags pair each tool with its short name; keep them in step when adding a
        /// tool.
        /// </summary>
        ServiceManager, //man2
        RegistryEditor, //man3
        DeviceManager, //man4
        Dashboard, //dsh
        WebView, //web

        Max,
        // No session type yet; not counted by Max.
        Invalid,
        // The other version's names for the remote session of a computer.
        WindowsSession = Remote,
        Computer = Remote,
    }
}
