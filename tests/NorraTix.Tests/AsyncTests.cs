using System;
using System.IO;
using System.Threading;
using NorraTix.Net;
using Quatezo;
using Quatezo.IO;
using Xunit;

namespace NorraTix.Tests
{
    public class AsyncTests
    {
        [Fact]
        public void BeginAndEndCallsRaiseTheirCompletedEvents()
        {
            using (var s = new FtpServer())
            {
                string local = s.TempFile("a.txt", "async data");
                var uploaded = new ManualResetEvent(false);
                long bytes = 0;
                s.Ftp.UploadFileCompleted += (sender, e) => { bytes = s.Ftp.EndUploadFile(e.AsyncResult); uploaded.Set(); };
                s.Ftp.BeginUploadFile(local, s.Dir + "/a.txt");
                Assert.True(uploaded.WaitOne(30000));
                Assert.Equal(10, bytes);

                var output = new MemoryStream();
                IAsyncResult result = s.Ftp.BeginDownloadFile(s.Dir + "/a.txt", output, null, "state");
                Assert.Equal(10, s.Ftp.EndDownloadFile(result));
                Assert.Equal("state", result.AsyncState);
                Assert.Equal("async data", System.Text.Encoding.ASCII.GetString(output.ToArray()));

                var missing = s.Ftp.BeginGetFileLength(s.Dir + "/missing", null, null);
                Assert.Equal(550, Assert.Throws<FtpException>(() => s.Ftp.EndGetFileLength(missing)).Response.Code);
            }
        }

        [Fact]
        public void CancelStopsARunningDownloadAndTheSessionGoesOn()
        {
            using (var s = new FtpServer())
            {
                s.Put("big.bin", new byte[4 * 1024 * 1024]);
                s.Ftp.MaxDownloadSpeed = 256;
                s.Ftp.Progress += (sender, e) => { if (e.BytesTransferred > 0) s.Ftp.Cancel(); };
                IAsyncResult result = s.Ftp.BeginDownloadFile(s.Dir + "/big.bin", new MemoryStream(), null, null);
                var e2 = Assert.Throws<FileOperationException>(() => s.Ftp.EndDownloadFile(result));
                Assert.Equal(FileOperationExceptionStatus.Cancelled, e2.Status);
                Assert.Equal(4 * 1024 * 1024, s.Ftp.GetFileLength(s.Dir + "/big.bin"));
            }
        }
    }
}
