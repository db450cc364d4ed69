/*
 * Presents the session's area changes as a selectable list in a dialog and then commits or
 * discards the user's pick. The constructor loads the list from the session and publishes two
 * static hooks, so other view models can open the dialog or refresh its texts on the most recently
 * built instance. Tapping an entry only moves the selection marks. Confirm writes the pick to the
 * session and settings and notifies the header, while cancel restores the marks for the last
 * committed ID; both hide the dialog and set the scan state back to Main.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using System;
using System.Collections.Generic;
using System.Linq;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using System.Windows.Input;
using Xamarin.Forms;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using System.Threading.Tasks;
using SessionAreaChange = lantavel.selnozo.access.TransObjects.ClientSession.AreaChange;

namespace lantavel.SELNOZO.Access.UnifiedApp.ViewModels.ScanPage
{
    public class AreaChangesViewModel : IDialogViewModelTemplate
    {
        /// <summary>
        /// _previousSelected holds the committed area change ID and _selected the one last tapped;
        /// cancel copies the first back into the second.
        /// </summary>
        int _previousSelected;
        int _selected;

        public static Action ShowForm;
        public static Action Relogon;

        public ICommand AreaSelectedItemChangedCommand { get { return new Command<int>(OnAreaSelected); } }
        public ICommand PositiveButtonCommand { get { return new Command(OnAreaConfirm); } }
        public ICommand NegativeButtonCommand { get { return new Command(OnAreaCancel); } }

        public PageAreaChangesModel Model { get; set; }

        public AreaChangesViewModel()
        {
            Model = new PageAreaChangesModel();

            FillAreaChangesList();

            ShowForm = ShowAreaChanges; ;
            Relogon = RelogonTrigger;
        }

        void FillAreaChangesList()
        {
            Model.AreaChanges.Clear();

            var isReverted = Singleton<SessionService>.Instance.Session.AreasReverted;

            // Each session entry is wrapped together with the session's AreasReverted flag, and
            // only entries whose ID equals CurrentAreaChangeID get marked as selected, so none are
            // marked if no ID matches.
            var areaChanges = new List<SessionAreaChange>(Singleton<SessionService>.Instance.Session.AreaChangeDict.Values);
            areaChanges.ForEach(x => Model.AreaChanges.Add(new Models.AreaChange(x, isReverted)));
            Model.AreaChanges.ForEach(x => x.IsSelected = x.SessionAreaChange.AreachangeID == Singleton<SessionService>.Instance.Session.CurrentAreaChangeID);

            _selected = _previousSelected =  Singleton<SessionService>.Instance.Session.CurrentAreaChangeID;

            Singleton<Logger>.Instance.Info($"AreaChangesViewModel.FillAreaChangesList - AreaChanges: {Model.AreaChanges.Count()}");
        }

        void OnAreaSelected(int areaChangeId)
        { 
            // Read from the session rather than from _selected, so with 5 committed, picking 7 and
            // then 9 and cancelling still reverts to 5.
            _previousSelected = Singleton<SessionService>.Instance.Session.CurrentAreaChangeID;
            _selected = areaChangeId;

            Task.Run(() =>
            {

                // Marks are updated off the calling thread and the task is not awaited, so the
                // handler returns before the list reflects the pick.
                Model.AreaChanges.ForEach(x => x.IsSelected = (x.SessionAreaChange.AreachangeID == areaChangeId));
            }).ConfigureAwait(false);
        }

        void OnAreaConfirm()
        {
            Model.IsFormVisible = false;
            _previousSelected = _selected;
            Task.Run(() =>
            {
                ScanViewModel.SetStatus?.Invoke(ScanState.Main);

                // The pick is stored both in the live session and in the settings before the
                // header is told to refresh.
                Singleton<SessionService>.Instance.Session.CurrentAreaChangeID = _selected;
                SettingsService.CurrentAreaChange = _selected;

                HeaderViewModel.AreasChanged?.Invoke();

            }).ConfigureAwait(false);
        }

        void OnAreaCancel()
        {
            Model.IsFormVisible = false;
            _selected = _previousSelected;
            Task.Run(() =>
            {
                ScanViewModel.SetStatus?.Invoke(ScanState.Main);

                Model.AreaChanges.ForEach(x => x.IsSelected = (x.SessionAreaChange.AreachangeID == _previousSelected));
            }).ConfigureAwait(false);
        }

        public void RelogonTrigger()
        {
            Model.UpdateTranslations();
        }

        void ShowAreaChanges()
        {
            // Opening is refused while the scan status lies strictly between Main and Undefined,
            // which depends on the enum's declared order.
            if (((ScanViewModel.ScanStatus > ScanState.Main) && (ScanViewModel.ScanStatus < ScanState.Undefined)))
                return;

            Model.IsFormVisible = true;
        }

    }
}
