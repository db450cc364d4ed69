using lantavel.SELNOZO.Access.UnifiedApp.Services;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.InfoModeResultPage
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class InfoModeResultsView : ContentPage
    {

    }
}
