/*
 * Holds the scanner state bound by the scan page: the active scan engine, last barcode, feedback
 * color and several visibility and mode flags, each raising a change notification when set. Some
 * setters do more than store a value. Setting HID mode also hides the camera and asks the header
 * to swap its scan icon. The soft scan button's visibility is combined with settings at the moment
 * it is set. A second class packages symbology settings for a scan engine and renders them as
 * indented text.
 */
using lantavel.selnozo.access.TransObjects;

using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using lantavel.SELNOZO.Access.UnifiedApp.Services;

using Xamarin.Forms;
using Xamarin.Forms.Internals;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class ScannerModel : BindableBase
    {
        public ScannerModel()
        {
            // The camera overlay is shown only on devices without a hardware scanner, as the
            // settings report at construction.
            IsScannerOverlayVisible = !SettingsService.Instance.IsHardwareScannerAvailable;
        }

        private IScanEngine _scanner;

        private string _barcode;

        private bool _isScanningAllowed;

        private bool _isHIDModeActive;

        bool _isSoftScanButtonVisible;
        public bool IsSoftScanButtonVisible
        {
            get => _isSoftScanButtonVisible;
            set
            {
                // Stores true only if the caller passes true, the settings allow the soft button,
                // HID mode is off and a hardware scanner is available. The check runs only here,
                // so later changes to HID mode or those settings have no effect until the property
                // is assigned again. For example, assigning true while HID mode is active stores
                // false.
                _isSoftScanButtonVisible = value 
                                        && SettingsService.Instance.ShouldShowSoftButton 
                                        && !IsHIDModeActive
                                        && SettingsService.Instance.IsHardwareScannerAvailable;
                OnPropertyChanged(nameof(IsSoftScanButtonVisible));
            }
        }

        bool _isSoftScanButtonMovable;
        public bool IsSoftScanButtonMovable
        {
            get => _isSoftScanButtonMovable;
            set
            {
                _isSoftScanButtonMovable = value;
                OnPropertyChanged(nameof(IsSoftScanButtonMovable));
            }
        }

        bool _isSoftScanButtonDimmed;
        public bool IsSoftScanButtonDimmed
        {
            get => _isSoftScanButtonDimmed;
            set
            {
                _isSoftScanButtonDimmed = value;
                OnPropertyChanged(nameof(IsSoftScanButtonDimmed));
            }
        }

        private Color _visualFeedbackColor;

        private bool _isScannerOverlayVisible;

        private bool _isSyncRunning;

        /// <summary>
        /// The manual entry confirm action starts enabled, while the other flags in this model
        /// start false.
        /// </summary>
        private bool _isManualBarcodeEntryConfirmEnabled = true;

        private bool _isVisualFeedbackVisible;

        private bool _IsHIDAllowed;

        private bool _IsCameraHidden;

        #region PROPERTIES
        public IScanEngine Scanner
        {
            get { return _scanner; }
            set
            {
                _scanner = value;
                OnPropertyChanged(nameof(Scanner));
            }
        }

        public string Barcode
        {
            get { return _barcode; }
            set
            {
                _barcode = value;
                OnPropertyChanged(nameof(Barcode));
            }
        }

        public Color VisualFeedbackColor
        {
            get { return _visualFeedbackColor; }
            set
            {
                _visualFeedbackColor = value;
                OnPropertyChanged(nameof(VisualFeedbackColor));
            }
        }

        public bool IsScanningAllowed
        {
            get { return _isScanningAllowed; }
            set
            {
                _isScanningAllowed = value;
                OnPropertyChanged(nameof(IsScanningAllowed));
            }
        }

        public bool IsHIDModeActive
        {
            get { return _isHIDModeActive; }
            set
            {
                // Besides storing the flag, this keeps IsCameraHidden equal to it, so the camera
                // is hidden while HID mode is on and shown when it is off. It then raises its own
                // notification. Last, it asks the header, through a static callback that may be
                // unset, to show one of two scan icon codes; the code for off matches the header's
                // starting icon.
                _isHIDModeActive = value;
                IsCameraHidden = value;
                OnPropertyChanged(nameof(IsHIDModeActive));

                // update scan button image
                ViewModels.ScanPage.HeaderViewModel.SetScanIcon?.Invoke(value ? "f464" : "f11c");
            }
        }
        
        public bool IsScannerOverlayVisible
        {
            get { return _isScannerOverlayVisible; }
            set
            {
                _isScannerOverlayVisible = value;
                OnPropertyChanged(nameof(IsScannerOverlayVisible));
            }
        }
        
        public bool IsSyncRunning
        {
            get { return _isSyncRunning; }
            set
            {
                _isSyncRunning = value;
                OnPropertyChanged(nameof(IsSyncRunning));
            }
        }
        
        public bool IsManualBarcodeEntryConfirmEnabled
        {
            get { return _isManualBarcodeEntryConfirmEnabled; }
            set
            {
                _isManualBarcodeEntryConfirmEnabled = value;
                OnPropertyChanged(nameof(IsManualBarcodeEntryConfirmEnabled));
            }
        }
        
        public bool IsVisualFeedbackVisible
        {
            get { return _isVisualFeedbackVisible; }
            set
            {
                _isVisualFeedbackVisible = value;
                OnPropertyChanged(nameof(IsVisualFeedbackVisible));
            }
        }
        
        public bool IsHIDAllowed
        {
            get { return _IsHIDAllowed; }
            set
            {
                _IsHIDAllowed = value;
                OnPropertyChanged(nameof(IsHIDAllowed));
            }
        }

        public bool IsCameraHidden
        {
            get { return _IsCameraHidden; }
            set
            {
                _IsCameraHidden = value;
                OnPropertyChanged(nameof(IsCameraHidden));
            }
        }
        #endregion
    }
    
    /// <summary>
    /// Carries the symbology list and the flag for disabling other symbologies in the shape the
    /// scan engine settings interface expects.
    /// </summary>
    public class ScannerSymbologySettings : ISymbologySettings
    {
        public System.Collections.Generic.IEnumerable<ISymbologyInfo> Symbologies { get; set; }
        public bool DisableOthers { get; set; }

        /// <summary>
        /// Starts with an empty list and DisableOthers false, so ToString has a sequence to
        /// iterate.
        /// </summary>
        public ScannerSymbologySettings()
        {
            this.Symbologies = new System.Collections.Generic.List<ISymbologyInfo>();
            this.DisableOthers = false;
        }

        public ScannerSymbologySettings(
                System.Collections.Generic.IEnumerable<ISymbologyInfo> symbologies
                , bool disableOtherSymbologies)
        {
            // Keeps a reference to the caller's sequence, so later changes to that collection show
            // through here.
            this.Symbologies = symbologies;
            this.DisableOthers = disableOtherSymbologies;
        }

        /// <summary>
        /// Appends one block per symbology with its name, enabled flag and length limits, then
        /// wraps those blocks and DisableOthers in an outer block. The sequence is enumerated once
        /// per call.
        /// </summary>
        public override string ToString()
        {
            string symbologies = "\t[\r\n{{";

            this.Symbologies.ForEach(x =>
            {
                symbologies += "\t\tSymbology: {\r\n" +
                               $"\t\t\tSymbology: '{x.Symbology}',\r\n " +
                               $"\t\t\tEnabled: '{x.Enabled}',\r\n " +
                               $"\t\t\tMinLength: '{x.MinLength}',\r\n " +
                               $"\t\t\tMaxLength: '{x.MaxLength}'" +
                $"}}\r\n";
            });
            symbologies += "\t]}\r\n";

            return "ScannerSymbologySettings:\r\n{\r\n" +
                            $"\tDisableOthers:'{this.DisableOthers}',\r\n" +
                            "\tSymbologies:\r\n" +
                            $"{symbologies}\r\n" +
                            "}";
        }
    }
}
