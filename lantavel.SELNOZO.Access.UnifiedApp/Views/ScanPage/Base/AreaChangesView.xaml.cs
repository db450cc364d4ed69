using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.ScanPage.Base
{
    /// <summary>
    /// View class of AreaChangesView.
    /// </summary>
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class AreaChangesView : Xamarin.Forms.ContentView
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public AreaChangesView()
        {
            // Builds the XAML tree, creating the AreaChangesViewModel binding context and applying
            // the dialog template; nothing is bound before this.
            InitializeComponent();
        }
    }
}
