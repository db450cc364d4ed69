/*
 * StackLayout code-behind whose layout is defined in its paired XAML.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.Base.EnrichmentDataTemplates
{
	[XamlCompilation(XamlCompilationOptions.Compile)]
	public partial class TicketHolderDataTemplate : StackLayout
	{
		public TicketHolderDataTemplate()
		{
			// Builds the XAML-defined children; the attribute makes that XAML compile at build
			// time instead of being parsed at runtime.
			InitializeComponent();
		}
	}
}
