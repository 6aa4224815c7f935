// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Engine.UserDefinedFieldType: the type of a user-defined
// field (USysClassFields.Type).
namespace Renlarex.OfficeLine.Engine
{
    public enum UserDefinedFieldType
    {
        Flag = 1,
        SmallNumber = 3,
        Number = 4,
        Price = 5,
        Dates = 8,
        Text = 10,
        String = Text,
        // names of the SQL builders (169): type of the parameter a user field is sent as
        Bit = Flag,
        Byte = 2,
        Integer = Number,
        Numeric = Price,
        DateTime = Dates,
        // names of other host versions (138, 162)
        Boolean = Flag,
        OneOutOfMany = SmallNumber,
        Short = SmallNumber,
        NumberWithoutDecimals = Number,
        Decimal = Price,
        NumberWithDecimals = Price,
        Date = Dates,
        Datum = Dates,
        // names of 173
        BooleanValue = Flag,
        ShortValue = SmallNumber,
        IntegerValue = Number,
        CurrencyValue = Price,
        DateTimeValue = Dates,
        StringValue = Text,
        // names of the MDE document SQL (015): lookup/short, integer, decimal, date, text fields
        Selection = Byte,
        NumberSelection = SmallNumber,
        IntegerNumber = Number,
        DecimalNumber = Price,
        tdLookup = Byte,
        tdShort = SmallNumber,
        tdInteger = Number,
        tdDouble = Price,
        tdDate = Dates,
        tdText = Text,
        Zahl = SmallNumber,
        LogischerWert = Flag,
        IdNr = Number,
        Dezimalzahl = Price,
        // names of the pallet module (019)
        RV_BOOL = Flag,
        RV_BIT = Flag,
        RV_LONG = Number,
        RV_REAL = Price,
        RV_DATE = Dates,
        RV_TEXT = Text,
        TypeShort = SmallNumber,
        TypeUshort = Byte,
        TypeInt = Number,
        TypeMoney = Price,
        TypeDate = Dates,
        TypeText = Text,
        // names of the serial numbers (141)
        YesNo = Flag,
        Integer16 = SmallNumber,
        Integer32 = Number,
        // names of the pallet label jobs (151)
        Bool = Flag,
        Enum = SmallNumber,
        Option = SmallNumber,
        Long = Number,
        Double = Price
    }
}
