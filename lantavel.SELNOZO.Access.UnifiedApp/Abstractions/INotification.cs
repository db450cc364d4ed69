/*
 * Native dialog calls that return nothing; answers arrive through callbacks, so work that depends
 * on the answer belongs inside the callback.
 */
using System;

namespace lantavel.SELNOZO.Access.UnifiedApp.Abstractions
{
    /// <summary>
    /// Native dialogs: popups, questions and action sheets.
    /// </summary>
    public interface INotification
    {
        void ShowPopUp(string title, string message, string ok);
        void ShowPopUp(string title, string message, string ok, Action callback);
        /// <summary>
        /// The callback takes bool?, so it may get null as well as true or false.
        /// </summary>
        void ShowQuestion(string title, string message, string ok, string cancel, Action<bool?> callback);
        void ShowActionSheet(string title, string cancel, string[] buttons, Action<string> callback);
    }
}
