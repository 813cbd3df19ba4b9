// Stand-in (see Sdk.cs): the HTTP client channel. Each message is POSTed to TargetUrl and the
// reply is read back into the same message.
using System;
using System.IO;
using System.Net;
using System.Threading;
using System.Threading.Tasks;

namespace RemObjects.SDK
{
    public class IpHttpClientChannel : IClientChannel
    {
        public string TargetUrl { get; set; }
        public bool UseConnectionPooling { get; set; }
        /// <summary>Seconds to wait for a reply.</summary>
        public int Timeout { get; set; } = 60;

        public void Dispatch(IMessage message)
        {
            var request = (HttpWebRequest)WebRequest.Create(TargetUrl);
            request.Method = "POST";
            request.ContentType = "application/octet-stream";
            request.KeepAlive = UseConnectionPooling;
            request.Timeout = request.ReadWriteTimeout = Timeout * 1000;
            var body = new MemoryStream();
            message.WriteToStream(body);
            request.ContentLength = body.Length;
            using (var upload = request.GetRequestStream()) body.WriteTo(upload);
            HttpWebResponse response;
            try { response = (HttpWebResponse)request.GetResponse(); }
            catch (WebException e) when (e.Response != null) { response = (HttpWebResponse)e.Response; }
            using (response)
            using (var reply = response.GetResponseStream())
            {
                var buffer = new MemoryStream();
                reply.CopyTo(buffer);
                buffer.Position = 0;
                message.ReadFromStream(buffer);
            }
        }

        public IAsyncResult AsyncDispatch(IMessage message, AsyncCallback callback, object userData)
        {
            var result = new ClientAsyncResult(message, userData);
            result.Start(Task.Run(() => Dispatch(message)), callback);
            return result;
        }
    }

    /// <summary>A dispatch in progress; Message waits for it and raises its error.</summary>
    public class ClientAsyncResult : IClientAsyncResult
    {
        readonly IMessage message;
        Task task;

        public ClientAsyncResult(IMessage message, object userData) { this.message = message; AsyncState = userData; }

        internal void Start(Task dispatch, AsyncCallback callback)
        {
            task = dispatch;
            if (callback != null) task.ContinueWith(_ => callback(this));
        }

        public IMessage Message
        {
            get
            {
                try { task.Wait(); }
                catch (AggregateException e) { throw e.InnerException; }
                return message;
            }
        }

        public object AsyncState { get; }
        public WaitHandle AsyncWaitHandle => ((IAsyncResult)task).AsyncWaitHandle;
        public bool CompletedSynchronously => false;
        public bool IsCompleted => task.IsCompleted;
    }
}
