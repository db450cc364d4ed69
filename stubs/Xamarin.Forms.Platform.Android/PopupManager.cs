// Stand-in for Xamarin.Forms.Platform.Android's PopupManager: Page.DisplayAlert / DisplayActionSheet become
// Android AlertDialogs on the current activity (a host sees them in AndroidHost.Dialogs).
using System.Collections.Generic;
using System.Linq;
using Android.Content;
using Android.Runtime;
using Xamarin.Forms.Internals;
using AlertDialog = Android.App.AlertDialog;

namespace Xamarin.Forms.Platform.Android
{
    internal static class PopupManager
    {
        private static readonly object s_subscriber = new object();

        /// <summary>
        /// This stub makes one process-wide subscription and shows each dialog on the current
        /// activity; Xamarin.Forms subscribes per activity and skips pages not shown in it.
        /// </summary>
        public static void Subscribe()
        {
            MessagingCenter.Subscribe<Page, AlertArguments>(s_subscriber, Page.AlertSignalName, (sender, args) =>
            {
                var builder = new AlertDialog.Builder(CurrentContext()).SetTitle(args.Title).SetMessage(args.Message);
                if (args.Accept != null) builder.SetPositiveButton(args.Accept, (s, e) => args.SetResult(true));
                builder.SetNegativeButton(args.Cancel, (s, e) => args.SetResult(false));
                builder.SetOnDismissListener(new DismissListener(() => args.SetResult(false)));
                builder.Show();
            });

            MessagingCenter.Subscribe<Page, ActionSheetArguments>(s_subscriber, Page.ActionSheetSignalName, (sender, args) =>
            {
                var items = new List<string>();
                if (args.Destruction != null) items.Add(args.Destruction);
                items.AddRange(args.Buttons ?? Enumerable.Empty<string>());
                var texts = items.ToArray();
                var builder = new AlertDialog.Builder(CurrentContext()).SetTitle(args.Title)
                    .SetItems(texts, (s, e) => args.SetResult(texts[e.Which]));
                if (args.Cancel != null) builder.SetNegativeButton(args.Cancel, (s, e) => args.SetResult(args.Cancel));
                builder.SetOnDismissListener(new DismissListener(() => args.SetResult(null)));
                builder.Show();
            });
        }

        private static Context CurrentContext() => (Context)AndroidHost.CurrentActivity ?? Forms.Context;

        private sealed class DismissListener : Java.Lang.Object, IDialogInterfaceOnDismissListener
        {
            private readonly System.Action _action;
            public DismissListener(System.Action action) { _action = action; }
            public void OnDismiss(IDialogInterface dialog) => _action();
        }
    }
}
