/*
 * Code-behind for a reusable view whose layout is defined in its compiled XAML markup.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.Base
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class PinEntryView : ContentView
    {
        public PinEntryView()
        {
            // Builds the elements declared in XAML; named ones stay null until this runs.
            InitializeComponent();
        }
    }
}
