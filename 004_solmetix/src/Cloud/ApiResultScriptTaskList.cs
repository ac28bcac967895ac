/*
 * Parses a script-task-list response by wrapping the "data" member of the base class's parsed JSON
 * as Data.
 */
using System.ComponentModel.Design;
using System.Security.Cryptography;
using System.Text.Json.Nodes;
using System.Web;

namespace solmetix.Cloud
{
    public class ApiResultScriptTaskList : ApiResultBase
    {
        public ApiResultScriptTaskList(string jstr) : base(jstr)
        {
            CreateNodes();
        }

        private void CreateNodes()
        {
            // The ?. chain yields null when there is no parsed JSON or no "data" key.
            Data = new ScriptTaskResultData(_jsonNode?["data"]);
        }

        public ScriptTaskResultData Data
        {
            get;
            set;
        }

    }
}
