/*
 * Holds one scan-history row as ready-made display values. These are the date and time strings,
 * terminal, source and target area, result text, icon and colour, and each setter notifies
 * bindings through BindableBase.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    /// <summary>
    /// No parsing or formatting happens here, so callers must pass date and time already formatted
    /// as text. ResultColor holds default(Color) until it is assigned.
    /// </summary>
    public class InfoModeScanHistory : BindableBase
    {
        public string ScanDate
        {
            get
            {
                return _scanDate;
            }
            set
            {
                _scanDate = value;
                // Each setter passes a string literal that must equal its property name. If a
                // property is renamed without its literal, bindings stop seeing its updates.
                OnPropertyChanged("ScanDate");
            }
        }

        public string ScanTime
        {
            get
            {
                return _scanTime;
            }
            set
            {
                _scanTime = value;
                OnPropertyChanged("ScanTime");
            }
        }

        public string Terminal
        {
            get
            {
                return _terminal;
            }
            set
            {
                _terminal = value;
                OnPropertyChanged("Terminal");
            }
        }

        public string SourceArea
        {
            get
            {
                return _sourceArea;
            }
            set
            {
                _sourceArea = value;
                OnPropertyChanged("SourceArea");
            }
        }

        public string TargetArea
        {
            get
            {
                return _targetArea;
            }
            set
            {
                _targetArea = value;
                OnPropertyChanged("TargetArea");
            }
        }

        public string ResultText
        {
            get
            {
                return _resultText;
            }
            set
            {
                _resultText = value;
                OnPropertyChanged("ResultText");
            }
        }

        public string ResultIcon
        {
            get
            {
                return _resultIcon;
            }
            set
            {
                _resultIcon = value;
                OnPropertyChanged("ResultIcon");
            }
        }

        public Color ResultColor
        {
            get
            {
                return _resultColor;
            }
            set
            {
                _resultColor = value;
                OnPropertyChanged("ResultColor");
            }
        }

        private string _scanDate;
        private string _scanTime;
        private string _terminal;
        private string _sourceArea;
        private string _targetArea;
        private string _resultText;
        private string _resultIcon;
        private Color _resultColor;
    }
}
