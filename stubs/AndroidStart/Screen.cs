// Stands in for the device's display: what the user sees, as text. Walks the visible Xamarin.Forms page's
// element tree (labels, buttons, entries, switches, pickers, lists…) and the Android dialogs on top, and finds
// the element a user taps or types into by its text.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using Android.App;
using Android.Content;
using Android.Runtime;
using lantavel.SELNOZO.Access.UnifiedApp.Controls;
using Xamarin.Forms;
using Xamarin.Forms.Platform.Android;
using AView = Android.Views.View;

namespace AndroidStart
{
    public static class Screen
    {
        /// <summary>The page and dialogs on screen as text.</summary>
        public static string Render(Page page, IReadOnlyList<Dialog> dialogs)
        {
            var sb = new StringBuilder();
            if (page != null)
            {
                sb.Append("== ").Append(page.GetType().Name);
                if (!string.IsNullOrEmpty(page.Title)) sb.Append(" \"").Append(page.Title).Append('"');
                sb.AppendLine(" ==" + (AndroidHost.CurrentActivity?.RequestedOrientation == Android.Content.PM.ScreenOrientation.ReversePortrait ? " (upside down)" : ""));
                int entry = 0;
                var captions = new Dictionary<Element, Label>();
                foreach (var input in Elements(page).Where(IsControl).Cast<View>()) if (Caption(input) is Label caption) captions[input] = caption;
                s_mark = null;
                Walk(page, "  ", sb, ref entry, captions);
            }
            sb.Append(RenderDialogs(dialogs));
            return sb.ToString();
        }

        /// <summary>The dialogs on screen as text.</summary>
        public static string RenderDialogs(IReadOnlyList<Dialog> dialogs)
        {
            var sb = new StringBuilder();
            foreach (var d in dialogs.OfType<AlertDialog>())
            {
                sb.Append("-- dialog: ").AppendLine(d.Title);
                if (!string.IsNullOrEmpty(d.Message)) sb.Append("  ").AppendLine(d.Message.Replace("\n", "\n  "));
                for (int i = 0; i < d.Items.Count; i++) sb.Append("  (").Append(i + 1).Append(") ").AppendLine(d.Items[i]);
                var buttons = DialogButtons(d).Select(b => "[" + b.Text + "]").ToList();
                if (buttons.Count > 0) sb.Append("  ").AppendLine(string.Join(" ", buttons));
            }
            return sb.ToString();
        }

        public static IEnumerable<Android.Widget.Button> DialogButtons(AlertDialog d) =>
            new[] { DialogInterface.ButtonPositive, DialogInterface.ButtonNegative }
                .Select(d.GetButton).Where(b => b != null);

        private static bool Shown(Element e) => !(e is VisualElement v) || (v.IsVisible && v.Opacity > 0);

        private static void Walk(Element e, string indent, StringBuilder sb, ref int entry, Dictionary<Element, Label> captions)
        {
            if (!Shown(e) || (e is Label && captions.ContainsValue((Label)e))) return;
            bool icon = IsIcon(e) || e is Image;
            string line = icon ? DescribeIcon(e) : Describe(e, ref entry, captions.TryGetValue(e, out var caption) ? TextOf(caption) : null);
            if (line != null && CheckMarks.ContainsValue(line)) { s_mark = line + " "; line = null; }
            if (line != null) { sb.Append(indent).Append(s_mark).AppendLine(line.Replace("\n", "\n" + indent)); s_mark = null; }
            if (icon && e is Layout) return;
            if (e is ItemsView || e is ListView)
            {
                foreach (var item in ItemViews(e)) Walk(item, indent + "  ", sb, ref entry, captions);
                return;
            }
            foreach (var child in ((IElementController)e).LogicalChildren) Walk(child, indent, sb, ref entry, captions);
        }

        /// <summary>What the user types into, switches or picks from.</summary>
        private static bool IsControl(Element e) => e is InputView || e is Switch || e is Picker;

        /// <summary>The label that names an entry, switch or picker: the one beside it in the smallest layout that holds it
        /// (a search field is named by its placeholder).</summary>
        private static Label Caption(View input)
        {
            if (input is SearchBar sb && !string.IsNullOrEmpty(sb.Placeholder)) return null;
            for (var p = input.Parent; p != null && !(p is Page); p = p.Parent)
            {
                var inside = Elements(p).ToList();
                if (inside.Count(IsControl) > 1) return null;
                var label = inside.OfType<Label>().FirstOrDefault(l => !string.IsNullOrWhiteSpace(TextOf(l)));
                if (label != null) return TextOf(label).Any(IsIconGlyph) ? null : label;
            }
            return null;
        }

        private static string Describe(Element e, ref int entry, string caption)
        {
            switch (e)
            {
                case Label l:
                    var text = l.FormattedText != null ? string.Concat(l.FormattedText.Spans.Select(s => s.Text)) : l.Text;
                    return string.IsNullOrWhiteSpace(text) || text.Any(IsIconGlyph) ? null : text.Trim();
                case Button b:
                    return string.IsNullOrEmpty(b.Text) ? null : "[" + b.Text + "]" + (b.IsEnabled ? "" : " (disabled)");
                case Entry en:
                    entry++;
                    return $"entry {entry} \"{(string.IsNullOrEmpty(en.Placeholder) ? caption ?? en.AutomationId : en.Placeholder)}\": {(en.IsPassword ? new string('*', (en.Text ?? "").Length) : en.Text)}" + (en.IsEnabled ? "" : " (disabled)");
                case Editor ed:
                    entry++;
                    return $"entry {entry} \"{(string.IsNullOrEmpty(ed.Placeholder) ? caption : ed.Placeholder)}\": {ed.Text}";
                case SearchBar sb:
                    entry++;
                    return $"search {entry} \"{sb.Placeholder}\": {sb.Text}";
                case Switch sw:
                    return "switch" + (caption == null ? "" : $" \"{caption}\"") + ": " + (sw.IsToggled ? "on" : "off") + (sw.IsEnabled ? "" : " (disabled)");
                case CheckBox cb:
                    return cb.IsChecked ? "[x]" : "[ ]";
                case Picker p:
                    return $"picker \"{(string.IsNullOrEmpty(p.Title) ? caption : p.Title)}\": {(p.SelectedIndex >= 0 && p.SelectedIndex < p.Items.Count ? p.Items[p.SelectedIndex] : null)}";
                case ActivityIndicator ai:
                    return ai.IsRunning ? "(busy)" : null;
                case ProgressBar pb:
                    return $"progress: {pb.Progress:P0}";
                case WebView wv:
                    return WebText(wv.Source);
                case View v when !string.IsNullOrEmpty(v.AutomationId) && HandlesTouch(v):
                    var at = Platform.GetRenderer(v).View;
                    return $"[{v.AutomationId}] at {at.GetX():0},{at.GetY():0}" + (v is SoftScanButton ssb && ssb.CanMove ? " (moving on)" : "");
                default:
                    return null;
            }
        }

        /// <summary>A view whose renderer handles touch events itself (a custom control without text, e.g. the soft scan button).</summary>
        private static bool HandlesTouch(View v) =>
            Platform.GetRenderer(v)?.View is AView view && view.GetType().GetMethod(nameof(AView.OnTouchEvent)).DeclaringType != typeof(AView);

        /// <summary>What a web view shows, as text lines: an HTML string's text, or the page a file: or file:///android_asset/
        /// URL names (the app's assets); another URL is named only.</summary>
        private static string WebText(WebViewSource source)
        {
            switch (source)
            {
                case HtmlWebViewSource html:
                    return HtmlText(html.Html);
                case UrlWebViewSource url when !string.IsNullOrEmpty(url.Url):
                    const string assets = "file:///android_asset/";
                    try
                    {
                        if (url.Url.StartsWith(assets, StringComparison.OrdinalIgnoreCase))
                            using (var reader = new StreamReader(AndroidHost.Assets.Open(Uri.UnescapeDataString(url.Url.Substring(assets.Length)))))
                                return HtmlText(reader.ReadToEnd());
                        if (url.Url.StartsWith("file:", StringComparison.OrdinalIgnoreCase))
                            return HtmlText(File.ReadAllText(new Uri(url.Url).LocalPath));
                    }
                    catch (Exception e) when (e is IOException || e is Java.IO.IOException || e is UnauthorizedAccessException)
                    {
                        return "(web page not found: " + url.Url + ")";
                    }
                    return "(web page " + url.Url + ")";
                default:
                    return null;
            }
        }

        /// <summary>The text of an HTML document, a line per block (paragraph, heading, list item, line break).</summary>
        private static string HtmlText(string html)
        {
            if (string.IsNullOrEmpty(html)) return null;
            html = Regex.Replace(html, @"<(head|style|script|title)\b.*?</\1\s*>", "", RegexOptions.Singleline | RegexOptions.IgnoreCase);
            html = Regex.Replace(html, @"\s+", " ");
            html = Regex.Replace(html, @"<br\s*/?>|</?(p|div|h[1-6]|li|ul|ol|tr|table|body)\b[^>]*>", "\n", RegexOptions.IgnoreCase);
            html = WebUtility.HtmlDecode(Regex.Replace(html, "<[^>]*>", ""));
            var lines = html.Split('\n').Select(l => Regex.Replace(l, @"\s+", " ").Trim()).Where(l => l.Length > 0).ToList();
            return lines.Count == 0 ? null : string.Join("\n", lines);
        }

        /// <summary>The Settings app's App info screen for the app: its label, version and runtime permissions.</summary>
        public static string RenderAppInfo(AppInfoActivity info)
        {
            var sb = new StringBuilder();
            sb.Append("== App info \"").Append(AndroidHost.AppLabel).AppendLine("\" ==");
            sb.Append("  version ").AppendLine(AndroidHost.VersionName);
            sb.AppendLine("  Permissions");
            foreach (var (name, permissions) in info.PermissionGroups)
                sb.Append("  ").Append(name).Append(": ").AppendLine(AppInfoActivity.IsAllowed(permissions) ? "allowed" : "not allowed");
            return sb.ToString();
        }

        /// <summary>Icon fonts draw their glyphs from the private use area: a label with one is an icon.</summary>
        private static bool IsIconGlyph(char c) => (c >= '\uE000' && c <= '\uF8FF') || char.IsSurrogate(c);

        private static string s_mark;

        /// <summary>The icon font's check-mark glyphs (circle-check, circle, circle-minus) as a user reads them in a list; the
        /// mark is put before the row's next line.</summary>
        private static readonly Dictionary<char, string> CheckMarks = new Dictionary<char, string>
        {
            ['\uF058'] = "[x]", ['\uF111'] = "[ ]", ['\uF056'] = "[-]",
        };

        /// <summary>An icon: a label or button that shows glyphs, or a layout of such labels (a glyph drawn in layers).</summary>
        private static bool IsIcon(Element e) => e is Label || e is Button
            ? !string.IsNullOrWhiteSpace(TextOf(e)) && TextOf(e).Any(IsIconGlyph)
            : e is Layout && ((IElementController)e).LogicalChildren.Count > 0 && ((IElementController)e).LogicalChildren.All(c => c is Label && IsIcon(c));

        /// <summary>An image or icon: a check mark in a list as its mark; one that reacts to a tap by its AutomationId, e.g. [IMAGE_TORCH].</summary>
        private static string DescribeIcon(Element e)
        {
            var labels = e is Label || e is Button ? new[] { e } : ((IElementController)e).LogicalChildren.ToArray();
            foreach (var glyph in labels.Select(TextOf).Where(t => t != null).SelectMany(t => t))
                if (CheckMarks.TryGetValue(glyph, out var mark) && InList(e)) return mark;
            return Tappable(e) && !string.IsNullOrEmpty(e.AutomationId) ? "[" + e.AutomationId + "]" : null;
        }

        /// <summary>Whether the element is part of a list's item (the items of a bindable layout, or of a list the screen
        /// builds from its template, which have no parent).</summary>
        private static bool InList(Element e)
        {
            for (var p = e.Parent; p != null; p = p.Parent)
                if (p is Page) return false;
                else if (BindableLayout.GetItemsSource(p) != null) return true;
            return true;
        }

        /// <summary>An image or icon reacts to a tap when it is a button, or it (or the view around it that holds no text) has
        /// a tap gesture.</summary>
        private static bool Tappable(Element e)
        {
            if (e is Button) return true;
            for (var p = e; p != null && !(p is Page); p = p.Parent)
                if (p is View v && v.GestureRecognizers.OfType<TapGestureRecognizer>().Any())
                    return !Elements(p).Any(x => !IsIcon(x) && !string.IsNullOrWhiteSpace(TextOf(x)));
            return false;
        }

        /// <summary>A list's items as its item template builds them (on a device the list's renderer does this).</summary>
        private static IEnumerable<Element> ItemViews(Element list)
        {
            IEnumerable items = (list as ItemsView)?.ItemsSource ?? (list as ListView)?.ItemsSource;
            DataTemplate template = (list as ItemsView)?.ItemTemplate ?? (list as ListView)?.ItemTemplate;
            if (items == null) yield break;
            foreach (var item in items)
            {
                if (template == null) { yield return new Label { Text = item?.ToString() }; continue; }
                var t = template is DataTemplateSelector sel ? sel.SelectTemplate(item, list) : template;
                var content = t.CreateContent();
                var view = content is ViewCell cell ? cell.View : content as View;
                if (content is TextCell tc) view = new Label { BindingContext = item, Text = tc.Text };
                if (view == null) continue;
                if (content is BindableObject bo) bo.BindingContext = item;
                view.BindingContext = item;
                yield return view;
            }
        }

        /// <summary>The visible elements in screen order.</summary>
        public static IEnumerable<Element> Elements(Element root)
        {
            if (!Shown(root)) yield break;
            yield return root;
            foreach (var child in ((IElementController)root).LogicalChildren)
                foreach (var e in Elements(child)) yield return e;
        }

        public static string TextOf(Element e) => e switch
        {
            Label l => l.FormattedText != null ? string.Concat(l.FormattedText.Spans.Select(s => s.Text)) : l.Text,
            Button b => b.Text,
            _ => null,
        };

        /// <summary>The element whose text is <paramref name="text"/> (case-insensitive; a button before a label), else the
        /// element with this AutomationId (an image or icon that reacts to a tap first), else, with <paramref name="anyPart"/>,
        /// the first whose text contains it.</summary>
        public static Element FindByText(Page page, string text, bool anyPart)
        {
            var withText = Elements(page).Where(e => !string.IsNullOrWhiteSpace(TextOf(e))).ToList();
            var exact = withText.Where(e => string.Equals(TextOf(e).Trim(), text, StringComparison.OrdinalIgnoreCase)).ToList();
            return exact.OfType<Button>().FirstOrDefault() ?? exact.FirstOrDefault()
                ?? Elements(page).Where(e => string.Equals(e.AutomationId, text, StringComparison.OrdinalIgnoreCase))
                    .OrderBy(e => (IsIcon(e) || e is Image) && Tappable(e) ? 0 : 1).FirstOrDefault()
                ?? (anyPart ? withText.FirstOrDefault(e => TextOf(e).IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0) : null);
        }

        /// <summary>The switch or picker that <paramref name="label"/> names on screen, or null.</summary>
        public static View ControlNamedBy(Page page, Element label) =>
            label is Label ? Elements(page).OfType<View>().FirstOrDefault(v => (v is Switch || v is Picker) && Caption(v) == label) : null;

        /// <summary>An entry by its number on screen, its placeholder, the label that names it, or its AutomationId.</summary>
        public static InputView FindEntry(Page page, string name)
        {
            var all = Elements(page).ToList();
            var entries = all.OfType<InputView>().Where(v => v is Entry || v is Editor || v is SearchBar).ToList();
            if (int.TryParse(name, out int n)) return n >= 1 && n <= entries.Count ? entries[n - 1] : null;
            bool Matches(string s) => s != null && s.IndexOf(name, StringComparison.OrdinalIgnoreCase) >= 0;
            return entries.FirstOrDefault(v => Matches((v as Entry)?.Placeholder ?? (v as Editor)?.Placeholder ?? (v as SearchBar)?.Placeholder))
                ?? entries.FirstOrDefault(v => Caption(v) is Label l && Matches(TextOf(l)))
                ?? entries.FirstOrDefault(v => string.Equals(v.AutomationId, name, StringComparison.OrdinalIgnoreCase));
        }
    }
}
