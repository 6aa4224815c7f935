' Holds one batch stock entry at a storage place by extending ChargenEintrag with place, article,
' variant, expiry and release data; both constructors fill the inherited Charge and Menge, and
' only the longer one sets expiry and release.
Imports Renlarex.OfficeLine.Wawi.LagerEngine

Public Class ChargenBestandsItem
    Inherits ChargenEintrag

    Public PlatzId As Integer
    Public Artikelnummer As String
    Public AuspraegungId As Integer
    ''' <summary>
    ''' Neither constructor sets this, so it starts at 0.
    ''' </summary>
    Public MengeVerwendet As Decimal
    Public Verfallsdatum As Date
    ''' <summary>
    ''' Nullable: stays Nothing unless the longer constructor receives a value.
    ''' </summary>
    Public IstFreigegeben? As Boolean

    Public Sub New(platzId As Integer, artikelnummer As String, auspraegungId As Integer, charge As String, menge As Decimal)
        Me.PlatzId = platzId
        Me.Artikelnummer = artikelnummer
        Me.AuspraegungId = auspraegungId
        Me.Charge = charge
        Me.Menge = menge
    End Sub

    Public Sub New(platzId As Integer, artikelnummer As String, auspraegungId As Integer, charge As String, menge As Decimal, verfallsdatum As Date, istFreigegeben? As Boolean)
        Me.PlatzId = platzId
        Me.Artikelnummer = artikelnummer
        Me.AuspraegungId = auspraegungId
        Me.Charge = charge
        Me.Menge = menge
        Me.Verfallsdatum = verfallsdatum
        If istFreigegeben.HasValue Then
            Me.IstFreigegeben = istFreigegeben
        End If
    End Sub
End Class
