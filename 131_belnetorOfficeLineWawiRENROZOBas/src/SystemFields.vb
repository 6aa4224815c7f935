''' <summary>
''' Group codes used to select the entries for analysis characteristics, lock reasons, special
''' release reasons and locations.
''' </summary>
Public Module Gruppenkennzeichen

    ''' <summary>
    ''' Gruppenkennzeichen für die Chargen-Analysenmerkmale.
    ''' </summary>
    Public Const Analysenmerkmale As Integer = 1250203801

    ''' <summary>
    ''' Gruppenkennzeichen für die Sperrgründe.
    ''' </summary>
    Public Const Sperrgruende As Integer = 1250203802

    ''' <summary>
    ''' Gruppenkennzeichen für die möglichen Sonderfreigabe-Gründe.
    ''' </summary>
    Public Const Sonderfreigabe As Integer = 1250203803


    ''' <summary>
    ''' Gruppenkennzeichen für die Standorte.
    ''' </summary>
    Public Const Standorte As Integer = 1250209601

End Module

''' <summary>
''' Names of the user fields on document types that control the batch analysis and QS test
''' protocol features.
''' </summary>
Public Module UserFieldsBelegarten
    Public Const UserChargenAnalysen As String = "USER_ChargenAnalysen"
    Public Const UserMitChargenAnalysenKto As String = "USER_MitChargenAnalysenKto"
    Public Const UserMitQSPruefProtokoll As String = "USER_MitQSPruefProtokoll"
    Public Const UserMitChargenDialog As String = "USER_MitChargenDialog"

End Module
