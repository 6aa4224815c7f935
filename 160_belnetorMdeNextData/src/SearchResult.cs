/*
 * Holds one page of results of type T with its paging values and the total item count.
 */
namespace belnetor.MdeNext.Data;

public class SearchResult<T>
{
    public IEnumerable<T> Items { get; set; }
    public int Page { get; set; }
    public int PageSize { get; set; }
    public int TotalItems { get; set; }
}
