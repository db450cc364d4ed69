/*
 * Code-behind for a StackLayout whose child views are declared in its paired XAML, compiled at
 * build time.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.Base.EnrichmentDataTemplates
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class PersonalizationDataTemplate : StackLayout
    {
        public PersonalizationDataTemplate()
        {
            // Loads the XAML-declared children; named elements stay null until this runs.
            InitializeComponent();
        }
    }
}
