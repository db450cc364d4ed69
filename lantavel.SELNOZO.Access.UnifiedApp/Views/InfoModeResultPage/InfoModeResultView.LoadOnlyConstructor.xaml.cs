/*
 * Gives the results page a parameterless constructor whose only job is to load the page's layout
 * from its compiled XAML.
 */
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.InfoModeResultPage;
using Plugin.SimpleAudioPlayer;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.InfoModeResultPage
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
	public partial class InfoModeResultsView : ContentPage
	{
	    /// <summary>
	    /// Controls declared in the XAML stay null until InitializeComponent builds them.
	    /// </summary>
	    public InfoModeResultsView () { 
	        InitializeComponent ();
        }
    }
}
