/*
 * Carries a page number, page size and search text for a paged query.
 */
namespace belnetor.MdeNext.Data
{
    public class SearchParameters
    {
        public int Page { get; set; }
        public int PageSize { get; set; }

        public string Search { get; set; }
    }
}
