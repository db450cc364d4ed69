/*
 * Sets up a software scan view that logs its creation and marks its scan engine as ZXing, leaving
 * the rest to SoftwareScanViewBase.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Controls.Base;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using lantavel.SELNOZO.Access.UnifiedApp.Services;

namespace lantavel.SELNOZO.Access.UnifiedApp.Controls
{
    public class ZXingScannerView : SoftwareScanViewBase
    {
        public ZXingScannerView()
        {
            Singleton<Logger>.Instance.Info($"ZXingScannerView.ctor: launched");

            ScanEngineType = ScanEngineType.ZXing;
        }
    }
}
