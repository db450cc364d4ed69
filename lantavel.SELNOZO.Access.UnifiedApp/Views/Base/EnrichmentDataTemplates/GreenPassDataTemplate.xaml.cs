/*
 * Code-behind for a StackLayout view whose children are defined in compiled XAML markup.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.Base.EnrichmentDataTemplates {
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class GreenPassDataTemplate : StackLayout {
        public GreenPassDataTemplate() {
            // Builds the XAML-declared children; without this call the layout stays empty.
            InitializeComponent();
        }
    }
}
