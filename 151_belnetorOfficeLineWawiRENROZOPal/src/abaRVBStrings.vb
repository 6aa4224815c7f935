' The table names the pallet processing (VerarbeitenManager) reads under this name; the same tables as in Const.
Public NotInheritable Class abaRVBStrings

    Public Const TABLE_ABAPALETTEN As String = TABLE_PALETTEN

End Class
