/*
 * Scoped mutual exclusion: Protector holds a lock object, and each read of its Protect property
 * enters that lock through a new Protect, which releases it when disposed, so callers wrap the
 * read in a using block. Protectors built from the same object, or copied from one another, share
 * one lock.
 */
using System;

namespace PWDiagnosisScanManager.Util
{
    /// <summary>
    /// プロテクタークラス
    /// </summary>
    public class Protect : IDisposable
    {
        #region メンバ変数
        private Object mMonitor; //排他制御用オブジェクト
        #endregion

        #region コンストラクタ
        /// <summary>
        /// コンストラクタ
        /// </summary>
        internal Protect(Object monitor)
        {
            mMonitor = monitor;
            System.Threading.Monitor.Enter(mMonitor);
        }
        #endregion

        #region IDisposable メンバ
        void IDisposable.Dispose()
        {
            if (mMonitor != null)
            {
                System.Threading.Monitor.Exit(mMonitor);
                // Clearing the field makes a second Dispose do nothing instead of exiting the lock
                // twice.
                mMonitor = null;
            }
        }
        #endregion

    }

    /// <summary>
    /// プロテクター用ファクトリクラス
    /// </summary>
    public class Protector
    {
        #region メンバ変数
        private Object mMonitor; //排他制御用オブジェクト
        #endregion

        #region プロパティ
        /// <summary>
        /// 排他制御を開始したプロテクターを返す
        /// </summary>
        public Protect Protect
        {
            get
            {
                // Each read enters the lock again, and the lock stays held until the returned
                // object is disposed.
                return new Protect(mMonitor);
            }
        }

        #endregion

        #region コンストラクタ
        /// <summary>
        /// デフォルトコンストラクタ
        /// </summary>
        public Protector()
        {
            mMonitor = new Object();
        }

        /// <summary>
        /// コンストラクタ
        /// </summary>
        public Protector(Object o)
        {
            mMonitor = o;
        }


        /// <summary>
        /// コピーコンストラクタ
        /// </summary>
        public Protector(Protector other)
        {
            mMonitor = other.mMonitor;
        }
        #endregion

    }
}
