/*
 * Plain data object for one FAQ entry or section heading, with title, body, search text,
 * visibility and background color; its auto-properties raise no change notifications.
 */
using lantavel.selnozo.access;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class FaqModel
    {
        public string FaqTitle { get; set; }
        public bool IsVisible { get; set; }
        public bool IsFaqTitle { get; set; }
        public Color BackgroundColor { get; set; }
        public string Body { get; set; }
        public string Search { get; set; }
    }
}
