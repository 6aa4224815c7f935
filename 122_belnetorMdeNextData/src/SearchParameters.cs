/*
 * Carries a paged search request and the matching result page. SearchResult repeats the page data
 * and adds TotalItems so callers can count pages.
 */
using System.Collections.Generic;

namespace belnetor.Mde.Next.Data
{
    public class SearchParameters
    {
        public int Page { get; set; }
        public int PageSize { get; set; }
        public string Search { get; set; }
    }

    public class SearchResult<T>
    {
        public IEnumerable<T> Items { get; set; }
        public int Page { get; set; }
        public int PageSize { get; set; }
        public int TotalItems { get; set; }
    }
}
