/*
 * Plain holder for a memo string and a user-defined fields collection, with no logic.
 */
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Views
{
    public class BelegKopfInfoPageResult
    {
        public string Memo { get; set; }
        public UserDefinedFieldsCollection UserFields { get; set; }
    }
}
