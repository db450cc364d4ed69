/*
 * Generic base that keeps one shared T per closed generic type, built directly with new T() inside
 * a static lock by whichever of Instance or Init runs first. Unlike the lazy variant, Init
 * constructs the object at once, so a throwing constructor is caught there and
 * FinishedInitialization receives false. Monitor locks are reentrant, so a thread holding the lock
 * through LockInstance can still read Instance, while other threads block until UnlockInstance.
 */
using System;
using System.Threading;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public abstract class Singleton<T> where T: new()
    {
        
        private static readonly object instanceLock = new object();
        private static T _instance = default(T);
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
                        _instance = new T();
                    }
                    IsLocked = wasLocked;
                }
                return _instance;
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
                        _instance = new T();
                    }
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
