/*
 * Hosts the Xamarin.Forms app: the constructor turns on the experimental Shapes flag and loads the
 * XAML, start shows a loading view, and sleep and resume are passed to callbacks that other code
 * may assign.
 */
using System;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Views.LoadingPage;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class App : Application
    {
        #region Events --------------------------------------------------------------------------------------

        /// <summary>
        /// Resume passes true and sleep passes false; while a field is null, that event is ignored.
        /// </summary>
        public Action<bool> OnResumeAction;
        public Action<bool> OnSleepAction;

        #endregion Events -----------------------------------------------------------------------------------

        #region Constructors/Destructor ---------------------------------------------------------------------
        public App()
        {
            // The flag is set before InitializeComponent so the XAML loads with it already active.
            Device.SetFlags(new string[] { "Shapes_Experimental" });

            InitializeComponent();
        }

        protected override void OnStart()
        {
            base.OnStart();

            new LoadingView(true).Navigate();
        }

        protected override void OnSleep()
        {
            OnSleepAction?.Invoke(false);
        }

        protected override void OnResume()
        {
            OnResumeAction?.Invoke(true);
        }

        #endregion Constructors/Destructor ------------------------------------------------------------------
    }
}
