using solmetix.Utilities;

namespace solmetix.Cloud
{
    /// <summary>
    /// Reply with no payload of its own; every field it exposes comes from ApiResultBase.
    /// </summary>
    public class ApiResultSessionUpdate : ApiResultBase
    {
        public ApiResultSessionUpdate(string jstr) : base(jstr) { }
    }
}
