/*
 * Starts the loading view model's appearing logic once the platform attaches a renderer to this
 * page, passing the soft-login flag given at construction.
 */
using System.Runtime.CompilerServices;
using System.Diagnostics.CodeAnalysis;
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.LoadingPage;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Xamarin.Forms.PlatformConfiguration.iOSSpecific;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.LoadingPage
{
    public partial class LoadingView : ContentPage
    {
        /// <summary>
        /// Kept so the flag, true by default, is still available when the renderer change arrives.
        /// </summary>
        private bool _softlogin;

        public LoadingView(bool softLogin = true)
        {
            InitializeComponent();
            _softlogin = softLogin;
        }

        protected override void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            base.OnPropertyChanged(propertyName);
            // Fires on renderer changes rather than in OnAppearing.
            if (propertyName == "Renderer")
            {
                (this.BindingContext as LoadingViewModel).OnAppearing(_softlogin);
            }
        }
    }
}
