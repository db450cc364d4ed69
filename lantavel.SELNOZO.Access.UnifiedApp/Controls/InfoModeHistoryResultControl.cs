/*
 * Builds, in code, the view for one info-mode scan history entry and makes it the control's
 * content. The constructor calls LoadDataTemplate once. That method creates the labels and icons,
 * styles them from resources found by FindTemplateResource, binds their text and colors to
 * property names on whatever BindingContext the control later receives, and stacks them in three
 * horizontal rows inside a padded vertical wrapper. Each binding is set by path alone, so values
 * appear when the context is assigned and update when it changes.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Controls;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Controls
{
    public partial class InfoModeHistoryResultControl : ContentView {

        public InfoModeHistoryResultControl() {
            // The cast is needed because LoadDataTemplate returns object; here it always returns a
            // StackLayout.
            Content = (View)LoadDataTemplate();
        }

        /// <summary>
        /// Checks the control's own Resources first and then the application-wide dictionary, so a
        /// local entry with the same key wins over a global one. It returns null when neither
        /// dictionary has the key. Callers cast the result directly, and casting null to the Color
        /// value type throws, so every color key used below must exist in one of the two
        /// dictionaries.
        /// </summary>
        private object FindTemplateResource(string key) {
            object value;
            if (Resources != null && Resources.TryGetValue(key, out value))
                return value;
            if (Application.Current != null && Application.Current.Resources != null && Application.Current.Resources.TryGetValue(key, out value))
                return value;
            return null;
        }

        /// <summary>
        /// Builds the rows from top to bottom: scan time, date and terminal; then source area,
        /// arrow and target area; then result icon and result text.
        /// </summary>
        private object LoadDataTemplate() {
            // The arrow placed between the source and target areas. Its icon is fixed rather than
            // bound, so it looks the same on every card.
            var areaArrowIcon = new FontAwesomeLabel {
                IconColor = (Color)FindTemplateResource("TextLightColor"),
                FontFamily = (OnPlatform<string>)FindTemplateResource("FontAwesomeSolid"),
                AutomationId = "ICON_TO",
                VerticalOptions = LayoutOptions.Center
            };
            areaArrowIcon.SetValue(FontAwesomeLabel.IconProperty, "f101");

            var resultIcon = new FontAwesomeLabel {
                AutomationId = "ICON_INFO_MODE_SCAN_HISTORY_ITEM_RESULT",
                FontFamily = (OnPlatform<string>)FindTemplateResource("FontAwesomeSolid"),
                VerticalOptions = LayoutOptions.Center
            };
            resultIcon.SetBinding(FontAwesomeLabel.IconProperty, "ResultIcon");
            // The result text below also binds to ResultColor, so the icon and the text in the
            // result row always share one color.
            resultIcon.SetBinding(FontAwesomeLabel.IconColorProperty, "ResultColor");

            var scanTimeLabel = new Label {
                AutomationId = "LABEL_INFO_MODE_SCAN_HISTORY_ITEM_SCAN_TIME",
                TextColor = (Color)FindTemplateResource("TextMedLightColor"),
                HorizontalOptions = LayoutOptions.Start
            };
            scanTimeLabel.SetBinding(Label.TextProperty, "ScanTime");

            var scanDateLabel = new Label {
                AutomationId = "LABEL_INFO_MODE_SCAN_HISTORY_ITEM_SCAN_DATE",
                TextColor = (Color)FindTemplateResource("TextLightColor"),
                HorizontalOptions = LayoutOptions.Start
            };
            scanDateLabel.SetBinding(Label.TextProperty, "ScanDate");

            var terminalLabel = new Label {
                AutomationId = "LABEL_INFO_MODE_SCAN_HISTORY_ITEM_TERMINAL",
                TextColor = (Color)FindTemplateResource("TextLightColor"),
                HorizontalOptions = LayoutOptions.EndAndExpand
            };
            // EndAndExpand makes this label take the width the first row has left and sit at its
            // right end, while time and date stay at the left.
            terminalLabel.SetBinding(Label.TextProperty, "Terminal");

            var sourceAreaLabel = new Label {
                AutomationId = "LABEL_INFO_MODE_SCAN_HISTORY_ITEM_SOURCE_AREA",
                TextColor = (Color)FindTemplateResource("TextFullDarkColor")
            };
            sourceAreaLabel.SetBinding(Label.TextProperty, "SourceArea");

            var targetAreaLabel = new Label {
                AutomationId = "LABEL_INFO_MODE_SCAN_HISTORY_ITEM_TARGET_AREA",
                TextColor = (Color)FindTemplateResource("TextFullDarkColor")
            };
            targetAreaLabel.SetBinding(Label.TextProperty, "TargetArea");

            var resultLabel = new Label {
                AutomationId = "LABEL_INFO_MODE_SCAN_HISTORY_ITEM_RESULT",
                FontAttributes = FontAttributes.Bold,
                VerticalOptions = LayoutOptions.Center
            };
            resultLabel.SetBinding(Label.TextProperty, "ResultText");
            // No resource color is set on this label, so its color comes only from the ResultColor
            // binding.
            resultLabel.SetBinding(Label.TextColorProperty, "ResultColor");

            // The outer layout is vertical by default, so the three horizontal rows stack one
            // under another. The 20-unit padding applies equally on all four sides.
            return new StackLayout() {
                AutomationId = "LAYOUT_INFO_MODE_SCAN_HISTORY_ITEM_WRAPPER",
                BackgroundColor = (Color)FindTemplateResource("PageBgColorColor"),
                VerticalOptions = LayoutOptions.StartAndExpand,
                Padding = new Thickness(20),
                Children = {
                    new StackLayout() {
                        AutomationId = "LAYOUT_INFO_MODE_SCAN_HISTORY_ITEM_GENERAL_DATA",
                        Orientation = StackOrientation.Horizontal,
                        VerticalOptions = LayoutOptions.StartAndExpand,
                        Children = {
                            scanTimeLabel,
                            scanDateLabel,
                            terminalLabel
                        }
                    },
                    new StackLayout() {
                        AutomationId = "LABEL_INFO_MODE_SCAN_HISTORY_ITEM_AREA_DATA",
                        Orientation = StackOrientation.Horizontal,
                        VerticalOptions = LayoutOptions.StartAndExpand,
                        Children = {
                            sourceAreaLabel,
                            areaArrowIcon,
                            targetAreaLabel
                        }
                    },
                    new StackLayout() {
                        AutomationId = "LABEL_INFO_MODE_SCAN_HISTORY_ITEM_RESULT_DATA",
                        Orientation = StackOrientation.Horizontal,
                        Children = {
                            resultIcon,
                            resultLabel
                        }
                    }
                }
            };
        }
    }
}
