/*
 * Adapts a tunnel channel opened through an SSH session to the INetworkSocket interface, so
 * callers can connect, send, receive and poll as they would with a plain socket. Connect asks the
 * session to open a TCP/IP tunnel and keeps the resulting channel. Until a channel exists, Send
 * and Receive throw, and Connected and GetConnectionState report not connected. The asynchronous
 * connect calls wrap the synchronous Connect overloads, found by reflection in the static
 * constructor, in an AsyncResultEx, and EndConnect rewraps any failure as an SshException.
 * Listening, accepting, and asynchronous send and receive throw NotSupportedException.
 */
using System;
using System.Reflection;
using System.Net;
using System.Net.Sockets;

namespace Quatezo.Net
{
    internal class ChannelSecureSocket : INetworkSocket
    {
        private SecureChannel _channel;
        private readonly SshCom _session;
        /// <summary>
        /// Reflection handles to the two Connect overloads. They are set once in the static
        /// constructor and handed to AsyncResultEx so it can invoke the chosen overload.
        /// </summary>
        private static readonly MethodInfo ConnectEndPoint;
        private static readonly MethodInfo ConnectHostPort;

        /// <summary>
        /// new client socket
        /// </summary>
        internal ChannelSecureSocket(SshCom session)
        {
            _session = session;
        }

        /// <summary>
        /// client/server socket(existing connection)
        /// </summary>
        internal ChannelSecureSocket(SecureChannel channel)
        {
            // An existing channel already carries its session, so a socket built this way is
            // usable without calling Connect.
            _session = channel.Session;
            _channel = channel;
        }

        #region INetworkSocket Members

        public virtual int Available
        {
            get
            {
                // Loops until buffered data appears. When nothing is buffered but the channel is
                // still connected and the session has input pending, it resets the channel
                // timeout, processes that input, and checks again. It returns 0 as soon as the
                // channel leaves Connected or the session has nothing left to process.
                while (true)
                {
                    int bytes = _channel.Available;
                    if (bytes > 0)
                    {
                        return bytes;
                    }

                    if (_channel.ChannelState != SecureChannelState.Connected)
                    {
                        return 0;
                    }
                    if (!_session.HasDataToProcess)
                    {
                        return 0;
                    }

                    _channel.ResetTimeout();
                    _channel.ProcessIfAvailable(false);
                }
            }
        }

        public virtual bool Connected
        {
            get
            {
                if (_channel == null)
                {
                    return false;
                }
                // Buffered data counts as connected even after the channel state has left
                // Connected, so unread bytes can still be drained.
                if (Available > 0)
                {
                    return true;
                }
                return _channel.ChannelState == SecureChannelState.Connected;
            }
        }

        public virtual INetworkSocketFactory Factory
        {
            get
            {
                return _session.ToSocketFactory();
            }
        }

        public virtual EndPoint LocalEndPoint
        {
            get
            {
                return null;
            }
        }

        public virtual EndPoint RemoteEndPoint
        {
            get
            {
                return null;
            }
        }

        public virtual int Timeout
        {
            get
            {
                return _session.Timeout;
            }
            set
            {
            }
        }

        public virtual INetworkSocket Accept()
        {
            throw new NotSupportedException("The method or operation is not implemented.");
        }

        public virtual IAsyncResult BeginAccept(AsyncCallback callback, object state)
        {
            throw new NotSupportedException("The method or operation is not implemented.");
        }

        public virtual IAsyncResult BeginConnect(EndPoint remoteEP, AsyncCallback callback, object state)
        {
            // The endpoint type is checked before the operation starts, so a wrong type fails here
            // rather than at EndConnect.
            if (!(remoteEP is IPEndPoint))
            {
                throw new ArgumentException("Only IPEndPoint is supported at the moment.");
            }
            // The endpoint is packed into an argument array that matches the Connect(EndPoint)
            // signature AsyncResultEx invokes.
            var asyncResult = new AsyncResultEx(this, ConnectEndPoint, callback, state, new object[] { remoteEP });
            asyncResult.Start();
            return asyncResult;
        }

        public virtual IAsyncResult BeginConnect(string serverName, int serverPort, AsyncCallback callback, object state)
        {
            var asyncResult = new AsyncResultEx(this, ConnectHostPort, callback, state, new object[] { serverName, serverPort });
            asyncResult.Start();
            return asyncResult;
        }

        public virtual IAsyncResult BeginListen(INetworkSocket controlSocket, AsyncCallback callback, object state)
        {
            throw new NotSupportedException("The method or operation is not implemented.");
        }

        public virtual IAsyncResult BeginReceive(byte[] buffer, int offset, int count, SocketFlags socketFlags, AsyncCallback callback, object state)
        {
            throw new NotSupportedException("The method or operation is not implemented.");
        }

        public virtual IAsyncResult BeginSend(byte[] buffer, int offset, int count, SocketFlags socketFlags, AsyncCallback callback, object state)
        {
            throw new NotSupportedException("The method or operation is not supported.");
        }

        public virtual void Close()
        {
            if (_channel != null)
            {
                _channel.Close();
            }
        }

        public virtual void Connect(EndPoint remoteEP)
        {
            var ep = remoteEP as IPEndPoint;
            if (ep == null)
            {
                throw new ArgumentException("Only IPEndPoint is supported at the moment.");
            }

            // The channel is assigned only after the tunnel opens. If OpenTcpIpTunnel throws,
            // _channel keeps its previous value.
            _channel = _session.OpenTcpIpTunnel(ep);
        }

        public virtual void Connect(string serverName, int serverPort)
        {
            _channel = _session.OpenTcpIpTunnel(serverName, serverPort);
        }

        public virtual INetworkSocket EndAccept(IAsyncResult asyncResult)
        {
            throw new NotSupportedException("The method or operation is not implemented.");
        }

        public virtual void EndConnect(IAsyncResult asyncResult)
        {
            // ConnectEndPoint is passed even for calls started with the name/port overload; Finish
            // receives it along with the result object.
            Finish(this, asyncResult, ConnectEndPoint);
        }

        public virtual EndPoint EndListen(IAsyncResult asyncResult)
        {
            throw new NotSupportedException("The method or operation is not implemented.");
        }

        public virtual int EndReceive(IAsyncResult asyncResult)
        {
            throw new NotSupportedException("The method or operation is not implemented.");
        }

        public virtual int EndSend(IAsyncResult asyncResult)
        {
            throw new NotSupportedException("The method or operation is not supported.");
        }

        private static void Finish(object owner, IAsyncResult asyncResult, MethodInfo method)
        {
            // The result is cast to AsyncResultEx, so it must be one returned by BeginConnect. Its
            // Finish outcome is treated as a failure only when it is an Exception.
            var ar = asyncResult as AsyncResultEx;
            var e = ar.Finish(owner, method) as Exception;
            if (e != null)
            {
                // An SshException keeps its reason and remote flag in the new exception. Any other
                // exception becomes DisconnectByApplication with remote set to false. In both
                // cases the original is kept as the inner exception.
                var sshEx = e as SshException;
                if (sshEx != null)
                {
                    throw new SshException(sshEx.Reason, sshEx.Remote, e.Message, e);
                }

                throw new SshException(DisconnectReason.DisconnectByApplication, false, e.Message, e);
            }
        }

        public virtual SocketState GetConnectionState()
        {
            if (_channel == null)
            {
                return SocketState.Closed;
            }

            // Both buffered data and a connected channel map to WaitingToSend. Anything else,
            // including having no channel, maps to Closed.
            if (_channel.Available > 0)
            {
                return SocketState.WaitingToSend;
            }
            if (_channel.ChannelState == SecureChannelState.Connected)
            {
                return SocketState.WaitingToSend;
            }
            return SocketState.Closed;
        }

        public virtual EndPoint Listen(INetworkSocket controlSocket)
        {
            throw new NotSupportedException("The method or operation is not implemented.");
        }

        public virtual bool Poll(int microSeconds, SelectMode mode)
        {
            // Delegates straight to the channel, so a channel must already exist from Connect or
            // the constructor.
            return _channel.Poll(microSeconds, mode);
        }

        public virtual int Receive(byte[] buffer, int offset, int count, SocketFlags socketFlags)
        {
            if (_channel == null)
            {
                throw new InvalidOperationException("Socket is not connected.");
            }
            return _channel.Receive(buffer, offset, count);
        }

        public virtual int Send(byte[] buffer, int offset, int count, SocketFlags socketFlags)
        {
            if (_channel == null)
            {
                throw new InvalidOperationException("Socket is not connected.");
            }
            return _channel.Send(buffer, offset, count);
        }

        public virtual void Shutdown(SocketShutdown how)
        {
        }

        #endregion

        /// <summary>
        /// Looks up the public Connect overloads by exact parameter types, which must match the
        /// argument arrays built in the BeginConnect methods.
        /// </summary>
        static ChannelSecureSocket()
        {
            ConnectEndPoint = typeof(ChannelSecureSocket).GetMethod("Connect", new[] { typeof(EndPoint) });
            ConnectHostPort = typeof(ChannelSecureSocket).GetMethod("Connect", new[] { typeof(String), typeof(int) });
        }
    }
}
