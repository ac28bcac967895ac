/*
 * Parses a run-script-task response: the base class holds the parsed JSON, and the constructor
 * wraps its "data" member as Data.
 */
using System.ComponentModel.Design;
using System.Security.Cryptography;
using System.Text.Json.Nodes;
using System.Web;

namespace solmetix.Cloud
{
    public class ApiResultRunScriptTask : ApiResultBase
    {
        public ApiResultRunScriptTask(string jstr) : base(jstr)
        {
            CreateNodes();
        }

        private void CreateNodes()
        {
            // The ?. chain passes null when the base parsed nothing or "data" is absent.
            Data = new ScriptTaskResultData(_jsonNode?["data"]);
        }

        public ScriptTaskResultData Data
        {
            get;
            set;
        }

    }
}
