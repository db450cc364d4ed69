/*
 * Holds one scan outcome for display binding: text, title, colors, icons, history and customer
 * data, each raising a change notification so the view updates as fields are assigned. The status
 * colors and the overlay background are read from the style helper once, in the constructor. The
 * overlay choice depends on whether the settings report a hardware scanner. Clone overwrites this
 * instance from another one through the public setters, so a bound view sees every copied value as
 * a change.
 */
using System;

using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using lantavel.SELNOZO.Access.UnifiedApp.Styles;

using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class ScanResult : BindableBase
    {
        /// <summary>
        /// Translated on every read, so it follows the current language without a cached value.
        /// </summary>
        internal string DOUBLE_SCAN => "DoubleScan".Translate();
        internal string Barcode = "";

        bool _isVisible;
        public bool IsVisible
        {
            get => _isVisible;
            set
            {
                _isVisible = value;
                OnPropertyChanged(nameof(IsVisible));
            }
        }

        /// <summary>
        /// Read-only after the constructor fills them, so style changes made later do not reach an
        /// existing instance, and Clone cannot copy them.
        /// </summary>
        internal readonly Color Color_Ok;
        internal readonly Color Color_Nok;
        internal readonly Color Color_Warning;

        public Color ForegroundColor
        {
            // Recomputed on every read and never announced, so a binding only sees a new value
            // when it re-reads the property.
            get => StylesHelper.GetTextFullLightColor();
        }

        Color _backgroundColor;
        public Color BackgroundColor
        {
            get => _backgroundColor;
            set
            {
                _backgroundColor = value;
                OnPropertyChanged(nameof(BackgroundColor));
            }
        }

        /// <summary>
        /// Only the constructor and Clone assign this, and neither raises a change notification for
        /// it.
        /// </summary>
        public Color OverlayBgColor { get; private set; }

        /// <summary>
        /// Derived from Title, and the Title setter raises this name too, so bindings see both
        /// change together; a null or empty Title makes this false.
        /// </summary>
        public bool IsTitleVisible => !string.IsNullOrEmpty(Title);

        string _title;
        public string Title
        {
            get => _title;
            set
            {
                _title = value;
                OnPropertyChanged(nameof(Title));
                OnPropertyChanged(nameof(IsTitleVisible));
            }
        }

        string _scanHistory;
        public string ScanHistory
        {
            get => _scanHistory;
            set
            {
                _scanHistory = value;
                OnPropertyChanged(nameof(ScanHistory));
            }
        }

        public bool IsDescriptionVisible => !string.IsNullOrEmpty(Text);

        string _text;
        public string Text
        {
            get => _text;
            set
            {
                _text = value;
                OnPropertyChanged(nameof(Text));
                OnPropertyChanged(nameof(IsDescriptionVisible));
            }
        }

        string _icon;
        public string Icon
        {
            get => _icon;
            set
            {
                _icon = value;
                OnPropertyChanged(nameof(Icon));
            }
        }

        ImageSource _feedbackImage;
        public ImageSource FeedbackImage
        {
            get => _feedbackImage;
            set
            {
                _feedbackImage = value;
                OnPropertyChanged(nameof(FeedbackImage));
            }
        }

        bool _hasFeedbackImage;
        public bool HasFeedbackImage
        {
            get => _hasFeedbackImage;
            set
            {
                _hasFeedbackImage = value;
                OnPropertyChanged(nameof(HasFeedbackImage));
            }
        }

        public DateTime CurrentScanTimeUTC { get; set; }

        public bool IsCustomerDataVisible => !string.IsNullOrEmpty(CustomerData);

        string _customerData;
        public string CustomerData
        {
            get => _customerData;
            set
            {
                _customerData = value;
                OnPropertyChanged(nameof(CustomerData));
                OnPropertyChanged(nameof(IsCustomerDataVisible));
            }
        }

        bool _isResultCopied;
        public bool IsResultCopied
        {
            get => _isResultCopied;
            set
            {
                _isResultCopied = value;
                OnPropertyChanged(nameof(IsResultCopied));
            }
        }

        public ScanResult()
        {
            this.Color_Ok = StylesHelper.GetSuccessColor();
            this.Color_Nok = StylesHelper.GetErrorColor();
            this.Color_Warning = StylesHelper.GetWarningColor();

            this.OverlayBgColor = SettingsService.Instance.IsHardwareScannerAvailable
                ? StylesHelper.GetHwScannerOverlayBgColor()
                : StylesHelper.GetSwScannerOverlayBgColor();
        }

        /// <summary>
        /// Copies display state from sr into this instance through the setters, which fires each
        /// property's notification. IsResultCopied is forced to true rather than copied, and
        /// IsVisible and the three status colors keep their current values. Barcode is a plain
        /// field, so copying it raises nothing. A null sr throws on the first read.
        /// </summary>
        public void Clone(ScanResult sr)
        {
            this.BackgroundColor = sr.BackgroundColor;
            this.CurrentScanTimeUTC = sr.CurrentScanTimeUTC;
            this.CustomerData = sr.CustomerData;
            this.FeedbackImage = sr.FeedbackImage;
            this.HasFeedbackImage = sr.HasFeedbackImage;
            this.Icon = sr.Icon;
            this.IsResultCopied = true;
            this.OverlayBgColor = sr.OverlayBgColor;
            this.ScanHistory = sr.ScanHistory;
            this.Text = sr.Text;
            this.Title = sr.Title;
            this.Barcode = sr.Barcode;
        }

        /// <summary>
        /// Returns an empty string rather than a summary of the fields.
        /// </summary>
        public override string ToString()
        {
            return "";
        }
    }
}
