/*
 * Builds and drives a swipeable tutorial. OnAppearing calls SetPageData, which uses either the
 * hardware-scanner page set or the software set with an intro page in front. It pairs each image
 * with the description at the same position and stores the pages in Model. The Next button and
 * position-selected commands both keep PageButtonVisible and LastPageButtonVisible in step with
 * PageSelectedIndex: the first is shown before the last page, the second from the last page on.
 * Exit turns off the intro flag and loads a LoadingView with soft login.
 */
using System;
using System.Linq;
using System.Windows.Input;
using Xamarin.Forms;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using lantavel.SELNOZO.Access.UnifiedApp.Views.ScanPage;
using CarouselView.FormsPlugin.Abstractions;
using System.Collections.Generic;
using lantavel.SELNOZO.Access.UnifiedApp.Views.LoadingPage;

namespace lantavel.SELNOZO.Access.UnifiedApp.ViewModels.TutorialPage
{
    public class TutorialViewModel : BindableBase
    {
        #region -- Public Properties

        /// <summary>
        /// Each read of these properties creates a new Command instance.
        /// </summary>
        public ICommand ExitCommand => new Command(OnExitTapped);

        public ICommand PositionSelectedCommand => new Command<PositionSelectedEventArgs>(OnPositionSelectedTapped);

        public ICommand NextButtonCommand => new Command(OnNextButtonTapped);

        public PageTutorialModel Model { get; set; }

        #endregion

        #region -- Constructor --

        public TutorialViewModel()
        {
            Singleton<Logger>.Instance.Info($"TutorialViewModel : launched");

            Model = new PageTutorialModel();
        }

        #endregion

        #region -- DataBindings --

        /// <summary>
        /// Rebuilds the page list every time the view appears, replacing the previous list.
        /// </summary>
        internal void OnAppearing()
        {
            SetPageData();
        }

        private void SetPageData()
        {
            Singleton<Logger>.Instance.Info("TutorialViewModel.SetPageData : launched");

            // Declared outside the try so that pages added before an exception are still assigned
            // to Model.
            var listPages = new List<TutorialSwipePageModel>();

            try
            {
                IEnumerable<string> images;
                IEnumerable<string> descriptions;
                int length;

                // if the hardwarescanner is available, show only the hardware tutorial without intro page
                if (Singleton<SettingsService>.Instance.IsHardwareScannerAvailable)
                {
                    images = "tutorial_hw_1.png".GetFiles();
                    descriptions = Model.DescriptionHardware.GetFiles();
                    // The page count comes from the images alone, so descriptions needs at least
                    // as many entries.
                    length = images.Count();
                }
                else
                {
                    images = "tutorial_1.png|tutorial_2.png".GetFiles();
                    descriptions = Model.DescriptionSowtware.GetFiles();
                    length = images.Count();

                    // In software mode the intro page sits at index 0, which moves the image pages
                    // up by one.
                    var introTutorialPageSw = new TutorialSwipePageModel
                    {
                        Title = Model.Title,
                        Subtitle = Model.Subtitle,
                        Logo = ImageSource.FromFile("logo_selnozo_star"),
                        IsIntroPage = true
                    };

                    listPages.Add(introTutorialPageSw);
                }

                // Image and description are paired by index; a shorter description list throws,
                // and only the pages added so far are kept.
                for (int i = 0; i < length; i++)
                {
                    var tutorialPageSw = new TutorialSwipePageModel
                    {
                        Image = ImageSource.FromFile(images.ToArray()[i]),
                        Description = descriptions.ToArray()[i],
                        IsIntroPage = false
                    };
                    listPages.Add(tutorialPageSw);
                }
            }
            catch (Exception e)
            {
                // The exception is only logged, and the method goes on with whatever pages were
                // built.
                Singleton<Logger>.Instance.Error($" TutorialViewModel.SetPageData : {e.Message}");
            }

            Model.ListPages = listPages;
            Model.PagesCount = Model.ListPages.Count();
            // Example: two software images plus the intro give 3 pages, so indexes 0 and 1 show
            // the Next button and index 2 shows the last-page button. With no pages, PagesCount -
            // 1 is -1, so index 0 shows the last-page button.
            Model.PageButtonVisible = Model.PageSelectedIndex < Model.PagesCount - 1;
            Model.LastPageButtonVisible = Model.PageSelectedIndex >= Model.PagesCount - 1;

            Singleton<Logger>.Instance.Info($"TutorialViewModel.SetPageData : end with {Model}");
        }

        private void OnNextButtonTapped()
        {
            // The index can reach PagesCount; from PagesCount - 1 upward only the last-page button
            // stays visible.
            if (Model.PageSelectedIndex < Model.PagesCount)
            {
                Model.PageSelectedIndex++;
            }

            Model.PageButtonVisible = Model.PageSelectedIndex < Model.PagesCount - 1;
            Model.LastPageButtonVisible = Model.PageSelectedIndex >= Model.PagesCount - 1;
        }

        private void OnPositionSelectedTapped(PositionSelectedEventArgs e)
        {
           Singleton<Logger>.Instance.Info("TutorialViewModel.OnPositionSelectedTapped: launched");

            // The event args are not read; the flags are recomputed from Model.PageSelectedIndex
            // as it stands.
            Model.PageButtonVisible = Model.PageSelectedIndex < Model.PagesCount - 1;
            Model.LastPageButtonVisible = Model.PageSelectedIndex >= Model.PagesCount - 1;
        }

        #endregion

        #region -- ButtonEvents --

        private void OnExitTapped()
        {
            Singleton<Logger>.Instance.Info("TutorialViewModel.OnExitTapped : launched");

            // The setting is written only when it is currently true, and it is off before the
            // loading page opens.
            if(Singleton<SettingsService>.Instance.ShouldLoadShowIntro)
            {
                Singleton<SettingsService>.Instance.ShouldLoadShowIntro = false;
            }

            PageExtension.LoadPage(new LoadingView(softLogin: true));
        }
        #endregion
    }
}
