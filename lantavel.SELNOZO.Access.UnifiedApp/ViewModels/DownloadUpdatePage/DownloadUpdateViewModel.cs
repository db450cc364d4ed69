/*
 * Drives a download-and-install page: OnAppear starts downloading the session's newer-version
 * link, passing the Progress reporter and cancellation token made in the constructor. Each
 * progress report updates Percentage and a translated Status line that bindings observe, and any
 * failure's message replaces Status. The close command asks the close-app service to confirm
 * quitting.
 */
using System;
using System.Windows.Input;
using System.Threading;
using Xamarin.Forms;
using Xamarin.Essentials;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.Base;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;

namespace lantavel.SELNOZO.Access.UnifiedApp.ViewModels.DownloadUpdatePage
{
    public class DownloadUpdateViewModel : ViewModelBase
    {
        /// <summary>
        /// Progress&lt;T&gt; raises its reports through the synchronization context captured when
        /// the constructor creates it, so handlers run there rather than on the download's thread.
        /// </summary>
        Progress<DownloadProgress> _progress;

        readonly string _donwloading;

        CancellationTokenSource tokenSource;
        CancellationToken token;

        private double _percentage;
        public double Percentage
        {
            get
            {
                return _percentage;
            }
            set
            {
                _percentage = value;
                OnPropertyChanged(nameof(Percentage));
            }
        }

        private string _status;
        public string Status
        {
            get
            {
                return _status;
            }
            set
            {
                _status = value;
                OnPropertyChanged(nameof(Status));
            }
        }

        public string CloseText
        {
            get
            {
                return "Close".Translate();
            }
        }

        public ICommand CloseTapCommand
        {
            get
            {
                // A new Command is built on every read of this property.
                return new Command(OnCloseTapped);
            }
        }

        public DownloadUpdateViewModel()
        {
            _progress = new Progress<DownloadProgress>();
            _progress.ProgressChanged += Progress_ProgressChanged;

            _donwloading = "downloading".Translate("SyncState");

            tokenSource = new CancellationTokenSource();
            token = tokenSource.Token;
        }

        internal async void OnAppear()
        {
            try
            {
                // Exceptions cannot reach the caller of an async void method, so they are caught
                // here and shown through Status.
                await SessionService.DownloadService.DownloadAndIntallAsync(Singleton<SessionService>.Instance.Session.NewerVersionAvailableLink, _progress, token);
            }
            catch (Exception ex)
            {
                Status = ex.Message;
            }
        }

        void Progress_ProgressChanged(object sender, DownloadProgress e)
        {
            try
            {
                // Turns a 0–100 percentage into a 0–1 fraction, e.g. 45 becomes 0.45.
                Percentage = e.PercentComplete / 100.0;
                // Byte counts are divided by 1024 twice to show megabytes, e.g. 5,242,880 received
                // bytes display as 5.
                Status = string.Format("{0}: {1} Mb / {2} Mb ( {3} % )", _donwloading, e.BytesReceived / 1024 / 1024, e.TotalBytes / 1024 / 1024, e.PercentComplete);
            }
            catch (OperationCanceledException)
            {

            }
        }

        void OnCloseTapped()
        {
            // The null-conditional call means tapping does nothing when no close service is set.
            SessionService.CloseAppService?.CloseApplication("Quit".Translate(), "ReallyQuit".Translate("Question"), "Yes".Translate(), "No".Translate());
        }
    }
}
