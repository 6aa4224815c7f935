' The VB6 type library obvetorEnum of the product (enums shared by its COM add-ins), which the folder imports and
' which is in no folder: the two enums 011 names.
Namespace Global.obvetorEnum

    ''' <summary>Type codes of a property/analysis field (abaAnalysenmerkmale.Type).</summary>
    Public Enum olUserType
        olCurrency = 5
        olDateTime = 8
        olString = 10
        ''' <summary>Names of 173 (several versions); yes/no, integer and long are numbered as VB's VarType.</summary>
        olBoolean = 11
        olInteger = 2
        olLong = 3
        olDecimal = olCurrency
        Zahl = olCurrency
        JaNein = olBoolean
        ganze_Zahl = olInteger
        Gross_ganze_Zahl = olLong
        Text = olString
        [Char] = olString
        [String] = olString
        TYPE_TEXT_75 = olString
        elTypText = olString
        olUserTypeText = olString
        [Date] = olDateTime
        Datum = olDateTime
        TYPE_DATE = olDateTime
        elTypDatum = olDateTime
        olUserTypeDate = olDateTime
    End Enum

    ''' <summary>SQL Server column types (values as in systypes.xtype); sqlElbelorBoolean is the ERP's smallint flag (-1/0).</summary>
    Public Enum sqlServerTypes
        sqlElbelorBoolean = 0
        SqlText = 35
        SqlDate = 40
        SqlTime = 41
        SqlDatetime2 = 42
        SqlDatetimeOffset = 43
        SqlTinyint = 48
        SqlInt = 56
        SqlSmallDatetime = 58
        SqlReal24 = 59
        SqlMoney = 60
        SqlDatetime = 61
        SqlReal53 = 62
        SqlNText = 99
        SqlBit = 104
        SqlNumeric = 108
        SqlSmallMoney = 122
        SqlBigint = 127
        SqlVarchar = 167
        SqlChar = 175
        SqlNVarchar = 231
        SqlNChar = 239
        ''' <summary>Names of 173.</summary>
        sqlFloat = SqlReal53
        Numeric = SqlNumeric
        Text = SqlText
        DateTime = SqlDatetime
    End Enum

End Namespace
