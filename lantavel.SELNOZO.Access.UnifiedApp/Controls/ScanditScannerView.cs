/*
 * Configures a SoftwareScanViewBase as the Scandit engine and lets it fill and expand vertically;
 * everything else is inherited unchanged.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Controls.Base;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Controls
{
    public class ScanditScannerView : SoftwareScanViewBase
    {
        public ScanditScannerView()
        {
            ScanEngineType = ScanEngineType.Scandit;
            VerticalOptions = LayoutOptions.FillAndExpand;
        }
    }
}
