// Stand-in for CarouselView.FormsPlugin's CarouselViewControl: holds its items and position and shows the page of
// the current item (ItemTemplate with the item as BindingContext); a position change raises PositionSelected and
// runs PositionSelectedCommand.
using System;
using System.Collections;
using System.Collections.Specialized;
using System.Linq;
using System.Windows.Input;
using Xamarin.Forms;

namespace CarouselView.FormsPlugin.Abstractions
{
    public enum CarouselViewOrientation { Horizontal, Vertical }


    public class PositionSelectedEventArgs : EventArgs
    {
        public int NewValue { get; set; }
    }

    public class CarouselViewControl : ContentView
    {
        public static readonly BindableProperty ItemsSourceProperty = BindableProperty.Create(nameof(ItemsSource), typeof(IEnumerable), typeof(CarouselViewControl), null,
            propertyChanged: (b, o, n) => ((CarouselViewControl)b).OnItemsSourceChanged(o as IEnumerable, n as IEnumerable));

        public static readonly BindableProperty ItemTemplateProperty = BindableProperty.Create(nameof(ItemTemplate), typeof(DataTemplate), typeof(CarouselViewControl), null,
            propertyChanged: (b, o, n) => ((CarouselViewControl)b).ShowCurrent());

        public static readonly BindableProperty PositionProperty = BindableProperty.Create(nameof(Position), typeof(int), typeof(CarouselViewControl), 0, BindingMode.TwoWay,
            propertyChanged: (b, o, n) => ((CarouselViewControl)b).OnPositionChanged((int)n));

        public static readonly BindableProperty PositionSelectedCommandProperty = BindableProperty.Create(nameof(PositionSelectedCommand), typeof(ICommand), typeof(CarouselViewControl), null);

        /// <summary>
        /// ShowIndicators, the two tint colors, Orientation and IsSwipeEnabled are only stored in
        /// this stub. Nothing here reads them, so no indicator dots are drawn and no swipe ever
        /// moves Position, unlike the plugin, whose platform renderers draw the indicators and page
        /// through the items on a swipe.
        /// </summary>
        public static readonly BindableProperty ShowIndicatorsProperty = BindableProperty.Create(nameof(ShowIndicators), typeof(bool), typeof(CarouselViewControl), false);

        public static readonly BindableProperty IndicatorsTintColorProperty = BindableProperty.Create(nameof(IndicatorsTintColor), typeof(Color), typeof(CarouselViewControl), Color.Silver);

        public static readonly BindableProperty CurrentPageIndicatorTintColorProperty = BindableProperty.Create(nameof(CurrentPageIndicatorTintColor), typeof(Color), typeof(CarouselViewControl), Color.Gray);

        public static readonly BindableProperty OrientationProperty = BindableProperty.Create(nameof(Orientation), typeof(CarouselViewOrientation), typeof(CarouselViewControl), CarouselViewOrientation.Horizontal);

        public static readonly BindableProperty IsSwipeEnabledProperty = BindableProperty.Create(nameof(IsSwipeEnabled), typeof(bool), typeof(CarouselViewControl), true);

        public IEnumerable ItemsSource { get => (IEnumerable)GetValue(ItemsSourceProperty); set => SetValue(ItemsSourceProperty, value); }
        public DataTemplate ItemTemplate { get => (DataTemplate)GetValue(ItemTemplateProperty); set => SetValue(ItemTemplateProperty, value); }
        public int Position { get => (int)GetValue(PositionProperty); set => SetValue(PositionProperty, value); }
        public ICommand PositionSelectedCommand { get => (ICommand)GetValue(PositionSelectedCommandProperty); set => SetValue(PositionSelectedCommandProperty, value); }
        public bool ShowIndicators { get => (bool)GetValue(ShowIndicatorsProperty); set => SetValue(ShowIndicatorsProperty, value); }
        public Color IndicatorsTintColor { get => (Color)GetValue(IndicatorsTintColorProperty); set => SetValue(IndicatorsTintColorProperty, value); }
        public Color CurrentPageIndicatorTintColor { get => (Color)GetValue(CurrentPageIndicatorTintColorProperty); set => SetValue(CurrentPageIndicatorTintColorProperty, value); }
        public CarouselViewOrientation Orientation { get => (CarouselViewOrientation)GetValue(OrientationProperty); set => SetValue(OrientationProperty, value); }
        public bool IsSwipeEnabled { get => (bool)GetValue(IsSwipeEnabledProperty); set => SetValue(IsSwipeEnabledProperty, value); }

        public event EventHandler<PositionSelectedEventArgs> PositionSelected;

        /// <summary>Number of items.</summary>
        public int Count => ItemsSource?.Cast<object>().Count() ?? 0;

        /// <summary>The item at Position, or null.</summary>
        public object CurrentItem => ItemsSource?.Cast<object>().ElementAtOrDefault(Position);


        private void OnItemsSourceChanged(IEnumerable oldItems, IEnumerable newItems)
        {
            if (oldItems is INotifyCollectionChanged oldNcc) oldNcc.CollectionChanged -= OnCollectionChanged;
            if (newItems is INotifyCollectionChanged newNcc) newNcc.CollectionChanged += OnCollectionChanged;
            ClampAndShow();
        }

        private void OnCollectionChanged(object sender, NotifyCollectionChangedEventArgs e) => ClampAndShow();

        private void ClampAndShow()
        {
            int count = Count;
            if (count > 0 && Position >= count) Position = count - 1;
            else ShowCurrent();
        }

        private void OnPositionChanged(int position)
        {
            ShowCurrent();
            var args = new PositionSelectedEventArgs { NewValue = position };
            PositionSelected?.Invoke(this, args);
            var command = PositionSelectedCommand;
            if (command != null && command.CanExecute(args)) command.Execute(args);
        }

        private void ShowCurrent()
        {
            var item = CurrentItem;
            var template = ItemTemplate;
            if (item == null || template == null) { Content = null; return; }
            if (template is DataTemplateSelector selector) template = selector.SelectTemplate(item, this);
            var view = template.CreateContent() as View;
            if (view != null) view.BindingContext = item;
            Content = view;
        }
    }
}

namespace CarouselView.FormsPlugin.Droid
{
    /// <summary>The Android renderer's entry: on a device Init only makes sure the renderer assembly is loaded.</summary>
    public class CarouselViewRenderer
    {
        public static void Init()
        {
            Initialized = true;
        }

        public static bool Initialized { get; private set; }
    }
}
