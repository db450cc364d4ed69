using System;
using System.Collections.Generic;
using lantavel.selnozo.access.TransObjects;
using static lantavel.selnozo.access.TransObjects.ClientSession;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.ScanPage;

namespace lantavel.SELNOZO.Access.UnifiedApp.Services
{
    /// <summary>
    /// Provides a Sync Frontend implementation as <see cref="ISyncFrontend"/> and <see cref="IConnectionStateChanged"/>.
    /// Makes it easier for clients using Frontend logic.
    /// </summary>
    /// <remarks>
    /// Should be injected in xamarin ioc containers to simply be called by mvvm.
    /// </remarks>
    public class SyncFrontendService : Singleton<SyncFrontendService>, ISyncFrontend, IConnectionStateChanged
    {
        #region Public Properties

        /// <summary>
        /// Delegated action to register to get notified of <see cref="eConnectionFlags"/> changed.
        /// </summary>
        public Action<eConnectionFlags> OnConnectionStateChanged { get; set; }

        /// <summary>
        /// Delegated action to register to get notified of synchronized event list changed.
        /// </summary>
        public Action<List<EventData>> OnSyncedEventListChanged { get; set; }

        /// <summary>
        /// Delegated action to register to get notified of sync errors.
        /// </summary>
        public Action<Exception> OnSyncErrorOccured { get; set; }

        /// <summary>
        /// Delegated action to register to get notified of sync percentage changed.
        /// </summary>
        public Action<int> OnSyncPercentageChanged { get; set; }

        /// <summary>
        /// Delegated action to register to get notified of synchronization state.
        /// </summary>
        public Action<eSyncState> OnSyncStateChanged { get; set; }

        #endregion Public Properties

        #region Internal Properties

        /// <summary>
        /// Gets the event list.
        /// </summary>
        internal List<EventData> EventList { get; set; } = new List<EventData>();

        /// <summary>
        /// Gets the sync percentage.
        /// </summary>
        internal int Percentage { get; set; } = 0;

        /// <summary>
        /// Gets the last sync time.
        /// </summary>
        internal DateTime Synchronized { get; set; }

        #endregion Internal Properties

        #region Private Fields
        
        /// <summary>
        /// Indicates whether a <see cref="ISyncFrontend"/> has been set for session.
        /// </summary>
        private bool _isSyncFrontendSet = true;

        #endregion Private Fields

        #region Public Methods

        /// <summary>
        /// Starts the sync frontend by setting the <see cref="ISyncFrontend"/> instance to session.
        /// </summary>
        public void StartSyncFrontend()
        {
            // The field starts as true, so the first start does not hand this instance to the
            // session; only a start after a stop does.
            if (!_isSyncFrontendSet)
            {
                Singleton<SessionService>.Instance.Session.SetSyncFrontend(this);
                _isSyncFrontendSet = true;
            }

            // The delegates are registered on every start, including the first one, where the
            // frontend itself is not set.
            Singleton<SessionService>.Instance.Session.RegisterRelogonNotificationDelegate(OnRelogonCalled);
            Singleton<SessionService>.Instance.Session.RegisterUpdateNotificationDelegate(OnUpdateNotificationCalled);
        }

        /// <summary>
        /// Stops the sync frontend.
        /// </summary>
        public void StopSyncFrontend()
        {
            // Only the relogon delegate is cleared here; the update notification delegate stays
            // registered after a stop.
            if (_isSyncFrontendSet)
            {
                Singleton<SessionService>.Instance.Session.SetSyncFrontend(null);
                Singleton<SessionService>.Instance.Session.RegisterRelogonNotificationDelegate(null);
            }

            // Clearing the flag makes the next start set the frontend on the session again.
            _isSyncFrontendSet = false;

            // A fresh list, zero and the default DateTime reset the cached sync state, so the next
            // screen does not show data from the stopped session.
            EventList = new List<EventData>();
            Percentage = 0;
            Synchronized = new DateTime();
        }

        #endregion Public Methods

        #region Private Methods

        #region Event Invocation on Relogon

        private void OnRelogonCalled()
        {
            // The config is refreshed before the scan view reacts, so the relogon handler reads
            // the new settings.
            Singleton<SettingsService>.Instance.RefreshConfig();

            ScanViewModel.Relogon?.Invoke();
        }

        private void OnUpdateNotificationCalled()
        {
            BottomMenuViewModel.ShowUpdateReminder?.Invoke();
        }

        #endregion Event Invocation on Relogon

        #endregion Private Methods

        #region Interfaces

        #region ISyncFrontend

        /// <inheritdoc />
        public void ConnectionStateChanged(eConnectionFlags connectionState)
        {
            OnConnectionStateChanged?.Invoke(connectionState);
        }

        /// <inheritdoc />
        public void SyncedEventListChanged(List<EventData> eventList)
        {
            // One UTC timestamp is used both for the in-memory value and for the persisted last
            // sync time, so the two always match.
            Synchronized = DateTime.UtcNow;
            EventList = eventList;
            OnSyncedEventListChanged?.Invoke(eventList);

            // Persisted after subscribers are notified; an exception in a subscriber skips this
            // step.
            Singleton<SettingsService>.Instance.LastEventsSyncUTC = Synchronized;
        }

        /// <inheritdoc />
        public void SyncErrorOccured(Exception ex)
        {
            OnSyncErrorOccured?.Invoke(ex);
        }

        /// <inheritdoc />
        public void SyncPercentageChanged(int percentage)
        {
            // The value is cached before the handler runs, so a screen opened later can read the
            // last percentage.
            Percentage = percentage;

            OnSyncPercentageChanged?.Invoke(percentage);
        }

        /// <inheritdoc />
        public void SyncStateChanged(eSyncState syncState)
        {
            OnSyncStateChanged?.Invoke(syncState);
        }

        #endregion ISyncFrontend

        #region IConnectionStateChanged

        /// <inheritdoc />
        public void ConnectionErrorOccured(Exception ex)
        {
            // Only EVACException is forwarded to the sync error handler; other connection errors
            // are dropped here.
            if (ex is EVACException)
            {
                OnSyncErrorOccured?.Invoke(ex);
            }
        }

        #endregion IConnectionStateChanged

        #endregion Interfaces
    }
}
