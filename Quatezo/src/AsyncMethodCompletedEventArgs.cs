using System;

namespace Quatezo
{
    /// <summary>
    /// Provides data for the XxxCompleted events raised after a BeginXxx call has finished. Pass
    /// <see cref="AsyncResult"/> to the matching EndXxx method to get the result or the error.
    /// </summary>
    public class AsyncMethodCompletedEventArgs : EventArgs
    {
        private readonly IAsyncResult _asyncResult;

        public AsyncMethodCompletedEventArgs(IAsyncResult asyncResult)
        {
            _asyncResult = asyncResult;
        }

        /// <summary>
        /// The result of the finished call; its AsyncState is the state object given to BeginXxx.
        /// </summary>
        public IAsyncResult AsyncResult
        {
            get { return _asyncResult; }
        }
    }
}
