namespace belnetor.Data
{
    /// <summary>
    /// Type of a user defined field, as stored in USysClassFields.Type.
    /// </summary>
    public enum UserDefinedFieldTypEnum : short
    {
        None = 0,
        Boolean = 1,
        Integer = 3,
        LongInteger = 4,
        Long = LongInteger,
        Money = 5,
        Decimal = Money,
        Date = 8,
        Datum = Date,
        Text = 10
    }

    /// <summary>
    /// Database engine of a connection (see IDbExtensions.DBEngine).
    /// </summary>
    public enum DatabaseEngine
    {
        SqlServer,
        MSSQL = SqlServer,
        Sqlite,
        SqLite = Sqlite,
        SQLite = Sqlite,
        MySQL,
        MySql = MySQL,
        VSql
    }
}
