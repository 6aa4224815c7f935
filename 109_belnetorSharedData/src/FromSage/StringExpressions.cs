namespace belnetor.Shared.FromSage
{
    /// <summary>
    /// Strings as SQL literals / Dapper strings (belnetor.Data.StringExpressions).
    /// </summary>
    public static class StringExpressions
    {
        public static string ToSqlString(this string s) => belnetor.Data.StringExpressions.ToSqlString(s);

        public static Dapper.DbString ToDbString(this string s) => belnetor.Data.StringExpressions.ToDbString(s);
    }
}
