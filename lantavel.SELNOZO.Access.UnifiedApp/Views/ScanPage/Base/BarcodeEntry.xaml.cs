/*
 * Wraps a keyboard text entry in a view and ties its focus to the view's visibility: showing the
 * view focuses the entry and hiding it unfocuses it. A static property exposes the entry of the
 * most recently constructed instance, and focus errors are logged instead of thrown.
 */
using System;
using System.Runtime.CompilerServices;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.ScanPage.Base
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class BarcodeEntry : ContentView
    {
        /// <summary>
        /// Static and shared, so each new instance replaces the previous one's entry here.
        /// </summary>
        internal static Entry KeyboardEntry { get; private set; }

        public BarcodeEntry()
        {
            InitializeComponent();
            // Must follow InitializeComponent, which creates the named keyboardEntry element.
            KeyboardEntry = keyboardEntry;
        }

        protected override void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            try
            {
                // ReSharper disable once SwitchStatementMissingSomeCases
                switch (propertyName)
                {
                    case nameof(IsVisible) when IsVisible:
                        keyboardEntry.Focus();
                        break;

                    case nameof(IsVisible) when !IsVisible:
                        keyboardEntry.Unfocus();
                        break;
                }
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error($"BarcodeEntry.PropertyChanged: Property:{propertyName}, Error: {ex.Message}");
            }

            // Runs even after a caught exception, so the property change is still passed to the
            // base view.
            base.OnPropertyChanged(propertyName);
        }
    }
}
