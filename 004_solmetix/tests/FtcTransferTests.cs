using System;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json.Nodes;
using System.Threading;
using solmetix.Sessions.FTC;
using Xunit;

namespace solmetix.Tests
{
    /// <summary>
    /// FTC transfer tasks against a peer that answers like the streamer: a download fed with zlib
    /// blocks of a file, each with its MD5, and an upload of a file that isn't there.
    /// </summary>
    public class FtcTransferTests : IDisposable
    {
        private readonly string _root = Path.Combine(Path.GetTempPath(), "ftc" + Guid.NewGuid().ToString("N"));

        public FtcTransferTests()
        {
            Directory.CreateDirectory(_root);
        }

        public void Dispose()
        {
            Directory.Delete(_root, true);
        }

        private class Progress : IFTCTaskProgressListener
        {
            public readonly BlockingCollection<FTC_TASK_STATUS> Status = new BlockingCollection<FTC_TASK_STATUS>();
            public void OnFTCUpdateBlockInfo(long fileSize, int blockSize, int blocks) { }
            public void OnFTCUpdateTaskStatus(FTC_TASK_STATUS status, int extInfo) { Status.Add(status); }
            public void OnFTCAddRecord(bool isUpload, FileStatusType type, string fileName) { }
        }

        private class Peer : IFTCTaskSessionListener
        {
            public FTCTaskBase Task;
            public JsonNode Request;
            public int BlockSize;
            public byte[] Served;                 // the streamer's file, for a download
            public bool BlockAnsweredAtOnce;      // a block's answer comes before SendData returns
            public int RequestsFailed;            // file requests taken, then reported as not sent
            public DateTime ServedModified;
            public readonly ManualResetEvent Closed = new ManualResetEvent(false);

            public bool IsAvailable() { return true; }
            public void CancelRequst(object dataOwner) { }
            public int GetMaxSessionCount() { return 1; }

            public bool SendData(int jsonLen, byte[] json, int dataLen, byte[] data, object dataOwner)
            {
                JsonNode root = JsonNode.Parse(Encoding.UTF8.GetString(json, 0, jsonLen));
                string request = (string)root["request"];
                if (request == "downloadFile" && Served == null)
                {
                    Interlocked.Increment(ref RequestsFailed);
                    ThreadPool.QueueUserWorkItem(_ => { Thread.Sleep(20); Task.OnDataSentFailed(jsonLen, json, 0, null); });
                }
                else if (request == "downloadFile")
                {
                    Request = root;
                    BlockSize = 64 * 1024;
                    var blocks = new JsonArray();
                    for (int i = 0; i * BlockSize < Served.Length; i++)
                        blocks.Add(new JsonObject { ["id"] = i.ToString(), ["md5"] = Md5(Block(i)) });
                    string time = ServedModified.ToFileTime().ToString();
                    Answer(new JsonObject
                    {
                        ["request"] = "downloadFile", ["fileID"] = Task.FileID, ["createDate"] = time, ["modifyDate"] = time, ["accessDate"] = time,
                        ["fileSize"] = Served.Length.ToString(), ["blockSize"] = BlockSize.ToString(), ["blocks"] = blocks, ["compressedOption"] = "1",
                    });
                }
                else if (request == "downloadBlock")
                {
                    byte[] block = Block(int.Parse((string)root["blockID"]));
                    Assert.True(new FTCDataCompressZlib().CompressData(block, 0, block.Length, out byte[] packed));
                    Answer(new JsonObject { ["request"] = "downloadBlock", ["fileID"] = Task.FileID, ["blockID"] = (string)root["blockID"], ["md5"] = Md5(block), ["compressedType"] = "1" }, packed);
                }
                return true;
            }

            private byte[] Block(int id)
            {
                return Served.Skip(id * BlockSize).Take(BlockSize).ToArray();
            }

            public void SendCmdToMainSession(int jsonLen, byte[] json)
            {
                if ((string)JsonNode.Parse(Encoding.UTF8.GetString(json, 0, jsonLen))["request"] == "closeFile")
                    Closed.Set();
            }

            private static string Md5(byte[] data)
            {
                using (MD5 hash = MD5.Create())
                    return BitConverter.ToString(hash.ComputeHash(data)).Replace("-", "").ToLower();
            }

            // The streamer answers later, on its own thread; a block's answer at once if asked.
            private void Answer(JsonObject answer, byte[] data = null)
            {
                byte[] bytes = Encoding.UTF8.GetBytes(answer.ToJsonString());
                if (BlockAnsweredAtOnce && (string)answer["request"] == "downloadBlock")
                    Task.OnDataReceived(bytes.Length, bytes, data?.Length ?? 0, data);
                else
                    ThreadPool.QueueUserWorkItem(_ => { Thread.Sleep(20); Task.OnDataReceived(bytes.Length, bytes, data?.Length ?? 0, data); });
            }
        }

        [Fact]
        public void Download_WritesFileFromCompressedBlocks()
        {
            var peer = new Peer { Served = new byte[200000], ServedModified = new DateTime(2024, 5, 6, 7, 8, 9) };
            new Random(3).NextBytes(peer.Served);
            for (int i = 0; i < 100000; i++)
                peer.Served[i] = (byte)(i % 13);
            Download(peer, "8", "photo.bin", 30000);

            Assert.Equal(@"C:\out\photo.bin", (string)peer.Request["fullPath"]);
            string saved = _root + @"\" + "photo.bin";
            Assert.Equal(peer.Served, File.ReadAllBytes(saved));
            Assert.Equal(peer.ServedModified, File.GetLastWriteTime(saved));
        }

        // On a fast link a block's answer can arrive before the send call returns.
        [Fact]
        public void Download_WithBlocksAnsweredAtOnce_Finishes()
        {
            var peer = new Peer { Served = new byte[150000], ServedModified = new DateTime(2024, 5, 6, 7, 8, 9), BlockAnsweredAtOnce = true };
            new Random(5).NextBytes(peer.Served);
            Download(peer, "10", "movie.bin", 10000);

            Assert.Equal(peer.Served, File.ReadAllBytes(_root + @"\" + "movie.bin"));
        }

        // The session takes each file request and then reports that it could not be sent.
        [Fact]
        public void Download_WhoseRequestKeepsFailing_StopsAfterFiveRetries()
        {
            var peer = new Peer();
            var progress = new Progress();
            var task = new FTCTaskDownload(peer, progress) { FileID = "11", FileName = "lost.bin", SourceFolder = @"C:\out\", DestFolder = _root + @"\" };

            Assert.Equal(FTC_TASK_STATUS.ERROR, FirstStatus(peer, progress, task));
            Assert.Equal(6, peer.RequestsFailed);
        }

        [Fact]
        public void Upload_OfMissingFile_ReportsError()
        {
            var peer = new Peer();
            var progress = new Progress();
            var task = new FTCTaskUpload(peer, progress) { FileID = "7", FileName = "gone.bin", SourceFolder = _root, DestFolder = @"C:\in\" };

            Assert.Equal(FTC_TASK_STATUS.ERROR, FirstStatus(peer, progress, task));
            Assert.Null(peer.Request);
        }

        // Downloads C:\out\<fileName> from the peer into _root, until the task closes the file.
        private void Download(Peer peer, string fileID, string fileName, int timeout)
        {
            var task = new FTCTaskDownload(peer, new Progress()) { FileID = fileID, FileName = fileName, SourceFolder = @"C:\out\", DestFolder = _root + @"\" };
            peer.Task = task;
            using (task)
            {
                task.Start();
                Assert.True(peer.Closed.WaitOne(timeout));
                task.Stop();
                task.Join(2000);
            }
        }

        // Runs the task until it reports its first status, then stops it.
        private static FTC_TASK_STATUS FirstStatus(Peer peer, Progress progress, FTCTaskBase task)
        {
            peer.Task = task;
            using (task)
            {
                task.Start();
                Assert.True(progress.Status.TryTake(out FTC_TASK_STATUS status, 10000));
                task.Stop();
                task.Join(2000);
                return status;
            }
        }
    }
}
