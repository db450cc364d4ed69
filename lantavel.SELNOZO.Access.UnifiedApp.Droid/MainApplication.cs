/*
 * Android Application subclass marked non-debuggable; its (IntPtr, JniHandleOwnership) constructor
 * lets the runtime wrap the Java-created instance.
 */
using System;
using Android.App;
using Android.Runtime;

namespace lantavel.SELNOZO.Access.UnifiedApp.Droid
{
    [Application(Debuggable = false)]
    public class MainApplication : Application
    {
        public MainApplication(IntPtr handle, JniHandleOwnership transer)
          : base(handle, transer)
        {
        }
    }
}
