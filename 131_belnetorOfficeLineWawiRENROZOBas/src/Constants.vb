''' <summary>
''' Shared constants: MENGEART_USER with the Int16 value -1, three table-name strings and one
''' further string constant.
''' </summary>
Public Class Constants
    Public Const MENGEART_USER As Int16 = -1

    Public Const TABLE_PAL_ETIKETTEN_CONFIG As String = "abaPalEtikettenConfig"
    Public Const TABLE_PAL_ETIKETTEN_CONFIG_LADUNGSTRAEGER As String = "abaPalEtikettenConfigLadungstraeger"
    Public Const TABLE_ARTIKEL_LADUNGSTRAEGER As String = "abaArtikelLadungstraeger"

    Public Const IgnoreGARRITIXSage100 As String = "belnetorRENROZOIgnoreGARRITIX"

End Class
