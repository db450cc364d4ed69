using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Windows.Input;
using lantavel.SELNOZO.Access.UnifiedApp.Html;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using lantavel.SELNOZO.Access.UnifiedApp.Styles;
using lantavel.SELNOZO.Access.UnifiedApp.Views.SettingsPage.Subpages;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.ViewModels.SettingsPage
{
    public class FaqViewModel : BindableBase
    {
        //================================
        #region Private Fields

        private bool _firstTime = true;
        #endregion

        //================================
        #region Properties
        public ICommand FaqTapCommand => new Command<string>(OnFaqTapped);

        public PageFaqModel Model { get; set; }

        #endregion

        //================================
        #region Constructors

        public FaqViewModel()
        {
            Model = new PageFaqModel();
        }

        #endregion

        //================================
        #region Methods

        public async void OnAppearing()
        {
            if (!_firstTime)
                return;

            _firstTime = false;
            Model.IsLoading = true;
            // SetModelAsync does all its work synchronously and returns a completed task, so the
            // list is built before this await.
            await SetModelAsync().ConfigureAwait(false);
        }
        
        private Task SetModelAsync()
        {
            Model.AllFaqs = new List<FaqModel>();

            try
            {
                var faqs = Faq.GetAllFaqItems();
                FaqModel faq;

                // Pairs with a null value get the title background color, IsFaqTitle false and no
                // search text. Pairs with a value get the page background color and IsFaqTitle
                // true.
                foreach (var faqItem in faqs)
                {
                    faq = new FaqModel
                    {
                        BackgroundColor = faqItem.Value == null ? StylesHelper.GetConfigTitleBackColor() : StylesHelper.GetPageBgColor(),
                        FaqTitle = faqItem.Key, 
                        IsFaqTitle = faqItem.Value == null ? false : true, 
                        Body = faqItem.Value,
                        Search = faqItem.Value == null ? null :  Regex.Replace(faqItem.Value, "<.*?>", string.Empty), 
                        IsVisible = true
                    };

                    // The non-greedy pattern removes each tag separately. For example, title
                    // "Login" with body "<b>Reset</b> it" gives the search text "login reset it".
                    if (faq.Search != null)
                    {
                        faq.Search = faq.FaqTitle.ToLowerInvariant() + " " + faq.Search.ToLowerInvariant();
                    }

                    Model.AllFaqs.Add(faq);
                }
            }
            catch (Exception e)
            {
                // An exception stops the loop, but entries added before it stay in the list and
                // loading still finishes below.
                Singleton<Logger>.Instance.Error("FaqViewModel.SetModelAsync - Error: " + e.Message);
            }
            

            // FilteredFaqs starts as the same list reference as AllFaqs, not a copy.
            Model.FilteredFaqs = Model.AllFaqs;
            Model.IsLoading = false;
            return Task.CompletedTask;
        }

        private async void OnFaqTapped(string parameter)
        {
            try
            {
                // The first entry with an exactly equal title is used. If none matches,
                // FirstOrDefault yields null, and the dereference throws into the catch below.
                var answer = Model.FilteredFaqs.Where(x => x.FaqTitle == parameter).FirstOrDefault().Body;

                if (answer == null)
                    return;

                var navigation = Application.Current.MainPage.Navigation;

                if (answer.StartsWith("app://"))
                {
                    var content = Routing.GetOrCreateContent(answer.Replace("app://", ""));

                    if (content == null)
                        return;

                    var page = content as ContentPage;

                    var topPage = navigation.NavigationStack[navigation.NavigationStack.Count - 1];

                    if (topPage.GetType() != page.GetType())
                    {
                        await navigation.PushAsync(page, false);
                    }

                    return;
                }

                // Otherwise the title and answer HTML go to a new FaqItemView, which is pushed
                // with animation.
                var newPage = new FaqItemView(parameter, answer);
                var currentTopPage = navigation.NavigationStack[navigation.NavigationStack.Count - 1]; 
                if (currentTopPage.GetType() != newPage.GetType())
                {
                    await navigation.PushAsync(newPage);
                }
            }
            catch (Exception x)
            {
                Singleton<Logger>.Instance.Error("FaqViewModel.OnFaqTapped - Error: " + x.Message);
            }

        }
       
        #endregion
    }
}
