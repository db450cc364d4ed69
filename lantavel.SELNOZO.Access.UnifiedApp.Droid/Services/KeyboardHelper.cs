/*
 * Hides or shows the soft keyboard for MainActivity.Instance through the system
 * InputMethodManager, and reports whether a hardware keyboard is exposed. Both keyboard calls do
 * nothing when the input method service cannot be obtained.
 */
using Android.App;
using Android.Content;
using Android.Views.InputMethods;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using Xamarin.Essentials;

[assembly: Xamarin.Forms.Dependency(typeof(lantavel.SELNOZO.Access.UnifiedApp.Droid.Services.KeyboardHelper))]
namespace lantavel.SELNOZO.Access.UnifiedApp.Droid.Services
{
    public class KeyboardHelper : IKeyboardHelper
    {
        public void HideKeyboard()
        {
            var context = Application.Context;
            var inputMethodManager = context.GetSystemService(Context.InputMethodService) as InputMethodManager;

            if (inputMethodManager != null)
            {
                var activity = MainActivity.Instance;
                // With no focused view, the token is null and that null is passed on to the hide
                // call.
                var token = activity.CurrentFocus?.WindowToken;
                inputMethodManager.HideSoftInputFromWindow(token, HideSoftInputFlags.None);

                // Clearing focus from the decor view drops the focus from the current input field
                // after the keyboard is hidden.
                activity.Window.DecorView.ClearFocus();
            }
        }

        public void ShowKeyboard()
        {
            var context = Application.Context;
            var inputMethodManager = context.GetSystemService(Context.InputMethodService) as InputMethodManager;
            if (inputMethodManager != null)
            {
                var activity = MainActivity.Instance;
                var view = activity.CurrentFocus;
                // A focused view gets the keyboard directly; without one, the call falls back to
                // toggling the input method.
                if (view != null)
                    inputMethodManager.ShowSoftInput(view, ShowFlags.Forced);
                else
                    inputMethodManager.ToggleSoftInput(ShowFlags.Forced, HideSoftInputFlags.None);
            }
        }

        public bool IsHardwareKeyboardAttached()
        {
            // HardKeyboardHidden.No means a physical keyboard is currently exposed.
            if (MainActivity.Instance.Resources.Configuration.HardKeyboardHidden == Android.Content.Res.HardKeyboardHidden.No)
            {
                return true;
            }
            return false;
        }
    }
}
