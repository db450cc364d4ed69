/*
 * Builds an HTML support page for a country and the app's current language, as one string.
 * GetHttpContent downloads a page for a query made from the country code and language, and falls
 * back to GetVarContent when anything in that attempt throws. GetVarContent looks up a
 * "country_language" key in the dictionary that GetDictionary builds fresh on each call. Every
 * value joins a shared head with sizes and colours, one body fragment from a string property, and
 * a closing tag. The body properties reuse the two inline icon properties and the app_url link
 * prefix. The class keeps no state between calls apart from the fixed app_url field, so callers
 * need no particular call order.
 */
using System;
using System.Net.Http;
using System.Globalization;
using System.Threading.Tasks;
using System.Collections.Generic;
using Xamarin.Forms;
using lantavel.SELNOZO.Access.UnifiedApp.Services;

namespace lantavel.SELNOZO.Access.UnifiedApp.Html
{
    /// <summary>
    /// Builds the HTML support-contact page for a country and the current app language, keyed as
    /// "country_language", e.g. "at_de".
    /// </summary>
    public class Support
    {
        /// <summary>
        /// Tries the live page first and falls back to the bundled page on any exception, so
        /// callers always get a page, never an exception.
        /// </summary>
        internal async Task<string> GetHttpContent(string country)
        {
            // The try also covers reading the language and building the query, so an exception in
            // either of those reaches the bundled fallback too.
            try
            {
                // The language is read again on every call, so a language change is picked up the
                // next time a page is requested. GetVarContent reads it separately when the
                // fallback runs.
                string languageCode = SettingsService.Language.ToString();
                // The country string goes straight into the host name and the language enum's name
                // into the query. For example, country "at" gives a host ending in ".at" and a
                // query ending in "hl=" followed by the language name.
                string query = "http://www.google." + country + "/?hl=" + languageCode;

                // A new client is created on every call.
                using (HttpClient client = new HttpClient())
                {
                    // GetStringAsync throws on a non-success status code, and the await sits
                    // inside the try, so failures that happen while the request is running are
                    // caught as well. The body comes back exactly as downloaded, without the
                    // shared head that the bundled pages get. The client is disposed only after
                    // the body has been read.
                    return await client.GetStringAsync(query);
                }
            }
            catch (Exception)
            {
                // A network failure, a non-success status or a bad country code all end up here.
                return GetVarContent(country);
            }
        }

        /// <summary>
        /// Returns the bundled page for the country and language; a missing pair falls back to the
        /// generic "xx_en" page.
        /// </summary>
        internal string GetVarContent(string country)
        {
            // The key is built inside the try, so a failure while reading the language is also
            // answered with the generic English page.
            try
            {
                // This is the same language value GetHttpContent used, unless the setting changed
                // between the two reads.
                string languageCode = SettingsService.Language.ToString();
                // The key relies on the language enum's ToString matching the lower-case suffixes
                // used in the dictionary, such as "de" or "en"; any other spelling misses the
                // lookup.
                string key = country + "_" + languageCode;
                // An unknown key throws KeyNotFoundException, which the catch turns into the
                // generic English page.
                return GetDictionary()[key];
            }
            catch (Exception)
            {
                // "xx_en" has to stay in the dictionary, because nothing catches a failure at this
                // point.
                return GetDictionary()["xx_en"];
            }
        }

        /// <summary>
        /// Rebuilds the whole dictionary, with every page, on each call, so the font size follows
        /// the current device setting.
        /// </summary>
        private Dictionary<string, string> GetDictionary()
        {
            // The platform's default Label size is turned into CSS pixel sizes. For example, 14
            // gives body and p 14px, h2 15px and h1 16px.
            double normalFont = Device.GetNamedSize(NamedSize.Default, typeof(Label));

            // The shared head markup and styles placed in front of every page body. The .svg-icon
            // rules size and colour the inline mail and phone icons.
            string fontAdapt = "<header><meta name = 'viewport' content='width=device-width, initial-scale=1.0, maximum-scale=1.0, minimum-scale=1.0, user-scalable=no'>" +
                               "<style>" +
                               ".svg-icon {" +
                               "width: 1.2em;" +
                               "\theight: 1.2em;" +
                               "\tvertical-align:middle;" +
                               "}" +
                               ".svg-icon path,.svg-icon polygon,.svg-icon rect{" +
                               "\tfill: #36A8EB;" +
                               "}" +
                               ".svg-icon circle {" +
                               "\tstroke: #36A8EB;" +
                               "\tstroke-width: 1;" +
                               "}" +

                               "@font-face {" +
                               "  font-family: Arial;" +
                               "  font-weight: normal;" +
                               "  font-style: normal;" +
                               "}" +
                               "body {" +
                               " font-family: Arial !important;" +
                               " font-size: " + normalFont.ToString(CultureInfo.InvariantCulture) + "px;" +
                               "  margin: 0;" +
                               "  padding-top: 0px;" +
                               "  padding-right: 0px;" +
                               "  padding-left: 0px;" +
                               "  padding-bottom: 0px" +
                               "}" +
                               "h1 {" +
                               "  font-size: " + (normalFont + 2).ToString(CultureInfo.InvariantCulture) + "px;" +
                               "  font-weight: 500;" +
                               "  margin-top: 15px;" +
                               "  margin-bottom: 30px;" +
                               "  text-align: center;" +
                               "  color: #522583;" +
                               "}" +
                               "h2 {" +
                               "  font-size: " + (normalFont + 1).ToString(CultureInfo.InvariantCulture) + "px;" +
                               "  line-height: 20px;" +
                               "  font-weight: bold;" +
                               "  color: #3b3b3a;" +
                               "  margin-top: 40px;" +
                               "  margin-bottom: 20px;" +
                               "}" +
                               "p {" +
                               "  font-size: " + normalFont.ToString(CultureInfo.InvariantCulture) + "px;" +
                               "  line-height: 20px;" +
                               "  color: #3b3b3a;" +
                               "}" +
                               "ul {" +
                               "  font-size: " + normalFont.ToString(CultureInfo.InvariantCulture) + "px;" +
                               "  line-height: 20px;" +
                               "  color: #3b3b3a;" +
                               "}" +
                               "ol {" +
                               "  font-size: " + normalFont.ToString(CultureInfo.InvariantCulture) + "px;" +
                               "  line-height: 20px;" +
                               "  color: #3b3b3a;" +
                               "}" +
                               "img.fullWidthBlockImage {" +
                               "    width: 100%;" +
                               "    display: block;" +
                               "}" +
                               "</style>" +
                               "</header>";

            // Each country needs both a "_de" and a "_en" entry. If a pair is missing, lookups for
            // it fall through to the English generic page.
            Dictionary<string, string> contentDictionary = new Dictionary<string, string>
            {
                { "at_de", "<html>" + fontAdapt + at_de + "</html>" },
                { "at_en", "<html>" + fontAdapt + at_en + "</html>" },

                { "dk_de", "<html>" + fontAdapt + dk_de + "</html>" },
                { "dk_en", "<html>" + fontAdapt + dk_en + "</html>" },

                { "fi_de", "<html>" + fontAdapt + fi_de + "</html>" },
                { "fi_en", "<html>" + fontAdapt + fi_en + "</html>" },

                { "de_de", "<html>" + fontAdapt + de_de + "</html>" },
                { "de_en", "<html>" + fontAdapt + de_en + "</html>" },

                { "no_de", "<html>" + fontAdapt + no_de + "</html>" },
                { "no_en", "<html>" + fontAdapt + no_en + "</html>" },

                { "se_de", "<html>" + fontAdapt + se_de + "</html>" },
                { "se_en", "<html>" + fontAdapt + se_en + "</html>" },

                { "xx_en", "<html>" + fontAdapt + xx_en + "</html>" },
                { "xx_de", "<html>" + fontAdapt + xx_de + "</html>" },
            };

            // Each call returns a new dictionary of 14 entries, seven codes with two languages
            // each, so a caller can change it without affecting any other caller. Lookups use the
            // default case-sensitive comparer, so a key such as "AT_de" misses and the generic
            // English page is returned.
            return contentDictionary;
        }

        /// <summary>
        /// Links with this scheme point to in-app pages such as FaqPage, Tour and FeedbackPage
        /// rather than to the web, so whatever shows this HTML has to catch them.
        /// </summary>
        string app_url = "app://";

        /// <summary>
        /// Inline SVG mail icon. It uses the "svg-icon" class, so it picks up the size and fill
        /// from the shared styles.
        /// </summary>
        string icon_mail
        {
            // The getter builds the same markup on every read, and each country body puts it into
            // its mail line through interpolation.
            get
            {
                // The path's own fill attribute is overridden by the ".svg-icon path" rule in the
                // shared styles, because CSS rules take precedence over SVG presentation
                // attributes. The icon is therefore drawn in the stylesheet's blue. The $ prefixes
                // have no holes to fill, so the text is returned exactly as written.
                return
                $"<svg class=\"svg-icon\" viewBox=\"0 0 100 100\" role=\"img\">" +
                $"  <path d = \"M39.773 1.31L0 31.004v47.222h79.536V31.004L39.773 1.31zM28.77 22.499c1.167-2.133 2.775-3.739 4.815-4.805 2.035-1.075 4.357-1.616 6.983-1.616 2.214 0 4.191.435 5.921 1.292 1.729.87 3.045 2.094 3.967 3.687a10.451 10.451 0 0 1 1.367 5.217c0 2.247-.694 4.279-2.082 6.097-1.74 2.292-3.961 3.436-6.68 3.436-.732 0-1.279-.122-1.654-.38-.365-.262-.621-.632-.743-1.129-1.022 1.012-2.231 1.52-3.589 1.520-1.465 0-2.679-.507-3.643-1.509-.966-1.012-1.447-2.361-1.447-4.031 0-2.084.578-3.966 1.743-5.672 1.416-2.084 3.218-3.13 5.424-3.13 1.571 0 2.731.601 3.475 1.805l.331-1.468h3.5l-1.998 9.479c-.125.606-.187.986-.187 1.163 0 .228.052.38.149.497a.468.468 0 0 0 .357.165c.436 0 .979-.248 1.646-.769.901-.663 1.627-1.574 2.181-2.695.554-1.129.839-2.299.839-3.508 0-2.165-.782-3.977-2.352-5.445-1.573-1.45-3.77-2.185-6.578-2.185-2.393 0-4.417.487-6.077 1.468-1.66.966-2.913 2.343-3.765 4.114a12.7 12.7 0 0 0-1.258 5.52c0 1.856.479 3.552 1.411 5.074.945 1.533 2.26 2.641 3.956 3.345 1.696.697 3.643 1.046 5.828 1.046 2.097 0 3.909-.293 5.432-.881 1.522-.587 2.739-1.457 3.666-2.641h2.807c-.88 1.792-2.227 3.192-4.049 4.215-2.092 1.163-4.64 1.74-7.644 1.74-2.918 0-5.426-.487-7.542-1.468-2.121-.986-3.689-2.434-4.73-4.35-1.028-1.918-1.535-4.008-1.535-6.268.002-2.477.58-4.789 1.755-6.93zM2.804 31.941l29.344 19.68L2.804 74.333V31.941zm2.229 43.903l34.74-26.885 34.729 26.885H5.033zm71.696-1.511L47.391 51.621l29.339-19.68v42.392zM41.205 24.661c.466.531.699 1.295.699 2.292 0 .891-.174 1.856-.513 2.879-.334 1.036-.743 1.826-1.209 2.361-.318.375-.658.652-.992.826a2.8 2.8 0 0 1-1.41.37c-.674.006-1.23-.264-1.691-.794-.45-.531-.673-1.346-.673-2.465 0-.839.158-1.805.487-2.889.329-1.088.81-1.916 1.453-2.509.647-.588 1.346-.881 2.1-.881.706.005 1.293.274 1.749.81z\"  fill=\"#010002\" data-name=\"layer1\"></path>" +
                $"</svg>";
            }
        }

        /// <summary>
        /// Inline SVG phone icon. It uses the shared "svg-icon" class too.
        /// </summary>
        string icon_phone
        {
            // The phone icon has a larger viewBox than the mail icon (700 units against 100), but
            // both are scaled to the same 1.2em box by the shared width and height rules, so they
            // appear at the same size.
            get
            {
                // The path has no fill of its own, so its colour comes only from the ".svg-icon
                // path" rule. If this markup is used outside the shared head, it falls back to the
                // default black fill.
                return
                $"<svg class=\"svg-icon\" viewBox=\"0 0 700 700\">" +
                $"<path d = \"M475.009 380.316l-2.375-7.156c-5.625-16.719-24.062-34.156-41-38.75l-62.688-17.125c-17-4.625-41.25 1.594-53.688 14.031l-22.688 22.688c-82.453-22.28-147.109-86.938-169.359-169.375L145.9 161.94c12.438-12.438 18.656-36.656 14.031-53.656l-17.094-62.719c-4.625-16.969-22.094-35.406-38.781-40.969L96.9 2.19c-16.719-5.563-40.563.063-53 12.5L9.962 48.659C3.899 54.69.024 71.94.024 72.003c-1.187 107.75 41.063 211.562 117.281 287.781 76.031 76.031 179.454 118.219 286.891 117.313.562 0 18.312-3.813 24.375-9.845l33.938-33.938c12.437-12.436 18.062-36.279 12.5-52.998z\"></path>" +
                $"</svg>";
            }
        }

        /// <summary>
        /// Austrian German body. It has a regular-hours block with mail and phone, and then an
        /// on-call block with separate weekday and weekend hours. It ends with its own closing body
        /// tag, and GetDictionary puts it between the shared head and the closing html tag.
        /// </summary>
        string at_de
        {
            get
            {
                // The mailto anchor's visible text starts with a space, so there is a gap between
                // the icon and the address. The extra spaces around "=" and before ">" are allowed
                // in HTML attribute syntax.
                return "<body>" +

                                $"<b>Montag bis Sonntag:</b><br>" +
                                $"09.00 Uhr bis 18.00 Uhr<br>" +
                                $"<br>" +
                                $"{icon_mail} <a href = " +
                                $"\"mailto:support-at@ticketing.example\" > support-at@ticketing.example</a><br>" +
                                $"{icon_phone} +43 1 555 00 100<br>" +
                                $"<br>" +

                                $"In dringenden Fällen können Sie sich an unsere Rufbereitschaft wenden:<br>" +
                                $"<br>" +

                                $"<b>Wochentags: </b><br>" +
                                $"09.00 Uhr bis 20.00 Uhr<br>" +
                                $"<br> und<br>" +
                                $"<br>" +
                                $"<b>Wochenende / Feiertags:</b><br>" +
                                $"10.00 Uhr bis 20.00 Uhr<br>" +
                                $"<br>" +
                                $"{icon_phone} +43 1 555 00 100</body>";
            }
        }

        /// <summary>
        /// English counterpart of at_de, with the same structure and contact details. Times are
        /// written in 12-hour form, so "18.00 Uhr" becomes "06.00 PM" and "20.00 Uhr" becomes
        /// "08.00 PM". A change to one page of a pair has to be made to the other as well.
        /// </summary>
        string at_en
        {
            get
            {
                // The page is returned in full on every read, interpolating both icon properties,
                // so any change to an icon shows up in this page too.
                return "<body>" +

                                $"<b>Monday to Sunday:</b><br>" +
                                $"09.00 AM to 06.00 PM<br>" +
                                $"<br>" +
                                $"{icon_mail} <a href = " +
                                $"\"mailto:support-at@ticketing.example\" > support-at@ticketing.example</a><br>" +
                                $"{icon_phone} +43 1 555 00 100<br>" +
                                $"<br>" +

                                $"In urgent cases, you can contact our on-call service:<br>" +
                                $"<br>" +

                                $"<b>Weekdays: </b><br>" +
                                $"09.00 AM to 08.00 PM<br>" +
                                $"<br> and<br>" +
                                $"<br>" +
                                $"<b>Weekends / Holidays:</b><br>" +
                                $"10.00 AM to 08.00 PM<br>" +
                                $"<br>" +
                                $"{icon_phone} +43 1 555 00 100</body>";
            }
        }

        /// <summary>
        /// Danish body in German. It is shorter than the Austrian page: only the regular hours and
        /// one mail and one phone line, with no on-call block. Its times use a colon, where most
        /// other pages use a dot.
        /// </summary>
        string dk_de
        {
            get
            {
                // Here the mailto anchor follows the icon with no space, and the gap comes from
                // the space at the start of the link text.
                return "<body>" +

                                $"<b>Montag bis Sonntag:</b><br>" +
                                $"09:30 Uhr bis 20:30 Uhr<br>" +
                                $"<br>" +
                                $"{icon_mail}<a href = \"mailto:support-dk@ticketing.example\"> support-dk@ticketing.example</a><br>" +
                                $"{icon_phone} +45 55 00 01 00</body>";
            }
        }

        /// <summary>
        /// English counterpart of dk_de. "09:30 Uhr bis 20:30 Uhr" becomes "09:30 AM to 08:30 PM",
        /// and the contact lines are the same.
        /// </summary>
        string dk_en
        {
            get
            {
                return "<body>" +

                                $"<b>Monday to Sunday:</b><br>" +
                                $"09:30 AM to 08:30 PM<br>" +
                                $"<br>" +
                                $"{icon_mail}<a href = \"mailto:support-dk@ticketing.example\"> support-dk@ticketing.example</a><br>" +
                                $"{icon_phone} +45 55 00 01 00</body>";
            }
        }

        /// <summary>
        /// Finnish body in German, built like the Austrian page. The on-call weekday hours start at
        /// 17.00, exactly when the regular hours end, so the two ranges meet without a gap.
        /// </summary>
        string fi_de
        {
            get
            {
                // The phone line appears twice: once under the regular hours and again at the end
                // for the on-call service. Both have to be changed together.
                return "<body>" +

                                $"<b>Montag bis Sonntag:</b><br>" +
                                $"09.00 Uhr bis 17.00 Uhr<br>" +
                                $"<br>" +
                                $"{icon_mail} <a href = \"mailto:support-fi@ticketing.example\" > support-fi@ticketing.example</a><br>" +
                                $"{icon_phone} +358 10 555 0100<br>" +
                                $"<br>" +

                                $"In dringenden Fällen können Sie sich an unsere Rufbereitschaft wenden:<br>" +
                                $"<br>" +

                                $"<b>Wochentags: </b><br>" +
                                $"17.00 Uhr bis 22.00 Uhr<br>" +
                                $"<br> und<br>" +
                                $"<br>" +
                                $"<b>Wochenende / Feiertags:</b><br>" +
                                $"09.00 Uhr bis 22.00 Uhr<br>" +
                                $"<br>" +
                                $"{icon_phone} +358 10 555 0100</body>";
            }
        }

        /// <summary>
        /// English counterpart of fi_de. The 17.00 and 22.00 boundaries become 05.00 PM and 10.00
        /// PM.
        /// </summary>
        string fi_en
        {
            get
            {
                return "<body>" +

                                $"<b>Monday to Sunday:</b><br>" +
                                $"09.00 AM to 05.00 PM<br>" +
                                $"<br>" +
                                $"{icon_mail} <a href = \"mailto:support-fi@ticketing.example\" > support-fi@ticketing.example</a><br>" +
                                $"{icon_phone} +358 10 555 0100<br>" +
                                $"<br>" +

                                $"In urgent cases, you can contact our on-call service:<br>" +
                                $"<br>" +

                                $"<b>Weekdays: </b><br>" +
                                $"05.00 PM to 10.00 PM<br>" +
                                $"<br> and<br>" +
                                $"<br>" +
                                $"<b>Weekends / Holidays:</b><br>" +
                                $"09.00 AM to 10.00 PM<br>" +
                                $"<br>" +
                                $"{icon_phone} +358 10 555 0100</body>";
            }
        }

        /// <summary>
        /// German body in German. Unlike the other country pages, the regular block is headed with
        /// weekdays only. At weekends only the on-call block applies, from 10.00 to 22.00.
        /// </summary>
        string de_de
        {
            get
            {
                // The regular weekday hours end at 18.00, when the on-call weekday hours begin, so
                // weekday coverage runs without a break from 08.00 to 22.00.
                return "<body>" +

                                $"<b>Wochentags:</b><br>" +
                                $"08.00 Uhr bis 18.00 Uhr<br>" +
                                $"<br>" +
                                $"{icon_mail} <a href = \"mailto:support-de@ticketing.example\" > support-de@ticketing.example</a><br>" +
                                $"{icon_phone} +49 (30) 5550 - 100<br>" +
                                $"<br>" +

                                $"In dringenden Fällen können Sie sich an unsere Rufbereitschaft wenden:<br>" +
                                $"<br>" +

                                $"<b>Wochentags: </b><br>" +
                                $"18.00 Uhr bis 22.00 Uhr<br>" +
                                $"<br> und<br>" +
                                $"<br>" +
                                $"<b>Wochenende / Feiertags:</b><br>" +
                                $"10.00 Uhr bis 22.00 Uhr<br>" +
                                $"<br>" +
                                $"{icon_phone} +49 (30) 5550 - 100</body>";
            }
        }

        /// <summary>
        /// English counterpart of de_de. It has the same weekday-only regular block, and 18.00
        /// becomes 06.00 PM.
        /// </summary>
        string de_en
        {
            get
            {
                return "<body>" +

                                $"<b>Weekdays:</b><br>" +
                                $"08.00 AM to 06.00 PM<br>" +
                                $"<br>" +
                                $"{icon_mail} <a href = \"mailto:support-de@ticketing.example\" > support-de@ticketing.example</a><br>" +
                                $"{icon_phone} +49 (30) 5550 - 100<br>" +
                                $"<br>" +

                                $"In urgent cases, you can contact our on-call service:<br>" +
                                $"<br>" +

                                $"<b>Weekdays: </b><br>" +
                                $"06.00 PM to 10.00 PM<br>" +
                                $"<br> and<br>" +
                                $"<br>" +
                                $"<b>Weekends / Holidays:</b><br>" +
                                $"10.00 AM to 10.00 PM<br>" +
                                $"<br>" +
                                $"{icon_phone} +49 (30) 5550 - 100</body>";
            }
        }

        /// <summary>
        /// Norwegian body in German, built like dk_de with hours and contact only. Its anchor is
        /// written without spaces around "=", which renders the same.
        /// </summary>
        string no_de
        {
            get
            {
                // The anchor text here has no leading space, so the gap after the mail icon comes
                // only from the space in the source string.
                return "<body>" +

                                $"<b>Montag bis Sonntag:</b><br>" +
                                $"09.30 Uhr bis 20.30 Uhr<br>" +
                                $"<br>" +
                                $"{icon_mail} <a href=\"mailto:support-no@ticketing.example\">support-no@ticketing.example</a><br>" +
                                $"{icon_phone} +47 55 00 01 00</body>";
            }
        }

        /// <summary>
        /// English counterpart of no_de. "09.30 Uhr bis 20.30 Uhr" becomes "09.30 AM to 08.30 PM".
        /// </summary>
        string no_en
        {
            get
            {
                return "<body>" +

                                $"<b>Monday to Sunday:</b><br>" +
                                $"09.30 AM to 08.30 PM<br>" +
                                $"<br>" +
                                $"{icon_mail} <a href=\"mailto:support-no@ticketing.example\">support-no@ticketing.example</a><br>" +
                                $"{icon_phone} +47 55 00 01 00</body>";
            }
        }

        /// <summary>
        /// Swedish body in German. It has the same hours as the Norwegian page and differs only in
        /// its mail and phone lines.
        /// </summary>
        string se_de
        {
            get
            {
                return "<body>" +

                                $"<b>Montag bis Sonntag:</b><br>" +
                                $"09.30 Uhr bis 20.30 Uhr<br>" +
                                $"<br>" +
                                $"{icon_mail} <a href=\"mailto:support-se@ticketing.example\">support-se@ticketing.example</a><br>" +
                                $"{icon_phone} +46 (0) 555 000 100</body>";
            }
        }

        /// <summary>
        /// English counterpart of se_de, with the same contact lines and hours in 12-hour form.
        /// </summary>
        string se_en
        {
            get
            {
                return "<body>" +

                                $"<b>Monday to Sunday:</b><br>" +
                                $"09.30 AM to 08.30 PM<br>" +
                                $"<br>" +
                                $"{icon_mail} <a href=\"mailto:support-se@ticketing.example\">support-se@ticketing.example</a><br>" +
                                $"{icon_phone} +46 (0) 555 000 100</body>";
            }
        }

        /// <summary>
        /// The generic German page, used when the country has no page of its own. It links to
        /// in-app pages through app_url.
        /// </summary>
        string xx_de
        {
            // Unlike the country pages, this one has no hours, icons or contact lines. It points
            // the reader to in-app pages instead.
            get
            {
                return "<body>" +

                                $"Bitte kontaktieren Sie Ihren SELNOZO Repräsentant für weitere Fragen zum Thema SELNOZO.Access und der Scan-App.</p><p>" +
                                $"Haben Sie schon ein Blick in den <a href='{app_url}FaqPage'>F.A.Q.</a> Bereich geworfen oder das <a href='{app_url}Tour'>Tutorial</a> ausprobiert?</p><p>" +
                                $"Sie können uns auch ganz unkompliziert ein <a href='{app_url}FeedbackPage'>Feedback zur App</a> oder einer ihrer Funktionen zukommen lassen.</body>";
            }
        }

        /// <summary>
        /// The generic English page, which is also the final fallback for every failed lookup.
        /// </summary>
        string xx_en
        {
            // This page is returned for any country without an entry and for any failed lookup, so
            // it has to stay in the dictionary under "xx_en".
            get
            {
                return "<body>" +

                                $"Please contact your SELNOZO representative for further questions about SELNOZO.Access and the Scan-App.</p><p>" +
                                $"Have you already taken a look at the <a href='{app_url}FaqPage'>F.A.Q.</a> section or tried the <a href='{app_url}Tour'>Tutorial</a>?</p><p>" +
                                $"You can also easily send us <a href='{app_url}FeedbackPage'>feedback on the app</a> or one of its functions.</body>";
            }
        }
    }
}
