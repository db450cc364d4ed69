using System;
using System.Windows.Input;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.ViewModels.SettingsPage
{
    public class FaqItemViewModel : BindableBase
    {
        //================================
        #region Private Fields

        private string _title;
        /// <summary>
        /// Raw answer HTML, kept so that Body can be rebuilt from it after each navigation.
        /// </summary>
        private string _html;
        private HtmlWebViewSource _body;
        #endregion

        //================================
        #region Properties
        public string Title
        {
            get => _title;
            set
            {
                _title = value;
                this.OnPropertyChanged(nameof(Title));
            }
        }

        public HtmlWebViewSource Body
        {
            get => _body;
            set
            {
                _body = value;
                this.OnPropertyChanged(nameof(Body));
            }
        }

        #endregion

        //================================
        #region Commands

        public ICommand NavigatingCommand => new Command<WebNavigatingEventArgs>(OnNavigatingTapped);

        #endregion

        //================================
        #region Constructors

        public FaqItemViewModel(string title, string body)
        {
            // The constructor sets the fields directly, so no PropertyChanged events fire during
            // construction.
            _title = title;
            _html = body;

            _body = new HtmlWebViewSource()
            {
                Html = body
            };
        }

        #endregion

        //================================
        #region Methods

       
        private async void OnNavigatingTapped(WebNavigatingEventArgs e)
        {
            Singleton<Logger>.Instance.Info("FaqItemViewModel.OnNavigatingTapped : launched for Url: " + e.Url);

            try
            {
                if (e.Url.StartsWith("file://"))
                    return;

                var body = _html;

                // Assigning a new source through the Body setter raises PropertyChanged, so
                // bindings receive the original answer again.
                Body = new HtmlWebViewSource()
                {
                    Html = body
                };

                if (e.Url.StartsWith("app://"))
                {
                    var content = Routing.GetOrCreateContent(e.Url.Replace("app://", ""));

                    if (content != null)
                    {
                        var page = content as ContentPage;

                        var navigation = Application.Current.MainPage.Navigation;
                        var topPage = navigation.NavigationStack[navigation.NavigationStack.Count - 1];

                        if (topPage.GetType() != page.GetType())
                        {
                            await navigation.PushAsync(page);
                        }
                    }
                }
            }

            catch (Exception x)
            {
                Singleton<Logger>.Instance.Error("FaqItemViewModel.OnNavigatingTapped : " + e.Url + " - " + x.Message);
            }
        }

        #endregion
    }
}
