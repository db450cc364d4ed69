/*
 * Backs a XAML-defined resource dictionary whose markup is compiled at build time.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Styles {
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class TutorialStyles : ResourceDictionary {
        public TutorialStyles() {
            // Fills the dictionary from its XAML; without this call it stays empty.
            InitializeComponent();
        }
    }
}
