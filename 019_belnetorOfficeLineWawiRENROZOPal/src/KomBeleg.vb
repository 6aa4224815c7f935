' A picking document (abaKomBelege) of the KomBelegManager: the mixed pallet its positions are put on, the pallets they
' come from, its positions and its stock job (defined by no folder; 019, 015 and 016 name it). Fields as
' KomBelegDataProvider reads and writes them.
Imports belnetor.OfficeLine.Integration.Paletten
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.LagerEngine

Public Class KomBeleg
    Implements IKomBeleg

    Private ReadOnly _man As Mandant
    Private ReadOnly _errors As ApplicationStateInfo
    Private _positionen As KomBelegPositionenCollection
    Private _sourcePaletten As PalettenCollection

    ''' <summary>A new picking document on a new mixed pallet.</summary>
    Public Sub New(ByVal man As Mandant)
        Me.New(man, PalettenDataProvider.GetNewPalette(man, "", 0, 0), Nothing)
    End Sub

    ''' <summary>A picking document whose positions go onto palette (errors: where problems are reported, a new one when Nothing).</summary>
    Public Sub New(ByVal man As Mandant, ByVal palette As Palette, ByVal errors As ApplicationStateInfo)
        _man = man
        _errors = If(errors, New ApplicationStateInfo)
        ResultPalette = palette
    End Sub

    Public Property BelID As Integer
    Public Property BelegKennzeichen As String = "" Implements IKomBeleg.BelegKennzeichen
    Public Property MdeBelegkennzeichen As String = "" Implements IKomBeleg.MdeBelegkennzeichen
    Public Property Standardtext As String = "" Implements IKomBeleg.Standardtext
    Public Property Belegjahr As Short
    Public Property Belegdatum As Date Implements IKomBeleg.Belegdatum
    Public Property A0AdressNummer As Integer
    Public Property A0Konto As String = ""
    Public Property A0Empfaenger As String = "" Implements IKomBeleg.A0Empfaenger
    Public Property A0Anrede As String = ""
    Public Property A0Name1 As String = ""
    Public Property A0Name2 As String = ""
    Public Property A0Zusatz As String = ""
    Public Property A0EinmalkundeAdrNummer As Integer
    Public Property A0Matchcode As String = ""
    Public Property A0Strasse As String = ""
    Public Property A0Land As String = ""
    Public Property A0Plz As String = ""
    Public Property A0Ort As String = ""
    Public Property EmpfaengerILN As String = ""
    Public Property Bestellnummer As String = "" Implements IKomBeleg.Bestellnummer
    Public Property FaBelID As Integer
    Public Property VerursacherTyp As String = ""
    Public Property VerursacherID As Integer
    Public Property VerursacherBelegnummer As Integer
    Public Property Bearbeiter As String = "" Implements IKomBeleg.Bearbeiter
    Public Property Memo As String = ""
    Private _collectionKey As String = ""
    ''' <summary>The key in KomBelegeCollection: unless set, that of the result pallet.</summary>
    Public Property CollectionKey As String
        Get
            If String.IsNullOrEmpty(_collectionKey) AndAlso ResultPalette IsNot Nothing Then Return ResultPalette.CollectionKey
            Return _collectionKey
        End Get
        Set(value As String)
            _collectionKey = value
        End Set
    End Property
    Public Property ResultPalette As Palette
    Public Property LagerJob As LagerJob
    Public Property AnzahlBuchungenOK As Integer
    Public Property AnzahlBuchungenFehlerhaft As Integer

    Public ReadOnly Property Errors As ApplicationStateInfo Implements IKomBeleg.Errors
        Get
            Return _errors
        End Get
    End Property

    Public ReadOnly Property Positionen As KomBelegPositionenCollection
        Get
            If _positionen Is Nothing Then _positionen = New KomBelegPositionenCollection
            Return _positionen
        End Get
    End Property

    ''' <summary>The pallets the positions are taken from, keyed by their ToString (Versandeinheit:Belegjahr).</summary>
    Public ReadOnly Property SourcePaletten As PalettenCollection
        Get
            If _sourcePaletten Is Nothing Then _sourcePaletten = New PalettenCollection(_man, Me, _errors)
            Return _sourcePaletten
        End Get
    End Property

    ''' <summary>A new position of this document, numbered after the last one.</summary>
    Public Function AddPosition() As KomBelegPosition
        Dim kp As New KomBelegPosition(_man, Me)
        kp.BelID = BelID
        kp.PosIndex = Positionen.Count + 1
        Positionen.Add(kp)
        Return kp
    End Function

    Private ReadOnly Property IKomBeleg_Belegjahr As Short Implements IKomBeleg.Belegjahr
        Get
            Return Belegjahr
        End Get
    End Property

    Private ReadOnly Property IKomBeleg_BelID As Integer Implements IKomBeleg.BelID
        Get
            Return BelID
        End Get
    End Property

    Private ReadOnly Property IKomBeleg_A0Matchcode As String Implements IKomBeleg.A0Matchcode
        Get
            Return A0Matchcode
        End Get
    End Property

    Private ReadOnly Property IKomBeleg_ResultPalette As IPalette Implements IKomBeleg.ResultPalette
        Get
            Return ResultPalette
        End Get
    End Property

    Private ReadOnly Property IKomBeleg_LagerJob As LagerJob Implements IKomBeleg.LagerJob
        Get
            Return LagerJob
        End Get
    End Property

End Class
