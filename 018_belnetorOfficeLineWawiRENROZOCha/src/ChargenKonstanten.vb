' The table and column names and the client properties of batch numbering that SonderFunctions names and no folder
' defines (the same names as 025's UserFieldsChargen and eProperty: USER_Chargennummer*, ELBELORChargen, 2502038xx).
Module ChargenKonstanten
    Public Const TABLE_ARTIKEL As String = "ELBELORArtikel"
    Public Const TABLE_ARTIKEL_USERFIELD_CHARGENNUMMER_REGEL As String = "USER_ChargennummerRegel"
    Public Const TABLE_ARTIKEL_USERFIELD_CHARGENNUMMER_PRAEFIX As String = "USER_ChargennummerPraefix"
    Public Const TABLE_ARTIKEL_USERFIELD_CHARGENNUMMER_SUFFIX As String = "USER_ChargennummerSuffix"
    Public Const TABLE_ARTIKEL_USERFIELD_CHARGENNUMMER_MANUELLE_EINGABE As String = "USER_ChargennummerManuelleEingabe"
    Public Const TABLE_CHARGEN As String = "ELBELORChargen"
    Public Const TABLE_CHARGEN_COLUMN_CHARGE As String = "Charge"
    ''' <summary>A shift number not set.</summary>
    Public Const vbUndefinedShort As Short = -1
End Module

''' <summary>Client properties of batch numbering (025 eProperty / ChargeDataFunctions read the same ids).</summary>
Public Enum abaPropertyIDs
    dalnoViaNrUebernahmeRegelPlatzhalter = 250203832
    dalnoViaNrUebernahmeRegel = 250203833
    dalnoViaNrDefaultBeleg = 250203834
    dalnoViaNrDefaultBelegPostfix = 250203835
    dalnoViaNrDatumArt = 250203836
End Enum
