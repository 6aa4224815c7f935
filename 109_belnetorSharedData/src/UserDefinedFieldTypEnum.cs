namespace belnetor.Shared.Data
{
    /// <summary>
    /// Value type of a user-defined field (USysClassFields.Type). Aliases name the same type.
    /// </summary>
    public enum UserDefinedFieldTypEnum
    {
        None = 0,
        Text = 1,
        String = Text,
        Bb = Text,
        Integer = 2,
        Short = Integer,
        SmallInt = Integer,
        Byte = Integer,
        Bj = Integer,
        LongInteger = 3,
        Int = LongInteger,
        Long = LongInteger,
        Bm = LongInteger,
        Boolean = 4,
        Bool = Boolean,
        YesNo = Boolean,
        Bl = Boolean,
        Date = 5,
        DateTime = Date,
        Datum = Date,
        Dt = Date,
        Money = 6,
        Decimal = Money,
        Currency = Money,
        Betrag = Money,
        Mn = Money,
        Numeric = 7,
        Float = Numeric,
        Fliesskomma = Numeric,
        Memo = 8,
        // names of the RENROZO batches (086); the integer and key fields share one case, so they stay distinct
        Datetime = Date,
        Ja_Nein_Feld = Boolean,
        Text_Feld = Text,
        Zeitfeld = Date,
        Zahlenfeld_Integer = Integer,
        Zahlenfeld_Schluessel = LongInteger,
        Zahlenfeld_Real = Money,
        Menge = Money,
        // names of the analysis characteristics (088)
        Number = Numeric,
        Memotext = Memo,
        FreitextMemo = Memo,
        Zeit = Date,
        // names of the RENROZO batch containers (087); Time stands beside Date and Number in one switch, so it stays distinct
        Ja_Nein = Boolean,
        Ganzzahl_klein = Integer,
        Ganzzahl_lang = LongInteger,
        Time = 9,
        // names of the analysis data services (089): pick lists and object attributes hold an integer key and share one
        // case, so they stay distinct; the dynamic field collection of a characteristic without id is a type of its own
        Default = None,
        Logisch = Boolean,
        TextEingabe = Text,
        UF_Feldtyp_Datum = Date,
        UF_Feldtyp_FP = Numeric,
        PickList = Integer,
        ObjectAttribute = LongInteger,
        DynamischeFelderkollektion = 10,
        // names of 097: a one-line text; a choice list and a key field, both kept as Int32 (distinct: 097 switches on
        // them beside Integer and Int)
        TextLine = Text,
        List = 11,
        Key = 12
    }
}
