/*
 * Points the terms page's web view at a local HTML file chosen by language. The constructor builds
 * the path from the platform base URL, a platform folder and a language folder, then assigns it to
 * WebSource, whose setter raises change notification for the binding.
 */
using System;
using System.IO;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.ViewModels.SettingsPage
{
    public class TermsPageViewModel : BindableBase
    {
        #region Properties

        private WebViewSource webViewSource;
        private View _content;

        public View Content
        {
            get { return _content; }
            set
            {
                _content = value;
                OnPropertyChanged(nameof(Content));
            }
        }

        public WebViewSource WebSource
        {
            get
            {
                return webViewSource;
            }
            set
            {
                webViewSource = value;
                OnPropertyChanged(nameof(WebSource));
            }
        }

        public String Title
        {

            get { return "AGB".Translate(); }
        }

        #endregion
        #region ctor

        public TermsPageViewModel()
        {
            SetWebView();
        }

        #endregion

        #region private methods

        private void SetWebView()
        {
            // Any error while building the path is swallowed, leaving WebSource null.
            try
            {
                Singleton<Logger>.Instance.Info($"{nameof(TermsPageViewModel)}.SetSubView: launched ");


                var baseLanguage = $"{SettingsService.Language}";
                // Any language other than "de" uses the English file.
                baseLanguage = baseLanguage == "de" ? "de" : "en";
                new UrlWebViewSource();
                // E.g. on Android with language "fr", this combines the base URL, "html", "en" and
                // "terms_and_conditions.html"; on iOS the folder is "Assets/html".
                var path = Path.Combine(DependencyService.Get<IBaseUrl>().Get(),(Device.RuntimePlatform == "iOS" ? "Assets/html" : "html"), baseLanguage, "terms_and_conditions.html");
                // The string converts implicitly to a URL web view source.
                WebSource = path;

            }
            catch
            {
            }
        }
        #endregion
    }
}
