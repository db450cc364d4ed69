/*
 * Draws one icon glyph as two labels stacked in the same bounds, so the back (secondary) and front
 * (primary) layers can have their own opacity while sharing font, size, color and alignment. Each
 * bindable property's change callback copies the new value onto both labels (the opacity
 * properties touch only their own label). The constructor builds the labels, picks a font family
 * for the platform and copies the current property values across, because callbacks run only when
 * a value changes. Setting Icon turns a hex code string into a character for each layer, shows the
 * control and fades it in; taps fade it as well.
 */
using System;
using System.Globalization;
using System.Collections.Specialized;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Controls
{
    public class FontAwesomeLabel : AbsoluteLayout
    {
        public static readonly BindableProperty HorizontalIconAlignmentProperty =
            BindableProperty.Create("HorizontalTextAlignment", typeof(TextAlignment), typeof(FontAwesomeLabel),
                TextAlignment.Start, BindingMode.OneWay, propertyChanged: OnHorizontalIconAlignmentPropertyChanged);

        public TextAlignment HorizontalIconAlignment
        {
            get => (TextAlignment) GetValue(HorizontalIconAlignmentProperty);
            set => SetValue(HorizontalIconAlignmentProperty, value);
        }

        private static void OnHorizontalIconAlignmentPropertyChanged(BindableObject bindable, object oldValue,
            object newValue)
        {
            var control = (FontAwesomeLabel)bindable;
            control.primaryLabel.HorizontalTextAlignment = (TextAlignment) newValue;
            control.secondaryLabel.HorizontalTextAlignment = (TextAlignment) newValue;
        }

        public static readonly BindableProperty VerticalIconAlignmentProperty =
            BindableProperty.Create("VerticalTextAlignment", typeof(TextAlignment), typeof(FontAwesomeLabel),
                TextAlignment.Start, BindingMode.OneWay, propertyChanged: OnVerticalIconAlignmentPropertyChanged);

        public TextAlignment VerticalIconAlignment
        {
            get => (TextAlignment) GetValue(VerticalIconAlignmentProperty);
            set => SetValue(VerticalIconAlignmentProperty, value);
        }

        private static void OnVerticalIconAlignmentPropertyChanged(BindableObject bindable, object oldValue,
            object newValue)
        {
            var control = (FontAwesomeLabel)bindable;
            control.primaryLabel.VerticalTextAlignment = (TextAlignment) newValue;
            control.secondaryLabel.VerticalTextAlignment = (TextAlignment) newValue;
        }

        public static readonly BindableProperty IconSizeProperty =
            BindableProperty.Create("IconSize", typeof(double), typeof(FontAwesomeLabel), 12.0, BindingMode.OneWay,
                propertyChanged: OnIconSizePropertyChanged);

        public double IconSize
        {
            get => (double) GetValue(IconSizeProperty);
            set => SetValue(IconSizeProperty, value);
        }

        private static void OnIconSizePropertyChanged(BindableObject bindable, object oldValue, object newValue)
        {
            // Font size and minimum width move together; with the default size of 12 the minimum
            // width becomes 12 + 9 = 21.
            var control = (FontAwesomeLabel)bindable;
            control.primaryLabel.FontSize = (double) newValue;
            control.secondaryLabel.FontSize = (double) newValue;
            control.MinimumWidthRequest = (double) newValue + 9;
        }

        public static readonly BindableProperty IconColorProperty =
            BindableProperty.Create("IconColor", typeof(Color), typeof(FontAwesomeLabel), Color.White,
                BindingMode.OneWay,
                propertyChanged: OnPrimaryColorPropertyChanged);

        public Color IconColor
        {
            get => (Color) GetValue(IconColorProperty);
            set => SetValue(IconColorProperty, value);
        }

        private static void OnPrimaryColorPropertyChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var control = (FontAwesomeLabel)bindable;
            control.primaryLabel.TextColor = (Color) newValue;
            control.secondaryLabel.TextColor = (Color) newValue;
        }

        public static readonly BindableProperty PrimaryOpacityProperty =
            BindableProperty.Create("PrimaryOpacity", typeof(double), typeof(FontAwesomeLabel), 1.0, BindingMode.OneWay,
                propertyChanged: OnPrimaryOpacityPropertyChanged);

        public double PrimaryOpacity
        {
            get => (double) GetValue(PrimaryOpacityProperty);
            set => SetValue(PrimaryOpacityProperty, value);
        }

        private static void OnPrimaryOpacityPropertyChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var control = (FontAwesomeLabel)bindable;
            control.primaryLabel.Opacity = (double) newValue;
        }

        /// <summary>
        /// On iOS the back layer starts fully transparent, so only the primary glyph shows until
        /// SecondaryOpacity is set; on other platforms both layers start opaque.
        /// </summary>
        public static readonly BindableProperty SecondaryOpacityProperty =
            BindableProperty.Create("SecondaryOpacityOpacity", typeof(double), typeof(FontAwesomeLabel),
                Device.RuntimePlatform == "iOS" ? 0.0 : 1.0, BindingMode.OneWay,
                propertyChanged: OnSecondaryOpacityPropertyChanged);

        public double SecondaryOpacity
        {
            get => (double) GetValue(SecondaryOpacityProperty);
            set => SetValue(SecondaryOpacityProperty, value);
        }

        private static void OnSecondaryOpacityPropertyChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var control = (FontAwesomeLabel)bindable;
            control.secondaryLabel.Opacity = (double) newValue;
        }

        public static readonly BindableProperty FontFamilyProperty =
            BindableProperty.Create("FontFamily", typeof(string), typeof(FontAwesomeLabel),
                "FontAwesomeDuotone",
                BindingMode.OneWay, propertyChanged: OnFontFamilyPropertyChanged);

        public string FontFamily
        {
            get => (string) GetValue(FontFamilyProperty);
            set => SetValue(FontFamilyProperty, value);
        }

        private static void OnFontFamilyPropertyChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var control = (FontAwesomeLabel)bindable;
            // A null family is ignored, so the labels keep the family they already had.
            if (newValue != null)
            {
                control.primaryLabel.FontFamily = newValue.ToString();
                control.secondaryLabel.FontFamily = newValue.ToString();
            }
        }

        public static readonly BindableProperty IconProperty =
            BindableProperty.Create("Icon", typeof(string), typeof(FontAwesomeLabel),
                string.Empty, BindingMode.OneWay, propertyChanged: OnIconPropertyChanged);

        public string Icon
        {
            get => (string) GetValue(IconProperty);
            set => SetValue(IconProperty, value);
        }

        private static void OnIconPropertyChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var control = (FontAwesomeLabel)bindable;

            // A null Icon hides the whole control instead of clearing the labels; any non-null
            // value, even an empty one, makes it visible again.
            if (newValue == null)
            {
                control.IsVisible = false;
                return;
            }

            control.IsVisible = true;
            control.primaryLabel.Text = UnicodeToCharacter(newValue.ToString());
            // The secondary glyph is the icon code with "10" put in front, so "f007" becomes
            // "10f007", which parses as hex 0x10F007 and yields that character.
            control.secondaryLabel.Text = UnicodeToCharacter($"{10}{newValue}");
            control.Animate();
        }

        /// <summary>
        /// Parses the input as a hex code point and returns the matching string, e.g. "f007" gives
        /// 61447 and its character. Input that does not parse (non-hex text, empty string) is
        /// returned unchanged, so literal text passes through. A parsed value that is not a valid
        /// code point, such as one above 0x10FFFF or in the surrogate range, makes ConvertFromUtf32
        /// throw.
        /// </summary>
        internal static string UnicodeToCharacter(string inStr)
        {
            if (int.TryParse(inStr, NumberStyles.HexNumber, CultureInfo.InvariantCulture, out var codePoint))
                return char.ConvertFromUtf32(codePoint);

            return inStr;
        }

        /// <summary>
        /// Fades the whole control from opacity 0 to 1 over 250 ms. The finished callback sets
        /// opacity to 1 so the icon still ends up fully visible if the animation is cut short.
        /// </summary>
        private void Animate()
        {
            var anim = new Animation(v => Opacity = v, 0, 1);
            anim.Commit(this, "fade", length: 250, easing: Easing.Linear, finished: (v, c) => Opacity = 1);
        }

        private Label primaryLabel;
        private Label secondaryLabel;

        public FontAwesomeLabel()
        {
            // The labels must exist before FontFamily is assigned below, because that assignment
            // runs OnFontFamilyPropertyChanged, which writes to both labels.
            primaryLabel = new Label();
            secondaryLabel = new Label();

            switch (Device.RuntimePlatform)
            {
                case Device.iOS:
                    FontFamily = "FontAwesome6Duotone-Solid";
                    break;
                case Device.UWP:
                    FontFamily = "/Assets/fa-duotone-900.ttf#Font Awesome 6 Duotone";
                    break;
                case Device.Tizen:
                    FontFamily = "FontAwesome6Duotone";
                    break;
                case Device.Android:
                    FontFamily = "fa-duotone-900.ttf#Font Awesome 6 Duotone";
                    break;
                default:
                    FontFamily = "Font Awesome 6 Duotone";
                    break;
            }

            // Values equal to their defaults never fire a change callback, so every current value
            // is copied onto the labels here by hand. Text starts as the raw Icon value; the
            // converted glyphs are set only when Icon changes.
            primaryLabel.FontFamily = FontFamily;
            primaryLabel.Text = Icon;
            primaryLabel.TextColor = IconColor;
            primaryLabel.Opacity = PrimaryOpacity;
            primaryLabel.FontSize = IconSize;
            primaryLabel.HorizontalTextAlignment = HorizontalIconAlignment;
            primaryLabel.VerticalTextAlignment = VerticalIconAlignment;

            secondaryLabel.FontFamily = FontFamily;
            secondaryLabel.Text = Icon;
            secondaryLabel.TextColor = IconColor;
            secondaryLabel.Opacity = SecondaryOpacity;
            secondaryLabel.FontSize = IconSize;
            secondaryLabel.HorizontalTextAlignment = HorizontalIconAlignment;
            secondaryLabel.VerticalTextAlignment = VerticalIconAlignment;

            MinimumWidthRequest = IconSize + 9;

            // Proportional bounds (0, 0, 1, 1) with all flags proportional make each label fill
            // the whole layout, which puts both glyphs exactly on top of each other.
            AbsoluteLayout.SetLayoutBounds(primaryLabel, new Rectangle(0, 0, 1, 1));
            AbsoluteLayout.SetLayoutFlags(primaryLabel, AbsoluteLayoutFlags.All);

            AbsoluteLayout.SetLayoutBounds(secondaryLabel, new Rectangle(0, 0, 1, 1));
            AbsoluteLayout.SetLayoutFlags(secondaryLabel, AbsoluteLayoutFlags.All);

            // Children drawn later sit on top, so the secondary label is added first to stay
            // behind the primary one.
            Children.Add(secondaryLabel);
            Children.Add(primaryLabel);

            UpdateGestureRecognizer();

            // A tap recognizer added later (e.g. in XAML) also fades the icon; the icon gets none of
            // its own, so a tap on it still reaches a tappable layout around it.
            ((INotifyCollectionChanged)GestureRecognizers).CollectionChanged += (s, e) =>
            {
                // NewItems is null for some collection changes such as a reset, and that case is
                // treated as no new items. Handlers stay attached to a recognizer even after it is
                // removed.
                foreach (var tap in e.NewItems?.OfType<TapGestureRecognizer>() ?? Enumerable.Empty<TapGestureRecognizer>())
                    tap.Tapped += (o, a) => Animate();
            };
        }

        /// <summary>
        /// Acts only when the first recognizer is a tap recognizer. It then adds a second tap
        /// recognizer whose command fades the icon and then runs the first recognizer's command
        /// with its parameter. The first recognizer stays in the list.
        /// </summary>
        private void UpdateGestureRecognizer()
        {
            if (GestureRecognizers.Any()
                && GestureRecognizers.FirstOrDefault() is TapGestureRecognizer existingRecognizer)
            {
                // The command and parameter are captured now, so later changes to them on the
                // existing recognizer are not seen by the added one.
                var existingCommand = existingRecognizer.Command;
                var existingCommandParam = existingRecognizer.CommandParameter;

                var recognizer = new TapGestureRecognizer()
                {
                    Command = new Command(
                        execute: () =>
                        {
                            Animate();

                            existingCommand?.Execute(existingCommandParam);
                        })
                };

                GestureRecognizers.Add(recognizer);
            }
        }
    }
}
