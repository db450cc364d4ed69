/*
 * Backs the country picker. Tapping an entry passes its key as the command parameter, which is
 * stored in SettingsService.SelectedSupport before the page pops back. CallSupportViewModel later
 * matches that key against SelectedItemIndex to fill its own model.
 */
using System;
using System.Windows.Input;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.ViewModels.SettingsPage
{
    public class ChooseCountryViewModel
    {
        //================================
        #region Properties

        public PageChooseCountryModel Model { get; set; }


        #endregion

        //================================
        #region Constructors

        public ChooseCountryViewModel()
        {
            Singleton<Logger>.Instance.Info("ChooseCountryViewModel.ctor : launched");

            Model = new PageChooseCountryModel();

            Singleton<Logger>.Instance.Info("ChooseCountryViewModel.ctor : finished");
        }

        #endregion

        //================================
        #region Commands

        public ICommand SelectTapCommand => new Command<string>(OnSelectTapped);

        #endregion

        //================================
        #region Methods

       
        private async void OnSelectTapped(string parameter)
        {
            Singleton<Logger>.Instance.Info("ChooseCountryViewModel.OnSelectTapped : launched with parameter " + parameter);

            // A null or empty parameter leaves the saved selection unchanged, but the page still
            // closes below.
            if (!string.IsNullOrEmpty(parameter))
            {
                Singleton<SettingsService>.Instance.SelectedSupport = parameter;
            }

            // Popping the top page returns to the page that pushed this picker.
            await Application.Current.MainPage.Navigation.PopAsync();
        }

        #endregion
    }
}
