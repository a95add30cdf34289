using System;
using System.Threading;

namespace PWDiagnosisScanComponent.Util
{
    /// <summary>
    /// Implementation of a protector for thread safety access
    /// </summary>
    public class Protect : IDisposable
    {
        /// <summary>
        /// Null after disposal, so a second Dispose does not exit the monitor twice.
        /// </summary>
        private Object mMonitor;

        internal Protect(Object monitor)
        {
            mMonitor = monitor;
            // The lock is taken in the constructor and held until Dispose, so use it only inside a
            // using block on the same thread.
            Monitor.Enter(mMonitor);
        }

        #region IDisposable Members

        void IDisposable.Dispose()
        {
            if (mMonitor != null)
            {
                Monitor.Exit(mMonitor);
                mMonitor = null;
            }
        }

        #endregion
    }

    /// <summary>
    /// Gives instances of Protect which lock a shared monitor object.
    /// The monitor object can also be provided by the caller.
    /// </summary>
    public class Protector
    {
        public Protector()
        {
            mMonitor = new Object();
        }

        public Protector(Object o)
        {
            mMonitor = o;
        }

        /// <summary>
        /// Shares the other protector's monitor, so both lock the same object.
        /// </summary>
        public Protector(Protector other)
        {
            mMonitor = other.mMonitor;
        }

        /// <summary>
        /// Every read of this property acquires the lock and returns a new Protect that must be
        /// disposed.
        /// </summary>
        public Protect Protect
        {
            get { return new Protect(mMonitor); }
        }

        private Object mMonitor;
    }
}
