' Each KomBelegPosition is one position of a KomBeleg for the pallet integration. It carries the
' article, quantities in several units, decimal-place settings, proof and batch flags, source and
' target storage places, the source pallet and a link to a target PalettePosition. The constructor
' needs a Mandant and the parent KomBeleg, shares the parent's Errors object and draws the
' position's BelPosID from GetPalettenTan. Batches, serial numbers, collis, errors and the storage
' booking are created on first read, so their getters never return Nothing. ToLagerPosition hands
' serial numbers, batches and the base quantity to a LagerPosition of the stock engine.
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.BelegEngine.Costcenter
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.RENROZO.Chargen
Imports belnetor.OfficeLine.Wawi.RENROZO.Chargen.GARRITIX

''' <summary>
''' Adds no members: order, duplicates and Nothing entries all follow List(Of T).
''' </summary>
Public Class KomBelegPositionenCollection
    Inherits List(Of KomBelegPosition)
End Class

Public Class KomBelegPosition
    Implements IKomBelegPosition

#Region " Members "

    Private _artikelnummer As String = String.Empty
    Private _auspraegungID As Integer = 0
    Private _bezeichnung1 As String = String.Empty
    Private _bezeichnung2 As String = String.Empty
    Private _menge As Decimal = Decimal.Zero
    Private _mengeneinheit As String = String.Empty
    Private _mnMengeart As Renlarex.OfficeLine.Engine.ArtikelMengenart
    Private _mengeBasis As Decimal = Decimal.Zero
    Private _mengeBasisEinheit As String = String.Empty
    Private _lagermengeneinheit As String = String.Empty
    Private _mengeBasisNKS As Short
    Private _mengeLagerNks As Short
    Private _nachweispflicht As Short
    Private _chargenpflicht As Short
    Private _langText As String = String.Empty
    Private _posIndex As Integer
    Private _herkunftsLagerplatzID As Integer
    Private _zielLagerplatzID As Integer
    Private _versandeinheit As String = String.Empty
    Private _belegjahr As Short
    Private _stID As Integer
    ''' <summary>
    ''' After construction this is the parent KomBeleg's Errors instance, so entries made through
    ''' this position land on the parent; only if the parent returned Nothing does the Errors getter
    ''' create a separate one.
    ''' </summary>
    Private _errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo
    Private _parent As KomBeleg
    ''' <summary>
    ''' Set once in the constructor, which rejects Nothing; read by the storage booking and the
    ''' batch license check.
    ''' </summary>
    Private _man As Renlarex.OfficeLine.Engine.Mandant
    Private _belID As Integer
    Private _belPosID As Integer
    Private _chargen As ChargenCollection
    Private _serienNummern As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection
    Private WithEvents _collis As Integration.ColliCollection

    ''' <summary>
    ''' Built on first read of LagerplatzBuchung unless one was assigned.
    ''' </summary>
    Private _lagerBuchung As Renlarex.OfficeLine.Wawi.LagerEngine.LagerplatzBuchung

    ' Um die Beleg(Pos)Mengen anzupassen Kopie oder "Halbteilung" von Palettenpositionen
    Friend resetPalPosMenge As Boolean

#End Region

#Region " Properties "

    Public Property BelID As Integer Implements Integration.Paletten.IKomBelegPosition.BelID
        Get
            Return _belID
        End Get
        Set(ByVal value As Integer)
            _belID = value
        End Set
    End Property

    Public Property BelPosID As Integer Implements Integration.Paletten.IKomBelegPosition.BelPosID
        Get
            Return _belPosID
        End Get
        Set(ByVal value As Integer)
            _belPosID = value
        End Set
    End Property

    Public Property Parent As KomBeleg
        Get
            Return _parent
        End Get
        Set(ByVal value As KomBeleg)
            _parent = value
        End Set
    End Property

    ''' <summary>
    ''' If no booking is held, a new one is built from the Mandant, BasicFunctions.AppDate and
    ''' BasicFunctions.ManJahr; assigning Nothing only makes the next read build a fresh one.
    ''' </summary>
    Friend Property LagerplatzBuchung As Renlarex.OfficeLine.Wawi.LagerEngine.LagerplatzBuchung Implements Integration.Paletten.IKomBelegPosition.LagerplatzBuchung
        Get
            If _lagerBuchung Is Nothing Then
                _lagerBuchung = New Renlarex.OfficeLine.Wawi.LagerEngine.LagerplatzBuchung(_man, Integration.BasicFunctions.AppDate, Integration.BasicFunctions.ManJahr)
            End If
            Return _lagerBuchung
        End Get
        Set(ByVal value As Renlarex.OfficeLine.Wawi.LagerEngine.LagerplatzBuchung)
            _lagerBuchung = value
        End Set
    End Property

#Region " Not necessary here "

    ''' <summary>
    ''' Lazily created like SerienNummern, Collis and Errors below, so callers such as addCharge can
    ''' use the result without a Nothing check.
    ''' </summary>
    Public ReadOnly Property Chargen As ChargenCollection Implements Integration.Paletten.IKomBelegPosition.Chargen
        Get
            If _chargen Is Nothing Then _chargen = New ChargenCollection
            Return _chargen
        End Get
    End Property

    ' Implementiert von IKomBelegPosition
    Public ReadOnly Property SerienNummern As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection Implements Integration.Paletten.IKomBelegPosition.Seriennummern
        Get
            If _serienNummern Is Nothing Then _serienNummern = New Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection
            Return _serienNummern
        End Get
    End Property

    Public ReadOnly Property Collis As Integration.ColliCollection Implements Integration.Paletten.IKomBelegPosition.Collis
        Get
            If _collis Is Nothing Then _collis = New Integration.ColliCollection
            Return _collis
        End Get
    End Property



    ''' <summary>
    ''' Normally the parent's object taken over in the constructor; a new, unshared instance is
    ''' created only when that was Nothing.
    ''' </summary>
    Public ReadOnly Property Errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo Implements Integration.Paletten.IKomBelegPosition.Errors
        Get
            If _errors Is Nothing Then _errors = New Renlarex.OfficeLine.Shared.ApplicationStateInfo
            Return _errors
        End Get
    End Property

    ''' <summary>
    ''' True only when bit 0 of Chargenpflicht is set and the Mandant's license validates for 4. For
    ''' example, Chargenpflicht 3 gives 3 And 1 = 1, so the license decides; 2 gives 0, so the
    ''' result is False. VB's And does not short-circuit, so the license is checked on every read.
    ''' </summary>
    Public ReadOnly Property MitChargen As Boolean
        Get
            Return ((Chargenpflicht And 1) <> 0) And _man.License.Validate(4I)
        End Get
    End Property

    ''' <summary>
    ''' Bit 0 of Nachweispflicht alone decides, with no license check: 1 or 3 give True, 0 or 2 give
    ''' False.
    ''' </summary>
    Public ReadOnly Property MitSerienNummer As Boolean
        Get
            Return (Nachweispflicht And 1) <> 0
        End Get
    End Property


#End Region

    Public Property Artikelnummer As String Implements Integration.Paletten.IKomBelegPosition.Artikelnummer
        Get
            Return _artikelnummer
        End Get
        Set(ByVal value As String)
            _artikelnummer = value
        End Set
    End Property

    Public Property AuspraegungID As Integer Implements Integration.Paletten.IKomBelegPosition.AuspraegungID
        Get
            Return _auspraegungID
        End Get
        Set(ByVal value As Integer)
            _auspraegungID = value
        End Set
    End Property

    Public Property Bezeichnung1 As String Implements Integration.Paletten.IKomBelegPosition.Bezeichnung1
        Get
            Return _bezeichnung1
        End Get
        Set(ByVal value As String)
            _bezeichnung1 = value
        End Set
    End Property

    Public Property Bezeichnung2 As String Implements Integration.Paletten.IKomBelegPosition.Bezeichnung2
        Get
            Return _bezeichnung2
        End Get
        Set(ByVal value As String)
            _bezeichnung2 = value
        End Set
    End Property

    ''' <summary>
    ''' Plain storage: setting Menge does not change MengeBasis or any unit, and the reverse also
    ''' holds, so callers must keep the quantities consistent themselves.
    ''' </summary>
    Public Property Menge As Decimal Implements Integration.Paletten.IKomBelegPosition.Menge
        Get
            Return _menge
        End Get
        Set(ByVal value As Decimal)
            _menge = value
        End Set
    End Property

    Public Property Mengeneinheit As String Implements Integration.Paletten.IKomBelegPosition.Mengeneinheit
        Get
            Return _mengeneinheit
        End Get
        Set(ByVal value As String)
            _mengeneinheit = value
        End Set
    End Property

    Public Property Mengeart As Renlarex.OfficeLine.Engine.ArtikelMengenart Implements Integration.Paletten.IKomBelegPosition.Mengeart
        Get
            Return _mnMengeart
        End Get
        Set(ByVal value As Renlarex.OfficeLine.Engine.ArtikelMengenart)
            _mnMengeart = value
        End Set
    End Property

    Public Property MengeBasis As Decimal Implements Integration.Paletten.IKomBelegPosition.MengeBasis
        Get
            Return _mengeBasis
        End Get
        Set(ByVal value As Decimal)
            _mengeBasis = value
        End Set
    End Property

    Public Property MengeBasisEinheit As String Implements Integration.Paletten.IKomBelegPosition.MengeBasisEinheit
        Get
            Return _mengeBasisEinheit
        End Get
        Set(ByVal value As String)
            _mengeBasisEinheit = value
        End Set
    End Property

    Public Property Lagermengeneinheit As String Implements Integration.Paletten.IKomBelegPosition.Lagermengeneinheit
        Get
            Return _lagermengeneinheit
        End Get
        Set(ByVal value As String)
            _lagermengeneinheit = value
        End Set
    End Property

    Public Property MengeBasisNKS As Short Implements Integration.Paletten.IKomBelegPosition.MengeBasisNKS
        Get
            Return _mengeBasisNKS
        End Get
        Set(ByVal value As Short)
            _mengeBasisNKS = value
        End Set
    End Property

    Public Property MengeLagerNks As Short Implements Integration.Paletten.IKomBelegPosition.MengeLagerNks
        Get
            Return _mengeLagerNks
        End Get
        Set(ByVal value As Short)
            _mengeLagerNks = value
        End Set
    End Property

    ''' <summary>
    ''' Only bit 0 of this value is read here, by MitSerienNummer; Chargenpflicht is read the same
    ''' way by MitChargen.
    ''' </summary>
    Public Property Nachweispflicht As Short Implements Integration.Paletten.IKomBelegPosition.Nachweispflicht
        Get
            Return _nachweispflicht
        End Get
        Set(ByVal value As Short)
            _nachweispflicht = value
        End Set
    End Property

    Public Property Chargenpflicht As Short Implements Integration.Paletten.IKomBelegPosition.Chargenpflicht
        Get
            Return _chargenpflicht
        End Get
        Set(ByVal value As Short)
            _chargenpflicht = value
        End Set
    End Property

    Public Property LangText As String Implements Integration.Paletten.IKomBelegPosition.LangText
        Get
            Return _langText
        End Get
        Set(ByVal value As String)
            _langText = value
        End Set
    End Property

    Public Property PosIndex As Integer Implements Integration.Paletten.IKomBelegPosition.PosIndex
        Get
            Return _posIndex
        End Get
        Set(ByVal value As Integer)
            _posIndex = value
        End Set
    End Property

    Public Property HerkunftsLagerplatzID As Integer Implements Integration.Paletten.IKomBelegPosition.HerkunftsLagerplatzID
        Get
            Return _herkunftsLagerplatzID
        End Get
        Set(ByVal value As Integer)
            _herkunftsLagerplatzID = value
        End Set
    End Property

    Public Property ZielLagerplatzID As Integer Implements Integration.Paletten.IKomBelegPosition.ZielLagerplatzID
        Get
            Return _zielLagerplatzID
        End Get
        Set(ByVal value As Integer)
            _zielLagerplatzID = value
        End Set
    End Property

    Public Property Versandeinheit As String Implements Integration.Paletten.IKomBelegPosition.Versandeinheit
        Get
            Return _versandeinheit
        End Get
        Set(ByVal value As String)
            _versandeinheit = value
        End Set
    End Property

    Public Property Belegjahr As Short Implements Integration.Paletten.IKomBelegPosition.Belegjahr
        Get
            Return _belegjahr
        End Get
        Set(ByVal value As Short)
            _belegjahr = value
        End Set
    End Property

    Public Property StID As Integer Implements Integration.Paletten.IKomBelegPosition.StID
        Get
            Return _stID
        End Get
        Set(ByVal value As Integer)
            _stID = value
        End Set
    End Property

    ''' <summary>
    ''' The setter is Friend, so only this assembly can link a target pallet position; the Friend
    ''' field _zielPalettePos can also be written directly.
    ''' </summary>
    Public Property ZielPalettePosition As PalettePosition
        Get
            Return _zielPalettePos
        End Get
        Friend Set(ByVal value As PalettePosition)
            _zielPalettePos = value
        End Set
    End Property

    ''' <summary>
    ''' The interface setter casts with CType: Nothing passes through, but an IPalettePosition that
    ''' is not a PalettePosition throws InvalidCastException.
    ''' </summary>
    Private Property IKomBelegPosition_ZielPalettePosition As IPalettePosition Implements IKomBelegPosition.ZielPalettePosition
        Get
            Return Me.ZielPalettePosition
        End Get
        Set(value As IPalettePosition)
            Me.ZielPalettePosition = CType(value, PalettePosition)
        End Set
    End Property
    Friend _zielPalettePos As PalettePosition

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Both arguments are checked before anything is assigned, so a rejected call sets no fields.
    ''' </summary>
    Public Sub New(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal komBeleg As KomBeleg)
        If man Is Nothing Then Throw New ArgumentNullException("Mandant")
        If komBeleg Is Nothing Then Throw New ArgumentNullException("KomBeleg")
        _man = man
        Me.Parent = komBeleg
        ' Parent must be assigned first because its Errors is read here.
        _errors = Parent.Errors
        ' Every new position draws its own BelPosID at construction from GetPalettenTan with
        ' "abaKomBelegePositionen" and 1; the public setter can still overwrite it.
        _belPosID = Basic.BasicFunctions.GetPalettenTan(man, "abaKomBelegePositionen", 1I)
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Goes through the Chargen getter so the collection exists first; how a batch already present
    ''' is combined is left to Merge.
    ''' </summary>
    Public Sub addCharge(ByVal charge As Charge)
        Me.Chargen.Merge(charge)
    End Sub

    ''' <summary>
    ''' Only stores the three source-pallet values through their setters, which do no checks.
    ''' </summary>
    Public Sub addHerkunftsPalette(ByVal versandeinheit As String, ByVal belegjahr As Short, ByVal stID As Integer)
        Me.Versandeinheit = versandeinheit
        Me.Belegjahr = belegjahr
        Me.StID = stID
    End Sub

    ' nur Übergangsweise bis die Dispo auf die Integration umgestellt wurde
    Public Function ToLagerPosition() As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition
        ' Serial numbers are passed as the position's own collection, and batches via
        ' ToChargenEintragCollection. MengeBasis is the only quantity transferred, so Menge, the
        ' units and the storage places do not reach the LagerPosition.
        Dim lp = New Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition()
        lp.SeriennummernEintraege = SerienNummern
        lp.ChargenCollection = Chargen.ToChargenEintragCollection()
        lp.MengeBasis = MengeBasis
        Return lp
    End Function

#End Region

End Class
