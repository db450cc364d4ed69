/*
 * Holds the state of a connection status view: whether it is visible, whether it is still loading,
 * and an HTML source with the connection details. IsLoading starts as true, so the view reports
 * loading until a caller clears it. The label text is translated on read and re-announced by
 * RefreshTranslations after a language change.
 */
using System.Net.Http;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using Xamarin.Forms;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class ConnectionStatusModel : BindableBase
    {

        private bool _isVisible;
        private bool _isLoading = true;
        private HtmlWebViewSource _connectionInfo;

        public ConnectionStatusModel()
        {
        }

        public bool IsVisible
        {
            get { return _isVisible; }
            set
            {
                _isVisible = value;
                OnPropertyChanged();
            }
        }

        public bool IsLoading
        {
            get { return _isLoading; }
            set
            {
                _isLoading = value;
                OnPropertyChanged();
            }
        }

        public HtmlWebViewSource ConnectionInfo
        {
            get { return _connectionInfo; }
            set
            {
                _connectionInfo = value;
                OnPropertyChanged();
            }
        }

        public string ConnectionStatusLabelText
        {
            get { return "tour_title_6".Translate(); }
        }

        /// <summary>
        /// Only the label needs this; the other properties already notify when set.
        /// </summary>
        internal void RefreshTranslations()
        {
            OnPropertyChanged(nameof(ConnectionStatusLabelText));
        }
    }
}
