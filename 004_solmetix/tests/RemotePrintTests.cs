using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.Text;
using Microsoft.Win32;
using solmetix.Common;
using solmetix.definitions;
using solmetix.Sessions;
using Xunit;

namespace solmetix.Tests
{
    /// <summary>
    /// A print job pushed by the streamer: header and document in, the document saved and handed to
    /// the print program its type calls for. Adobe Reader is a script that notes its arguments.
    /// </summary>
    public class RemotePrintTests : IDisposable
    {
        private readonly string _root = Path.Combine(Path.GetTempPath(), "rpr" + Guid.NewGuid().ToString("N"));

        public RemotePrintTests()
        {
            Directory.CreateDirectory(_root);
            Environment.SetEnvironmentVariable("ALLUSERSPROFILE", _root);
            Directory.CreateDirectory(Consts.COMMON_DATA_PATH_FOR_CURRENT_USER);
        }

        public void Dispose()
        {
            SetAdobe(null);
            Directory.Delete(_root, true);
        }

        private class Listener : IRemotePrintListener
        {
            public readonly BlockingCollection<ERROR_RESULT> Ended = new BlockingCollection<ERROR_RESULT>();
            public void OnPrintReport(string fileName, byte[] data, PrintStatus status, ERROR_RESULT error)
            {
                if (status == PrintStatus.Ended)
                    Ended.Add(error);
            }
        }

        private class MissingFilePrint : RemotePrint
        {
            public MissingFilePrint() : base(null, "none", true) { }
            public bool Print(string path, TscPrintType type) { return DoRemotePrintFilePdf(path, (uint)type); }
        }

        private static byte[] Job(TscPrintType type, byte[] document)
        {
            PrintHeader header = new PrintHeader { type = (uint)type, size = (uint)document.Length };
            byte[] job = new byte[PrintHeader.SIZE + document.Length];
            header.Read(job, 0, PrintHeader.SIZE);
            document.CopyTo(job, PrintHeader.SIZE);
            return job;
        }

        private static void SetAdobe(string path)
        {
            using (RegistryKey key = Registry.ClassesRoot.CreateSubKey(RemotePrint.REG_PDF_EXE_PATH))
            {
                if (path == null)
                    key.DeleteValue("", false);
                else
                    key.SetValue("", path);
            }
        }

        private ERROR_RESULT Print(TscPrintType type, string fileName)
        {
            var listener = new Listener();
            new RemotePrint(Job(type, Encoding.ASCII.GetBytes("%PDF-1.4 test")), fileName, true, listener);
            Assert.True(listener.Ended.TryTake(out ERROR_RESULT error, 60000));
            return error;
        }

        [Fact]
        public void Pdf_IsPrintedByAdobeReader()
        {
            string reader = Path.Combine(_root, "AcroRd32.sh");
            string args = Path.Combine(_root, "args.txt");
            File.WriteAllText(reader, "#!/bin/sh\nprintf '%s\\n' \"$@\" > '" + args + "'\n");
            Process.Start("chmod", "+x " + reader).WaitForExit();
            SetAdobe("\"" + reader + "\"");

            Assert.Equal(ERROR_RESULT.ERROR_SUCCESS, Print(TscPrintType.TSC_PRINT_TYPE_PDF, "invoice.pdf"));

            string[] received = File.ReadAllLines(args);
            Assert.Equal("/n", received[0]);
            Assert.Equal("/p", received[1]);
            Assert.EndsWith("invoice.PDF", received[2]);
            // the saved document is removed once printed
            Assert.False(File.Exists(received[2]));
        }

        [Fact]
        public void Pdf_WithoutAdobeReader_ReportsIt()
        {
            SetAdobe(null);
            Assert.Equal(ERROR_RESULT.ERROR_RMPRINT_ADOBE_EXE_NOT_FOUND, Print(TscPrintType.TSC_PRINT_TYPE_PDF, "invoice.pdf"));
        }

        [Fact]
        public void MissingDocument_IsNotPrinted()
        {
            var print = new MissingFilePrint();
            string missing = Path.Combine(_root, "gone.PDF");
            Assert.False(print.Print(missing, TscPrintType.TSC_PRINT_TYPE_XPS));
            Assert.False(print.Print(missing, TscPrintType.TSC_PRINT_TYPE_PDF));
        }
    }
}
