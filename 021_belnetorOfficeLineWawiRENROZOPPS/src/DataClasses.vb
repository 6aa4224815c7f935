' Holds in-memory stock-feedback entries for one article: per serial number, per batch and per
' order ID (FaBelID), each pointing to a parent ArtikelRueckmeldung, plus keyed collections that
' group them. The entry constructors that take a parent load their current stock at once through
' LagerIntegration and direct database lookups, so the parent must be given first. Each serial and
' batch entry derives its feedback quantity as BestandAltBerechnet minus BestandNeu. The
' collections turn entries into ChargenEintrag, SeriennummernEintrag or LagerPositionWithArtikel
' objects, and the sign of that quantity decides which list an entry goes into. Every collection
' finds its items through the item's CollectionKey, which falls back to the serial number, batch
' or FaBelID when no key has been set.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.LagerEngine

Imports Renlarex.Core.Tools.SqlStrings


''' <summary>
''' Keyed by the item's integer CollectionKey, so adding a second item with an equal key raises an
''' ArgumentException from the base KeyedCollection.
''' </summary>
Public Class ArtikelFaTerminierungsZeitenCol
    Inherits System.Collections.ObjectModel.KeyedCollection(Of Integer, ArtikelFaTerminierungsZeiten)
    Public Overloads Sub Add(ByVal item As ArtikelFaTerminierungsZeiten)
        MyBase.Add(item)
    End Sub

    Public Overloads Sub Clear()
        MyBase.Clear()
    End Sub

    ''' <summary>
    ''' The key is read once, when the item is inserted. Changing an item's CollectionKey afterwards
    ''' leaves it indexed under the old key unless ChangeItemKey is used.
    ''' </summary>
    Protected Overrides Function GetKeyForItem(ByVal item As ArtikelFaTerminierungsZeiten) As Integer
        Return item.CollectionKey
    End Function

End Class

''' <summary>
''' Keyed by serial number through CollectionKey, so one serial number can appear only once per
''' collection.
''' </summary>
Public Class ArtikelRueckmeldungSerienNrCol
    Inherits System.Collections.ObjectModel.KeyedCollection(Of String, ArtikelRueckmeldungSerienNr)

    Public Overloads Sub Add(ByVal item As ArtikelRueckmeldungSerienNr)
        MyBase.Add(item)
    End Sub

    Public Overloads Sub Clear()
        MyBase.Clear()
    End Sub

    Protected Overrides Function GetKeyForItem(ByVal item As ArtikelRueckmeldungSerienNr) As String
        Return item.CollectionKey
    End Function

    ''' <summary>
    ''' Joins the serial numbers with ", ", for example "S1, S2". An empty collection gives an empty
    ''' string.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim builder As New System.Text.StringBuilder
        For Each serienNrRueckmeldung As ArtikelRueckmeldungSerienNr In Me
            If builder.Length > 0 Then builder.Append(", ")
            builder.Append(serienNrRueckmeldung.SerienNr)
        Next
        Return builder.ToString
    End Function

    ''' <summary>
    ''' Each entry is copied through its own Clone, so the copies can get a new BestandNeu without
    ''' touching the originals. The copies still share the same Parent instance.
    ''' </summary>
    Public Function Clone() As ArtikelRueckmeldungSerienNrCol
        Dim retVal As New ArtikelRueckmeldungSerienNrCol
        For Each serienNrRueckmeldung As ArtikelRueckmeldungSerienNr In Me
            retVal.Add(serienNrRueckmeldung.Clone)
        Next
        Return retVal
    End Function

    ''' <summary>
    ''' Only serial numbers with a nonzero feedback quantity are taken. With BestandAltBerechnet 1
    ''' and BestandNeu 0 the difference is 1 and the number is added; with 1 and 1 it is 0 and it is
    ''' skipped. Only the serial number is carried over, not the quantity.
    ''' </summary>
    Public Function ToSerienNrEintraege() As SeriennummernEintragCollection
        Dim retVal As New SeriennummernEintragCollection
        For Each serienNrRueckmeldung As ArtikelRueckmeldungSerienNr In Me
            If serienNrRueckmeldung.MengeBasisRM = 0 Then
                ' keine Menge für die aktuelle Seriennummer erfasst
            Else
                retVal.Add(serienNrRueckmeldung.ToSerienNrEintrag)
            End If
        Next
        Return retVal
    End Function

    ''' <summary>
    ''' Counts serial numbers rather than summing quantities: each entry with BestandNeu above zero
    ''' adds exactly 1, so values 1, 0, 2 give 2.
    ''' </summary>
    Public Function BestandNeu() As Decimal
        Dim bestand As Decimal = 0
        For Each serienNrRueckmeldung As ArtikelRueckmeldungSerienNr In Me
            If serienNrRueckmeldung.BestandNeu > 0 Then bestand += 1
        Next
        Return bestand
    End Function

End Class

Public Class ArtikelRueckmeldungSerienNr
    ''' <summary>
    ''' Needed by PosType, Basismengeneinheit and loadDetails. The parameterless constructor leaves
    ''' it Nothing, and those members then throw a NullReferenceException until Parent is assigned.
    ''' </summary>
    Private _parent As ArtikelRueckmeldung
    Private _serienNr As String
    Private _basismengeneinheit As String
    Private _bestandAlt As Short
    Private _bestandAltBerechnet As Short
    Private _bestandAktuell As Short
    Private _bestandNeu As Short
    Private _mengeBasisRM As Short
    Private _collectionKey As String

    Public Property Parent() As ArtikelRueckmeldung
        Get
            Return _parent
        End Get
        Friend Set(ByVal value As ArtikelRueckmeldung)
            _parent = value
        End Set
    End Property

    ''' <summary>
    ''' Read through the parent on each access, so it follows later changes to the parent.
    ''' </summary>
    Public ReadOnly Property PosType() As Integer
        Get
            Return _parent.PosType
        End Get
    End Property

    Public Property SerienNr() As String
        Get
            Return _serienNr
        End Get
        Friend Set(ByVal value As String)
            _serienNr = value
        End Set
    End Property

    Public ReadOnly Property Basismengeneinheit() As String
        Get
            Return Parent.Basismengeneinheit
        End Get
    End Property

    Public Property BestandAlt() As Short
        Get
            Return _bestandAlt
        End Get
        Friend Set(ByVal value As Short)
            _bestandAlt = value
        End Set
    End Property

    Public Property BestandAltBerechnet() As Short
        Get
            Return _bestandAltBerechnet
        End Get
        Friend Set(ByVal value As Short)
            _bestandAltBerechnet = value
        End Set
    End Property

    Public Property BestandAktuell() As Short
        Get
            Return _bestandAktuell
        End Get
        Friend Set(ByVal value As Short)
            _bestandAktuell = value
        End Set
    End Property

    Public Property BestandNeu() As Short
        Get
            Return _bestandNeu
        End Get
        Set(ByVal value As Short)
            _bestandNeu = value
        End Set
    End Property

    ''' <summary>
    ''' Signed difference in Short arithmetic: BestandAltBerechnet 1 and BestandNeu 0 give 1, while
    ''' 0 and 1 give -1. Serial-number collections only test this value for zero.
    ''' </summary>
    Public ReadOnly Property MengeBasisRM() As Short
        Get
            Return _bestandAltBerechnet - _bestandNeu
        End Get
    End Property


    ''' <summary>
    ''' When no key is set, the first read copies SerienNr into the key and keeps it there, so a
    ''' later change of SerienNr does not change the key. If SerienNr is Nothing, the key stays
    ''' Nothing and is looked up again on the next read.
    ''' </summary>
    Public Property CollectionKey() As String
        Get
            If String.IsNullOrEmpty(_collectionKey) Then
                _collectionKey = SerienNr
            End If
            Return _collectionKey
        End Get
        Set(ByVal value As String)
            _collectionKey = value
        End Set
    End Property


    ''' <summary>
    ''' Used by Clone to build a copy without touching the database.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Rejects a missing parent, then reads the current stock at once, so every instance built this
    ''' way causes a stock lookup for the parent's place.
    ''' </summary>
    Public Sub New(ByVal parent As ArtikelRueckmeldung, ByVal serienNr As String)
        If parent Is Nothing Then
            Throw New System.ArgumentNullException("Artikel-Rückmeldung")
        End If
        _parent = parent
        _serienNr = serienNr
        loadDetails()
    End Sub

    ''' <summary>
    ''' All values are copied except _collectionKey, so the copy gets its key again from SerienNr on
    ''' first read. loadDetails is not called, so BestandAktuell keeps the value read for the
    ''' original.
    ''' </summary>
    Public Function Clone() As ArtikelRueckmeldungSerienNr
        Dim retVal As New ArtikelRueckmeldungSerienNr
        retVal.SerienNr = SerienNr
        retVal.Parent = Parent
        retVal.BestandAktuell = BestandAktuell
        retVal.BestandAlt = BestandAlt
        retVal.BestandAltBerechnet = BestandAltBerechnet
        retVal.BestandNeu = BestandNeu
        Return retVal
    End Function

    Public Function ToSerienNrEintrag() As SeriennummernEintrag
        Dim retVal As New SeriennummernEintrag
        retVal.Seriennummer = SerienNr
        Return retVal
    End Function
    ''' <summary>
    ''' Fills only BestandAktuell with the stock of this serial number at the parent's PlatzID.
    ''' BestandAlt, BestandAltBerechnet and BestandNeu stay 0 until set from outside.
    ''' </summary>
    Private Sub loadDetails()
        _bestandAktuell = belnetor.OfficeLine.Integration.LagerIntegration.GetSerienNrBestand(Parent.Man, Parent.Artikelnummer, _serienNr, Parent.PlatzID)
    End Sub
End Class

''' <summary>
''' Batch counterpart of the serial-number entry. It uses Decimal quantities, because a batch can
''' hold fractional amounts, and it also keeps the batch's expiry date.
''' </summary>
Public Class ArtikelRueckmeldungCharge
    Private _parent As ArtikelRueckmeldung
    Private _charge As String
    Private _verfallsdatum As Date
    Private _basismengeneinheit As String
    Private _bestandAlt As Decimal
    Private _bestandAltBerechnet As Decimal
    Private _bestandAktuell As Decimal
    Private _bestandNeu As Decimal
    Private _collectionKey As String

    Public Property Parent() As ArtikelRueckmeldung
        Get
            Return _parent
        End Get
        Friend Set(ByVal value As ArtikelRueckmeldung)
            _parent = value
        End Set
    End Property

    Public ReadOnly Property PosType() As Integer
        Get
            Return _parent.PosType
        End Get
    End Property

    Public Property Charge() As String
        Get
            Return _charge
        End Get
        Friend Set(ByVal value As String)
            _charge = value
        End Set
    End Property

    Public Property Verfallsdatum() As Date
        Get
            Return _verfallsdatum
        End Get
        Friend Set(ByVal value As Date)
            _verfallsdatum = value
        End Set
    End Property

    Public ReadOnly Property Basismengeneinheit() As String
        Get
            Return Parent.Basismengeneinheit
        End Get
    End Property

    Public Property BestandAlt() As Decimal
        Get
            Return _bestandAlt
        End Get
        Friend Set(ByVal value As Decimal)
            _bestandAlt = value
        End Set
    End Property

    Public Property BestandAltBerechnet() As Decimal
        Get
            Return _bestandAltBerechnet
        End Get
        Friend Set(ByVal value As Decimal)
            _bestandAltBerechnet = value
        End Set
    End Property

    Public Property BestandAktuell() As Decimal
        Get
            Return _bestandAktuell
        End Get
        Friend Set(ByVal value As Decimal)
            _bestandAktuell = value
        End Set
    End Property

    Public Property BestandNeu() As Decimal
        Get
            Return _bestandNeu
        End Get
        Set(ByVal value As Decimal)
            _bestandNeu = value
        End Set
    End Property

    ''' <summary>
    ''' Signed difference whose sign picks the target list in ArtikelRueckmeldungChargeCol. For
    ''' example, 10.5 minus 4 gives 6.5 and goes to ToChargenEintraegeMA, while 3 minus 5 gives -2
    ''' and goes to ToChargenEintraegeVS.
    ''' </summary>
    Public ReadOnly Property MengeBasisRM() As Decimal
        Get
            Return _bestandAltBerechnet - _bestandNeu
        End Get
    End Property


    ''' <summary>
    ''' Same fallback as for serial numbers: an empty key takes the batch name on first read and
    ''' keeps it.
    ''' </summary>
    Public Property CollectionKey() As String
        Get
            If String.IsNullOrEmpty(_collectionKey) Then
                _collectionKey = Charge
            End If
            Return _collectionKey
        End Get
        Set(ByVal value As String)
            _collectionKey = value
        End Set
    End Property

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Rejects a missing parent, then loads the expiry date and current stock of this batch right
    ''' away.
    ''' </summary>
    Public Sub New(ByVal parent As ArtikelRueckmeldung, ByVal charge As String)
        If parent Is Nothing Then
            Throw New System.ArgumentNullException("Artikel-Rückmeldung")
        End If
        _parent = parent
        _charge = charge
        loadDetails()
    End Sub

    ''' <summary>
    ''' Copies the expiry date along with the stock values, so the copy needs no lookup. The key is
    ''' again derived from Charge on first read.
    ''' </summary>
    Public Function Clone() As ArtikelRueckmeldungCharge
        Dim retVal As New ArtikelRueckmeldungCharge
        retVal.Charge = Charge
        retVal.Verfallsdatum = Verfallsdatum
        retVal.Parent = Parent
        retVal.BestandAktuell = BestandAktuell
        retVal.BestandAlt = BestandAlt
        retVal.BestandAltBerechnet = BestandAltBerechnet
        retVal.BestandNeu = BestandNeu
        Return retVal
    End Function

    ''' <summary>
    ''' Menge is always the absolute value, for example -2 becomes 2. The direction is carried only
    ''' by which list the entry is placed in.
    ''' </summary>
    Public Function ToChargeneintrag() As ChargenEintrag
        Dim retVal As New ChargenEintrag
        retVal.Charge = Charge
        retVal.Menge = System.Math.Abs(MengeBasisRM)
        Return retVal
    End Function
    ''' <summary>
    ''' The article and batch values are quoted through ToSqlString, and the client ID is inserted
    ''' as a number. The expiry date comes from ELBELORChargen read with a ReadUnCommitted hint, and
    ''' the stock is then read for the parent's place.
    ''' </summary>
    Private Sub loadDetails()
        Dim whereBed As String = String.Format("Mandant = {0} AND Artikel = {1} AND Charge = {2}",
                                               Parent.Man.Id,
                                               ToSqlString(Parent.Artikelnummer),
                                               ToSqlString(_charge)
                                               )
        _verfallsdatum = Parent.Man.MainDevice.GenericConnection.Lookup.GetDateTime("Verfallsdatum", "ELBELORChargen WITH (ReadUnCommitted)", whereBed)
        _bestandAktuell = belnetor.OfficeLine.Integration.LagerIntegration.GetChargenBestand(Parent.Man, Parent.Artikelnummer, _charge, Parent.PlatzID)
    End Sub

End Class


''' <summary>
''' Feedback entry tied to one order ID (FaBelID). Its details and the summed quantity already fed
''' back are loaded from the database when it is built with a parent.
''' </summary>
Public Class ArtikelRueckmeldungFa

    Private _parent As ArtikelRueckmeldung
    Private _faBelID As Integer
    Private _istBeendet As Boolean
    Private _artikelnummer As String
    Private _matchcode As String
    Private _fertigungsmenge As Decimal
    Private _istMenge As Decimal
    Private _mengeRmMaterialGesamt As Decimal
    Private _mengeRmMaterialGesamtFa As Decimal
    Private _mengeRM As Decimal
    Private _auswahlManuell As Boolean

    ''' <summary>
    ''' Zero means no key has been set, so an explicit key of 0 cannot be kept.
    ''' </summary>
    Private _collectionKey As Integer

    Public ReadOnly Property Parent() As ArtikelRueckmeldung
        Get
            Return _parent
        End Get
    End Property

    Public ReadOnly Property PosType() As Integer
        Get
            Return _parent.PosType
        End Get
    End Property

    Public ReadOnly Property FaBelID() As Integer
        Get
            Return _faBelID
        End Get
    End Property


    Public Property IstBeendet() As Boolean
        Get
            Return _istBeendet
        End Get
        Friend Set(ByVal value As Boolean)
            _istBeendet = value
        End Set
    End Property

    Public ReadOnly Property Artikelnummer() As String
        Get
            Return _artikelnummer
        End Get
    End Property


    Public ReadOnly Property Matchcode() As String
        Get
            Return _matchcode
        End Get
    End Property

    Public ReadOnly Property Fertigungsmenge() As Decimal
        Get
            Return _fertigungsmenge
        End Get
    End Property

    Public Property IstMenge() As Decimal
        Get
            Return _istMenge
        End Get
        Friend Set(ByVal value As Decimal)
            _istMenge = value
        End Set
    End Property

    Public Property MengeRmMaterialGesamt() As Decimal
        Get
            Return _mengeRmMaterialGesamt
        End Get
        Friend Set(ByVal value As Decimal)
            _mengeRmMaterialGesamt = value
        End Set
    End Property

    Public ReadOnly Property MengeRmMaterialGesamtFa() As Decimal
        Get
            Return _mengeRmMaterialGesamtFa
        End Get
    End Property

    Public Property MengeRM() As Decimal
        Get
            Return _mengeRM
        End Get
        Set(ByVal value As Decimal)
            _mengeRM = value
        End Set
    End Property

    Public Property AuswahlManuell() As Boolean
        Get
            Return _auswahlManuell
        End Get
        Set(ByVal value As Boolean)
            _auswahlManuell = value
        End Set
    End Property

    ''' <summary>
    ''' A key of 0 falls back to FaBelID. If FaBelID is also 0, the key stays 0 and is looked up
    ''' again on every read.
    ''' </summary>
    Public Property CollectionKey() As Integer
        Get
            If _collectionKey = 0 Then
                _collectionKey = FaBelID
            End If
            Return _collectionKey
        End Get
        Set(ByVal value As Integer)
            _collectionKey = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a stock position from the parent's place, article and variant. Menge is the absolute
    ''' MengeRM, so -3 becomes 3, and MengeBasis is converted with the parent's LME factor and
    ''' storage decimals. The batch and serial collections are left empty here.
    ''' </summary>
    Public Function ToLagerPosition() As belnetor.OfficeLine.Integration.LagerPositionWithArtikel
        Dim retVal As New belnetor.OfficeLine.Integration.LagerPositionWithArtikel
        retVal.PlatzHandle = Parent.PlatzID
        retVal.Menge = System.Math.Abs(MengeRM)
        retVal.MengeBasis = Renlarex.OfficeLine.Shared.ArtikelMengen.Transform(retVal.Menge, Parent.UmrechnungsfaktorLME, True, Parent.DezimalstellenLager)
        retVal.Artikelnummer = Parent.Artikelnummer
        retVal.AuspraegungId = Parent.AuspraegungID
        retVal.ChargenCollection = New ChargenEintragCollection
        retVal.SeriennummernEintraege = New SeriennummernEintragCollection
        Return retVal
    End Function

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Rejects a missing parent, then loads the order details and the quantity already fed back
    ''' before the instance is returned.
    ''' </summary>
    Public Sub New(ByVal parent As ArtikelRueckmeldung, ByVal faBelID As Integer)
        If parent Is Nothing Then
            Throw New System.ArgumentNullException("Artikel-Rückmeldung")
        End If
        _parent = parent
        _faBelID = faBelID
        loadDetails()
    End Sub

    ''' <summary>
    ''' If the query returns several rows, each one overwrites the fields, so the last row wins. The
    ''' catch block rethrows with Throw, which keeps the original stack trace.
    ''' </summary>
    Private Sub loadDetails()
        Try
            Using reader As IGenericReader = Parent.Man.MainDevice.GenericConnection.ExecuteReader(SqlPps.FaDetailsSelect(Parent.Man, _faBelID))
                While reader.Read
                    _artikelnummer = reader.GetString("Artikelnummer")
                    _matchcode = reader.GetString("Matchcode")
                    _istMenge = reader.GetDecimal("Istmenge")
                    _fertigungsmenge = reader.GetDecimal("Fertigungmenge")
                    _istBeendet = Renlarex.Core.Tools.ConversionHelper.ToBoolean(reader("istBeendet"))
                End While
            End Using
        Catch ex As System.Exception
            Throw
        End Try
        ' The sum is limited to this order, Typ = 2, and the parent's article and variant
        ' (AuspraegungID). Rows of other articles or variants on the same order are ignored.
        Dim whereBed As String = String.Format("Mandant = {0} AND BelID = {1} AND Typ = 2 AND Artikelnummer = {2} AND AuspraegungID = {3}",
                                               Parent.Man.Id,
                                               _faBelID,
                                               ToSqlString(Parent.Artikelnummer),
                                               Parent.AuspraegungID)
        _mengeRmMaterialGesamtFa = Parent.Man.MainDevice.GenericConnection.Lookup.Sum("Menge", "ELBELORPpsRueckmeldungen WITH (ReadUnCommitted)", whereBed)
    End Sub

End Class
''' <summary>
''' Keyed by batch name through CollectionKey, so one batch can appear only once per collection.
''' </summary>
Public Class ArtikelRueckmeldungChargeCol
    Inherits System.Collections.ObjectModel.KeyedCollection(Of String, ArtikelRueckmeldungCharge)


    Public Overloads Sub Add(ByVal item As ArtikelRueckmeldungCharge)
        MyBase.Add(item)
    End Sub

    Public Overloads Sub Clear()
        MyBase.Clear()
    End Sub

    Protected Overrides Function GetKeyForItem(ByVal item As ArtikelRueckmeldungCharge) As String
        Return item.CollectionKey
    End Function

    ''' <summary>
    ''' Joins the batch names with ", ". An empty collection gives an empty string.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim builder As New System.Text.StringBuilder
        For Each serienNrRueckmeldung As ArtikelRueckmeldungCharge In Me
            If builder.Length > 0 Then builder.Append(", ")
            builder.Append(serienNrRueckmeldung.Charge)
        Next
        Return builder.ToString
    End Function

    ''' <summary>
    ''' Unlike the serial-number version, this adds the actual quantities: 5 plus 2.5 gives 7.5.
    ''' </summary>
    Public Function BestandNeu() As Decimal
        Dim bestand As Decimal = 0
        For Each serienNrRueckmeldung As ArtikelRueckmeldungCharge In Me
            bestand += serienNrRueckmeldung.BestandNeu
        Next
        Return bestand
    End Function

    Public Function Clone() As ArtikelRueckmeldungChargeCol
        Dim retVal As New ArtikelRueckmeldungChargeCol
        For Each serienNrRueckmeldung As ArtikelRueckmeldungCharge In Me
            retVal.Add(serienNrRueckmeldung.Clone)
        Next
        Return retVal
    End Function

    ' Chargen für die Rückmeldung erfasst
    Public Function ToChargenEintraege() As ChargenEintragCollection
        Dim retVal As New ChargenEintragCollection
        ' Takes batches with a feedback quantity of either sign and leaves out those at exactly 0.
        For Each chargenCharge As ArtikelRueckmeldungCharge In Me.Where(Function(x) x.MengeBasisRM <> 0)
            retVal.Add(chargenCharge.ToChargeneintrag)
        Next
        Return retVal
    End Function

    ' Chargen für die Rückmeldung erfasst
    Public Function ContainsErfassteCharge() As Boolean
        ' True as soon as one batch has a nonzero feedback quantity. Rueckmeldungen2Process uses
        ' this to decide which batch-managed articles to include.
        Return Me.FirstOrDefault(Function(x) x.MengeBasisRM <> 0) IsNot Nothing
    End Function


    ' Materialrückmeldung
    Public Function ToChargenEintraegeMA() As ChargenEintragCollection
        Dim retVal As New ChargenEintragCollection
        ' Takes only positive differences: old 10 and new 4 give 6 and are included, while 3 and 5
        ' give -2 and go to ToChargenEintraegeVS instead.
        For Each chargenCharge As ArtikelRueckmeldungCharge In Me.Where(Function(x) x.MengeBasisRM > 0)
            retVal.Add(chargenCharge.ToChargeneintrag)
        Next
        Return retVal
    End Function

    ' Materialrückname
    Public Function ToChargenEintraegeVS() As ChargenEintragCollection
        Dim retVal As New ChargenEintragCollection
        ' Takes only negative differences. Their Menge becomes positive through ToChargeneintrag,
        ' so -2 is listed as 2.
        For Each chargenCharge As ArtikelRueckmeldungCharge In Me.Where(Function(x) x.MengeBasisRM < 0)
            retVal.Add(chargenCharge.ToChargeneintrag)
        Next
        Return retVal
    End Function

End Class

''' <summary>
''' Keyed by the integer CollectionKey, which defaults to FaBelID, so the same order can appear only
''' once.
''' </summary>
Public Class ArtikelRueckmeldungFaCol
    Inherits System.Collections.ObjectModel.KeyedCollection(Of Integer, ArtikelRueckmeldungFa)

    Public Overloads Sub Add(ByVal artikelRueckmeldungFa As ArtikelRueckmeldungFa)
        MyBase.Add(artikelRueckmeldungFa)
    End Sub

    Public Overloads Sub Clear()
        MyBase.Clear()
    End Sub

    Protected Overrides Function GetKeyForItem(ByVal item As ArtikelRueckmeldungFa) As Integer
        Return item.CollectionKey
    End Function

    Public Overrides Function ToString() As String
        Dim builder As New System.Text.StringBuilder
        For Each serienNrRueckmeldung As ArtikelRueckmeldungFa In Me
            If builder.Length > 0 Then builder.Append(", ")
            builder.Append(serienNrRueckmeldung.FaBelID)
        Next
        Return builder.ToString
    End Function

    ''' <summary>
    ''' Adds the signed MengeRM values, so 3 and -1 give 2. An empty collection gives 0.
    ''' </summary>
    Public Function GesamtmengeRM() As Decimal
        Dim menge As Decimal = 0
        For Each serienNrRueckmeldung As ArtikelRueckmeldungFa In Me
            menge += serienNrRueckmeldung.MengeRM
        Next
        Return menge
    End Function

End Class

Public Class ArtikelRueckmeldungCol
    Inherits System.Collections.ObjectModel.KeyedCollection(Of String, ArtikelRueckmeldung)

    Public Overloads Sub Add(ByVal artikelRueckmeldung As ArtikelRueckmeldung)
        MyBase.Add(artikelRueckmeldung)
    End Sub

    Public Overloads Sub Clear()
        MyBase.Clear()
    End Sub

    Protected Overrides Function GetKeyForItem(ByVal item As ArtikelRueckmeldung) As String
        Return item.CollectionKey
    End Function

    ''' <summary>
    ''' Lazily yields the articles that need processing. A batch-managed article with at least one
    ''' nonzero batch quantity is yielded even if its MengeRM is 0. A batch-managed article without
    ''' one falls through to the same MengeRM check as articles without batch handling, and anything
    ''' with MengeRM 0 is skipped. Changing the collection while this is being enumerated raises an
    ''' InvalidOperationException.
    ''' </summary>
    Public Iterator Function Rueckmeldungen2Process() As System.Collections.Generic.IEnumerable(Of ArtikelRueckmeldung)
        For Each dataItem As ArtikelRueckmeldung In Me
            If Not dataItem.Chargenpflicht Then
                ' Aufnehmen
            ElseIf dataItem.Chargen.ContainsErfassteCharge Then
                Yield dataItem
                Continue For
            End If
            If dataItem.MengeRM = 0 Then Continue For
            Yield dataItem
        Next
    End Function

End Class


''' <summary>
''' Holds order objects keyed by their string CollectionKey. Clear also disposes them.
''' </summary>
Public Class FertigungsauftragCol
    Inherits System.Collections.ObjectModel.KeyedCollection(Of String, abaFertigungsauftrag)

    Public Overloads Sub Add(ByVal FaBeleg As abaFertigungsauftrag)
        MyBase.Add(FaBeleg)
    End Sub


    ''' <summary>
    ''' Each order is disposed before it is removed, so any reference to it held elsewhere points to
    ''' a disposed object afterwards.
    ''' </summary>
    Public Overloads Sub Clear()
        For Each faBeleg As abaFertigungsauftrag In Me.Items
            faBeleg.Dispose()
        Next
        MyBase.Clear()
    End Sub

    Protected Overrides Function GetKeyForItem(ByVal item As abaFertigungsauftrag) As String
        Return item.CollectionKey
    End Function

    ''' <summary>
    ''' Searches item by item by FaBelID instead of by the string key, and returns the first match
    ''' or Nothing if none is found.
    ''' </summary>
    Public Function GetFaBeleg(ByVal faBelID As Integer) As abaFertigungsauftrag
        For Each faBeleg As abaFertigungsauftrag In Me
            If faBeleg.FaBelID <> faBelID Then Continue For
            Return faBeleg
        Next
        Return Nothing
    End Function

End Class
