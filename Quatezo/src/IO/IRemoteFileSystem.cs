/*
 * Connection members for file systems reached through a server and port: connecting,
 * authenticating, disconnecting, and reporting server, port, user, state and state changes. It
 * extends IDisposable.
 */
using System;

namespace Quatezo.IO
{
	public interface IRemoteFileSystem: IDisposable
	{
		bool IsConnected { get; }
		bool IsBusy { get; }

		void Connect(string server, int port);
		void Connect(object[] parameters);

		void Disconnect();

		void Authenticate(String userName, String password);
		void Authenticate(object[] parameters);

		object[] GetConnectionParameters();
		object[] GetAuthenticationParameters();

		string Server { get; }
		int Port { get; }
		string UserName { get; }
		RemoteFileSystemState State { get; }
		RemoteServerOs ServerOs { get; set; }

		event RemoteFileSystemStateChangedEventHandler StateChanged;
	}
}
