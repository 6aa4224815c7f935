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
        // names of other host versions (138, 162)
        Boolean = Flag,
        OneOutOfMany = SmallNumber,
        Short = SmallNumber,
        Integer = Number,
        NumberWithoutDecimals = Number,
        Decimal = Price,
        NumberWithDecimals = Price,
        DateTime = Dates,
        Date = Dates,
        String = Text
    }
}
