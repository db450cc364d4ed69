/*
 * Bindable record of one scan for history display: barcode, result color, result and override
 * images, last sound bytes, UTC scan time, and result text. Each setter stores the value and
 * raises a change notification, without any checks or links between properties.
 */
using System;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
	public class ScanHistoryDetails : BindableBase
	{
        private Color _resultColor;
        public Color ResultColor
        {
            get { return _resultColor; }
            set
            {
                _resultColor = value;
                OnPropertyChanged(nameof(ResultColor));
            }
        }

        private string _barcode;
        public string Barcode
        {
            get { return _barcode; }
            set
            {
                _barcode = value;
                OnPropertyChanged(nameof(Barcode));
            }
        }

        private ImageSource _scanResultImage;
        public ImageSource ScanResultImage
        {
            get { return _scanResultImage; }
            set
            {
                _scanResultImage = value;
                OnPropertyChanged(nameof(ScanResultImage));
            }
        }

        private ImageSource _lastOverridenImage;
        public ImageSource LastOverridenImage
        {
            get { return _lastOverridenImage; }
            set
            {
                _lastOverridenImage = value;
                OnPropertyChanged(nameof(LastOverridenImage));
            }
        }

        /// <summary>
        /// The array reference is stored as given. Later changes to its contents elsewhere show
        /// through without a notification.
        /// </summary>
        private byte[] _lastSound;
        public byte[] LastSound
        {
            get { return _lastSound; }
            set
            {
                _lastSound = value;
                OnPropertyChanged(nameof(LastSound));
            }
        }

        /// <summary>
        /// The setter does not convert or check DateTime.Kind, so the UTC meaning relies on
        /// callers. An unset value is DateTime.MinValue.
        /// </summary>
        private DateTime _scanDateUTC;

        public DateTime ScanDateUTC
        {
            get { return _scanDateUTC; }
            set
            {
                _scanDateUTC = value;
                OnPropertyChanged(nameof(ScanDateUTC));
            }
        }

        private string _scanResultText;

        public string ScanResultText
        {
            get { return _scanResultText; }
            set
            {
                _scanResultText = value;
                OnPropertyChanged(nameof(ScanResultText));
            }
        }

        /// <summary>
        /// ScanResult and ScanResultText are independent, so setting one does not update the other.
        /// </summary>
        private string _scanResult;

        public string ScanResult
        {
            get { return _scanResult; }
            set
            {
                _scanResult = value;
                OnPropertyChanged(nameof(ScanResult));
            }
        }
    }
}
