/*
 * Builds the permission screen's model: loads tab-separated translations, creates one row per
 * permission or info item, then checks the device's permission states and sets up the continue
 * button to match. The constructor runs these steps in order, because Translate needs the loaded
 * dictionary and language column and the permission check reads the rows SetModel creates. The
 * check runs on a background task. When permissions are requested, or the user comes back from the
 * app settings screen, the check runs again and refreshes the rows and the button.
 */
using System;
using System.Threading.Tasks;
using Xamarin.Forms;
using Xamarin.Forms.Internals;
using System.Linq;
using System.Collections.Generic;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Constants;
using lantavel.SELNOZO.Access.UnifiedApp.Controls;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Views.LoadingPage;
using Plugin.Permissions;

namespace lantavel.SELNOZO.Access.UnifiedApp.ViewModels.PermissionsPage
{
    public class PermissionViewModel : BindableBase
    {
        public PagePermissionsModel Model
        {
            get; private set;
        }
        // -1 - not yet initialized
        int _langIndex = -1;
        /// <summary>
        /// Keyed by column 1 of each "Permissions" row; the value is the whole split row, so index
        /// 0 holds "Permissions", index 1 the key and index 2 onward the term for each language
        /// column.
        /// </summary>
        Dictionary<string, List<string>> _translations = new Dictionary<string, List<string>>();
        public PermissionViewModel()
        {
            Singleton<Logger>.Instance.Info("PermissionViewModel.ctor : launched");
            BuildDictList();
            SetModel();
            CheckPermissions();
        }

        public void OnAppearing()
        {
            Singleton<Logger>.Instance.Info("PermissionViewModel.OnAppearing : launched");
        }

        private void BuildDictList()
        {
            try
            {
                Singleton<Logger>.Instance.Info("PermissionViewModel.BuildDictList : launched");
                // A new service instance is fetched for each load; each line is expected to hold
                // tab-separated columns.
                foreach (string textLine in DependencyService.Get<ITranslationFileService>(DependencyFetchTarget.NewInstance).LoadTranslationFile(ConfigConstants.TRANSLATIONFILE))
                {
                    if (string.IsNullOrEmpty(textLine))
                    {
                        continue;
                    }
                    var translationLine = textLine.Split('\t').ToList();
                    // Lines with fewer than two columns are ignored, as are rows whose first
                    // column is neither "Context" nor "Permissions".
                    if (translationLine.Count >= 2)
                    {
                        // The "Context" row is the header naming the language columns; if several
                        // appear, the last one read sets the language index.
                        if (translationLine[0] == "Context")
                        {
                            SetLanguage(translationLine);
                        }
                        else if (translationLine[0] == "Permissions")
                        {
                            // Add throws on a duplicate key; the catch below then stops reading
                            // the rest of the file, keeping the entries already added.
                            _translations.Add(translationLine[1], translationLine);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error("PermissionViewModel.BuildDictList - Error: " + ex.Message);
            }
        }

        private void SetLanguage(List<string> tabs)
        {
            string lang = System.Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName.ToLower();
            Singleton<Logger>.Instance.Info("PermissionViewModel.SetLanguage : " + lang);
            // For example, with the header "Context\tKey\ten\tde" and UI language "de" the index
            // is 3; for "fr", IndexOf returns -1.
            _langIndex = tabs.IndexOf(lang);
            // Columns 0 and 1 hold the section and key, so any index below 2, including "not
            // found", falls back to column 2.
            if (_langIndex < 2)
            {
                _langIndex = 2; // English as default
            }
        }

        private string Translate(string key)
        {
            try
            {
                // If no "Context" row was read, the index stays -1 and every key is returned
                // unchanged.
                if (!_translations.Any() || _langIndex < 2)
                {
                    return key;
                }
                // A missing key throws KeyNotFoundException, and a row shorter than the language
                // index throws out of range; both reach the empty catch, so the key itself is
                // returned.
                var trans = _translations[key];
                if (!trans.Any()) return key;
                string term = trans[_langIndex];
                if (string.IsNullOrEmpty(term))
                {
                    // An empty term in the chosen language falls back to column 2, and if that is
                    // also empty, the key is used.
                    term = trans[2];
                }
                if (string.IsNullOrEmpty(term))
                {
                    return key;
                }
                return term;
            }
            catch
            { }
            return key;
        }
        private void SetModel()
        {
            Singleton<Logger>.Instance.Info("PermissionViewModel.SetModel : launched");
            Model = new PagePermissionsModel();
            Model.Title = Translate("ReadyToGo");

            var permissions = new List<IconTextDescriptionModel>();
            // The camera row is added only when no hardware scanner is available.
            if (!Singleton<SettingsService>.Instance.IsHardwareScannerAvailable)
            {
                permissions.Add(new IconTextDescriptionModel
                {
                    TitleText = Translate("CameraAccess"),
                    DescriptionText = Translate("CameraAccessDescription"),
                    Permission = Plugin.Permissions.Abstractions.Permission.Camera,
                    Icon = "\uF030",
                    IsShown = true,
                    IsGrantedShown = true,
                    IsGranted = true
                });
            }
            permissions.Add(new IconTextDescriptionModel
            {
                TitleText = Translate("StorageAccess"),
                DescriptionText = Translate("StorageAccessDescription"),
                Permission = Plugin.Permissions.Abstractions.Permission.Storage,
                Icon = "\uF0A0",
                IsShown = true,
                IsGrantedShown = true,
                IsGranted = true
            });
            // This row and the next leave Permission at the enum's default and hide their granted
            // marker, so they act as information rows on the screen.
            permissions.Add(new IconTextDescriptionModel
            {
                TitleText = Translate("AppConnect"),
                DescriptionText = Translate("AppConnectDescription"),
                Icon = "\uF029",
                IsShown = true,
                IsGrantedShown = false,
                IsGranted = true
            });
            permissions.Add(new IconTextDescriptionModel
            {
                TitleText = Translate("ScanReady"),
                DescriptionText = Translate("ScanReadyDescription"),
                Icon = "\uF164",
                IsShown = true,
                IsGrantedShown = false,
                IsGranted = true
            });
            Model.Permissions = permissions;
        }
        private async Task CheckPermissionsTask()
        {
            Singleton<Logger>.Instance.Info("PermissionViewModel.CheckPermissions : launched");
            // When the settings say the page isn't needed, the code goes straight to the loading
            // view and clears the settings-return callback, so a later return from settings
            // doesn't run this check again.
            if (!Singleton<SettingsService>.Instance.ShouldLoadPermissionPage)
            {
                PageExtension.Navigate(new LoadingView(true));
                DevicePermissionService.ReturnedFromSettings = null;
                return;
            }
            SetModelValues();
            await SetButtonCommand(false);
        }
        private void SetModelValues()
        {
            Singleton<Logger>.Instance.Info("PermissionViewModel.SetModelValues : launched");
            var permissions = Model.Permissions;

            // Every row is reset to granted first; only permissions reported by the service can
            // turn a row to not granted.
            permissions.ForEach(x => x.IsGranted = true);
            var permissionsToRequest = DevicePermissionService.GetAllPermissionStates();
            foreach (var permissionRationaleToShow in permissionsToRequest)
            {
                // Item1 is converted to the plugin's permission type to find the row, and the row
                // counts as granted only when Item2 is exactly Granted.
                permissions.FirstOrDefault(x => x.Permission == permissionRationaleToShow.Item1.GetPermission()).IsGranted = permissionRationaleToShow.Item2 == Plugin.Permissions.Abstractions.PermissionStatus.Granted;
            };
            Model.Permissions = permissions;
        }
        private async Task SetButtonCommand(bool firstEntry)
        {
            Singleton<Logger>.Instance.Info("PermissionViewModel.SetButtonCommand : launched");
            // The only caller in this file passes false for firstEntry.
            var result = await DevicePermissionService.PermissionNeedsToBeGrantedAsync(firstEntry);
            // For any other result the button text and command are left as they were.
            if (result == PermissionNeeded.Yes)
            {
                Model.ContinueButtonText = Translate("GrantPermissions");
                Model.ContinueCommand = new Command(GrantPermissions);
            }
            else if (result == PermissionNeeded.YesButGoToSettings)
            {
                Model.ContinueButtonText = Translate("OpenSettings");
                Model.ContinueCommand = new Command(() =>
                   {
                       CrossPermissions.Current.OpenAppSettings();
                   });
                // Registers this check as the callback for returning from settings, so the rows
                // and button are refreshed after the user changes permissions there.
                DevicePermissionService.ReturnedFromSettings = CheckPermissions;
            }
        }

        private void CheckPermissions()
        {
            // Runs as a fire-and-forget task, so the constructor returns before the check
            // finishes; exceptions are logged and not rethrown.
            Task.Run(async () =>
            {
                try
                {
                    await CheckPermissionsTask();
                }
                catch (Exception ex)
                {
                    Singleton<Logger>.Instance.Error("PermissionViewModel.CheckPermissions - Error: " + ex.Message);
                }
            });
        }

        private void GrantPermissions()
        {
            Singleton<Logger>.Instance.Info("PermissionViewModel.GrantPermissions : launched");
            Task.Run(async () =>
            {
                await Task.WhenAll(new List<Task>()
                {
                    Task.Run(() =>
                    {
                        DevicePermissionService.RequestMissingPermissions();
                    })
                })
                .ContinueWith((_) =>
                {
                    CheckPermissions();
                });
            });
        }
    }
}
