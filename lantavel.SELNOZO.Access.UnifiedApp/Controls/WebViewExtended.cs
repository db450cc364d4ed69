/*
 * Lets view models react to page loads in a web view by binding commands instead of handling
 * events. Each Navigating and Navigated event is forwarded to its bound command, with the event
 * arguments as the parameter. The event is skipped when no command is bound or CanExecute refuses
 * it.
 */
using System;
using System.Windows.Input;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Controls
{
    public class WebViewExtended : WebView
    {
        public static readonly BindableProperty NavigatingCommandProperty =
            BindableProperty.Create("NavigatingCommand", typeof(ICommand), typeof(WebViewExtended),
                propertyChanged: NavigatingCommandPropertyChanged);

        public static readonly BindableProperty NavigatedCommandProperty =
            BindableProperty.Create("NavigatedCommand", typeof(ICommand), typeof(WebViewExtended),
                propertyChanged: NavigatedCommandPropertyChanged);

        public WebViewExtended()
        {
            // Navigating and Navigated are both subscribed here, so each bound command is called
            // from this class.
            base.Navigating += OnNavigating;
            base.Navigated += OnNavigated;
        }

        private void OnSourceChanged(object sender, EventArgs e)
        {

        }

        #region navigatingCommand
        public ICommand NavigatingCommand
        {
            get => (ICommand)GetValue(NavigatingCommandProperty);
            set => SetValue(NavigatingCommandProperty, value);
        }

        /// <summary>
        /// The callback writes back the value just stored. An equal value raises no further change,
        /// so this does not loop.
        /// </summary>
        private static void NavigatingCommandPropertyChanged(BindableObject bindable, object oldValue, object newValue)
        {
            ((WebViewExtended)bindable).NavigatingCommand = (ICommand)newValue;
        }
        #endregion

        #region navigatedCommand

        public ICommand NavigatedCommand
        {
            get => (ICommand)GetValue(NavigatedCommandProperty);
            set => SetValue(NavigatedCommandProperty, value);
        }

        private static void NavigatedCommandPropertyChanged(BindableObject bindable, object oldValue, object newValue)
        {
            ((WebViewExtended)bindable).NavigatedCommand = (ICommand)newValue;
        }
        #endregion

        /// <summary>
        /// Passing the event args lets the command read the target URL and set Cancel to block the
        /// navigation before it starts.
        /// </summary>
        private void OnNavigating(object sender, WebNavigatingEventArgs e)
        {
            if (NavigatingCommand == null)
            {
                return;
            }

            if (NavigatingCommand.CanExecute(e))
            {
                NavigatingCommand.Execute(e);
            }
        }

        /// <summary>
        /// This runs after loading ends; the args carry the URL and the navigation result.
        /// </summary>
        private void OnNavigated(object sender, WebNavigatedEventArgs e)
        {
            if (NavigatedCommand == null)
            {
                return;
            }

            if (NavigatedCommand.CanExecute(e))
            {
                NavigatedCommand.Execute(e);
            }
        }
    }
}
