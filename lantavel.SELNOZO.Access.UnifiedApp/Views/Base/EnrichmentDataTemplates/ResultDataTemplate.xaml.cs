/*
 * StackLayout code-behind whose child views are built from its paired XAML when constructed.
 */
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.Base.EnrichmentDataTemplates
{
	public partial class ResultDataTemplate : StackLayout
	{
		public ResultDataTemplate()
		{
			InitializeComponent();
		}
	}
}
