Imports Renlarex.OfficeLine.Engine
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic

''' <summary>
''' A label print job for one serial number (the serial counterpart of 173's ChargeDruck).
''' </summary>
Public Class SerienNrDruck
    Inherits ChargeSerienNrDruck

    Sub New(ByVal man As Mandant, ByVal artikelnummer As String, ByVal auspraegungId As Int32, ByVal seriennummer As String, ByVal drucker As String, ByVal bericht As String, ByVal anzahlEtiketten As Int16, ByVal druckMitVorschau As Boolean)
        MyBase.New(man, artikelnummer, auspraegungId, drucker, bericht, anzahlEtiketten, druckMitVorschau)
        _seriennummer = seriennummer
    End Sub

    Private _seriennummer As String

    Public ReadOnly Property Seriennummer As String
        Get
            Return _seriennummer
        End Get
    End Property

    Public ReadOnly Property Kennzeichen As String
        Get
            Return My.Resources.SeriennummerKennzeichen
        End Get
    End Property

    ''' <summary>
    ''' For example, job 7, article "A100", variant 0 and serial "S1" give "7::A100::0::S1".
    ''' </summary>
    Public Overloads Function ToString() As String
        Return String.Format("{0}::{1}::{2}::{3}", DruckJobID, Artikelnummer, AuspraegungID, _seriennummer)
    End Function

End Class
