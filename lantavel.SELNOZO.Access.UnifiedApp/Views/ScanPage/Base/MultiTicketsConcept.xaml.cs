/*
 * Code-behind for a XAML view compiled at build time; its constructor only loads the markup.
 */
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.ScanPage.Base
{
  [XamlCompilation(XamlCompilationOptions.Compile)]
  public partial class MultiTicketsConcept
  {
    /// <summary>
    /// The XAML-defined elements are created only inside InitializeComponent.
    /// </summary>
    public MultiTicketsConcept() => InitializeComponent();
  }
}
