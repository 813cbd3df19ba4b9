// Stand-in for the RemObjects SDK client classes that GalleFen and SmartIMSClientSocketConLib
// call: only the members those libraries use, written from their callers, over this folder's own
// binary message format (BinMessage) and an HTTP client channel.
using System;
using System.Collections.Generic;

namespace RemObjects.SDK
{
    /// <summary>How a string (or a string array) travels: Unicode is UTF-16, ANSI is Latin-1, UTF8String and Default are UTF-8.</summary>
    public enum StreamingFormat { Default = 0, Unicode = 1, AnsiString = 2, ANSI = 2, UTF8String = 3 }

    /// <summary>A request or reply: written field by field, read back field by field in the same order.</summary>
    public interface IMessage
    {
        Guid ClientID { get; set; }
        void InitializeRequestMessage(IClientChannel channel, string libraryName, string interfaceName, string messageName);
        void FinalizeMessage();
        void Clear();
        void WriteToStream(System.IO.Stream stream);
        void ReadFromStream(System.IO.Stream stream);
        void WriteAnsiString(string name, string value);
        void WriteUtf8String(string name, string value);
        void WriteWideString(string name, string value);
        void WriteBoolean(string name, bool value);
        void WriteInt32(string name, int value);
        void WriteDateTime(string name, DateTime value);
        void Write(string name, object value, Type type, StreamingFormat format);
        string ReadAnsiString(string name);
        string ReadUtf8String(string name);
        string ReadWideString(string name);
        bool ReadBoolean(string name);
        int ReadInt32(string name);
        DateTime ReadDateTime(string name);
        System.Xml.XmlNode ReadXml(string name);
        object Read(string name, Type type, StreamingFormat format);
    }

    public interface IClientChannel
    {
        /// <summary>Sends the message and replaces its content with the server's reply; a refusal is raised as ServerException.</summary>
        void Dispatch(IMessage message);
        IAsyncResult AsyncDispatch(IMessage message, AsyncCallback callback, object userData);
    }

    /// <summary>The IAsyncResult of AsyncDispatch; Message waits for the reply and raises the call's error.</summary>
    public interface IClientAsyncResult : IAsyncResult
    {
        IMessage Message { get; }
    }

    public interface IRemoteService
    {
        string ServiceName { get; set; }
        IClientChannel Channel { get; set; }
        IMessage Message { get; set; }
    }

    public class RemoteService : IRemoteService
    {
        public string ServiceName { get; set; }
        public IClientChannel Channel { get; set; }
        public IMessage Message { get; set; }
    }

    /// <summary>The server's refusal or failure, raised on the client by the channel.</summary>
    public class ServerException : Exception
    {
        public ServerException(string message, string serverClassName) : base(message) { ServerClassName = serverClassName; }
        public string ServerClassName { get; }
    }

    public interface IROService { }
    public interface IROService_Async { }

    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field | AttributeTargets.Parameter)]
    public sealed class StreamAsAttribute : Attribute
    {
        public StreamAsAttribute(StreamingFormat format) { Format = format; }
        public StreamingFormat Format { get; }
    }

    /// <summary>Names the activator that builds an empty instance of a complex type before it is read.</summary>
    [AttributeUsage(AttributeTargets.Class)]
    public sealed class RemotableAttribute : Attribute
    {
        public Type ActivatorClass { get; set; }
    }

    [AttributeUsage(AttributeTargets.Class)]
    public sealed class ActivatorAttribute : Attribute { }

    public interface ITypeActivator
    {
        object CreateInstance();
    }

    public abstract class TypeActivator : ITypeActivator
    {
        public abstract object CreateInstance();
    }

    /// <summary>Names an event sink interface and the invoker that hands its events to the handlers.</summary>
    [AttributeUsage(AttributeTargets.Interface)]
    public sealed class EventSinkAttribute : Attribute
    {
        public string Name { get; set; }
        public Type InvokerClass { get; set; }
    }

    public interface IROEventSink { }

    public abstract class EventSinkInvoker { }

    /// <summary>The handlers registered for one event sink, in registration order.</summary>
    public interface IROEventSinkHandlers
    {
        int Count { get; }
        object this[int index] { get; }
    }

    /// <summary>Disposes, at the end of an event's dispatch, the objects read for it.</summary>
    public class ObjectDisposer : IDisposable
    {
        readonly List<object> items;
        public ObjectDisposer(int capacity) { items = new List<object>(capacity); }
        public void Add(object item) { items.Add(item); }
        public void Dispose()
        {
            foreach (var item in items) (item as IDisposable)?.Dispose();
            items.Clear();
        }
    }
}
