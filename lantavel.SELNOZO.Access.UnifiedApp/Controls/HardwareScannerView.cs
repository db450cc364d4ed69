/*
 * Stands in for a scan view when scanning is done by the session's hardware scanner. It shows a
 * semi-transparent logo, and tapping the logo replays the last scan through ScanResultMediator.
 * Pause, resume, restart, symbology and soft-read calls are forwarded to SessionService.Scanner
 * and do nothing when no scanner is set. Callback assignments are stored locally and also written
 * through to that scanner.
 */
using System;
using Xamarin.Forms;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using lantavel.SELNOZO.Access.UnifiedApp.Services;

namespace lantavel.SELNOZO.Access.UnifiedApp.Controls
{
    public class HardwareScannerView : ContentView, IScanEngine
    {
        private Action<IBarcodeModel> _onBarcodeReceived;

        private Action<bool> _onHasTorchReceived;
        public Action<IBarcodeModel> OnBarcodeReceived
        {
            get => _onBarcodeReceived;
            // The chained assignment keeps the callback here and installs it on the session
            // scanner. Unlike the forwarding methods, this setter does not check for null, so a
            // session scanner must exist before a callback is assigned.
            set => SessionService.Scanner.OnBarcodeReceived = _onBarcodeReceived = value;
        }

        public Action<bool> OnHasTorchReceived
        {
            get => _onHasTorchReceived;
            set => SessionService.Scanner.OnHasTorchReceived = _onHasTorchReceived = value;
        }

        public Func<string, bool> IsConfigBarcode { get; set; }

        /// <summary>
        /// Reports the session scanner's engine type, or NotSet while no scanner is available.
        /// </summary>
        public ScanEngineType ScanEngineType => SessionService.Scanner != null ? SessionService.Scanner.ScanEngineType : ScanEngineType.NotSet;

        public HardwareScannerView()
        {
            CreateLayout();
        }

        void CreateLayout()
        {
            BackgroundColor = Color.Transparent;
            HorizontalOptions = LayoutOptions.CenterAndExpand;
            VerticalOptions = LayoutOptions.CenterAndExpand;
            var content = new Image()
            {
                BindingContext = this,
                Aspect = Aspect.AspectFit,
                HeightRequest = 200,
                Opacity = 0.7,
                Source = ImageSource.FromFile("selnozo_logo_qrcode.png")
            };
            // A tap on the logo shows the last scan result again instead of starting a scan.
            var gesture = new TapGestureRecognizer();
            gesture.Tapped += (s, e) =>
            {
                ScanResultMediator.ShowLastScan();
            };
            content.GestureRecognizers.Add(gesture);
            content.AutomationId = "IMAGE_SHOW_LAST_SCAN";
            Content = content;
        }

        public void InitializeScanner(ISymbologySettings scannerSymbologySettings)
        {
        }

        /// <summary>
        /// Each forwarding method uses a null-conditional call, so it does nothing when the session
        /// has no scanner.
        /// </summary>
        public void PauseScanner()
        {
            SessionService.Scanner?.PauseScanner();
        }

        public void RestartScanner()
        {
            SessionService.Scanner?.RestartScanner();
        }

        public void ResumeScanner()
        {
            SessionService.Scanner?.ResumeScanner();
        }

        public void SetSymbologies(ISymbologySettings scannerSymbologySettings)
        {
            SessionService.Scanner?.SetSymbologies(scannerSymbologySettings);
        }

        public void ShutDownScanner()
        {
            SessionService.Scanner?.ShutDownScanner();
        }

        public void StartSoftRead()
        {
            SessionService.Scanner?.StartSoftRead();
        }

        public void StopSoftRead()
        {
            SessionService.Scanner?.StopSoftRead();
        }

        public void ToggleFlashlight(bool value)
        {
        }
    }
}
