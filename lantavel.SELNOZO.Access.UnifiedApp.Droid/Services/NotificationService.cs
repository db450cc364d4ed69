/*
 * Shows Android alert dialogs, action sheets and toasts for shared code. Each dialog is built and
 * shown on the main thread, and only when Platform.CurrentActivity exists. Otherwise the call does
 * nothing and its callback is never invoked. Callbacks are wrapped by InvokeOnce before the dialog
 * is created, so the button or item handler and the dismiss listener share one guard and only the
 * first of them reaches the caller.
 */
using Android.App;
using Android.Content;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using System;
using Xamarin.Essentials;
using Xamarin.Forms;

[assembly: Xamarin.Forms.Dependency(typeof(lantavel.SELNOZO.Access.UnifiedApp.Droid.Services.NotificationService))]
namespace lantavel.SELNOZO.Access.UnifiedApp.Droid.Services
{
    public class NotificationService : INotification
    {
        /// <summary>
        /// The callback receives the chosen item's text, or null when the sheet is closed without a
        /// choice. The cancel argument is not used as a button.
        /// </summary>
        public void ShowActionSheet(string title, string cancel, string[] buttons, Action<string> callback)
        {
            callback = InvokeOnce(callback);
            try
            {
                Device.BeginInvokeOnMainThread(() =>
                {
                    if (Platform.CurrentActivity == null)
                    {
                        return;
                    }

                    var dialog = new AlertDialog.Builder(Platform.CurrentActivity);
                    dialog.SetItems(
                        buttons,
                        (sender, args) =>
                        {
                            // args.Which is the index of the tapped item in buttons. For example,
                            // tapping the second entry of {"A","B"} passes "B".
                            callback?.Invoke(buttons[args.Which]);
                        })
                    .SetOnDismissListener(new OnDismissListener(() =>
                    {
                        // Dismissal also follows an item tap. In that case the guard has already
                        // been used, so null reaches the caller only when nothing was chosen.
                        callback?.Invoke(null);
                    }))
                        .SetTitle(title);

                    dialog.Show();
                });
            }
            catch (Exception exc)
            {
            }
        }

        /// <summary>
        /// Shows an informational dialog whose only button closes it, with no callback.
        /// </summary>
        public void ShowPopUp(string title, string message, string ok)
        {
            try
            {
                Device.BeginInvokeOnMainThread(() =>
                {
                    if (Platform.CurrentActivity == null)
                    {
                        return;
                    }

                    var dialog = new AlertDialog.Builder(Platform.CurrentActivity);

                    dialog.SetPositiveButton(ok, delegate (object sender, DialogClickEventArgs args)
                    {
                    });
                    dialog.SetMessage(message);
                    dialog.SetTitle(title);
                    dialog.Show();
                });
            }
            catch (Exception exc)
            {
            }
        }

        /// <summary>
        /// The callback runs once, whether the user taps the button or closes the dialog another
        /// way.
        /// </summary>
        public void ShowPopUp(string title, string message, string ok, Action callback)
        {
            callback = InvokeOnce(callback);
            try
            {
                Device.BeginInvokeOnMainThread(() =>
                {
                    if (Platform.CurrentActivity == null)
                    {
                        return;
                    }

                    var dialog = new AlertDialog.Builder(Platform.CurrentActivity);
                    dialog.SetPositiveButton(ok, delegate (object sender, DialogClickEventArgs args)
                    {
                        callback?.Invoke();
                    })
                    .SetOnDismissListener(new OnDismissListener(() =>
                    {
                        callback?.Invoke();
                    }))
                    .SetMessage(message)
                    .SetTitle(title);

                    dialog.Show();
                });
            }
            catch (Exception exc)
            {
            }
        }

        /// <summary>
        /// The callback receives true for ok, false for cancel and null when the dialog is
        /// dismissed without either button.
        /// </summary>
        public void ShowQuestion(string title, string message, string ok, string cancel, Action<bool?> callback)
        {
            callback = InvokeOnce(callback);
            try
            {
                Device.BeginInvokeOnMainThread(() =>
                {
                    if (Platform.CurrentActivity == null)
                    {
                        return;
                    }

                    var dialog = new AlertDialog.Builder(Platform.CurrentActivity);

                    dialog.SetPositiveButton(
                        ok,
                        delegate (object sender, DialogClickEventArgs args)
                        {
                            callback?.Invoke(true);
                        });

                    dialog.SetNegativeButton(
                        cancel,
                        delegate (object sender, DialogClickEventArgs args)
                        {
                            callback?.Invoke(false);
                        });

                    // This fires after either button as well, but the shared guard drops that
                    // second call.
                    dialog.SetOnDismissListener(new OnDismissListener(() =>
                    {
                        callback?.Invoke(null);
                    }));

                    dialog.SetMessage(message);
                    dialog.SetTitle(title);

                    dialog.Show();
                });
            }
            catch (Exception exc)
            {
            }
        }

        /// <summary>
        /// Does nothing on Android.
        /// </summary>
        public void ShowSnackbar(string message)
        {
        }

        public void ShowToast(string message)
        {
            // Unlike the dialogs, this runs on the caller's thread and uses the current activity
            // without a null check.
            Android.Widget.Toast.MakeText(Platform.CurrentActivity.ApplicationContext, message, Android.Widget.ToastLength.Long).Show();
        }

        /// <summary>
        /// A dialog is dismissed after a button or item is chosen too, so the dismiss listener's
        /// call (null: closed without a choice) only counts when no choice came first.
        /// </summary>
        private static Action<T> InvokeOnce<T>(Action<T> callback)
        {
            // Each wrapper owns its own flag. The first call exchanges 0 for 1, gets 0 back and
            // invokes the callback. Every later call gets 1 back and is skipped.
            var invoked = 0;
            return value =>
            {
                if (System.Threading.Interlocked.Exchange(ref invoked, 1) == 0)
                {
                    callback?.Invoke(value);
                }
            };
        }

        /// <summary>
        /// Non-generic twin for parameterless callbacks, using the same exchange guard.
        /// </summary>
        private static Action InvokeOnce(Action callback)
        {
            var invoked = 0;
            return () =>
            {
                if (System.Threading.Interlocked.Exchange(ref invoked, 1) == 0)
                {
                    callback?.Invoke();
                }
            };
        }

        /// <summary>
        /// Adapts a managed Action to Android's dismiss listener interface. Deriving from
        /// Java.Lang.Object lets it be handed to the Java dialog builder.
        /// </summary>
        private sealed class OnDismissListener : Java.Lang.Object, IDialogInterfaceOnDismissListener
        {
            private readonly Action action;

            public OnDismissListener(Action action)
            {
                this.action = action;
            }

            public void OnDismiss(IDialogInterface dialog)
            {
                this.action.Invoke();
            }
        }
    }
}
