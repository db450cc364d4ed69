/*
 * Generic base that hands out one shared T per closed generic type, created through Lazy<T>.
 * Instance and Init create the Lazy under a static lock, but T itself is only built on the first
 * Value read, outside that lock. LockInstance and UnlockInstance hold the same lock across calls
 * and must be paired on one thread, since Monitor.Exit from another thread throws.
 */
using System;
using System.Threading;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public abstract class LazySingleton<T> where T: new()
    {
        
        private static readonly object instanceLock = new object();
        private static Lazy<T> _instance = default(Lazy<T>);
        internal static bool IsLocked { get; set; }
        public static Action<bool> FinishedInitialization = null;

        public static T Instance
        {
            get
            {
                lock (instanceLock)
                {
                    bool wasLocked = IsLocked;
                    IsLocked = true;

                    if (_instance == null)
                    {
                        _instance = new Lazy<T>(() => new T());
                    }
                    IsLocked = wasLocked;
                }
                return _instance.Value;
            }
        }

        internal static void Init()
        {
            try
            {
                lock (instanceLock)
                {
                    if (_instance == null)
                    {
                        _instance = new Lazy<T>(() => new T());
                    }
                    // Because Lazy defers construction, this reports true before any T exists; a
                    // throwing T constructor surfaces on the first Instance read, not here.
                    FinishedInitialization?.Invoke(true);
                }
            }
            catch
            {
                FinishedInitialization?.Invoke(false);
            }
        }

        internal void LockInstance()
        {
            Monitor.Enter(instanceLock);
            IsLocked = true;
        }

        internal void UnlockInstance()
        {
            IsLocked = false;
            Monitor.Exit(instanceLock);
        }
    }
}
