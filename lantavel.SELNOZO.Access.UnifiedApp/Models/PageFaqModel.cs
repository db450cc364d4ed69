/*
 * Filters a list of FAQ entries by search text on a background task. It exposes the result along
 * with visibility flags for the list, a no-results message and a loading indicator. Setting
 * SearchText starts a search, and each search takes a new version number. SetFilteredFaqs
 * publishes results only while that version is still the newest, so the results of an older,
 * slower search are dropped. Assigning FilteredFaqs recomputes the visibility flags and, when
 * nothing matched, the no-results text.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using System.Linq;
using System.Collections.Generic;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class PageFaqModel : BindableBase
    {
        List<FaqModel> _filteredFaqs;
        bool _isFaqVisible = true;
        string _searchText;
        bool _isLoading = true;
        bool _isNoResultVisible;
        string _noResultsDescription;
        /// <summary>
        /// Increased once per search, and compared under _filterLock to reject results from
        /// superseded searches.
        /// </summary>
        int _searchVersion;
        readonly object _filterLock = new object();

        /// <summary>
        /// Must be set before SearchText changes: both search branches read it, and Where on a null
        /// list throws.
        /// </summary>
        internal List<FaqModel> AllFaqs { get; set; }

        public List<FaqModel> FilteredFaqs
        {
            get
            {
                return _filteredFaqs;
            }
            set
            {
                _filteredFaqs = value;
                OnPropertyChanged(nameof(FilteredFaqs));
                // A null value would throw here. An empty list switches the view to the no-results
                // state.
                SetFaqVisibility(value.Any());
            }
        }

        public string SearchText
        {
            get
            {
                return _searchText;
            }

            set
            {
                _searchText = value;
                OnPropertyChanged(nameof(SearchText));

                OnSearchTextChanged(value);
            }
        }

        public bool IsFaqVisible
        {
            get
            {
                return _isFaqVisible;
            }
            set
            {
                _isFaqVisible = value;
                OnPropertyChanged(nameof(IsFaqVisible));
            }
        }

        public bool IsNoResultVisible
        {
            get
            {
                return _isNoResultVisible;
            }
            set
            {
                _isNoResultVisible = value;
                OnPropertyChanged(nameof(IsNoResultVisible));
            }
        }

        public string NoResultsDescription
        {
            get
            {
                return _noResultsDescription;
            }
            set
            {
                _noResultsDescription = value;
                OnPropertyChanged(nameof(NoResultsDescription));
            }
        }

        public bool IsLoading
        {
            get
            {
                return _isLoading;
            }
            set
            {
                _isLoading = value;
                OnPropertyChanged(nameof(IsLoading));
            }
        }

        public string SearchPlaceholderText => "Search".Translate();
        public string Title => "FAQ".Translate();
        public string NoResults => "NoResults".Translate();

        /// <summary>
        /// An async void method, so the SearchText setter returns before the filtering finishes.
        /// </summary>
        private async void OnSearchTextChanged(string searchText)
        {
            // For example, typing "a" and then "ab" takes versions 1 and 2. If the "a" task
            // finishes last, its version 1 no longer matches 2, and its results are discarded.
            var version = Interlocked.Increment(ref _searchVersion);
            await Task.Factory.StartNew(() =>
            {
                if (searchText.IsNulEmptyOrWhiteSpace())
                {
                    SetFilteredFaqs(version, AllFaqs);
                }
                else
                {
                    // These assignments run on the worker thread, so their change notifications
                    // are raised from that thread.
                    IsLoading = true;

                    // First shows the full list for this version, then replaces it with the
                    // filtered list below.
                    SetFilteredFaqs(version, AllFaqs);

                    // Only the query is lower-cased. Contains compares ordinally and is
                    // case-sensitive, so an entry matches only where item.Search holds the same
                    // lower-case text.
                    searchText = searchText.ToLowerInvariant();

                    var query = AllFaqs.Where(item => item.Search != null);
                    query = query.Where(item => item.Search.Contains(searchText));

                    SetFilteredFaqs(version, query.ToList());

                    IsLoading = false;
                }
            }).ConfigureAwait(false);
        }

        private void SetFilteredFaqs(int version, List<FaqModel> faqs)
        {
            lock (_filterLock)
            {
                // The lock keeps the version check and the assignment together, so a newer search
                // cannot publish its results between them.
                if (version == Volatile.Read(ref _searchVersion))
                    FilteredFaqs = faqs;
            }
        }

        private void SetFaqVisibility(bool isFaqVisible)
        {
            IsFaqVisible = isFaqVisible;
            IsNoResultVisible = !isFaqVisible;

            // The translated format gets the search text as its first argument and a newline as
            // its second.
            if (!isFaqVisible)
                NoResultsDescription = string.Format("NoResultsDescription".Translate(), _searchText, Environment.NewLine);
        }
    }
}
