/*
 * Xamarin.Forms page that forwards its appearing and disappearing events to the
 * LoginConfigViewModel bound as its context.
 */
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.LoginConfigPage;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.LoginConfigPage
{
	public partial class ImagerLoginConfigView : ContentPage
	{
		public ImagerLoginConfigView()
		{
			InitializeComponent();
		}

		/// <summary>
		/// BindingContext must already be a LoginConfigViewModel; it is notified before the base
		/// handler runs.
		/// </summary>
		protected override void OnAppearing()
		{
			(base.BindingContext as LoginConfigViewModel).OnAppearing();
			base.OnAppearing();
		}

		protected override void OnDisappearing()
		{
			(base.BindingContext as LoginConfigViewModel).OnDisappearing();
			base.OnDisappearing();
		}
	}
}
