/*
 * Numeric codes for user-defined field types and a choice of two database engines; alias members
 * share their base member's value, so Bool and Boolean both equal 1.
 */
using System;

namespace belnetor.Extensions.Data
{
    public enum UserDefinedFieldTypEnum : short
    {
        Boolean = 1,
        Date = 8,
        Integer = 3, 
        LongInteger = 4,
        Money = 5,
        None = 0,
        Text = 10,
        Byte = 2,
        Memo = 12,
        // names the app uses for the same types
        Bool = Boolean,
        Datum = Date,
        Short = Integer,
        SmallInt = Integer,
        Int = LongInteger,
        Decimal = Money,
        String = Text
    }

    public enum DatabaseEngine
    {
        SqlServer,
        Sqlite,
        SQLite = Sqlite
    }

}
