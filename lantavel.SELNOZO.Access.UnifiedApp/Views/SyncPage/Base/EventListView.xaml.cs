/*
 * Code-behind for a content view whose layout comes from compiled XAML; it only loads that markup.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Views.Base;
using lantavel.SELNOZO.Access.UnifiedApp.Views.SyncPage.Base;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.SyncPage.Base
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class EventListView : ContentView
    {
        public EventListView()
        {
            // Builds the elements declared in the XAML, so they exist only after this call.
            InitializeComponent();
        }
    }
}
