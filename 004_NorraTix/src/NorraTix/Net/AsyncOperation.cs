using System;
using System.Reflection;
using System.Threading;

namespace NorraTix.Net
{
	/// <summary>
	/// One asynchronous call of an Ftp or FtpWebRequest method in the Begin/End pattern. The method
	/// runs on a pool thread and the callback runs there once it has returned. WaitForResult waits
	/// for the end and hands back the method's return value, or the exception it threw (returned,
	/// not thrown). One End method serves several Begin overloads, so the method named at the end
	/// only has to have the name and return type of the one begun.
	/// </summary>
	internal class AsyncOperation : IAsyncResult
	{
		private readonly object owner;
		private readonly MethodInfo method;
		private readonly AsyncCallback callback;
		private readonly object state;
		private readonly object[] args;
		private readonly ManualResetEvent done = new ManualResetEvent(false);
		private volatile bool completed;
		private bool ended;
		private object result;
		private Thread worker;

		public AsyncOperation(object owner, MethodInfo method, AsyncCallback callback, object state, object[] args)
		{
			if (method == null)
				throw new ArgumentNullException("method", string.Format(ErrorMessages.NonExistentMethod, "(null)"));
			this.owner = owner;
			this.method = method;
			this.callback = callback;
			this.state = state;
			this.args = args;
		}

		public void Start()
		{
			ThreadPool.QueueUserWorkItem(Run);
		}

		private void Run(object unused)
		{
			worker = Thread.CurrentThread;
			try
			{
				result = method.Invoke(owner, args);
			}
			catch (TargetInvocationException x)
			{
				result = x.InnerException ?? x;
			}
			catch (Exception x)
			{
				result = x;
			}
			completed = true;
			done.Set();
			if (callback != null)
				callback(this);
		}

		/// <summary>
		/// True while the call runs on the current thread, so that the object it works on lets it
		/// through while other callers wait for it.
		/// </summary>
		internal bool IsRunningOnCurrentThread
		{
			get { return !completed && worker == Thread.CurrentThread; }
		}

		public object WaitForResult(object owner, MethodInfo method)
		{
			if (owner != this.owner || method == null || method.Name != this.method.Name || method.ReturnType != this.method.ReturnType)
				throw new ArgumentException(string.Format(ErrorMessages.InconsistentAsyncMethods, method == null ? this.method.Name : method.Name), "asyncResult");
			lock (done)
			{
				if (ended)
					throw new InvalidOperationException(string.Format(ErrorMessages.EndCalledOnce, this.method.Name));
				ended = true;
			}
			done.WaitOne();
			return result;
		}

		public object AsyncState
		{
			get { return state; }
		}

		public WaitHandle AsyncWaitHandle
		{
			get { return done; }
		}

		public bool CompletedSynchronously
		{
			get { return false; }
		}

		public bool IsCompleted
		{
			get { return completed; }
		}
	}
}
