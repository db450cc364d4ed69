/*
 * Builds the info mode results page in code. A background layout holds a centred 50x50 loading
 * indicator, a full-width error strip 100 high at the top, and a carousel that fills the page; all
 * three are bound to Model properties of the page's own view model.
 */
using System.Linq;
using CarouselView.FormsPlugin.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Controls;
using lantavel.SELNOZO.Access.UnifiedApp.Converters;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.InfoModeResultPage;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.InfoModeResultPage
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class InfoModeResultsView : ContentPage
    {

        /// <summary>
        /// Set only once the carousel has items whose first entry is non-null, and never cleared
        /// afterwards.
        /// </summary>
        InfoModeResultViewModel _viewModel;
        /// <summary>
        /// Assigned in InitializeComponent when the carousel is built.
        /// </summary>
        CarouselViewControl Carousel;

        /// <summary>
        /// InitializeComponent assigns the BindingContext before the carousel exists, so at that
        /// first call Carousel is null and the method returns early.
        /// </summary>
        protected override void OnBindingContextChanged()
        {
            base.OnBindingContextChanged();
            // Cast throws if any item is not an InfoModeSwipePage, and First throws on an empty source,
            // so an empty carousel source faults here.
            if(Carousel?.ItemsSource == null || Carousel.ItemsSource.Cast<InfoModeSwipePage>().First() == null) return;
            
            // A binding context of any other type makes this cast throw.
            _viewModel = ((InfoModeResultViewModel) BindingContext);
        }

        /// <summary>
        /// Throws if the key is missing or the resource is another type. TryGetValue, unlike the
        /// indexer, reaches the dictionaries App.xaml merges in through Source.
        /// </summary>
        private static T Resource<T>(string key)
        {
            Application.Current.Resources.TryGetValue(key, out var value);
            return (T)value;
        }

        private void InitializeComponent()
        {
            Resources = new ResourceDictionary
            {
                { "InverseBooleanConverter", new InverseBooleanConverter() }
            };
            SetValue(Xamarin.Forms.PlatformConfiguration.iOSSpecific.Page.UseSafeAreaProperty, true);
            this.SetBinding(TitleProperty, "Model.Title");
            NavigationPage.SetHasNavigationBar(this, true);
            NavigationPage.SetHasBackButton(this, true);
            AutomationId = "PAGE_INFO_MODE";
            BindingContext = new InfoModeResultViewModel();

            var layout = new AbsoluteLayout
            {
                AutomationId = "LAYOUT_INFO_MODE_BG",
                BackgroundColor = Resource<Color>("PageBgColorColor")
            };

            var loadingIndicator = new ActivityIndicator
            {
                AutomationId = "INDICATOR_INFO_MODE_LOADING",
                Color = Resource<Color>("ThemeColor"),
                VerticalOptions = LayoutOptions.CenterAndExpand,
                HorizontalOptions = LayoutOptions.CenterAndExpand
            };
            loadingIndicator.SetBinding(ActivityIndicator.IsRunningProperty, "Model.IsLoading");
            loadingIndicator.SetBinding(VisualElement.IsVisibleProperty, "Model.IsLoading");
            AbsoluteLayout.SetLayoutBounds(loadingIndicator, new Rectangle(0.5, 0.5, 50d, 50d));
            AbsoluteLayout.SetLayoutFlags(loadingIndicator, AbsoluteLayoutFlags.PositionProportional);
            layout.Children.Add(loadingIndicator);

            var errorLayout = new StackLayout
            {
                AutomationId = "LAYOUT_INFO_MODE_UNKNOWN_BG",
                BackgroundColor = Resource<Color>("ScanResultErrorColor"),
                Orientation = StackOrientation.Horizontal,
                Spacing = 15d,
                Padding = new Thickness(20d)
            };
            errorLayout.SetBinding(VisualElement.IsVisibleProperty, "Model.IsErrorMessageVisible");
            AbsoluteLayout.SetLayoutBounds(errorLayout, new Rectangle(0d, 0d, 1d, 100d));
            AbsoluteLayout.SetLayoutFlags(errorLayout, AbsoluteLayoutFlags.PositionProportional | AbsoluteLayoutFlags.WidthProportional);

            var errorIcon = new FontAwesomeLabel
            {
                AutomationId = "ICON_EXCLAMATION_TRIANGLE",
                FontFamily = Resource<OnPlatform<string>>("FontAwesomeSolid"),
                IconColor = Resource<Color>("TextFullLightColor"),
                VerticalOptions = LayoutOptions.Center,
                HorizontalOptions = LayoutOptions.Start
            };
            errorIcon.SetValue(FontAwesomeLabel.IconProperty, "f071");
            errorIcon.SetValue(FontAwesomeLabel.IconSizeProperty, 16d);
            errorLayout.Children.Add(errorIcon);

            var errorLabel = new Label
            {
                AutomationId = "LABEL_INFO_MODE_UNKNOWN_TEXT",
                TextColor = Resource<Color>("TextFullLightColor"),
                FontSize = Device.GetNamedSize(NamedSize.Body, typeof(Label)),
                LineBreakMode = LineBreakMode.CharacterWrap,
                FontAttributes = FontAttributes.Bold,
                VerticalOptions = LayoutOptions.CenterAndExpand,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            errorLabel.SetBinding(Label.TextProperty, "Model.ErrorText");
            errorLayout.Children.Add(errorLabel);
            layout.Children.Add(errorLayout);

            var carousel = Carousel = new CarouselViewControl
            {
                AutomationId = "CAROUSEL_INFO_MODE_PAGES",
                ShowIndicators = true,
                IndicatorsTintColor = Resource<Color>("ButtonReverseThemeColor"),
                CurrentPageIndicatorTintColor = Resource<Color>("ThemeColor"),
                VerticalOptions = LayoutOptions.FillAndExpand,
                HorizontalOptions = LayoutOptions.FillAndExpand,
                Orientation = CarouselViewOrientation.Horizontal,
                ItemTemplate = new DataTemplate(LoadPageTemplate)
            };
            carousel.SetBinding(CarouselViewControl.ItemsSourceProperty, "Model.Pages");
            AbsoluteLayout.SetLayoutBounds(carousel, new Rectangle(0d, 0d, 1d, 1d));
            AbsoluteLayout.SetLayoutFlags(carousel, AbsoluteLayoutFlags.All);
            layout.Children.Add(carousel);

            Content = layout;
        }

        /// <summary>
        /// The carousel's DataTemplate calls this, which creates a new swipe page view each time.
        /// </summary>
        private object LoadPageTemplate()
        {
            return new InfoModeSwipePageView();
        }
    }
}
