/*
 * Compiled-XAML Xamarin.Forms page that passes each appearance on to its TutorialViewModel binding
 * context.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.TutorialPage;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.TutorialPage
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class TutorialView : ContentPage
    {
        public TutorialView()
        {
            InitializeComponent();
        }
        /// <summary>
        /// BindingContext must already be a TutorialViewModel here; base handling runs before the
        /// view model's OnAppearing.
        /// </summary>
        protected override void OnAppearing()
        {
            base.OnAppearing();
            (this.BindingContext as TutorialViewModel).OnAppearing();
        }
    }
}
