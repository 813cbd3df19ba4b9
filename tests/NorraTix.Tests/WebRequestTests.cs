/*
 * Tests NorraTix's FtpWebRequest in two ways that System.Net callers reach it. One goes through
 * WebRequest.Create after the ftp: prefix is registered. The other uses a nested subclass whose
 * CreateFtp returns FtpServer.Create(). The first test checks only which exception each entry
 * point ends in. The second moves data both ways against a running FtpServer and checks that a
 * missing file surfaces as a protocol error.
 */
using System;
using System.IO;
using System.Net;
using System.Text;
using NorraTix.Licensing.Ftp;
using NorraTix.Net;
using FtpWebRequest = NorraTix.Net.FtpWebRequest;
using Xunit;

namespace NorraTix.Tests
{
    public class WebRequestTests
    {
        // A request whose Ftp begins behind the licence check, made as FtpServer.Create makes it.
        class Request : FtpWebRequest
        {
            internal Request(string path, string method) : base(new Uri("ftp://127.0.0.1:" + FtpServer.Port + path))
            {
                Method = method;
                Credentials = new NetworkCredential(FtpServer.User, FtpServer.Password);
            }

            internal override Ftp CreateFtp()
            {
                return FtpServer.Create();
            }
        }

        // WebRequest reaches FtpWebRequest through its Creator; the Ftp that the request makes
        // meets the licence refusal, thrown as it is, or in a WebException from EndGetResponse.
        [Fact]
        public void ARequestMadeThroughTheCreatorEndsAtTheLicenceRefusal()
        {
            // After RegisterPrefix, WebRequest.Create hands ftp: URIs to this creator, which the
            // IsType check confirms.
            WebRequest.RegisterPrefix("ftp:", FtpWebRequest.Creator);
            WebRequest request = WebRequest.Create("ftp://127.0.0.1:" + FtpServer.Port + "/file.txt");
            Assert.IsType<FtpWebRequest>(request);
            Assert.Throws<UltimateLicenseException>(() => request.GetResponse());
            // The asynchronous pair wraps the refusal in a WebException, whereas the synchronous
            // GetResponse throws it bare.
            var e = Assert.Throws<WebException>(() => request.EndGetResponse(request.BeginGetResponse(null, null)));
            Assert.IsType<UltimateLicenseException>(e.InnerException);
            // PUT makes the request an upload, so GetRequestStream is the call that meets the
            // refusal.
            request.Method = "PUT";
            Assert.Throws<UltimateLicenseException>(() => request.GetRequestStream());
        }

        [Fact]
        public void DownloadsAndUploadsBehindTheLicenceCheck()
        {
            using (var s = new FtpServer())
            {
                s.Put("in.txt", "read through FtpWebRequest");
                using (WebResponse response = new Request(s.Dir + "/in.txt", "GET").GetResponse())
                using (var reader = new StreamReader(response.GetResponseStream()))
                    Assert.Equal("read through FtpWebRequest", reader.ReadToEnd());

                // RETR reads the same file as GET, here through the
                // BeginGetResponse/EndGetResponse pair.
                var download = new Request(s.Dir + "/in.txt", "RETR");
                using (WebResponse response = download.EndGetResponse(download.BeginGetResponse(null, null)))
                using (var reader = new StreamReader(response.GetResponseStream()))
                    Assert.Equal("read through FtpWebRequest", reader.ReadToEnd());

                byte[] data = Encoding.ASCII.GetBytes("written through FtpWebRequest");
                var upload = new Request(s.Dir + "/out.txt", "PUT");
                // The using block closes the stream before the local copy is read back and
                // compared byte for byte.
                using (Stream stream = upload.GetRequestStream())
                    stream.Write(data, 0, data.Length);
                Assert.Equal(data, File.ReadAllBytes(s.Local("out.txt")));

                var missing = new Request(s.Dir + "/missing.txt", "GET");
                // A file that does not exist fails GetResponse with a WebException whose status is
                // ProtocolError.
                var e = Assert.Throws<WebException>(() => missing.GetResponse());
                Assert.Equal(WebExceptionStatus.ProtocolError, e.Status);
            }
        }
    }
}
