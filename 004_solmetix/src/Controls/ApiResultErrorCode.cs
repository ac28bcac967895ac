namespace common.typedefs
{
    /// <summary>
    /// Result codes of the cloud API replies (the resultCode of CloudCtrl's calls).
    /// </summary>
    public static class ApiResultErrorCode
    {
        public const int Success = 20200;
    }
}
