/*
 * Provides a machine-wide lock shared across processes: the constructor blocks until it owns a
 * named global mutex, and Dispose releases it, so it belongs in a using block.
 */
using System;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Threading;

namespace Evsator.Application.Framework
{
    public class GlobalLock : IDisposable
    {
        private readonly Mutex mutex;

        public GlobalLock(string lockId)
        {
            // Colons and backslashes are removed, so a lockId of C:\data gives the name
            // Global\Cdata.
            var name = string.Concat(@"Global\", lockId.Replace(":", "").Replace(@"\", ""));
            bool createdNew;
            var mutexSecurity = new MutexSecurity();
            mutexSecurity.AddAccessRule(new MutexAccessRule(new SecurityIdentifier(WellKnownSidType.WorldSid, null), MutexRights.FullControl, AccessControlType.Allow));
            mutex = new Mutex(true, name, out createdNew, mutexSecurity);
            if (!createdNew)
            {
                try
                {
                    mutex.WaitOne();
                }
                catch (AbandonedMutexException)
                {
                    // The calling thread still acquires ownership in this case.
                }
            }
        }

        public void Dispose()
        {
            if (mutex != null)
            {
                mutex.ReleaseMutex();
                using (mutex)
                {
                }
            }
        }
    }
}
