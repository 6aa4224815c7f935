' Models one material line of a production order, tied to its parent order article, and a
' collection that indexes such lines by a text key. Stock, shortage, colour and storage label are
' computed on every read from the parent's Mandant, so they always reflect current stock. The key
' is built lazily from article number, variant handle and storage-place handle and kept as a plain
' string.
Imports System.Collections.ObjectModel
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Pps

Public Class FertigungsauftragMaterial
    Inherits Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung


#Region "Private Member"
    Private _parent As ArtikelFertigungsauftrag
    Private _bezeichnung As String
    Private _bestand As Decimal
    Private _collectionKey As String 'Weil Artikelnummer::AuspraegungsHandle::LagerplatzHandle nicht serialisierbar ist
#End Region

#Region "Constructors"
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Only this constructor sets the parent, and Bestand, Fehlmenge and Kurzbezeichnung
    ''' dereference Parent.Man, so they need an object created here.
    ''' </summary>
    Public Sub New(ByVal artikelnummer As String, ByVal auspraegungID As Integer, ByVal lagerplatzID As Integer, ByVal parent As ArtikelFertigungsauftrag)
        If parent Is Nothing Then Throw New ArgumentNullException("Artikel - Fetigungsauftrag")
        _parent = parent
        Me.Artikelnummer = artikelnummer
        Me.AuspraegungsHandle = auspraegungID
        Me.LagerplatzHandle = lagerplatzID
    End Sub
#End Region


#Region "Properties"
    Public ReadOnly Property Parent() As ArtikelFertigungsauftrag
        Get
            Return _parent
        End Get
    End Property

    Public Property Bezeichnung() As String
        Get
            Return _bezeichnung
        End Get
        Set(ByVal value As String)
            _bezeichnung = value
        End Set
    End Property

    Public ReadOnly Property FarbeID() As Integer
        Get
            ' Red when any quantity is short, black otherwise; for example, Menge 10 with Bestand
            ' 4 gives red.
            If Fehlmenge > 0 Then
                Return RGB(255, 0, 0)
            Else
                Return RGB(0, 0, 0)
            End If
        End Get
    End Property

    Public ReadOnly Property Bestand() As Decimal
        Get
            ' Queried fresh on every read; the field only keeps the last result.
            _bestand = BasicFunctions.GetArtikelLagerplatzBestand(Parent.Man, Artikelnummer, AuspraegungsHandle, LagerplatzHandle)
            Return _bestand
        End Get

    End Property

    Public ReadOnly Property Fehlmenge() As Decimal
        Get
            ' Menge is inherited from the base class. Example: Menge 10 and Bestand 4 give 6,
            ' while Bestand 12 gives 0, never a negative value. Each call reads Bestand twice,
            ' which means two stock queries.
            If Bestand < Menge Then
                Return Menge - Bestand
            Else
                Return 0
            End If
        End Get
    End Property


    Public ReadOnly Property Kurzbezeichnung() As String
        Get
            Return LagerHelper.GetLagerkennung(Parent.Man, LagerplatzHandle)
        End Get
    End Property

    Public Property CollectionKey() As String
        Get
            ' Built once on first read, for example "A100::3::17"; once a key is cached or set,
            ' later changes to the handles do not alter it.
            If String.IsNullOrEmpty(_collectionKey) Then
                _collectionKey = String.Format("{0}::{1}::{2}", Artikelnummer, AuspraegungsHandle, LagerplatzHandle)
            End If
            Return _collectionKey
        End Get
        Set(ByVal value As String)
            _collectionKey = value
        End Set
    End Property
#End Region
End Class

Public Class FertigungsauftragMaterialCol
    Inherits KeyedCollection(Of String, FertigungsauftragMaterial)

#Region "Constructors"

    Public Sub New()

    End Sub
#End Region

#Region "Public Methods"
    Public Overloads Sub Add(ByVal item As FertigungsauftragMaterial)
        MyBase.Add(item)
    End Sub

    Public Shadows Sub Clear()
        MyBase.Clear()
    End Sub

    ''' <summary>
    ''' The collection reads the key when an item is added, so a second line with the same article,
    ''' variant and storage place makes the base Add throw.
    ''' </summary>
    Protected Overrides Function GetKeyForItem(ByVal item As FertigungsauftragMaterial) As String
        Return item.CollectionKey
    End Function

    Public Sub Exists(key As String)

        For Each material As FertigungsauftragMaterial In Me
            If material.CollectionKey = key Then

            End If
        Next
    End Sub

#End Region

End Class
