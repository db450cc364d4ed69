using System.Collections.Generic;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Html
{
    /// <summary>
    /// The help texts of the app, taken from the translation file: the FAQ (section headings and
    /// questions with their html answers) and the page explaining the connection state.
    /// </summary>
    public static class Faq
    {
        /// <summary>
        /// Translation keys of the FAQ in display order: a heading has no answer key, a question's
        /// answer key is its title key without "_Title".
        /// </summary>
        private static readonly string[] _faqKeys =
        {
            "Faq_1",
            "Faq_1_1_Title",
            "Faq_1_2_Title",
            "Faq_2",
            "Faq_2_1_Title",
            "Faq_2_2_Title",
            "Faq_3",
            "Faq_3_1_Title",
        };

        private const string HTML_HEAD = "<html><meta name = 'viewport' content='width=device-width, initial-scale=1.0, maximum-scale=1.0, minimum-scale=1.0, user-scalable=no'><style>*{ font-family: Arial !important; }</style><body>";
        private const string HTML_END = "</body></html>";

        /// <summary>
        /// Title and html answer of each FAQ entry; a heading has a null answer.
        /// </summary>
        public static IEnumerable<KeyValuePair<string, string>> GetAllFaqItems()
        {
            var items = new List<KeyValuePair<string, string>>();
            foreach (string key in _faqKeys)
            {
                string answer = key.EndsWith("_Title")
                    ? HTML_HEAD + key.Substring(0, key.Length - "_Title".Length).Translate() + HTML_END
                    : null;
                items.Add(new KeyValuePair<string, string>(key.Translate(), answer));
            }
            return items;
        }

        /// <summary>
        /// The page explaining the connection and synchronisation icons of the scan screen.
        /// </summary>
        public static HtmlWebViewSource GetConnectionInfo()
        {
            return new HtmlWebViewSource
            {
                Html = HTML_HEAD
                    + "<h3>" + "ConnectionInfoTitle".Translate() + "</h3>"
                    + "<p>" + "ConnectionInfoText".Translate() + "</p>"
                    + "<p>" + "SyncInfoText".Translate() + "</p>"
                    + HTML_END
            };
        }
    }
}
