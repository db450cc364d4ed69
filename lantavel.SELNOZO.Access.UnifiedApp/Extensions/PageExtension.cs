/*
 * Switches the app's visible page between the login config views and other pages, doing the
 * Application.Current.MainPage work on the UI thread. LoadConfigPage picks the imager view when
 * manual entry is forced or a hardware scanner is reported, and the camera view otherwise. It then
 * either pushes that view onto the current navigation stack or installs it as a new root.
 * Navigate, LoadPage and PushPage each run at once when already on the main thread; otherwise they
 * queue the same work with Device.BeginInvokeOnMainThread, so callers on other threads return
 * before the page changes. Navigation errors are shown through MessageBoxService with a translated
 * title instead of being thrown.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using lantavel.SELNOZO.Access.UnifiedApp.Views.LoginConfigPage;
using Xamarin.Forms;
using Xamarin.Essentials;

namespace lantavel.SELNOZO.Access.UnifiedApp.Extensions
{
	/// <summary>
	/// Page Extension
	/// </summary>
	internal static class PageExtension
    {
		/// <summary>
		/// LoadConfigPage
		/// (Re)Loads the login config page
		/// </summary>
		internal static void LoadConfigPage(bool forceLoadManualEntry = false, bool pushOntoStack = false)
        {
            if (pushOntoStack)
            {
                // The catch here covers constructing the view. Failures of the push itself are
                // caught inside PushPage, which is async void and so cannot pass them back to this
                // caller.
                try
                {
                    if (forceLoadManualEntry || Singleton<SettingsService>.Instance.IsHardwareScannerAvailable)
                    {
                        new ImagerLoginConfigView().PushPage();
                    }
                    else
                    {
                        new CameraLoginConfigView().PushPage();
                    }
                }
                catch (System.Exception ex)
                {

                    MessageBoxService.DisplayMessage("Error".Translate(), ex.Message);
                }
                return;
            }

            // Without pushOntoStack, the chosen view replaces the whole main page inside a new
            // NavigationPage, so the previous back stack is dropped.
            if (forceLoadManualEntry || Singleton<SettingsService>.Instance.IsHardwareScannerAvailable)
            {
                new ImagerLoginConfigView().Navigate();
                return;
            }
            new CameraLoginConfigView().Navigate();
        }

		/// <summary>
		/// Navigate
		/// </summary>
		/// <param name="page">page to navigate to</param>
		internal static void Navigate(this Page page)
        {
            if (MainThread.IsMainThread)
            {
                // Wrapping the page in a NavigationPage gives it a navigation stack, which
                // PushPage and PopLastPageAsync later reach through MainPage.
                Application.Current.MainPage = new NavigationPage(page);
                return;
            }

            Device.BeginInvokeOnMainThread(() =>
            {
                Application.Current.MainPage = new NavigationPage(page);
            });
        }

		/// <summary>
		/// Loads <see cref="Page"/> as MainPage without <see cref="NavigationPage"/>
		/// </summary>
		/// <param name="page"><see cref="Page"/> to load</param>
		internal static void LoadPage(this Page page)
        {
            if (MainThread.IsMainThread)
            {
                Application.Current.MainPage = page;
                return;
            }
            Device.BeginInvokeOnMainThread(() =>
            {
                Application.Current.MainPage = page;
            });
        }

		/// <summary>
		/// PushPage
		/// </summary>
		/// <param name="page">page to push onto the navigation stack</param>
		internal static async void PushPage(this Page page)
        {
            if (MainThread.IsMainThread)
            {
                try
                {
                    // Passing false means the new page appears without a transition animation.
                    await Application.Current.MainPage.Navigation.PushAsync(page, false);
                }
                catch (System.Exception ex)
                {
                    MessageBoxService.DisplayMessage("Error".Translate(), ex.Message);
                }
                return;
            }

            Device.BeginInvokeOnMainThread(async () =>
            {
                try
                {
                    await Application.Current.MainPage.Navigation.PushAsync(page, false);
                }
                catch (System.Exception ex)
                {
                    MessageBoxService.DisplayMessage("Error".Translate(), ex.Message);
                }
            });
        }

        internal static bool IsModal(this Page page)
        {
            try
            {
                if (page == null || page.Navigation == null || page.Navigation.ModalStack == null)
                {
                    return false;
                }

                // Pages are matched by reference against each modal stack entry, so a page that is
                // only on the regular navigation stack gives false.
                for (int i = 0; i < page.Navigation.ModalStack.Count; i++)
                {
                    if (page == page.Navigation.ModalStack[i])
                    {
                        return true;
                    }
                }

                return false;
            }
            catch (System.Exception)
            {
                // Any exception while reading the navigation state is treated as not modal.
                return false;
            }
        }

		/// <summary>
		/// PopLastPageAsync
		/// </summary>
		internal static async void PopLastPageAsync()
        {
            try
            {
                // If MainPage is not a NavigationPage, the as-cast yields null. The resulting
                // NullReferenceException lands in the catch below and is shown as a message. The
                // pop itself is animated.
                await (Application.Current.MainPage as NavigationPage).Navigation.PopAsync(true);
            }
            catch (System.Exception ex)
            {
                MessageBoxService.DisplayMessage("Error".Translate(), ex.Message);
            }
        }
    }
}
