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
        Text = 10
    }

    public enum DatabaseEngine
    {
        SqlServer,
        Sqlite
    }

}
