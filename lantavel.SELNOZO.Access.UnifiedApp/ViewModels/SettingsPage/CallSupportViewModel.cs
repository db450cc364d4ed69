using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows.Input;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Html;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using lantavel.SELNOZO.Access.UnifiedApp.Views.SettingsPage.Subpages;
using Xamarin.Essentials;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.ViewModels.SettingsPage
{
    public class CallSupportViewModel
    {
        /// <summary>
        /// List of country entries, rebuilt on every SetModelAsync call and read only within that
        /// call.
        /// </summary>
        private List<SelectCountryModel> _list;

        public CallSupportModel Model { get; set; }
        /// <summary>
        /// Each command property builds a new Command every time its getter runs, so each binding
        /// read gets a fresh instance.
        /// </summary>
        public ICommand NavigatingCommand => new Command<WebNavigatingEventArgs>(OnNavigatingTapped);
        public ICommand NavigatedCommand => new Command<WebNavigatedEventArgs>(OnNavigatedTapped);
        public ICommand ReadFaqCommand => new Command(OnReadFaqTapped);
        public ICommand TourCommand => new Command(OnTourTapped);
        public ICommand CallCommand => new Command(OnCallTapped);
        public ICommand ChooseCountryCommand => new Command(OnChooseCountryCommandTapped);
        public CallSupportViewModel()
        {
            Singleton<Logger>.Instance.Info("CallSupportViewModel.ctor : launched");

            Model = new CallSupportModel();

            Singleton<Logger>.Instance.Info("CallSupportViewModel.ctor : finished");
        }

        /// <summary>
        /// The model is reloaded on every appearance, so a changed SelectedSupport takes effect
        /// when this page shows again.
        /// </summary>
        public async void OnAppearing()
        {
            await SetModelAsync();
        }

        private Task SetModelAsync()
        {
            // The lookup runs on a thread-pool thread through Task.Run, and Model's properties are
            // set from that thread.
            return Task.Run(() =>
            {
                Singleton<Logger>.Instance.Info("CallSupportViewModel.SetModelAsync : launched");

                _list = new List<SelectCountryModel>(new PageChooseCountryModel().Items);

                if (_list != null)
                {
                    var selectedIndex = Singleton<SettingsService>.Instance.SelectedSupport;

                    if (!string.IsNullOrEmpty(selectedIndex))
                    {
                        // The stored key is matched by exact string equality against each entry's
                        // SelectedItemIndex. If several entries share the key, the first one wins.
                        var selecteditem = _list.Where(x => x.SelectedItemIndex == selectedIndex);

                        if (selecteditem.Any())
                        {
                            var support = new Support();
                            Model.SelectedItemFlag = selecteditem.First().SelectedItemFlag;
                            Model.SelectedItemTitle = selecteditem.First().SelectedItemTitle;
                            Model.SelectedItemPhone = selecteditem.First().SelectedItemPhone;
                            Model.SelectedItemIndex = selecteditem.First().SelectedItemIndex;
                            // The HTML body comes from Support.GetVarContent, keyed by the same
                            // index that was just copied into the model.
                            Model.HtmlSource = new HtmlWebViewSource() {Html = support.GetVarContent(Model.SelectedItemIndex)};

                        }
                        else
                        {
                            // A stored key with no matching entry falls back to the same
                            // placeholder state as having no key at all.
                            Model.SelectedItemFlag = null;
                            Model.SelectedItemTitle = TranslateExtension.Translate("PleaseChoose");
                            Model.SelectedItemPhone = "-";
                            Model.HtmlSource = "";
                        }
                    }
                    else
                    {
                        Model.SelectedItemFlag = null;
                        Model.SelectedItemTitle = TranslateExtension.Translate("PleaseChoose");
                        Model.SelectedItemPhone = "-";
                        Model.HtmlSource = "";
                    }

                    // "-" is the placeholder phone set above, so either placeholder state disables
                    // calling. A matched entry with an empty phone disables it too.
                    if (string.IsNullOrEmpty(Model.SelectedItemPhone) || Model.SelectedItemPhone == "-")
                    {
                        Model.IsCallSupportEnabled = false;
                    }
                    else
                    {
                        Model.IsCallSupportEnabled = true;
                    }
                }
            });
        }

        /// <summary>
        /// Handles every navigation the web view starts, including links inside the support HTML.
        /// </summary>
        private async void OnNavigatingTapped(WebNavigatingEventArgs e)
        {
            Singleton<Logger>.Instance.Info("CallSupportViewModel.OnNavigatingTapped : launched for Url: " + e.Url);

            try
            {
                if (e.Url.StartsWith("file://"))
                    return;

                var support = new Support();
                // Before the link is acted on, the support HTML for the current entry is rebuilt
                // and assigned to Model.HtmlSource again.
                Model.HtmlSource = new HtmlWebViewSource(){Html = support.GetVarContent(Model.SelectedItemIndex)};

                if (e.Url.StartsWith("app://"))
                {
                    var content = Routing.GetOrCreateContent(e.Url.Replace("app://", ""));

                    if (content != null)
                    {
                        var page = content as ContentPage;

                        var navigation = Application.Current.MainPage.Navigation;
                        // The last entry of the navigation stack is the page on screen. Comparing
                        // types keeps a second page of the same type from being pushed.
                        var topPage = navigation.NavigationStack[navigation.NavigationStack.Count - 1];

                        if (topPage.GetType() != page.GetType())
                        {
                            await navigation.PushAsync(page, false);
                        }
                    }

                    return;
                }

                // Any other scheme is handed to the operating system. TryOpenAsync returns false
                // instead of opening when no app can handle the URL.
                await Launcher.TryOpenAsync(e.Url);
            }

            catch (Exception ex)
            {
                // Failures are only logged, because an async void handler has no caller to report
                // them to.
                Singleton<Logger>.Instance.Error("CallSupportViewModel.OnNavigatingTapped : " + e.Url + " - " + ex.Message);
            }
        }

        private void OnNavigatedTapped(WebNavigatedEventArgs e)
        {
            Singleton<Logger>.Instance.Info("CallSupportViewModel.OnNavigatedTapped : launched for Url: " + e.Url);
        }

        /// <summary>
        /// Pushes the FAQ page without animation. The top-page type check means repeated taps push
        /// at most one FAQ page while it is showing.
        /// </summary>
        private async void OnReadFaqTapped()
        {
            var newPage = new FaqView();
            var navigation = Application.Current.MainPage.Navigation;
            var topPage = navigation.NavigationStack[navigation.NavigationStack.Count - 1];
            if (topPage.GetType() != newPage.GetType())
            {
                await navigation.PushAsync(newPage, false);
            }
        }

        private async void OnTourTapped()
        {
            var newPage = new TourView();
            var navigation = Application.Current.MainPage.Navigation;
            var topPage = navigation.NavigationStack[navigation.NavigationStack.Count - 1];
            if (topPage.GetType() != newPage.GetType())
            {
                await navigation.PushAsync(newPage, false);
            }
        }

        private void OnCallTapped()
        {
            try
            {
                // The dialer opens only while IsCallSupportEnabled is true, a flag that
                // SetModelAsync derives from the phone value.
                if (Model.IsCallSupportEnabled)
                    PhoneDialer.Open(Model.SelectedItemPhone);
            }
            catch (ArgumentNullException)
            {
                // Number was null or white space
            }
            catch (FeatureNotSupportedException)
            {
                // Phone Dialer is not supported on this device
            }
            catch (Exception)
            {
                // Other error has occurred.
            }
        }
   
        private async void OnChooseCountryCommandTapped()
        {
            var newPage = new ChooseCountryView();
            var navigation = Application.Current.MainPage.Navigation;
            var topPage = navigation.NavigationStack[navigation.NavigationStack.Count - 1]; 
            if (topPage.GetType() != newPage.GetType())
            {
                // Unlike the FAQ and tour commands, this push is animated.
                await navigation.PushAsync(newPage);
            }
        }
    }
}
