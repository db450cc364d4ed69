/*
 * Stack layout view whose content is declared in its XAML markup, which the XamlCompilation
 * attribute compiles at build time.
 */
namespace lantavel.SELNOZO.Access.UnifiedApp.Views.Base.EnrichmentDataTemplates {
    using Xamarin.Forms;
    using Xamarin.Forms.Xaml;
    
    
    [global::Xamarin.Forms.Xaml.XamlCompilationAttribute(global::Xamarin.Forms.Xaml.XamlCompilationOptions.Compile)]
    public partial class DiscountDataTemplate : global::Xamarin.Forms.StackLayout {
        
        public DiscountDataTemplate() {
            // Creates the child elements declared in the XAML; without this call the layout stays
            // empty.
            this.InitializeComponent();
        }
    }
}
