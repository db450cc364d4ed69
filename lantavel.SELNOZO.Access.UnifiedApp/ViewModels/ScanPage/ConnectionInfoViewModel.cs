/*
 * Shows a connection information dialog whose translated texts and connection details come from
 * the model and the Faq helper. Static hooks let other view models open the dialog or refresh it
 * after logon, and the constructor loads the content once up front.
 */
using System;
using System.Threading.Tasks;
using System.Windows.Input;
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels;
using lantavel.SELNOZO.Access.UnifiedApp.Html;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.ViewModels.ScanPage
{
    public class ConnectionInfoViewModel
    {
        public ConnectionStatusModel Model { get; set; }
        public  ICommand ConnectionInfoCloseCommand { get { return new Command(OnClose); } }

        internal static Action ShowForm;
        internal static Action Relogon { get; set; }


        public ConnectionInfoViewModel()
        {
            Model = new ConnectionStatusModel();

            SetActions();
            RelogonTrigger();
        }

        void SetActions()
        {
            ShowForm = SetVisible;
            Relogon = RelogonTrigger;
        }

        private async void RelogonTrigger()
        {
            await RefreshTranslations().ConfigureAwait(false);
        }

        /// <summary>
        /// Runs synchronously and returns an already completed task, so IsLoading is true only
        /// while this call is running.
        /// </summary>
        private Task RefreshTranslations()
        {
            Model.IsLoading = true;

            Model.RefreshTranslations();

            Model.ConnectionInfo = Faq.GetConnectionInfo();

            Model.IsLoading = false;

            return Task.CompletedTask;
        }

        private async void SetVisible()
        {
            // Same guard as the other dialogs: nothing opens while the scan status is strictly
            // between Main and Undefined.
            if (ScanViewModel.ScanStatus > ScanState.Main && ScanViewModel.ScanStatus < ScanState.Undefined)
                return;

            Model.IsVisible = true;
            // Content is reloaded each time the dialog opens, after it has been made visible.
            await RefreshTranslations();
        }

        void OnClose()
        {
            Model.IsVisible = false;
            // Closing always resets the scan status to Main.
            ScanViewModel.SetStatus?.Invoke(ScanState.Main);
        }
    }
}
