Public Enum ColorDefinitionBedingung
    BigerThan = 1
    SmallerThan = 2
    Equal = 3
    NotEqual = 4
End Enum

''' <summary>
''' This is backed by Short with explicit, non-contiguous values. The numbers 2, 6, 7 and 9 have
''' no member.
''' </summary>
Public Enum ColorDefinitionDataType As Short
    TypeBoolean = 1
    TypeInt16 = 3
    TypeInt32 = 4
    TypeDecimal = 5 'TypeSingle = 6 And TypeDouble = 7 are not usable
    TypeDate = 8
    TypeString = 10 'TypeObject und TypeChar are not usable
End Enum
