/*
 * A Xamarin.Forms page that builds its compiled XAML content and, each time it appears, passes
 * that event on to its DownloadUpdateViewModel binding context.
 */
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.DownloadUpdatePage;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.DownloadUpdatePage
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class DownloadUpdateView : ContentPage
    {
        #region constructor

        public DownloadUpdateView()
        {
            InitializeComponent();
        }

        #endregion

        #region override

        /// <summary>
        /// Assumes BindingContext already holds a DownloadUpdateViewModel; with any other value the
        /// "as" cast yields null and calling OnAppear throws.
        /// </summary>
        protected override void OnAppearing()
        {
            base.OnAppearing();

            (BindingContext as DownloadUpdateViewModel).OnAppear();
        }

        #endregion
    }
}
