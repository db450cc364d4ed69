/*
 * Thin static front for the platform notification service, showing pop-ups, confirmation questions
 * and action sheets. Empty button captions are replaced by translated OK and Cancel texts.
 */
using System;

using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;

using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Services
{
  sealed class MessageBoxService
  {
    /// <summary>
    /// Resolved once when the class is first used; every method calls this same instance.
    /// </summary>
    static INotification notification = DependencyService.Get<INotification>();

    //
    // Methoden 
    //
    internal static void DisplayMessage(string title, string message, string confirm = null)
    {
      confirm = string.IsNullOrEmpty(confirm) ? TranslateExtension.Translate("OK") : confirm;
      notification.ShowPopUp(title, message, confirm);
    }

    internal static void DisplayMessageResult(Action callback, string title, string message, string confirm = null)
    {
      confirm = string.IsNullOrEmpty(confirm) ? TranslateExtension.Translate("OK") : confirm;
      notification.ShowPopUp(title, message, confirm, callback);
    }

    internal static void AskForConfirmation(Action<bool?> callback, string title, string message, string confirm = null, string cancel = null)
    {
      confirm = string.IsNullOrEmpty(confirm) ? TranslateExtension.Translate("OK") : confirm;
      cancel = string.IsNullOrEmpty(cancel) ? TranslateExtension.Translate("Cancel") : cancel;
      notification.ShowQuestion(title, message, confirm, cancel, callback);
    }

    /// <summary>
    /// Unlike the other methods, this passes an empty cancel caption on as it is.
    /// </summary>
    internal static void DisplayActionSheet(Action<string> callback, string title, string cancel, string[] buttons)
    {
      notification.ShowActionSheet(title, cancel, buttons, callback);
    }
  }
}
