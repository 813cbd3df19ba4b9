using System;
using System.Reflection;
using System.Threading;

namespace Quatezo
{
    /// <summary>
    /// Runs one method of an object on a thread-pool thread for the BeginXxx/EndXxx pattern. The
    /// callback runs on that thread once the method has returned; Finish waits for the end and
    /// hands back the method's return value, or the exception it threw (returned, not thrown).
    /// </summary>
    public class AsyncResultEx : IAsyncResult
    {
        private readonly object _owner;
        private readonly MethodInfo _method;
        private readonly AsyncCallback _callback;
        private readonly object _state;
        private readonly object[] _parameters;
        private readonly ManualResetEvent _done = new ManualResetEvent(false);
        private volatile bool _completed;
        private bool _finished;
        private object _result;
        private Thread _worker;

        public AsyncResultEx(object owner, MethodInfo method, AsyncCallback callback, object state, object[] parameters)
        {
            if (method == null)
            {
                throw new ArgumentNullException("method", string.Format(CommonMessages.InvalidAsyncCall, "(null)"));
            }
            _owner = owner;
            _method = method;
            _callback = callback;
            _state = state;
            _parameters = parameters;
        }

        public void Start()
        {
            ThreadPool.QueueUserWorkItem(Run);
        }

        private void Run(object unused)
        {
            _worker = Thread.CurrentThread;
            try
            {
                _result = _method.Invoke(_owner, _parameters);
            }
            catch (TargetInvocationException x)
            {
                _result = x.InnerException ?? x;
            }
            catch (Exception x)
            {
                _result = x;
            }
            _completed = true;
            _done.Set();
            if (_callback != null)
            {
                _callback(this);
            }
        }

        /// <summary>
        /// Waits for the call to end and returns its result, or the exception it raised. It may be
        /// called once, by the object and for a method of the name that the call was started with:
        /// one End method ends every overload of its Begin method.
        /// </summary>
        public object Finish(object owner, MethodBase method)
        {
            if (owner != _owner || method == null || method.Name != _method.Name)
            {
                throw new ArgumentException(string.Format(CommonMessages.InvalidEndCall, method == null ? null : method.Name), "asyncResult");
            }
            lock (_done)
            {
                if (_finished)
                {
                    throw new InvalidOperationException(string.Format(CommonMessages.EndAlreadyCalled, _method.Name));
                }
                _finished = true;
            }
            _done.WaitOne();
            return _result;
        }

        /// <summary>
        /// True while the call runs on the current thread, so that the object it works on can let
        /// it through while other callers wait for the call to end.
        /// </summary>
        public bool IsRunningOnCurrentThread
        {
            get { return !_completed && _worker == Thread.CurrentThread; }
        }

        public object AsyncState
        {
            get { return _state; }
        }

        public WaitHandle AsyncWaitHandle
        {
            get { return _done; }
        }

        public bool CompletedSynchronously
        {
            get { return false; }
        }

        public bool IsCompleted
        {
            get { return _completed; }
        }
    }
}
