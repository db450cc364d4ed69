/*
 * Composes a feedback email from the text the user typed. A block of diagnostics follows between
 * "--" lines: the stored session URL and terminal number, device maker and model, platform, OS
 * version and idiom, app version and build, and the current UTC time. The message is handed to the
 * device's mail composer, and any failure is logged.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Windows.Input;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using Xamarin.Essentials;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.ViewModels.SettingsPage
{
    public class FeedbackViewModel
    {
        //================================
        #region Properties

        public ICommand SendEmailCommand => new Command(SendEmailTapped);
        public PageFeedbackModel Model { get; set; }

        #endregion

        //================================
        #region Constructors

        public FeedbackViewModel()
        {
            Model = new PageFeedbackModel();
        }

        #endregion

        //================================
        #region Methods


        private async void SendEmailTapped()
        {
            string sendTo = "feedback@vendor.example";
            // The subject uses the app's display name from AppInfo.
            string subject = AppInfo.Name + " feedback";
            string url = "URL: " + Singleton<SessionService>.Instance.Session.StoredURL + Environment.NewLine;
            string terminalNo = $"Terminal: {Singleton<SessionService>.Instance.Session.StoredTerminalNo}{Environment.NewLine}";
            string userAgent = "User Agent: " + DeviceInfo.Manufacturer + " " + DeviceInfo.Model + Environment.NewLine;
            string os = $"OS: {DeviceInfo.Platform} {DeviceInfo.VersionString} {DeviceInfo.Idiom}{Environment.NewLine}";
            string appVersion = "App Version: " + AppInfo.VersionString + " (" + AppInfo.BuildString + ")" + Environment.NewLine;
            // The time comes from DateTime.UtcNow, formatted with abbreviated weekday and month
            // names, then day, month, year and time.
            string utcDate = "Utc Date: " + DateTime.UtcNow.ToString("ddd, MMM, dd.MM.yyyy HH:mm:ss [zzz]") + Environment.NewLine;

            // Two line breaks separate the user's text from the diagnostics. Each diagnostic
            // string already ends with Environment.NewLine.
            string body = Model.FeedbackText + Environment.NewLine + Environment.NewLine
                           + "--" + Environment.NewLine
                           + url
                           + terminalNo
                           + userAgent
                           + os
                           + appVersion
                           + utcDate
                           + "--";

            var emailMessage = new EmailMessage
            {
                Subject = subject,
                Body = body,
                To = new List<string> { sendTo }
            };

            try
            {
                // ComposeAsync opens the composer for the user to send the message. It throws when
                // the device has no mail support, and that exception lands in the catch below.
                await Email.ComposeAsync(emailMessage);
            }
            catch (Exception e)
            {
                Singleton<Logger>.Instance.Error("FeedbackViewModel.SendEmailTapped: " + e.Message);
            }
        }

        #endregion
    }
}
