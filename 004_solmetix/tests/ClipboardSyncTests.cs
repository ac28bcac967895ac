using System;
using System.Text;
using System.Text.Json.Nodes;
using common.ClipboardHelper;
using solmetix.DragDrop;
using solmetix.Flows;
using solmetix.Iris;
using solmetix.Utilities;
using Xunit;

namespace solmetix.Tests
{
    public class ClipboardSyncTests
    {
        // DashboardTask (the home process) and RemoteTask (the session) hold fields of WPF types
        // and don't load here, nor does the WPF clipboard that ClientCBMgr reads: this is the home
        // process's message as SendClipboardInfo and SendCBFileToSessions build it for the text of
        // the local clipboard, read back as BgTask reads a SessionClipboard event, and the test
        // RemoteTask.ClipboardSync makes before it hands the data to the session control: type 13
        // is text (15 a file list, any other type is dropped).
        [Fact]
        public void ClipboardTextOfTheHomeProcess_IsTakenAsTextBySessions()
        {
            byte[] text = Encoding.UTF8.GetBytes("copied at home");
            var cdata = new SessionClipboardData("");
            cdata.ServerKey = "";
            cdata.Data = StringOperation.ToHexString(text);
            cdata.Type = (int)eClipboardFormat.CSTR;
            string message = new JsonObject { ["Response"] = (int)EventTag.SessionClipboard, ["Data"] = cdata.GetRoot() }.ToJsonString();

            var scd = new SessionClipboardData(JsonNode.Parse(message)["Data"]);

            Assert.Equal(13, scd.Type);
            Assert.Equal(text, scd.Data.ToHexArray());
        }

        // The local clipboard's file list as the session sends it to the streamer for a paste
        // (DragDropFileUtil.PackJsonInfo, "updateClipboard"): each date is the file's FILETIME in
        // decimal, here one whose low half has its top bit set.
        [Fact]
        public void ClipboardFileList_CarriesTheDatesOfTheFiles()
        {
            var modified = new DateTime(2024, 3, 5, 14, 8, 0, DateTimeKind.Utc);
            var file = new DragDropFileUtil.DropFileInfo
            {
                FileName = "report.pdf", FileFullPath = @"C:\docs\report.pdf", FileSize = 1234,
                CreationTime = Time.FromDateTime(modified), LastAccessTime = Time.FromDateTime(modified), LastWriteTime = Time.FromDateTime(modified),
            };

            JsonNode packed = JsonNode.Parse(DragDropFileUtil.PackJsonInfo("updateClipboard", "", new[] { file }))["files"][0];

            Assert.Equal(modified.ToFileTime().ToString(), (string)packed["modifyDate"]);
            Assert.Equal(modified.ToFileTime().ToString(), (string)packed["createDate"]);
        }
    }
}
