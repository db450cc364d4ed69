/*
 * Builds and drives a swipeable tour. Each time the page appears, SetModelValues turns a list of
 * image names and translated text keys into one TutorialSwipePageModel per image and stores them
 * in the shared PageTutorialModel. Most page descriptions are native Labels whose text
 * GenerateDescriptionView parses into spans, using GenerateSymbol for icon glyphs and GenerateLink
 * for tappable links that OpenUri resolves through Shell routing and pushes onto the main
 * navigation stack. Page six instead shows an HTML string in a web view. The next-button and
 * position handlers keep the title and the two button flags in step with Model.PageSelectedIndex,
 * and the exit command pops the page.
 */
using CarouselView.FormsPlugin.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows.Input;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.ViewModels.SettingsPage
{
    /// <summary>
    /// Model is the one state object shared by every handler and bound by the view; OnAppearing
    /// fills its page list, which the navigation handlers then index into.
    /// </summary>
    public class TourViewModel : BindableBase
    {
        public PageTutorialModel Model { get; set; }

        /// <summary>
        /// Each read of these properties creates a new Command that wraps the handler; the handlers
        /// keep no state outside Model.
        /// </summary>
        public ICommand ExitCommand => new Command(OnExitTapped);
        public ICommand PositionSelectedCommand => new Command<PositionSelectedEventArgs>(OnPositionSelectedTapped);
        public ICommand NextButtonCommand => new Command(OnNextButtonTapped);

        public TourViewModel()
        {
            Model = new PageTutorialModel();
        }

        /// <summary>
        /// Call when page is appearing
        /// </summary>
        internal void OnAppearing()
        {
            // Rebuilds every page each time the page appears, so texts follow the current
            // translation. PageSelectedIndex is not reset, so the button flags are computed from
            // whatever index Model already holds.
            SetModelValues();
        }

        /// <summary>
        /// Reloading all textes,buttons etc.
        /// </summary>
        private void SetModelValues()
        {
            Singleton<Logger>.Instance.Info("PageScanModel.SetTutorialData : launched");

            // Pages are collected locally and assigned to Model only near the end, so an exception
            // earlier in the loop leaves Model's previous pages and flags unchanged.
            var list = new List<TutorialSwipePageModel>();

            try
            {
                //Getting all images for carousel view
                var imageFiles = "tutorial_sp_1.png|tutorial_sp_7.png|tutorial_sp_8.png|tutorial_sp_9.png|tutorial_sp_6.png|tutorial_sp_5.png|tutorial_sp_4.png|tutorial_sp_3.png|tutorial_sp_2.png|tutorial_sp_1.png".GetFiles();
                // These three 18 by 18 image tags use data URIs and are the format arguments {0},
                // {1} and {2} for the tour_6 text below.
                var iconSaveSpace = "<img src=\"data:application/png;base64,iVBORw0KGgoAAAANSUhEUgAAAEgAAABICAYAAABV7bNHAAAAAXNSR0IArs4c6QAAAHhlWElmTU0AKgAAAAgABAEaAAUAAAABAAAAPgEbAAUAAAABAAAARgEoAAMAAAABAAIAAIdpAAQAAAABAAAATgAAAAAAAADYAAAAAQAAANgAAAABAAOgAQADAAAAAQABAACgAgAEAAAAAQAAAEigAwAEAAAAAQAAAEgAAAAAHb16PAAAAAlwSFlzAAAhOAAAITgBRZYxYAAAABxpRE9UAAAAAgAAAAAAAAAkAAAAKAAAACQAAAAkAAADKwprUsgAAAL3SURBVHgB7Fm/ixQxFD5FLQV/IGgtNopiJ5NJJstwd5zaCF6h1i6iYGFhvYWVhVgo+DdYWFrYiKiYzOwKClcJ2ot6eCeioo7vHYwM68ttMsnOWuTgmN3Me9/35dvMy8vu3Fz8iw5EB6ID0YHoQHQgOhAdiA5EB6ID0YH/3oFUi0GieOX77zpROZR7XXNmFh/CJFfxiea/mOJPmeaXltTSTtf8zuN9TXIV3FyxTIl1prObC68W9rnidBrvY5Kr0KZB9WtYUWuJzq7JSm5zxessvq1JrgJrU8irFoUcyYOumJ3FtzHJVRxpTGOzwNXESnHSFbezeFeTXIVNMgjvQ236mRTZRVfsTuJTnZ2Bnea3zUQwxlUUK7N5MODhRA7QkKqs74o/1Xhe9DKmxTdbc9oYVE+Aj/KjwPViUy5oCVItT9c5M72yl/MHoDd5v6ngRq2o43xED6rB1rTIrsJq+l7jjV+xFUh1fsiHxzsXhSZaPBkXZ/PemxwAmMp6sJpWzXxi1B/2t4fgaoWBXa1RnBYfEiXumu63IiSSZCmPAMdHEw/0SdeJtOkP5TrfA1vrJ0oY1iOm5AlUYdrdQipMSynhcfth0PKFD/n+kHxWWDDxG5QgHEuVuNIEoUxq3g/xGmrSZZMeWMm3Q3BYY+BhET6xz5QgWFWPKaBxk6gYn7GqqrZAPXxOaYKxr+nrU7t88J1ysc8gheCJu+gdNoE1TTLF+IxvtADYLBK7Ju56PthOubBKnlEioPbcnwRUmzQpru190PCA0gaPmW6L6ZSHxdnUzcJXENwGDE2yiWsTA01rThoEHXYnxZoreZYUoMQ7rANtJhUyBzXAKnpLaYTj0LmQXCQW9D63KHIQdY9MmMEgK8QdSmMnu9nGgZEogiDqwgy8ICnhET5PGQTaH5EJIQfhU3hDkYtSHA/J44OV6t4xSiNq98G1yoVeA44Q//6qgcXbCqCDoMWVxd2URigDq1OnN52gl1eWd0yd3JIAD6iUQXgcsYT4G/YHAAD//6tzRL8AAAL0SURBVO1ZPYsUMRg+RS0FPxC0FhtBwUomk0yW4e44tRG8Qq1dRcTCwnoLKwuxUPA3WFha2IjocZPZXUHhKkF7UQ8/EJXT8Y1s9m6yb5bMTjK3h1lYMpN58zxPnsnHm92ZmYqfSNBfUUYL/dvutXdWhPIWvriyuEvX9+9e0J/eSBUwEWwVI59fmd+rYja75D2+H9MYCfbBu7YoY28w8li0jnsntySgPXoC0yi1W0JMHkYy9gQjjwW7MDmq25YkZxcxjaD9sVsmBA3ewl2UPGf3kPBNqYJl4AGqUdA73gXFIjmPk7O33sktCIqi2AYv8R2mkWb8nAVEvRCY3wdhJ/uDCshbaT10c2uYwh3z0/UnRCQU0yY1pyLdtx7p8QrekMBEwNB+5ItW8tmYBBoeotoy+sKXthHcOE+u4yLYGu2nx0YaOKhQfONMInnrKIyU3yq2VObJJQcy7CDi16f3APn3kgCVPAq2JNcBOyT7qI1cJpNIRp9ujBteC/p5IVvYbc/mINK0m0lRMMKuOqAoQQw7O3gRuklE0Gt6jLqH2FslsCZu5GIN8/2bElEq4TgSdzl3qaOEr5lEMn4StPzAYmBUfWpscdY7HInkJiZqUPdRrgl6m0nvzTzsvjxCmJ6DcZcn5azdTh5QYar1x4hbdTWSTBxj6wV71ik622t3tA5ALNIjkMJ/NQqFE7Tc9eoKNeKrzUErYU16T17OHqrTN2dtY8HPGLfXgXAY6st1UoAqBsn1iOatxFkHXQDFWdI2ZdjDzkE2Kw+MpJvMVuUcYmgjZaQeOOA4dLYqfiPxESRjYMDaiGikU1UF2WCqGD0FqMrlNZ502SnYWr8osaayqggTjql+qk3ifX4Ytt7cJF7W+zZIcky3SQXfAXnSDdNoasKgqTdJmjD3au4A/ARxW08FmjJoS5gkzZCHRchNrsCIei5TgiYN2jImKVPkvw7q2raUnaz7neo1ydaIEBccCA4EB4IDwYHgQHAgOBAcCA4EB/4DB/4C77gG5nXmBwEAAAAASUVORK5CYII=\" width=18 height=18 align=\"top\" />";
                var iconTrash = "<img src=\"data:application/png;base64,iVBORw0KGgoAAAANSUhEUgAAAEgAAABICAYAAABV7bNHAAAAAXNSR0IArs4c6QAAAHhlWElmTU0AKgAAAAgABAEaAAUAAAABAAAAPgEbAAUAAAABAAAARgEoAAMAAAABAAIAAIdpAAQAAAABAAAATgAAAAAAAADYAAAAAQAAANgAAAABAAOgAQADAAAAAQABAACgAgAEAAAAAQAAAEigAwAEAAAAAQAAAEgAAAAAHb16PAAAAAlwSFlzAAAhOAAAITgBRZYxYAAAABxpRE9UAAAAAgAAAAAAAAAkAAAAKAAAACQAAAAkAAADePgJUoYAAANESURBVHgB7Fi/i9RAFD5FLQV/IGgtNopiJ5lkMstyd5zaCF6h1i6iYGFhvYWVhVgo+DdYWFrYiKg4k90TFK460F7Uwx+IihrfOwwM8b3MJJk7LeZgSfbN9773zXeTyZudmYl/0YHoQHQgOhAdiA5EB6ID0YHoQHQgOvBfOpAaOU50Vvb9hJqcmqrdobiC8YQwKZSYxGQ/hc4eC5NdWNAL20Px9ubpa1JvAX8I7JUstPwkTH597sXcnlD8vXj6mNSrsJVsG1Tdw4r6mJj8iirVFgv6b267mhRKbWUKeTWyUEtqf6hanXm6mNS5WC2RNMZ6ieBqEhN5vJa28V/bmhRKocsgHIe96UdS5OdD1ezEk5r8FLxRfvkIRkynIkSSmOSzYMB9Z23Qlup8RFCsfygrBrkw8quvOSENqmaXLQ0Pg4ZnjRqgJUiNOlnlbMhVPJ/dBz3Im0Zh1p5Q4Thx1Xj9yuHt+Lgcb06L/DKspm/1/Oo7tgKpGR6w89btHgUlRj6qire5cqI4Dg5PxYXOB7CaVjmuRMul0XS0lcoNGsPulRVh5FsQcpsb54S0xXM8aqIOAdc7jg/6pKtcbpD40Ax3wSv0PSUA9yOh1TEsxL3dOBEUH8Y4fFM8nSgFj9t3ihM0fs6m2d6m/F5jMPFrVGGMpVpesskpk+xx+57jtDFt7mFPushxwgq/2YbLG4uHQvjPfKAKw6p6SBHVTaIwGKM4McbhXfGyLDfBPvmU4f2Svjyxw8XRehz7CbIgnqyLwUGO0DaJw5C8PQzCOmstADaLwFP/4FuP09I5DqvkSb0Qfofn+q6LtDKJw1G8GOPwvnHQdo/mlsaXwwuHmzPXtcJPDZkPCZrE4ehJ9DcImtkhyQ0ddtDNOtPqNFlIy9f4vHMT943T3P0NQm2wil5R/HBMOuOrz4mD3ucGVQSK33EmewAobox5pDohopC3aP6Ab7O1gyGx2UHxc06FHgB6AmEMgkf7LMUPc3rgIc0PAr3DClVETuRRP4ZmFMWNseYsv9HUDI7Q/HLFj8EDBT0FHCH+fl3i5u2R7oRQ3KEMml+e30nxw/aw6hTmC+BOyovLi9t8OZpw1ARCGYQHVJIfjiNNmqqx3wAAAP//D2d0PgAAAy9JREFU7Vm/axRBFI6iloI/ELQWG0HBSnZ3Zvc4khC1EUyh1p4iYmFhfYWVhVgo+DdYWFrYiGjIzt6doJAqoL2owR+ISnR9AzeX2+W92efeLC4ygTB7b773vW++m50fydwc4ydQ4meQirz82xv2djLSKyFlXvO5MpEBWF5b3mX4Cq0SPxjpPEio5EaBfGzW4triXh6DHYVx65g9i9ebDJP9KL+S73kMDFSQynWsSKQ6xxnplRCM25VBYihO4PxyvVIYFxCm8glWJFLyApfjX+HCTF7EtMOYHjvTBDPoLlokk/ecFWmICJaHB6h2Je44Kxmp+DxeRL5xVqQBojzPt8GX+xbTLtLknLOS8B4fhJ3sN1oo63SdFWISwavd50BDFQtMsx5LV3X3cTjYGPgmFFYMpvAjNokjoNbBMQm0PUQ1p+KFIylbNFEWX8eLyU0x6h7bQjb/ZHTYTAqzzlGYKb8MttBm8SXnKqPXp/dAkW+FQubwqOSKft/rFkU5LeegaTxlUpiKp9O4ybMSn5bSpd11tVrzqN1MF4cZdtWabOmciDeGj1sqpYwvmxQqca2MMZ8Be4vinTmuF2t4r7+aYoUWriPRIEnqFCnwTJlEcWF4Y1KYJidB43cMA7Pqo/PFuSwyUPFNrPg49kG/++Wcqs8UH5VH4WGG3w/gCkH1g3GXKU5ncX1BBSEji4iNv51JFBclmsJb40o+6+f97RSn03ikukfgqP6FFAQ3Zb3rcQVRPJRoCk/FYU16F76cP0TxNRKPVHKG3EbH6whM6dUmjgCUEVhcr0ci68SNmFBFGqVxjzphT8TCqVVfDMNBPF/Fx+2fcE8t6GgMasM16SyXtxFcAIcuMGATFVgagCsBnFoGY3Y3V7Vr8YQDeQq20M9GFNXWIkeSKH4q3gqTklFyGLbYjBKp48hYa4VsNai+dpiUJzvgnHSDmk213ECSKBOq4q0wSY9n4dXCAfhTw+3yUQAZa61QlRG2/taYpEeuL4VwBrkCM+q5PhLUcgNJshnA6WuVSWZ8+r8L5nnWlmNCFaaVJs1qjM/3DngHvAPeAe+Ad8A74B3wDngHvAP/iQN/AAOkSdWY2bUCAAAAAElFTkSuQmCC\" width=18 height=18 align=\"top\" />";
                var iconEnter = "<img src=\"data:application/png;base64,iVBORw0KGgoAAAANSUhEUgAAAEgAAABICAYAAABV7bNHAAAAAXNSR0IArs4c6QAAAHhlWElmTU0AKgAAAAgABAEaAAUAAAABAAAAPgEbAAUAAAABAAAARgEoAAMAAAABAAIAAIdpAAQAAAABAAAATgAAAAAAAADYAAAAAQAAANgAAAABAAOgAQADAAAAAQABAACgAgAEAAAAAQAAAEigAwAEAAAAAQAAAEgAAAAAHb16PAAAAAlwSFlzAAAhOAAAITgBRZYxYAAAABxpRE9UAAAAAgAAAAAAAAAkAAAAKAAAACQAAAAkAAADZgIGb+UAAAMySURBVHgB7Je/axRBFMejqKXgDwStxUZRbHZ28wMj2dlNohYBU6i1hyhYWFhfYWUhFgr+DRaWKWxEVETBv0DQXqLBuLN3J9HxvSRHlvO93dndl2gxByF7b977vO98d29mdmzMf7wD3gHvgHfAO+Ad8A54B7wD3gHvgHfAO+Ad8A54B7wD3gHvgHfgv3TAJGE3iwPb9k9qcvbS9GEplhhHwiQpMUYHv0ysXhkd3rBzar8UtzWnrUmtBWwCik8yGPUjj9V9m4wfkeK34rQxqVXjQnHRoK1rtZrr8I7tTu8ppP6by6YmSandMuXvddHEwft+Gh2X6tWY08Skxs1GCssM2hhTq0ar+ZGynf9a1yQphdUGBRYMWjNxeF2qZyNOrqMFeKR/uwjGnEZNiKJ+ojQYsFTVG8dNojoEYvtDPR2dg+2272qOpEHD2Q1m1Wkw6m2ZhvUjQRJdHNbsyH+jJ45lOvhSJowa48RRuRjj8otx2+3uzpPwNhgx4Dh4FOjPT54o1m3bNQoCc15yYsrinCiuhsun4r1UnQfOCscCkz7YTmcvVSsaw9MrJwLiyyDkMTfOCambz3EGyfipTKuvHA9u7F2uViRuF2YOgYBvlABcj+BEG2IjbnfjRFA8jHH5ZfHebDgNi/NPigkaM5NOHS2rbzVmkuAe1RhjsFjeKsIpk4rjxWuOWcypcw07102OCTf4YR2Wcy6+FAL8O91YvaBAoyZRORijmc2eIORZa3fB0/KG4sISkNsLkwcwT/SD5wmyIbxZD9KJk1yzoklcDsXFGJfvEt88AqxRbNz1XBi1cuAn9JpqBnfqaRVoaBKXR3HbGoS9QNszig1zecdpaRTHxZk7tfbSYMoFiiZxedQkJAyCw+wMxV4/YUsu1nmiLpONtPqMv3du4q5xii1h0MZapD5R/FwHV1z1VeZlcfiAagKP6pPKYocEii1hELYGjY9IvuRuBk2WqCa9JLzmMP/KFIotZVAvjq6SfK2eVwpzTQCDPlJNzFx01pVRlkexpQzK0uAMxcc5lWmqNQYNlqkmuHjXAjHJFBtjTHqtsE2jgwx/pRaoLBm2S/JN2S4u7iurcx1jJiBjELygUnx8HXHR9wcAAP//VvfkwgAAAylJREFU7Vm/axRBGI2iloI/ELQWG0HBYmbXJHiQnd0YtQiYQq09RcTCwvoKKwuxUMjfYGGZwkZERRT8CwTtJRrUnb07iY7fBCfZDPPtfu7N4iITCDP7zfvee/uytzNHpqYIPzJhP/KEKftX9fu7Ce21EJvXXNc2EgBqaWmP4SuPUrAxoZ0GAeK1MrmZqyzeT2OoRhk+e6zuoq2qC72DNu+f61UaAwElBX/vFMnYSUJ7LcTJDU9sbSMBILPolItf3xOhnQbJBX/qEhkm8WUaw79DDdPoasKgqTdJmjD3au4A/ARxW08FmjJoS5gkzZCHRchNrsCIei5TgiYN2jImKVPkvw7q2raUnaz7neo1ydaIEBccCA4EB4IDwYHgQHAgOBAcCA4EB/4DB/4C77gG5nXmBwEAAAAASUVORK5CYII=\" width=18 height=18 align=\"top\" />";
                // The size is formatted with the invariant culture so the CSS value always uses a
                // dot, for example "14.5px" rather than "14,5px" under a comma-decimal locale.
                string font = Device.GetNamedSize(NamedSize.Default, typeof(Label)).ToString(CultureInfo.InvariantCulture);
                // string.Format throws if the translated tour_6 text uses a placeholder above {2}
                // or has unbalanced braces. The catch then only logs, and no pages are built. The
                // viewport meta fixes the scale so the web view cannot be zoomed.
                string html = "<html><meta name = 'viewport' content='width=device-width, initial-scale=1.0, maximum-scale=1.0, minimum-scale=1.0, user-scalable=no'><style>*{ font-family: Arial !important; font-size: " + font + "px }</style><body>" + string.Format("tour_6".Translate(), iconSaveSpace, iconTrash, iconEnter) + "</body></html>";
                TutorialSwipePageModel pageModel;
                // This is the 1-based page number used to build the translation keys. For example,
                // the third image yields the keys tour_3 and tour_title_3.
                byte num = 1;
                foreach (string image in imageFiles)
                {
                    // Both a Label and an HtmlWebViewSource are set for every page. IsHtmlWebView
                    // tells the view which one to show, and the unused one stays empty.
                    Label descript = new Label();
                    HtmlWebViewSource descriptWb = new HtmlWebViewSource();
                    bool isHtmlWebView = false;
                    // Only page 6 renders its description as HTML in a web view, using the tour_6
                    // text with the inline icons. Every other page builds a native Label from
                    // tour_{num}.
                    if (num == 6)
                    {
                        descriptWb = new HtmlWebViewSource
                        {
                            Html =html 
                        };
                        isHtmlWebView = true;
                    }
                    else
                    {
                        string description = $"tour_{num}".Translate();
                        // Passing false selects the brace-token parser instead of treating the
                        // text as HTML.
                        descript = GenerateDescriptionView(description, false) as Label;
                    }

                    // Every tour page is created with IsIntroPage false.
                    pageModel = new TutorialSwipePageModel()
                    {
                        Image = image,
                        DescriptionContent = descript,
                        IsHtmlWebView = isHtmlWebView,
                        Title = $"tour_title_{num}".Translate(),
                        DescriptionWebView = descriptWb,
                        IsIntroPage = false
                      
                    };
                    list.Add(pageModel);
                    num++;
                }

                Model.ListPages = list;
                // With ten pages, index 8 shows the page button (8 < 9). Index 9 hides it and
                // shows the last-page button instead, so exactly one of the two is visible.
                Model.PagesCount = Model.ListPages.Count();
                Model.PageButtonVisible = Model.PageSelectedIndex < Model.PagesCount - 1;
                Model.LastPageButtonVisible = Model.PageSelectedIndex >= Model.PagesCount - 1;
                // The last-page button and the exit control share the same translated "Exit" text.
                Model.LastButtonText =  Model.ExitText = "Exit".Translate();
                // The title starts at the first page's title whatever PageSelectedIndex holds; the
                // handlers below update it on navigation.
                Model.Title = "tour_title_1".Translate();
                Singleton<Logger>.Instance.Info($"PageScanModel.SetTutorialData : end with {Model}");
            }
            catch (Exception e)
            {
                // Only the exception message is logged, so the stack trace is lost.
                Singleton<Logger>.Instance.Error($"PageScanModel.SetTutorialData : {e.Message}");
            }
        }

        /// <summary>
        /// Generate Description view
        /// </summary>
        /// <param name="html">html source as string</param>
        /// <param name="isPlaneHtml">true if want to transform to html, default = true</param>
        /// <returns></returns>
        private View GenerateDescriptionView(string html, bool isPlaneHtml = true)
        {
            var view = new Label();
            try
            {
                // In HTML mode the whole string becomes the Label's text with TextType.Html, and
                // no token parsing happens.
                if (isPlaneHtml)
                {
                    view.TextType = TextType.Html;
                    view.Text = html;
                    return view;
                }

                var labelText = new FormattedString();
                var splitedStringArray = html.Split(new[] {'{', '}'});

                Span label;
                foreach (var text in splitedStringArray)
                {
                    label = new Span();
                    if (text.StartsWith("symbol:"))
                    {
                        //This symbol define text, that need to be replaced on our symbol
                        label = GenerateSymbol(text.Replace("symbol:", ""));
                    }
                    else if (text.StartsWith("link:"))
                    {
                        //Add hyper link on span
                        var link = text.Replace("link:", "").Split(new char[] {','});
                        // The link token is split on commas: the first part is the URI and the
                        // second is the visible text. Any further comma-separated part is dropped,
                        // and a token with no comma throws an index error, which the catch below
                        // handles.
                        label = GenerateLink(link[0], link[1]);
                    } //If want to add new line
                    else if (text == "0")
                    {
                        // A bare "0" token is a line break. Every other piece, including the empty
                        // strings produced by adjacent braces, becomes a plain-text span.
                        label.Text = Environment.NewLine;
                    }
                    else //Generate simple label with text
                    {
                        label.Text = text;
                    }

                    labelText.Spans.Add(label);
                }

                view.FormattedText = labelText;
                return view;
            }
            catch (Exception e)
            {
                // On any failure the Label is still returned, but it has no formatted text, so the
                // page shows an empty description.
                Singleton<Logger>.Instance.Error($"PageScanModel.GenerateDescriptionView: {Environment.NewLine}" +
                                                $" From html: {html}," +
                                                $"{Environment.NewLine}" +
                                                $"Is plane html: {isPlaneHtml},{Environment.NewLine}," +
                                                $"Error: {e.Message}");
                return view;
            }
        }

        /// <summary>
        /// Generate hyper link on span
        /// </summary>
        /// <param name="uri">define the destination of link</param>
        /// <param name="text">define the text of link</param>
        /// <returns></returns>
        private Span GenerateLink(string uri, string text)
        {
            // Spans have no built-in link behaviour, so the link is marked by its blue colour and
            // made tappable by the gesture below.
            var span = new Span()
            {
                Text = text,
                TextColor = Color.Blue,
            };

            //Link added by tap gesture
            span.GestureRecognizers.Add(new TapGestureRecognizer
            {
                Command = new Command(() => OpenUri(uri))
            });

            //for ui tests
            span.AutomationId = "LABEL_OPEN_" + text;
            // The AutomationId is derived from the visible text, for example "LABEL_OPEN_License".
            return span;
        }

        /// <summary>
        /// Open page by input uri
        /// </summary>
        /// <param name="uri">example: app://LicensePage</param>
        private async void OpenUri(string uri)
        {
            try
            {
                var page = Routing.GetOrCreateContent(uri.Replace("app://", "").Replace("link:", ""));
                // An unregistered route returns nothing, and the tap is ignored.
                if (page is null)
                    return;
                var contentPage = page as ContentPage;
                var navigationPage = Application.Current.MainPage.Navigation;
                // The page is pushed only when the top of the stack is not already a page of the
                // same type, so repeated taps do not stack duplicates. The push is not animated.
                if (navigationPage.NavigationStack[navigationPage.NavigationStack.Count - 1].GetType() != contentPage.GetType())
                    await navigationPage.PushAsync(contentPage, false);
            }
            catch (Exception e)
            {
                // OpenUri is async void, so every exception must be caught here; nothing can await
                // it or observe its failure.
                Singleton<Logger>.Instance.Error($"PageScanModel.OpenUri : Error opening {uri} - {e.Message}");
            }
        }

        /// <summary>
        /// Generate symbol
        /// </summary>
        /// <param name="symbol">symbol value that not found in Font Awesome</param>
        /// <returns></returns>
        private Span GenerateSymbol(string symbol)
        {
            try
            {
                // The prefix is stripped again, so the method also accepts a token that still
                // carries it.
                symbol = symbol.Replace("symbol:", "");
                string platform;
                switch (Device.RuntimePlatform)
                {
                    case Device.iOS:
                        platform = "FontAwesome6Pro-Solid";
                        break;
                    case Device.UWP:
                        platform = "/Assets/fa-solid-900.ttf#Font Awesome 6 Solid";
                        break;
                    case Device.Tizen:
                        platform = "FontAwesome6Solid";
                        break;
                    case Device.Android:
                        platform = "fa-solid-900.ttf#Font Awesome 6 Pro";
                        break;
                    // Any platform not listed falls back to a plain family name.
                    default:
                        platform = "Font Awesome 6 Solid";
                        break;
                }
                // The font family name must be given in each platform's own form: a file path with
                // family on UWP and Android, and a registered name elsewhere.
                // A hex token is the glyph's code point, as for the icon labels; any other token is shown as is.
                return new Span() { Text = Controls.FontAwesomeLabel.UnicodeToCharacter(symbol), FontFamily = platform };
            }
            catch (Exception e)
            {
                // On failure an empty span is returned, so the symbol simply disappears from the
                // description.
                Singleton<Logger>.Instance.Error($"PageScanModel.GenerateSymbol : Error - {e.Message}");
                return new Span();
            }
        }
      
        /// <summary>
        /// Next button (forward to next carousel view photo) 
        /// is tapped
        /// </summary>
        private void OnNextButtonTapped()
        {
            // The index is advanced only while it is below PagesCount; the flags and title are
            // then recomputed exactly as on load.
            if (Model.PageSelectedIndex < Model.PagesCount)
                Model.PageSelectedIndex += 1;

            Model.PageButtonVisible = Model.PageSelectedIndex < Model.PagesCount - 1;
            Model.LastPageButtonVisible = Model.PageSelectedIndex >= Model.PagesCount - 1;
            // The Any guard keeps an empty page list from being indexed.
            if (Model.ListPages.Any())
                Model.Title = Model.ListPages[Model.PageSelectedIndex].Title;
        }

        /// <summary>
        /// Selected new position on carousel view
        /// </summary>
        /// <param name="e">Event agrs from carouselView</param>
        private void OnPositionSelectedTapped(PositionSelectedEventArgs e)
        {
            // The event args are not read. The handler recomputes everything from
            // Model.PageSelectedIndex, so that index must already hold the new position when the
            // command runs.
            Singleton<Logger>.Instance.Info("TourViewModel.OnPositionSelectedTapped: launched");
       
            Model.PageButtonVisible = Model.PageSelectedIndex < Model.PagesCount - 1;
            Model.LastPageButtonVisible = Model.PageSelectedIndex >= Model.PagesCount - 1;
            if (Model.ListPages.Any())
                Model.Title = Model.ListPages[Model.PageSelectedIndex].Title;
        }

        /// <summary>
        /// Closing last page
        /// </summary>
        private void OnExitTapped()
        {
            Singleton<Logger>.Instance.Info("TourViewModel.OnExitTapped : launched");
            // Leaving the tour is done by popping the top page through PageExtension, without any
            // confirmation or reset of Model.
            PageExtension.PopLastPageAsync();
        }
    }
}
