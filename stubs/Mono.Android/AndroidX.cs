// Stand-in for the AndroidX bindings (AppCompat, Core) the app calls.
using System;
using Android.Runtime;
using Android.Content;

namespace AndroidX.AppCompat.App
{
    public class AppCompatActivity : Android.App.Activity
    {
        public AppCompatActivity() { }

        public AppCompatActivity(IntPtr handle, JniHandleOwnership transfer) : base(handle, transfer) { }
    }

    public class AlertDialog : Android.App.AlertDialog
    {
        protected internal AlertDialog(Context context) : base(context) { }

        public new class Builder : Android.App.AlertDialog.Builder
        {
            public Builder(Context context) : base(context) { }

            public new Builder SetTitle(string title) { base.SetTitle(title); return this; }
            public new Builder SetMessage(string message) { base.SetMessage(message); return this; }
            public new Builder SetPositiveButton(string text, EventHandler<DialogClickEventArgs> handler) { base.SetPositiveButton(text, handler); return this; }
            public new Builder SetNegativeButton(string text, EventHandler<DialogClickEventArgs> handler) { base.SetNegativeButton(text, handler); return this; }
            public new Builder SetOnDismissListener(IDialogInterfaceOnDismissListener listener) { base.SetOnDismissListener(listener); return this; }

            protected override Android.App.AlertDialog NewDialog() => new AlertDialog(Context);

            public new AlertDialog Create() => (AlertDialog)base.Create();
            public new AlertDialog Show() => (AlertDialog)base.Show();
        }
    }
}

namespace AndroidX.Core.Content
{
    public class FileProvider : Java.Lang.Object
    {
        /// <summary>A content: uri under <paramref name="authority"/> for a file the app shares.</summary>
        public static Android.Net.Uri GetUriForFile(Context context, string authority, Java.IO.File file)
        {
            // Only the authority is checked here, and it is matched against the host's list
            // instead of the manifest. AndroidX's FileProvider also throws when the file lies
            // outside every root named in the provider's paths XML, and it builds the path from
            // those roots.
            if (!AndroidHost.FileProviderAuthorities.Contains(authority))
                throw new ArgumentException("Couldn't find meta-data for provider with authority " + authority);
            return Android.Net.Uri.Content(authority, file);
        }
    }
}

namespace AndroidX.Core.View
{
    // The app names this namespace in a `using` line only.
    public static class ViewCompat { }
}
