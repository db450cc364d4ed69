/*
 * Error page that keeps the exception from its constructor and hands it to its view model each
 * time the page appears.
 */
using System;
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.ErrorPage;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.ErrorPage
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ErrorView : ContentPage
    {
        private Exception _ex;

        public ErrorView(Exception exception)
        {
            InitializeComponent();
            _ex = exception;
        }

        /// <summary>
        /// Requires the binding context to be an ErrorViewModel, because any other value makes the
        /// cast null and the call throw.
        /// </summary>
        protected override void OnAppearing()
        {
            base.OnAppearing();

            (BindingContext as ErrorViewModel).OnAppearing(_ex);
        }
    }
}
