/*
 * Backs the scan screen's torch and area controls: it toggles the torch and its image, shows or
 * hides the manual counting buttons, enables the source and target area buttons for the current
 * area change, and sends counting taps to the scan view model. The constructor publishes its
 * handlers through static actions, so other code can call the most recently created instance
 * without holding a reference to it.
 */
using System;
using System.Linq;
using System.Windows.Input;
using Xamarin.Forms;
using lantavel.SELNOZO.Access.UnifiedApp.Controls;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using lantavel.SELNOZO.Access.UnifiedApp.Styles;

namespace lantavel.SELNOZO.Access.UnifiedApp.ViewModels.ScanPage
{
    public class TorchViewModel
    {
        /// <summary>
        /// Each read of a command property creates a new Command.
        /// </summary>
        public ICommand ToggleTorchCommand
        {
            get
            {
                return new Command(OnToggleTorch);
            }
        }
        /// <summary>
        /// The negative tap passes true for areaReversed and the positive tap passes false.
        /// </summary>
        public ICommand CountingNegativeTapCommand
        {
            get
            {
                return new Command(() =>
                {
                    OnCountingTapped(true);
                });
            }
        }
        public ICommand CountingPositiveTapCommand
        {
            get
            {
                return new Command(() =>
                {
                    OnCountingTapped(false);
                });
            }
        }
        public static Action<bool> SetTorchVisible
        {
            get; private set;
        }
        public static Action<bool> SetManualCountingVisible
        {
            get; private set;
        }
        internal static Action AreaChanged
        {
            get; private set;
        }
        public TorchModel Model
        {
            get; set;
        }
        public TorchViewModel()
        {
            Model = new TorchModel();
            // These static assignments are replaced each time a new instance is created.
            SetTorchVisible = OnSetTorchVisible;
            AreaChanged = OnAreaChanged;
            SetManualCountingVisible = OnSetManualCountingVisible;
            OnSetManualCountingVisible(true);
        }
        private void OnSetManualCountingVisible(bool visible)
        {
            // The buttons appear only when a caller asks for them and the settings mark counting
            // mode as eligible.
            Model.IsManualCountingVisible = visible && SettingsService.IsCountingModeEligible;
        }
        private void OnSetTorchVisible(bool visible)
        {
            Model.IsTorchVisible = visible;
        }
        private void OnToggleTorch()
        {
            try
            {
                Model.IsTorchOn = !Model.IsTorchOn;
                // The scanner is notified only if a torch handler is registered; the model state
                // flips either way.
                Scanner.ToggleTorch?.Invoke(Model.IsTorchOn);
                string[] images = "Light_128_Blue.png|Light_128_Grey.png".Split(Convert.ToChar("|"));
                if (images != null && images.Length == 2)
                {
                    // Blue image when the torch is on, grey when it is off.
                    Model.TorchImage = ImageSource.FromFile(Model.IsTorchOn ? images[0] : images[1]);
                }
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error("TorchViewModel.OnToggleTorch : failed - " + ex.Message + " ");
            }
        }
        private void OnAreaChanged()
        {
            var areaChanges = Singleton<SessionService>.Instance.Session.AreaChangeDict.Values.ToList();
            var areaChangeId = Singleton<SessionService>.Instance.Session.CurrentAreaChangeID;
            // Finds the current area change by ID among the session's entries.
            var areaChange = areaChanges.First(x => x.AreachangeID == areaChangeId);
            var isReversed = Singleton<SessionService>.Instance.Session.AreasReverted;
            // For example, with MayBeReverted false and AreasReverted false, source is disabled
            // and gets the inactive color while target is enabled; a revertible change enables
            // both.
            Model.IsSourceAreaEnabled = areaChange.MayBeReverted || isReversed;
            Model.IsTargetAreaEnabled = areaChange.MayBeReverted || !isReversed;
            Model.SourceAreaButtonColor = Model.IsSourceAreaEnabled ? StylesHelper.GetThemeColor() : StylesHelper.GetButtonIncativeColor();
            Model.TargetAreaButtonColor = Model.IsTargetAreaEnabled ? StylesHelper.GetThemeColor() : StylesHelper.GetButtonIncativeColor();
        }
        private async void OnCountingTapped(bool areaReversed)
        {
            // Without a configured counting barcode, taps do nothing.
            if (string.IsNullOrEmpty(SettingsService.CountingBarcode))
            {
                return;
            }
            await OnCountingTappedTask(areaReversed);
        }
        private System.Threading.Tasks.Task OnCountingTappedTask(bool areaReversed)
        {
            try
            {
                // Hides the counting buttons before sending, and the send runs synchronously, so
                // the returned task is already complete.
                Model.IsManualCountingVisible = false;
                ScanViewModel.SendCountingBarcode?.Invoke(areaReversed, true);
            }
            catch (Exception ex)
            {
                // Errors are logged and passed to the scan result mediator instead of being thrown
                // to the caller.
                Singleton<Logger>.Instance.Error("BottomMenuViewModel.OnCountingTapped - Error: " + ex.Message);
                ScanResultMediator.HandleErrors(ex);
                return System.Threading.Tasks.Task.CompletedTask;
            }
            return System.Threading.Tasks.Task.CompletedTask;
        }
    }
}
