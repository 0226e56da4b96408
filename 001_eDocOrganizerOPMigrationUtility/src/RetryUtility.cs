using System;
using System.Threading;

namespace eDoc.Organizer.OP.Migration.Utility
{
    /// <summary>
    /// Retries a call to the document server that may fail for a moment.
    /// </summary>
    public static class RetryUtility
    {
        /// <summary>
        /// Runs action; when it throws, waits delay seconds and runs it again, at most attempts times in
        /// all. The exception of the last attempt is thrown on.
        /// </summary>
        public static void RetryAction(Action action, int attempts, int delay)
        {
            for (int attempt = 1; ; attempt++)
            {
                try
                {
                    action();
                    return;
                }
                catch (Exception) when (attempt < attempts)
                {
                    Thread.Sleep(TimeSpan.FromSeconds(delay));
                }
            }
        }
    }
}
