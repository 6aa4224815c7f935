' Holds one captured MDE document line: the article and variant, quantities in several units,
' prices, storage places, error state, quantity reference records and an optional Stückliste of
' child positions of the same class. The key setters for machine, session, document id, position
' id and change number pass each new value down into the references and child positions, so the
' key stays the same across the whole tree. Most other setters raise the dirty flag only when the
' value differs. Unit factors, unit names and decimal counts are loaded lazily by
' InitMengenumrechnungen the first time a factor, decimal count or converted quantity is read, and
' SetMengeArt then derives the active unit from them. Initialize must supply the Mandant before
' any database access, and Parent must be set before Stückliste moves, copies with a father lookup
' and EK-dependent unit choices.
Option Explicit On
Option Strict On

Imports belnetor.OfficeLine.Integration

Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data

Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Shared

Imports System.Text
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Collections.Generic

''' <summary>
''' Klasse, die eine Position im Beleg repräsentiert
''' </summary>
Partial Public Class MdeBelegPosition
    Implements IDisposable

    Private Const _modulname As String = "MdeBelegPosition"


    Private _collectionKey As String                                    ' Key, der in der Position-Collection der Eltern-Klasse verwendet wird
    ''' <summary>
    ''' Mandant given to Initialize. Every SQL statement, the lazy user-field lookup and the
    ''' creation of Eigenschaften go through it. While it is Nothing, UserProperties and
    ''' Eigenschaften return Nothing and any query throws.
    ''' </summary>
    Private _man As Mandant
    Private _parent As MdeBeleg                                         ' Eltern-Objekt MdeBeleg

    ''' <summary>
    ''' Together with the Mandant id, session, document id and position id, this value forms the
    ''' WHERE key that SaveFehler and Delete build for the position row.
    ''' </summary>
    Private _machineID As String = String.Empty                         ' Terminal
    Private _sessionId As Integer                                       ' Session in dem der Beleg erfasst wurde

    Private _mdeBelID As Long                                           ' BelID des MDE-Beleges
    Private _mdeBelPosId As Integer                                     ' Positions ID
    ''' <summary>
    ''' Filled from the reader only in archive mode, and written by Save only when it is called with
    ''' the archive save mode.
    ''' </summary>
    Private _aenderungsNummer As Int32                                  ' Aenderungs-Nummer (nur im Archiv)

    Private _posIndex As Integer                                        ' Posindex
    Private _artikelnummer As String = String.Empty                     ' Artikelnummer
    Private _auspraegungID As Integer                                   ' Ausprägung
    Private _posType As aoMdePositionsTypen                             ' Positionstyp
    Private _eanNummer As String = String.Empty                         ' EAN-Nummer
    Private _bezeichnung1 As String = String.Empty                      ' Bezeichnung1
    Private _bezeichnung2 As String = String.Empty                      ' Bezeichnung2
    Private _menge As Decimal                                           ' Erfasste Menge
    ''' <summary>
    ''' The quantity converted to the article's basis unit. GetMenge, ToLagerPos and
    ''' ToLagerPositionWithArtikelnummer derive their figures from this value, not from _menge.
    ''' </summary>
    Private _mengeBasis As Decimal                                      ' Erfasste Menge ins Basis umgerechnet
    Private _mengeBasisMin As Decimal                                         ' Erwartete Mindestmenge
    Private _mengeBasisMax As Decimal                                         ' Erwartete Maximalmenge
    Private _mengeVerarbeitet As Decimal                                ' Verarbeitete Menge
    Private _mengeneinheit As String = String.Empty                     ' Mengeneinheit
    ''' <summary>
    ''' Holds an ArtikelMengenart value stored as a Short. SetMengeArt writes it and uses it to
    ''' choose the active unit, factor and decimal count.
    ''' </summary>
    Private _mengeArt As Int16                                          ' Mengenart (z.B. Basis oder Lager)
    Private _lagerplatzID As Integer                                    ' LagerplatzID
    Private _einzelpreis As Decimal                                     ' Einzelpreis
    Private _istEinzelpreisManuell As Boolean                           ' Einzelpreis manuell geändert?
    Private _gesamtpreis As Decimal                                     ' Gesamtpreis
    Private _rabatt As Decimal                                          ' Rabatt
    Private _rabattbetrag As Decimal                                    ' Rabattbetrag
    Private _nachweispflicht As Short                                   ' Nachweispflicht
    Private _chargenpflicht As Short                                    ' Chargenpflicht
    Private _sollbelegBelPosId As Integer                               ' Original-Belegposition (z.B. Bedarfsformular oder Bestellung); nur wenn daraus übernommen

    ''' <summary>
    ''' ToLagerPos falls back to this place when LagerplatzID is 0.
    ''' </summary>
    Private _herkunftsLPKennung As Integer                              ' Herkunftslagerplatz (bei Umlagerungen)
    Private _farbeID As Integer
    ''' <summary>
    ''' Starts as Nothing, unlike the other string fields. Clear sets it to an empty string.
    ''' </summary>
    Private _farbeIDHex As String
    Private _mdePosReferenzen As MdePosReferenzen                       ' Collection von MdePosReferenz-Objekten

    Private _mcolUserProperties As UserDefinedFieldCollection           ' Freie Felder
    Private _memo As String = String.Empty
    Private _status As Short
    Private _liefertermin As Date                                       ' Liefertermin aus Formular
    ''' <summary>
    ''' Created on first access through Errors and chained to the parent document's errors. Its
    ''' prefix is rewritten when PosIndex or Artikelnummer change.
    ''' </summary>
    Private _errors As MDEApplicationStateInfo
    Private _rowGuid As String = String.Empty
    Private _dirty As Boolean                                           ' Objekt verändert

    ''' <summary>
    ''' Becomes True only when InitMengenumrechnungen finds the article row. If it stays False,
    ''' every guarded getter runs the article query again.
    ''' </summary>
    Private _mengenumrechnungInited As Boolean
    Private _umrechnungsfaktorLME As Decimal
    Private _umrechnungsfaktorVK As Decimal
    Private _umrechnungsfaktorVPVK As Decimal
    Private _dezimalstellenBasis As Short
    Private _dezimalstellenLager As Short
    Private _dezimalstellenVK As Short
    Private _umrechnungsfaktorEK As Decimal
    Private _dezimalstellenEK As Short
    Private _mengeBasisEinheit As String
    Private _mengeLagerEinheit As String
    Private _mengeVKEinheit As String
    Private _mengeVPEinheit As String
    Private _mengeEKEinheit As String
    ''' <summary>
    ''' The factor of the currently chosen MengeArt. SetMengeArt writes it, and for the packaging
    ''' kind it holds the product of the VK and VPVK factors.
    ''' </summary>
    Private _umrechnungsfaktor As Decimal
    Private _dezimalstellen As Short


    Private _ladungstraeger As String

    ''' <summary>
    ''' Built on first access from the article number and variant that are current at that moment,
    ''' then reused unchanged.
    ''' </summary>
    Private _artikelHelper As ArtikelHelperOL
    Private _stuecklistenTyp As MdeStuecklistenTypen                    ' Typ der Stückliste
    Private _mdeBelPosStID As Integer                                   ' Vater-Belegposition; wenn gesetzt, gehört Position zu einer Stückliste
    Private _mengeFaktor As Decimal                                     ' Faktor zum Vater; wird für Mengenplanungen benötigt
    Private _stueckliste As MdePositionStuecklisten                     ' Unterobjekte in Stückliste

    Private _istErsatzartikel As Boolean

    ''' <summary>
    ''' Created lazily by Eigenschaften, and only when a Mandant is set. Clear and DisposeObjects
    ''' dispose it.
    ''' </summary>
    Private _eigenschaften As MdeObjektEigenschaften

    ''' <summary>
    ''' Parameterbag mit zusätzlichen Informationen; dieser wird bei Start/Stop-Events mitgegeben
    ''' und z.B. vom VSTA-Code beschrieben
    ''' </summary>
    Public Property ParametersBag As New ParameterBag

    ''' <summary>
    ''' Startzeit der Erfassung des aktuellen Artikels
    ''' </summary>
    Private _mdeErfassungBeginn As Date

    ''' <summary>
    ''' Endzeit der Erfassung des aktuellen Artikels
    ''' </summary>
    Private _mdeErfassungEnde As Date

    ''' <summary>
    ''' Dauer der Erfassung des aktuellen Artikels
    ''' </summary>
    Private _mdeErfassungDauer As Decimal

    ''' <summary>
    ''' Startzeit der Pause der Erfassung des aktuellen Artikels
    ''' </summary>
    Private _mdeErfassungPauseBeginn As Date

    ''' <summary>
    ''' Endzeit der Pause der Erfassung des aktuellen Artikels
    ''' </summary>
    Private _mdeErfassungPauseEnde As Date

    ''' <summary>
    ''' Dauer der Pause der Erfassung des aktuellen Artikels
    ''' </summary>
    Private _mdeErfassungPauseDauer As Decimal


    ''' <summary>
    ''' Created lazily by GarritixProperties on first read.
    ''' </summary>
    Private _garritixProperties As ParameterBag

    ''' <summary>
    ''' The constructor sets nothing. The position can do no database work until Initialize has
    ''' supplied the Mandant.
    ''' </summary>
    Public Sub New()

    End Sub

#Region "Properties"

    ''' <summary>
    ''' Key des Objektes in der Collection
    ''' </summary>
    Public Property CollectionKey() As String
        Get
            CollectionKey = _collectionKey
        End Get
        Set(ByVal Value As String)
            _collectionKey = Value
        End Set
    End Property

    ''' <summary>
    ''' Parent-Objekt
    ''' </summary>
    Public Property Parent() As MdeBeleg
        Get
            Parent = _parent
        End Get
        Set(ByVal Value As MdeBeleg)
            ' Marks the position dirty on every assignment, even when the same document is set
            ' again.
            _parent = Value
            _dirty = True
        End Set
    End Property

    ''' <summary>
    ''' Machine ID
    ''' </summary>
    Public Property MachineID() As String
        Get
            Return _machineID
        End Get
        Set(ByVal value As String)
            ' String.Equals compares ordinally and is case-sensitive. The references receive the
            ' new value only when it differs from the stored one.
            If Not String.Equals(value, _machineID) Then
                _dirty = True
                _machineID = value

                Dim mdeResource As MdePositionReferenz
                For Each mdeResource In MdePosReferenzen

                    mdeResource.MachineID = value

                Next mdeResource
            End If

            ' The child positions receive the value on every assignment, even when it is
            ' unchanged. Each child then repeats the same propagation to its own references and
            ' children.
            Dim _pos As MdeBelegPosition
            For Each _pos In Stueckliste

                _pos.MachineID = value

            Next
        End Set
    End Property

    ''' <summary>
    ''' Session ID
    ''' </summary>
    Public Property SessionId() As Integer
        Get
            Return _sessionId
        End Get
        Set(ByVal value As Integer)
            ' Session ids propagate only on change. The recursion through the children reaches
            ' every level of a nested Stückliste.
            If value <> _sessionId Then
                _dirty = True
                _sessionId = value

                Dim mdeResource As MdePositionReferenz
                For Each mdeResource In MdePosReferenzen

                    mdeResource.SessionId = value

                Next mdeResource

                Dim _pos As MdeBelegPosition
                For Each _pos In Stueckliste

                    _pos.SessionId = value

                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' BelID des MdeBeleges
    ''' </summary>
    Public Property MdeBelID() As Long
        Get
            Return _mdeBelID
        End Get
        Set(ByVal value As Long)
            ' The document id is stamped into every reference and child when it changes, so the
            ' child rows keep the same key prefix as their father.
            If value <> _mdeBelID Then
                _dirty = True
                _mdeBelID = value

                Dim mdeResource As MdePositionReferenz
                For Each mdeResource In MdePosReferenzen
                    mdeResource.MdeBelID = value
                Next mdeResource

                Dim _pos As MdeBelegPosition
                For Each _pos In Stueckliste

                    _pos.MdeBelID = value

                Next
            End If

        End Set
    End Property

    ''' <summary>
    ''' BelPosID des MdeBeleges
    ''' </summary>
    Public Property MdeBelPosId() As Integer
        Get
            Return _mdeBelPosId
        End Get
        Set(ByVal value As Integer)
            If value <> _mdeBelPosId Then
                _dirty = True
                _mdeBelPosId = value

                Dim mdeResource As MdePositionReferenz
                For Each mdeResource In MdePosReferenzen
                    mdeResource.MdeBelPosId = value
                Next mdeResource

                ' The children receive the new id as their MdeBelPosStID (the father id), not as
                ' their own position id. This keeps the Stückliste link intact when the father's
                ' id changes.
                Dim _pos As MdeBelegPosition
                For Each _pos In Stueckliste
                    _pos.MdeBelPosStID = value
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' Objekt verändert
    ''' </summary>
    Public Property Dirty() As Boolean
        Get
            Return _dirty
        End Get
        Set(ByVal Value As Boolean)
            ' Clearing the flag walks down through the references and children. Setting it to True
            ' affects only this object.
            If Not Value Then
                Dim mdeResource As MdePositionReferenz
                For Each mdeResource In MdePosReferenzen
                    mdeResource.Dirty = Value
                Next mdeResource

                Dim _pos As MdeBelegPosition
                For Each _pos In Stueckliste
                    _pos.Dirty = Value
                Next
            End If
            _dirty = Value
        End Set
    End Property

    ''' <summary>
    ''' Artikelnummer
    ''' </summary>
    Public Property Artikelnummer() As String
        Get
            Return _artikelnummer
        End Get
        Set(ByVal value As String)
            If Not String.Equals(value, _artikelnummer) Then
                _dirty = True
                _artikelnummer = value
                ' The prefix is refreshed only when the error object already exists. Otherwise the
                ' Errors getter builds it later from the current values, for example "MDE-Pos. 3
                ' Art. A100" for index 3 and article A100.
                If _errors IsNot Nothing Then
                    _errors.ParentErrorPrefix = String.Format("MDE-Pos. {0} Art. {1}", _posIndex, _artikelnummer)
                End If

            End If
        End Set
    End Property

    ''' <summary>
    ''' Änderungsnummer
    ''' </summary>
    Public Property AenderungsNummer() As Int32
        Get
            Return _aenderungsNummer
        End Get
        Friend Set(ByVal value As Int32)
            ' Object.Equals boxes both Int32 values and compares them by value. The setter is
            ' Friend, and Save calls it to stamp archive change numbers down the tree.
            If Not Object.Equals(value, _aenderungsNummer) Then
                _dirty = True
                _aenderungsNummer = value

                Dim mdeResource As MdePositionReferenz
                For Each mdeResource In MdePosReferenzen
                    mdeResource.AenderungsNummer = value
                Next mdeResource

                Dim _pos As MdeBelegPosition
                For Each _pos In Stueckliste
                    _pos.AenderungsNummer = value
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' Posindex
    ''' </summary>
    Public Property PosIndex() As Integer
        Get
            Return _posIndex
        End Get
        Set(ByVal value As Integer)
            ' The same prefix refresh as for Artikelnummer, so error texts name the current index.
            If Not Object.Equals(value, _posIndex) Then
                _dirty = True
                _posIndex = value
                If _errors IsNot Nothing Then
                    _errors.ParentErrorPrefix = String.Format("MDE-Pos. {0} Art. {1}", _posIndex, _artikelnummer)
                End If

            End If
        End Set
    End Property

    ''' <summary>
    ''' Ausprägung
    ''' </summary>
    Public Property AuspraegungID() As Integer
        Get
            Return _auspraegungID
        End Get
        Set(ByVal Value As Integer)
            If Not Object.Equals(Value, _auspraegungID) Then
                _dirty = True
                _auspraegungID = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Positionstyp
    ''' </summary>
    Public Property lPosType() As aoMdePositionsTypen
        Get
            Return _posType
        End Get
        Set(ByVal Value As aoMdePositionsTypen)
            If Not Object.Equals(Value, _posType) Then
                _dirty = True
                _posType = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' EANNummer
    ''' </summary>
    Public Property EANNummer() As String
        Get
            Return _eanNummer
        End Get
        Set(ByVal value As String)
            ' The dirty flag is OR-ed, so a once-dirty position stays dirty until Dirty is set to
            ' False. VB string comparison treats Nothing and an empty string as equal here.
            _dirty = _dirty Or value <> _eanNummer
            _eanNummer = value
        End Set
    End Property

    ''' <summary>
    ''' Bezeichnung1
    ''' </summary>
    Public Property Bezeichnung1() As String
        Get
            Return _bezeichnung1
        End Get
        Set(ByVal value As String)
            _dirty = _dirty Or value <> _bezeichnung1
            _bezeichnung1 = value
            ' The stored text is cut to 50 characters; a 60-character value keeps only its first
            ' 50. The dirty test above uses the untruncated value.
            If _bezeichnung1 IsNot Nothing Then
                If _bezeichnung1.Length > 50 Then
                    _bezeichnung1 = _bezeichnung1.Substring(0, 50)
                End If
            End If

        End Set
    End Property

    ''' <summary>
    ''' Bezeichnung2
    ''' </summary>
    Public Property Bezeichnung2() As String
        Get
            Return _bezeichnung2
        End Get
        Set(ByVal value As String)
            _dirty = _dirty Or value <> _bezeichnung2
            _bezeichnung2 = value
            If _bezeichnung2 IsNot Nothing Then
                If _bezeichnung2.Length > 50 Then
                    _bezeichnung2 = _bezeichnung2.Substring(0, 50)
                End If
            End If

        End Set
    End Property

    ''' <summary>
    ''' Liefertermin
    ''' </summary>
    Public Property Liefertermin() As Date
        Get
            Return _liefertermin
        End Get
        Set(ByVal Value As Date)
            If Not Object.Equals(Value, _liefertermin) Then
                _dirty = True
                _liefertermin = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The quantity as captured, in the unit of MengeArt. The setter does not touch MengeBasis;
    ''' ConvertToBasisMenge is there to derive it.
    ''' </summary>
    Public Property Menge() As Decimal
        Get
            Return _menge
        End Get
        Set(ByVal value As Decimal)
            _dirty = _dirty Or value <> _menge
            _menge = value
        End Set
    End Property

    Public Property MengeBasis() As Decimal
        Get
            Return _mengeBasis
        End Get
        Set(ByVal value As Decimal)
            _dirty = _dirty Or value <> _mengeBasis
            _mengeBasis = value
        End Set
    End Property

    ''' <summary>
    ''' Menge Min, in Basiseinheit
    ''' </summary>
    Public Property MengeBasisMin() As Decimal
        Get
            Return _mengeBasisMin
        End Get
        Set(ByVal value As Decimal)
            _dirty = _dirty Or value <> _mengeBasisMin
            _mengeBasisMin = value
        End Set
    End Property

    ''' <summary>
    ''' The expected maximum in basis units, the counterpart of MengeBasisMin.
    ''' </summary>
    Public Property MengeBasisMax() As Decimal
        Get
            Return _mengeBasisMax
        End Get
        Set(ByVal value As Decimal)
            _dirty = _dirty Or value <> _mengeBasisMax
            _mengeBasisMax = value
        End Set
    End Property

    ''' <summary>
    ''' Verarbeitete Menge
    ''' </summary>
    Public Property MengeVerarbeitet() As Decimal
        Get
            Return _mengeVerarbeitet
        End Get
        Set(ByVal value As Decimal)
            _dirty = _dirty Or value <> _mengeVerarbeitet
            _mengeVerarbeitet = value
        End Set
    End Property

    Public Property Mengeneinheit() As String
        Get
            Return _mengeneinheit
        End Get
        Set(ByVal value As String)
            _dirty = _dirty Or value <> _mengeneinheit
            _mengeneinheit = value
        End Set
    End Property

    ''' <summary>
    ''' Mengenart (z.B. Basis oder Lager) siehe Renlarex.OfficeLine.Engine.ArtikelMengenart 
    ''' Wenn Mengenart geändert wird, wird automatisch abgerudndete Menge entsprechend hochgerechnet
    ''' </summary>
    Public Property MengeArt() As Int16
        Get
            Return _mengeArt
        End Get
        Set(ByVal Value As Short)
            ' A change runs SetMengeArt, which replaces the unit, factor and decimal count. Menge
            ' and MengeBasis keep their values.
            If Not Object.Equals(_mengeArt, Value) Then
                _dirty = True
                SetMengeArt(CType(Value, ArtikelMengenart))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Startzeit der Erfassung des aktuellen Artikels
    ''' </summary>
    Public Property MdeErfassungBeginn() As Date
        Get
            Return _mdeErfassungBeginn
        End Get
        Set(ByVal value As Date)
            ' None of the capture-time setters in this group raise the dirty flag.
            _mdeErfassungBeginn = value
        End Set
    End Property

    ''' <summary>
    ''' Endzeit der Erfassung des aktuellen Artikels
    ''' </summary>
    Public Property MdeErfassungEnde() As Date
        Get
            Return _mdeErfassungEnde
        End Get
        Set(ByVal value As Date)
            _mdeErfassungEnde = value
        End Set
    End Property

    ''' <summary>
    ''' Dauer der Erfassung des aktuellen Artikels
    ''' </summary>
    Public Property MdeErfassungDauer() As Decimal
        Get
            Return _mdeErfassungDauer
        End Get
        Set(ByVal value As Decimal)
            _mdeErfassungDauer = value
        End Set
    End Property

    ''' <summary>
    ''' Startzeit der Pause der Erfassung des aktuellen Artikels
    ''' </summary>
    Public Property MdeErfassungPauseBeginn() As Date
        Get
            Return _mdeErfassungPauseBeginn
        End Get
        Set(ByVal value As Date)
            _mdeErfassungPauseBeginn = value
        End Set
    End Property

    ''' <summary>
    ''' Endzeit der Pause der Erfassung des aktuellen Artikels
    ''' </summary>
    Public Property MdeErfassungPauseEnde() As Date
        Get
            Return _mdeErfassungPauseEnde
        End Get
        Set(ByVal value As Date)
            _mdeErfassungPauseEnde = value
        End Set
    End Property

    ''' <summary>
    ''' Dauer der Pause der Erfassung des aktuellen Artikels
    ''' </summary>
    Public Property MdeErfassungPauseDauer() As Decimal
        Get
            Return _mdeErfassungPauseDauer
        End Get
        Set(ByVal value As Decimal)
            _mdeErfassungPauseDauer = value
        End Set
    End Property

    ''' <summary>
    ''' Teilt mit, ob die Mengenumrechnungswerte des Artikels ermittelt wurden.
    ''' Enthält die Position PositionsTyp.MengeArtikel, "(noch) nicht inited" damit werden
    ''' die entsprechenden Mengen erst geliefert, wenn der Beleg verarbeitet wird.
    ''' </summary>
    Public ReadOnly Property MengenumrechnungInited() As Boolean
        Get
            Return _mengenumrechnungInited
        End Get
    End Property

    ''' <summary>
    ''' Reading the factor triggers the lazy unit load. A stored 0 is replaced by 1, so the getter
    ''' never returns 0, and the replacement is kept in the field.
    ''' </summary>
    Public Property Umrechnungsfaktor() As Decimal
        Get
            If Not _mengenumrechnungInited Then
                InitMengenumrechnungen()
            End If
            If _umrechnungsfaktor = 0D Then
                _umrechnungsfaktor = 1D
            End If
            Return _umrechnungsfaktor
        End Get
        Set(ByVal value As Decimal)
            ' The setter maps 0 to 1 as well, so a factor of 0 cannot be stored through this
            ' property.
            If value = 0D Then
                value = 1D
            End If

            _umrechnungsfaktor = value
        End Set
    End Property

    ''' <summary>
    ''' Umrechnungsfaktor in Lager-Mengeneinheit
    ''' </summary>
    Public ReadOnly Property UmrechnungsfaktorLME() As Decimal
        Get
            ' After InitMengenumrechnungen this factor is at least 1 even when the article row has
            ' 0, because of the fallback there.
            If Not _mengenumrechnungInited Then
                InitMengenumrechnungen()
            End If
            Return _umrechnungsfaktorLME
        End Get
    End Property

    ''' <summary>
    ''' Umrechnungsfaktor in Verkaufs-Mengeneinheit
    ''' </summary>
    Public ReadOnly Property UmrechnungsfaktorVK() As Decimal
        Get
            If Not _mengenumrechnungInited Then
                InitMengenumrechnungen()
            End If
            Return _umrechnungsfaktorVK
        End Get
    End Property

    ''' <summary>
    ''' Umrechnungsfaktor in Verkaufs-Verpackungseinheit
    ''' </summary>
    Public ReadOnly Property UmrechnungsfaktorVPVK() As Decimal
        Get
            If Not _mengenumrechnungInited Then
                InitMengenumrechnungen()
            End If
            Return _umrechnungsfaktorVPVK
        End Get
    End Property

    ''' <summary>
    ''' Umrechnungsfaktor in Einkaufs-Mengeneinheit
    ''' </summary>
    Public Property UmrechnungsfaktorEK() As Decimal
        Get
            ' Like Umrechnungsfaktor, it triggers the lazy load and coerces 0 to 1 on both read
            ' and write. Without a supplier row it equals 1.
            If Not _mengenumrechnungInited Then
                InitMengenumrechnungen()
            End If
            If _umrechnungsfaktorEK = 0D Then
                _umrechnungsfaktorEK = 1D
            End If
            Return _umrechnungsfaktorEK
        End Get
        Set(ByVal value As Decimal)
            If value = 0D Then
                value = 1D
            End If
            _umrechnungsfaktorEK = value
        End Set
    End Property

    ''' <summary>
    ''' The decimal count of the active MengeArt. SetMengeArt writes it during the lazy load.
    ''' </summary>
    Public Property Dezimalstellen() As Short
        Get
            If Not _mengenumrechnungInited Then
                InitMengenumrechnungen()
            End If
            Return _dezimalstellen
        End Get
        Set(ByVal value As Short)
            _dezimalstellen = value
        End Set
    End Property

    ''' <summary>
    ''' The setter is Friend. ConvertToBasisMenge rounds every basis result to this count.
    ''' </summary>
    Public Property DezimalstellenBasis() As Short
        Get
            If Not _mengenumrechnungInited Then
                InitMengenumrechnungen()
            End If
            Return _dezimalstellenBasis
        End Get
        Friend Set(ByVal value As Short)
            _dezimalstellenBasis = value
        End Set
    End Property

    Public ReadOnly Property DezimalstellenLager() As Short
        Get
            If Not _mengenumrechnungInited Then
                InitMengenumrechnungen()
            End If
            Return _dezimalstellenLager
        End Get
    End Property

    Public ReadOnly Property DezimalstellenVK() As Short
        Get
            If Not _mengenumrechnungInited Then
                InitMengenumrechnungen()
            End If
            Return _dezimalstellenVK
        End Get
    End Property

    Public Property DezimalstellenEK() As Short
        Get
            If Not _mengenumrechnungInited Then
                InitMengenumrechnungen()
            End If
            Return _dezimalstellenEK
        End Get
        Set(ByVal value As Short)
            _dezimalstellenEK = value
        End Set
    End Property

    Public Property MengeBasisEinheit() As String
        Get
            ' Unlike the factor getters, the unit-name getters do not trigger the lazy load. They
            ' return Nothing until InitMengenumrechnungen or CopyValues fills them.
            Return _mengeBasisEinheit
        End Get
        Friend Set(ByVal value As String)
            _mengeBasisEinheit = value
        End Set
    End Property

    Public ReadOnly Property MengeLagerEinheit() As String
        Get
            Return _mengeLagerEinheit
        End Get
    End Property

    Public ReadOnly Property MengeVKEinheit() As String
        Get
            Return _mengeVKEinheit
        End Get
    End Property

    Public ReadOnly Property MengeVPEinheit() As String
        Get
            Return _mengeVPEinheit
        End Get
    End Property

    Public ReadOnly Property MengeEKEinheit() As String
        Get
            Return _mengeEKEinheit
        End Get
    End Property

    Public Property LagerplatzID() As Integer
        Get
            LagerplatzID = _lagerplatzID
        End Get
        Set(ByVal Value As Integer)
            ' The same OR-ed dirty pattern as the other value setters.
            _dirty = _dirty Or (Value <> _lagerplatzID)
            _lagerplatzID = Value
        End Set
    End Property

    ''' <summary>
    ''' Einzelpreis in Basisrechnungs-Währung.
    ''' </summary>
    Public Property Einzelpreis() As Decimal
        Get
            Return _einzelpreis
        End Get
        Set(ByVal value As Decimal)
            _dirty = _dirty Or value <> _einzelpreis
            _einzelpreis = value
        End Set
    End Property

    ''' <summary>
    ''' The flag itself is only stored here. Nothing in this class reads it apart from CopyValues
    ''' and the instance Equal.
    ''' </summary>
    Public Property IstEinzelpreisManuell() As Boolean
        Get
            Return _istEinzelpreisManuell
        End Get
        Set(ByVal value As Boolean)
            _dirty = _dirty Or value <> _istEinzelpreisManuell
            _istEinzelpreisManuell = value
        End Set
    End Property

    ''' <summary>
    ''' Rabatt in Anzahlungswährung.
    ''' </summary>
    Public Property Rabatt() As Decimal
        Get
            Return _rabatt
        End Get
        Set(ByVal value As Decimal)
            _dirty = _dirty Or value <> _rabatt
            _rabatt = value
        End Set
    End Property

    ''' <summary>
    ''' Rabattbetrag in gesetzlicher Währung.
    ''' </summary>
    Public Property Rabattbetrag() As Decimal
        Get
            Return _rabattbetrag
        End Get
        Set(ByVal value As Decimal)
            _dirty = _dirty Or value <> _rabattbetrag
            _rabattbetrag = value
        End Set
    End Property

    Public Property Nachweispflicht() As Short
        Get
            Return _nachweispflicht
        End Get
        Set(ByVal Value As Short)
            _dirty = _dirty Or (Value <> _nachweispflicht)
            _nachweispflicht = Value
        End Set
    End Property

    Public Property Chargenpflicht() As Short
        Get
            Return _chargenpflicht
        End Get
        Set(ByVal Value As Short)
            _dirty = _dirty Or (Value <> _chargenpflicht)
            _chargenpflicht = Value
        End Set
    End Property

    ''' <summary>
    ''' Collection von MDE-Resourceobjekten. Die Resourcen werden je nach Einstellung ausgewertet.
    ''' </summary>
    Public ReadOnly Property MdePosReferenzen() As MdePosReferenzen
        Get
            ' Created on first read. Because the key setters iterate this property, they create an
            ' empty collection even when no reference exists.
            If _mdePosReferenzen Is Nothing Then
                _mdePosReferenzen = New MdePosReferenzen
            End If
            MdePosReferenzen = _mdePosReferenzen
        End Get
    End Property

    ''' <summary>
    ''' Bei Stücklisten (Aufträgen) das Original Element in der Bestellung ermöglicht überprüfen des belieferten Soll stand
    ''' </summary>
    Public Property SollbelegBelPosId() As Integer
        Get
            Return _sollbelegBelPosId
        End Get
        Set(ByVal Value As Integer)
            _dirty = _dirty Or (Value <> _sollbelegBelPosId)
            _sollbelegBelPosId = Value
        End Set
    End Property

    ''' <summary>
    ''' Gesamtpreis in Basisrechnungs-Währung.
    ''' </summary>
    Public Property Gesamtpreis() As Decimal
        Get
            Return _gesamtpreis
        End Get
        Set(ByVal value As Decimal)
            _dirty = _dirty Or value <> _gesamtpreis
            _gesamtpreis = value
        End Set
    End Property

    ''' <summary>
    ''' Lagerplatz, von dem das Element stammt falls es umgelagert wird
    ''' </summary>
    Public Property HerkunftsLPKennung() As Integer
        Get
            Return _herkunftsLPKennung
        End Get
        Set(ByVal value As Integer)
            _dirty = _dirty Or (value <> _herkunftsLPKennung)
            _herkunftsLPKennung = value
        End Set
    End Property

    Public Property FarbeID() As Integer
        Get
            Return _farbeID
        End Get
        Set(ByVal value As Integer)
            ' FarbeID and FarbeIDHex mark the position dirty on every assignment, with no
            ' comparison.
            _dirty = True

            _farbeID = value
        End Set
    End Property

    ''' <summary>
    ''' Als CSS-RGB mit # ausgeben (z.B. #fa04fc)
    ''' </summary>
    Public Property FarbeIDHex() As String
        Get
            Return _farbeIDHex
        End Get
        Set(ByVal value As String)
            _dirty = True

            _farbeIDHex = value
        End Set
    End Property

    ''' <summary>
    ''' Memo 
    ''' </summary>
    Public Property Memo() As String
        Get
            Return _memo
        End Get
        Set(ByVal value As String)
            _dirty = _dirty Or value <> _memo
            _memo = value
        End Set
    End Property

    Public Property Status() As Short
        Get
            Return _status
        End Get
        Set(ByVal Value As Short)
            _dirty = _dirty Or (Value <> _status)
            _status = Value
        End Set
    End Property

    ''' <summary>
    ''' RowGuid, wird auch beim Speichern geupdatet
    ''' </summary>
    Public Property RowGuid() As String
        Get
            Return _rowGuid
        End Get
        Set(ByVal value As String)
            ' The same OR-ed dirty pattern. CopyValues copies the value only when the source has a
            ' non-empty RowGuid.
            _dirty = _dirty Or value <> _rowGuid
            _rowGuid = value
        End Set
    End Property

    Public ReadOnly Property GarritixProperties() As ParameterBag
        Get
            ' Created on first read and kept until the object is collected. Clear does not reset
            ' it.
            If _garritixProperties Is Nothing Then
                _garritixProperties = New ParameterBag
            End If
            GarritixProperties = _garritixProperties
        End Get
    End Property

    Public ReadOnly Property Errors() As MDEApplicationStateInfo
        Get

            ' The parent link is made once, on first access, from the Parent at that time. Setting
            ' a different Parent later does not re-chain an existing error object.
            If _errors Is Nothing Then
                Dim parentErrors As MDEApplicationStateInfo = Nothing

                If Me.Parent IsNot Nothing Then
                    parentErrors = CType(Me.Parent.Errors, MDEApplicationStateInfo)
                End If

                _errors = New MDEApplicationStateInfo(parentErrors, String.Format("MDE-Pos. {0} Art. {1}", _posIndex, _artikelnummer))
            End If
            Return _errors
        End Get
    End Property

    ''' <summary>
    ''' Freie Felder des Artikels
    ''' </summary>
    Public Property UserProperties() As UserDefinedFieldCollection
        Get
            ' The user-defined fields for "MDE-Belegposition" are fetched once per instance, and
            ' only when a Mandant is set. Clear drops the cache so the next read fetches them
            ' again.
            If (_mcolUserProperties Is Nothing) And Not (_man Is Nothing) Then
                _mcolUserProperties = _
                   _man.UserDefinedFieldManager.GetUserDefinedFields("MDE-Belegposition")
            End If
            UserProperties = _mcolUserProperties
        End Get
        Set(ByVal value As UserDefinedFieldCollection)
            _mcolUserProperties = value
        End Set
    End Property

    ''' <summary>
    ''' Userproperty mit Index
    ''' </summary>
    Default Public Property UserDefinedProperty(ByVal name As String) As Object
        Get
            ' Unknown field names read as DBNull.Value. The setter below ignores unknown names
            ' without an error.
            If UserProperties.Contains(name) Then
                Return UserProperties.Item(name).Value
            Else
                Return DBNull.Value
            End If
        End Get
        Set(ByVal value As Object)
            If UserProperties.Contains(name) Then
                Dim field As UserDefinedField
                field = UserProperties.Item(name)
                field.Value = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Objekt-Eigenschaften
    ''' </summary>
    Public ReadOnly Property Eigenschaften() As MdeObjektEigenschaften
        Get
            ' Created and initialized with the Mandant on first read. Without a Mandant the
            ' property returns Nothing.
            If _eigenschaften Is Nothing And Not _man Is Nothing Then
                _eigenschaften = New MdeObjektEigenschaften
                _eigenschaften.Initialize(_man)
            End If

            Eigenschaften = _eigenschaften
        End Get
    End Property

    ''' <summary>
    ''' Ladungsträger, kann auch leer sein.
    ''' </summary>
    Public Property Ladungstraeger() As String
        Get
            Return _ladungstraeger
        End Get
        Set(ByVal value As String)
            _ladungstraeger = value
        End Set
    End Property

    ''' <summary>
    ''' Fehlerstatus
    ''' </summary>
    Public ReadOnly Property istFehler() As Boolean
        Get
            ' Reading either status creates the error object through Errors if it does not exist
            ' yet.
            Return Errors.NumberOfErrors > 0
        End Get
    End Property

    ''' <summary>
    ''' Warnstatus
    ''' </summary>
    Public ReadOnly Property istWarnung() As Boolean
        Get
            Return Errors.NumberOfWarnings > 0
        End Get
    End Property

    ''' <summary>
    ''' Liefert die Warnungen als Text, durch del aufgeteilt
    ''' </summary>
    Public ReadOnly Property Warnungen(Optional ByVal del As String = vbCrLf) As String
        Get
            ' The descriptions are joined with del placed only between items. Warnings "A" and "B"
            ' give "A" vbCrLf "B", and no warnings give an empty string.
            Dim sb As StringBuilder
            Dim ase As ApplicationStateInfoItem

            sb = New StringBuilder

            For Each ase In Errors.Warnings
                If sb.Length > 0 Then
                    sb.Append(del)
                End If
                sb.Append(ase.Description)
            Next ase

            Return sb.ToString
        End Get
    End Property

    ''' <summary>
    ''' Liefert die Fehler als Text, durch del aufgeteilt
    ''' </summary>
    Public ReadOnly Property Fehler(Optional ByVal del As String = vbCrLf) As String
        Get
            Dim sb As StringBuilder
            Dim ase As ApplicationStateInfoItem

            sb = New StringBuilder

            ' Built the same way as Warnungen, but from Errors.Errors.
            For Each ase In Errors.Errors
                If sb.Length > 0 Then
                    sb.Append(del)
                End If
                sb.Append(ase.Description)
            Next ase

            Return sb.ToString
        End Get
    End Property

#Region "Stückliste"

    Public ReadOnly Property Stueckliste() As MdePositionStuecklisten
        Get
            ' Created on first read, so loops over the children run on an empty list rather than
            ' Nothing.
            If _stueckliste Is Nothing Then
                _stueckliste = New MdePositionStuecklisten
            End If
            Stueckliste = _stueckliste
        End Get
    End Property

    Public Property StuecklistenTyp() As MdeStuecklistenTypen
        Get
            StuecklistenTyp = _stuecklistenTyp
        End Get
        Set(ByVal value As MdeStuecklistenTypen)
            _dirty = _dirty Or value <> _stuecklistenTyp
            _stuecklistenTyp = value
        End Set
    End Property

    Public Property IstErsatzartikel() As Boolean
        Get
            Return _istErsatzartikel
        End Get
        Set(ByVal value As Boolean)
            _dirty = _dirty Or value <> _istErsatzartikel
            _istErsatzartikel = value
        End Set
    End Property

    ''' <summary>
    ''' Kennzeichen, ob die Belegposition zu einer Belegposition gehört und wenn ja die MdeBelPosid des Vaters
    ''' </summary>
    Public Property MdeBelPosStID() As Integer
        Get
            Return _mdeBelPosStID
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _mdeBelPosStID Then
                _dirty = True
                _mdeBelPosStID = Value

                Dim _pos As MdeBelegPosition
                ' Children keep this position's own id as their father id.
                For Each _pos In Stueckliste

                    _pos.MdeBelPosStID = _mdeBelPosId

                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' Faktor zum übergeordneten Element, bei Stücklisten benutzt
    ''' </summary>
    Public Property MengeFaktor() As Decimal
        Get
            Return _mengeFaktor
        End Get
        Set(ByVal Value As Decimal)
            ' decimal.Compare gives the same result as the <> test used elsewhere; any nonzero
            ' result marks the position dirty.
            _dirty = _dirty Or decimal.Compare(Value, _mengeFaktor) <> 0
            _mengeFaktor = Value
        End Set
    End Property

#End Region

#End Region

#Region "Methoden"

    ''' <summary>
    ''' Initialisiert das Objekt
    ''' </summary>
    ''' <param name="man">Mandantobjekt</param>
    ''' <returns>True bei Erfolg</returns>
    Public Function Initialize(ByVal man As Mandant) As Boolean

        ' Only stores the Mandant and returns True. The Try/Catch rethrows unchanged, so nothing
        ' is logged here.
        Try

            _man = man

            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Löscht die Fehler
    ''' </summary>
    ''' <param name="unterobjekte">true, wenn Unterobjekte ebenfalls behandelt werden sollen</param>
    Public Sub ClearFehler(ByVal unterobjekte As Boolean)
        ' References are always cleared together with their own sub-objects, and children receive
        ' the same flag. The position ends up dirty even when there were no errors to clear.
        Errors.Clear()
        If unterobjekte Then
            Dim mdeResource As MdePositionReferenz
            For Each mdeResource In MdePosReferenzen
                mdeResource.ClearFehler(True)
            Next mdeResource

            Dim _pos As MdeBelegPosition
            For Each _pos In Stueckliste
                _pos.ClearFehler(unterobjekte)
            Next
        End If
        _dirty = True
    End Sub

    ''' <summary>
    ''' Fügt einen Beleg-Position-Result hinzu und gibt eine Referenz zurück
    ''' </summary>
    Public Function addMdePositionReferenz() As MdePositionReferenz
        ' A new reference takes the position's keys and, if a parent document is set, its delivery
        ' date. On any exception the error is logged and Nothing is returned.
        Dim ref As MdePositionReferenz

        Try
            ref = New MdePositionReferenz
            With ref
                .Initialize(_man)
                .Parent = Me
                .MachineID = MachineID
                .SessionId = SessionId
                .MdeBelID = MdeBelID
                .MdeBelPosId = MdeBelPosId
                If Parent IsNot Nothing Then
                    .Liefertermin = Parent.Liefertermin
                End If

            End With

            ' The key is the count plus one, so with two references the new one gets "3".
            ref.CollectionKey = CStr(MdePosReferenzen.Count + 1)
            MdePosReferenzen.Add(ref)

            addMdePositionReferenz = ref
        Catch ex As Exception
            LogError(ex, Errors)
            addMdePositionReferenz = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fügt eine MdeBelegPosition Klasse der Stückliste dieser Position hinzu
    ''' </summary>
    ''' <param name="mdePosSt"></param>
    Public Function addMdePositionStuecklistenItem(ByVal mdePosSt As MdeBelegPosition) As Boolean
        Try

            ' The child's father id is set first: this position's id when it has one, otherwise 0.
            If _mdeBelPosId > 0 Then

                If Not mdePosSt.MdeBelPosStID = _mdeBelPosId Then
                    mdePosSt.MdeBelPosStID = _mdeBelPosId
                End If

            Else
                mdePosSt.MdeBelPosStID = 0
            End If

            '' Test, ob Position nicht in die Stückliste gewandert ist
            If (mdePosSt Is Me) Then
                Throw New ApplicationException("Stücklistenelement kann nicht in sich selbst eingefügt werden!")
            End If

            '' Test, ob Position schon in der Stückliste ist
            Dim mdeP As MdeBelegPosition
            ' An item is a duplicate if it is the same object, or if it has a saved id (greater
            ' than 0) that matches an existing child. Two new children with id 0 both pass.
            For Each mdeP In Stueckliste
                If mdeP Is mdePosSt Then
                    Throw New ApplicationException("MDE-Position ist bereits in Stückliste enthalten!")
                End If

                If (mdePosSt.MdeBelPosId > 0) And (mdeP.MdeBelPosId = mdePosSt.MdeBelPosId) Then
                    Throw New ApplicationException("MDE-Position ist bereits in Stückliste enthalten!")
                End If
            Next

            '' Test, ob alle Positionen die Position noch nicht enthalten
            Dim mdePBel As MdeBelegPosition
            ' Parent must be set. Every other position of the document, including children reached
            ' through MdePositionenAll, is scanned for the candidate.
            For Each mdePBel In Parent.MdePositionenAll
                If Not mdePBel Is Me Then
                    Dim mdePsl As MdeBelegPosition
                    For Each mdePsl In mdePBel.Stueckliste
                        If mdePsl Is mdePosSt Then
                            Throw New ApplicationException("MDE-Position ist bereits in einer anderen Stückliste enthalten!")
                        End If

                        ' The candidate's father id was just set to this position's id. So this
                        ' test rejects the add when another position's list already holds an item
                        ' with that same father id.
                        If (mdePosSt.MdeBelPosStID > 0) And (mdePsl.MdeBelPosStID = mdePosSt.MdeBelPosStID) Then
                            Throw New ApplicationException("MDE-Position ist bereits in einer anderen Stückliste enthalten!")
                        End If
                    Next
                End If
            Next

            ' Moving the item into the Stückliste removes it from the top-level list of its own
            ' document, so it is listed in one place only.
            If mdePosSt.Parent.MdePositionen.Contains(mdePosSt) Then
                mdePosSt.Parent.MdePositionen.Remove(mdePosSt)
            End If
            Stueckliste.Add(mdePosSt)

            addMdePositionStuecklistenItem = True
        Catch ex As Exception
            LogError(ex, Errors)
            addMdePositionStuecklistenItem = False
        End Try
    End Function

    ''' <summary>
    ''' Initialisiert die Daten des Artikel-Objektes aufgrund der angegebenen Artikelnummer oder Barcode
    ''' </summary>
    ''' <param name="artikel"></param>
    ''' <param name="auspraegungID"></param>
    Public Function InitArtikel(ByVal artikel As String, ByVal auspraegungID As Integer, ByVal istArtikelnummer As Boolean) As Boolean
        ' The position becomes an article line and its errors are cleared. The input is then
        ' matched either as an EAN (setting 250200401 equals 2 and istArtikelnummer is False) or
        ' as an article number (setting equals 1, or istArtikelnummer is True). Any other setting
        ' with istArtikelnummer False runs no query and returns False.
        Dim returnValue As Boolean

        Dim ds As IGenericRecordset = Nothing
        Dim sb As New StringBuilder

        lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel

        Try

            ClearFehler(True)
            _dirty = True
            '' Nun feststellen, um was für einen "Barcode" es sich handelt...
            If ConversionHelper.ToInt32(_man.PropertyManager.GetValue(250200401)) = 2 And Not istArtikelnummer Then
                '' EAN-Nummer
                _eanNummer = artikel

                ' Article and variant rows are joined on Mandant and article number and restricted
                ' to the given variant id. The EAN is passed through SqlStrings.ToSqlString before
                ' it is inserted.
                sb.Append("SELECT ELBELORArtikel.*")
                sb.Append(", ELBELORArtikelVarianten.EANNummer, ELBELORArtikelVarianten.AuspraegungID")
                sb.Append(" FROM ELBELORArtikel WITH (ReadUncommitted)")
                sb.Append(" INNER JOIN ELBELORArtikelVarianten WITH (ReadUncommitted)")
                sb.Append("  ON ELBELORArtikel.Mandant = ELBELORArtikelVarianten.Mandant")
                sb.Append("  AND ELBELORArtikel.Artikelnummer = ELBELORArtikelVarianten.Artikelnummer")
                sb.AppendFormat(" WHERE (ELBELORArtikel.Mandant = {0})", _man.Id)
                sb.AppendFormat(" AND (ELBELORArtikelVarianten.EANNummer = {0})", SqlStrings.ToSqlString(artikel))
                sb.AppendFormat(" AND (ELBELORArtikelVarianten.AuspraegungID = {0})", auspraegungID)

                ds = _man.MainDevice.GenericConnection.OpenRecordset(sb.ToString())
                ' Only the first row of the result is read. The recordset is closed and disposed
                ' on both the found and the not-found branch.
                If Not (ds.BOF Or ds.EOF) Then


                    ' ReadArtikelData overwrites the article number, variant and EAN from the row,
                    ' so an EAN lookup also fills in the article number.
                    ReadArtikelData(ds)

                    ds.Close()
                    ds.Dispose()

                    returnValue = True
                Else
                    ds.Close()
                    ds.Dispose()
                    returnValue = False
                End If
            ElseIf ConversionHelper.ToInt32(_man.PropertyManager.GetValue(250200401)) = 1 Or istArtikelnummer Then
                ' The input is stored as the article number before the query runs, so it stays set
                ' even when no row is found.
                _artikelnummer = artikel

                sb.Append("SELECT ELBELORArtikel.*")
                sb.Append(", ELBELORArtikelVarianten.EANNummer, ELBELORArtikelVarianten.AuspraegungID")
                sb.Append(" FROM ELBELORArtikel WITH (ReadUncommitted)")
                sb.Append(" INNER JOIN ELBELORArtikelVarianten WITH (ReadUncommitted)")
                sb.Append("  ON ELBELORArtikel.Mandant = ELBELORArtikelVarianten.Mandant")
                sb.Append("  AND ELBELORArtikel.Artikelnummer = ELBELORArtikelVarianten.Artikelnummer")
                sb.AppendFormat(" WHERE (ELBELORArtikel.Mandant = {0})", _man.Id)
                sb.AppendFormat("  AND (ELBELORArtikel.Artikelnummer = {0})", SqlStrings.ToSqlString(artikel))
                sb.AppendFormat(" AND (ELBELORArtikelVarianten.AuspraegungID = {0})", auspraegungID)

                ds = _man.MainDevice.GenericConnection.OpenRecordset(sb.ToString())
                If Not (ds.BOF Or ds.EOF) Then
                    ReadArtikelData(ds)
                    ds.Close()
                    ds.Dispose()
                    returnValue = True
                Else
                    ds.Close()
                    ds.Dispose()
                    returnValue = False
                End If
            End If
        Catch ex As Exception
            ' On an exception the error is logged, the recordset is disposed and the function
            ' returns False, the default of returnValue.
            LogError(ex, Errors)
            DisposeRecordset(ds)
        End Try

        InitArtikel = returnValue
    End Function

    ''' <summary>
    ''' Speichert das Objekt
    ''' </summary>
    ''' <returns>True bei Erfolg</returns>
    Public Function Save(ByVal lSaveMode As MdeEnum.MDE_SAVE_MODE, ByVal aenderungsNummer As Integer) As Boolean
        ' In archive mode the change number is stamped into this position, its references and
        ' children before the data provider writes. The method returns True whenever the provider
        ' returns without throwing.
        If lSaveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            Me.AenderungsNummer = aenderungsNummer
        End If
        MdeBelegPositionDataProvider.Save(_man, Me, lSaveMode)
        Return True
    End Function

    ''' <summary>
    ''' Speichert die entstandenen Fehlermeldungen in die Datenbank, wenn overwrite = True dann in jedem Fall.
    ''' </summary>
    ''' <param name="overwrite"></param>
    Public Function SaveFehler(ByVal overwrite As Boolean) As Boolean
        Dim sql As String
        Dim criteria As StringBuilder
        Dim rs As IGenericRecordset
        Dim oldFehler, oldWarnungen As String
        Dim newFehler, newWarnungen As String

        Try
            criteria = New StringBuilder

            ' A position without an id has no row to update. Exit Try ends the function with its
            ' default result False, and the child positions are not visited.
            If _mdeBelPosId = 0 Then
                Exit Try
            End If

            ' The WHERE clause uses the same composite key as Delete: Mandant, machine, session,
            ' document id and position id.
            criteria.AppendFormat("(Mandant = {0})", _man.Id)
            criteria.AppendFormat(" AND (MachineID = {0})", SqlStrings.ToSqlString(_machineID))
            criteria.AppendFormat(" AND (SessionId = {0})", _sessionId)
            criteria.AppendFormat(" AND (MdeBelID = {0})", _mdeBelID)
            criteria.AppendFormat(" AND (MdeBelPosId = {0})", _mdeBelPosId)

            oldFehler = String.Empty
            oldWarnungen = String.Empty
            ' When not overwriting, the texts already stored are read first so the new messages
            ' can be appended to them.
            If Not overwrite Then

                'Alte Fehler und Warnungen auslesen
                sql = "SELECT MdeFehler, MdeWarnungen"
                sql = sql & " FROM abaMdeBelegePositionen WITH(ReadUncommitted)"
                sql = sql & " WHERE " & criteria.ToString
                rs = _man.MainDevice.GenericConnection.OpenRecordset(sql)
                If Not rs.BOF And Not rs.EOF Then
                    oldFehler = ConversionHelper.ToString(rs("MdeFehler"))
                    oldWarnungen = ConversionHelper.ToString(rs("MdeWarnungen"))
                End If
                rs.Close()
                rs.Dispose()
            End If


            ' Old and new texts are joined with vbCrLf only when both are non-empty. Stored "E1"
            ' plus current "E2" gives "E1" vbCrLf "E2", and an empty side leaves the other
            ' unchanged.
            If Not overwrite Then
                If Not Info.IsNullOrEmpty(oldFehler) And Not Info.IsNullOrEmpty(Fehler) Then
                    newFehler = String.Concat(oldFehler, vbCrLf, Fehler)
                Else
                    newFehler = String.Concat(oldFehler, Fehler)
                End If
                If Not Info.IsNullOrEmpty(oldWarnungen) And Not Info.IsNullOrEmpty(Warnungen) Then
                    newWarnungen = String.Concat(oldWarnungen, vbCrLf, Warnungen)
                Else
                    newWarnungen = String.Concat(oldWarnungen, Warnungen)
                End If
            Else
                newFehler = Fehler
                newWarnungen = Warnungen
            End If

            ' Empty results are written as NULL instead of an empty string. The UPDATE … FROM form
            ' is T-SQL syntax.
            sql = String.Concat("UPDATE abaMdeBelegePositionen", String.Empty)
            If Not Info.IsNullOrEmpty(newFehler) Then
                sql = String.Concat(sql, " SET MdeFehler = ", SqlStrings.ToSqlString(newFehler))
            Else
                sql = sql & " SET MdeFehler = NULL"
            End If

            If Not Info.IsNullOrEmpty(newWarnungen) Then
                sql = String.Concat(sql, ", MdeWarnungen = ", SqlStrings.ToSqlString(newWarnungen))
            Else
                sql = sql & ", MdeWarnungen = NULL"
            End If

            sql = sql & " FROM abaMdeBelegePositionen "
            sql = sql & " WHERE " & criteria.ToString

            _man.MainDevice.GenericConnection.ExecuteNonQuery(sql)

            Dim _pos As MdeBelegPosition

            ' Each child saves its own errors with the same overwrite flag. The first child that
            ' returns False makes this call return False, and the remaining children are skipped.
            For Each _pos In Stueckliste
                If Not _pos.SaveFehler(overwrite) Then
                    Return False
                End If
            Next

            Return True
        Catch ex As Exception
            LogError(ex, Errors)

        End Try
    End Function

    ''' <summary>
    ''' Belegposition laden - über Mandant, Machine, Session, Beleg, Belegposition
    ''' </summary>
    ''' <param name="machId"></param>
    ''' <param name="sessionId"></param>
    ''' <param name="belegID"></param>
    ''' <param name="belPosID"></param>
    ''' <param name="lSaveMode"></param>
    ''' <param name="aenderungsNummer"></param>
    ''' <returns>True bei erfolg</returns>
    Public Function Load(ByVal machId As String, ByVal sessionId As Integer, ByVal belegID As Long, ByVal belPosID As Integer, ByVal lSaveMode As MdeEnum.MDE_SAVE_MODE, ByVal aenderungsNummer As Integer) As Boolean
        ' Always throws. Positions are loaded through
        ' MdeBelegPositionDataProvider.LoadMdeBelegPositionen.
        Throw New NotSupportedException("Load ist veraltet. MdeBelegPositionDataProvider.LoadMdeBelegPositionen() verwenden.")
    End Function

    ''' <summary>
    ''' Fills the key fields directly, so the dirty flag and the propagation to references and
    ''' children are bypassed. Nothing is returned explicitly, so the result is the default False.
    ''' </summary>
    Friend Function ReadKeys(ByVal reader As IGenericReader, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As Boolean
        _machineID = reader.GetString("MachineID")
        _sessionId = reader.GetInt32("SessionID")
        _mdeBelID = reader.GetInt64("MdeBelID")
        _mdeBelPosId = reader.GetInt32("MdeBelPosID")
        ' A father id equal to the position's own nonzero id is rejected with an exception. With
        ' id 5, a father id of 5 throws, while 0 or 7 is accepted, and an id of 0 with a father id
        ' of 0 also passes.
        If _mdeBelPosId <> reader.GetInt32("MdeBelPosStID") Or reader.GetInt32("MdeBelPosStID") = 0 Then ' Verhindert Zirkelbezug, wenn in SQL Mist gemacht wird
            _mdeBelPosStID = reader.GetInt32("MdeBelPosStID")
        Else
            Throw New OfficeLineException(25020, My.Resources.errStuecklistenHauptelementZirkelbezug)
        End If
        ' The change-number column is read only in archive mode.
        If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            _aenderungsNummer = reader.GetInt32("AenderungsNr")
        End If
    End Function

    ''' <summary>
    ''' Löscht alle eigenen Eigenschaften
    ''' </summary>
    Public Sub Clear()
        ' Children and references are cleared recursively before the owned objects are released
        ' and the fields reset. Parent, the Mandant, CollectionKey, Liefertermin and ParametersBag
        ' are kept, so the object can be refilled without a new Initialize.
        Try
            Dim mde As MdeBelegPosition

            For Each mde In Stueckliste
                mde.Clear()
            Next mde

            Dim mdebel As MdePositionReferenz

            For Each mdebel In MdePosReferenzen
                mdebel.Clear()
            Next mdebel

            If _eigenschaften IsNot Nothing Then
                _eigenschaften.Dispose()
                _eigenschaften = Nothing
            End If
            ' Dropping the reference collection lets MdePosReferenzen create a fresh, empty one on
            ' the next read.
            _mdePosReferenzen = Nothing

            _mcolUserProperties = Nothing

            _machineID = String.Empty
            _sessionId = 0
            _mdeBelID = 0
            _mdeBelPosId = 0
            _posIndex = 0

            _artikelnummer = String.Empty
            _auspraegungID = 0
            _posType = aoMdePositionsTypen.MdePositionsTypArtikel
            _eanNummer = String.Empty
            _bezeichnung1 = String.Empty
            _bezeichnung2 = String.Empty
            _menge = 0D
            _mengeBasis = 0D
            _mengeBasisMin = 0D
            _mengeBasisMax = 0D
            _mengeVerarbeitet = 0D

            _mengeneinheit = String.Empty
            _mengeArt = 0
            _lagerplatzID = 0
            _einzelpreis = 0D
            _istEinzelpreisManuell = False
            _gesamtpreis = 0
            _rabatt = 0
            _rabattbetrag = 0
            _nachweispflicht = 0
            _chargenpflicht = 0
            _herkunftsLPKennung = 0
            _sollbelegBelPosId = 0
            _farbeID = 0
            _farbeIDHex = String.Empty

            _memo = String.Empty

            ' The capture times are reset to the OLE Automation zero date rather than to
            ' Date.MinValue.
            _mdeErfassungBeginn = Date.FromOADate(0)
            _mdeErfassungEnde = Date.FromOADate(0)
            _mdeErfassungDauer = 0D
            _mdeErfassungPauseBeginn = Date.FromOADate(0)
            _mdeErfassungPauseEnde = Date.FromOADate(0)
            _mdeErfassungPauseDauer = 0D

            ' Resetting the flag means the next factor access queries the article again.
            _mengenumrechnungInited = False
            _umrechnungsfaktor = 0
            _umrechnungsfaktorLME = 0
            _umrechnungsfaktorVK = 0
            _umrechnungsfaktorVPVK = 0
            _dezimalstellen = 0
            _dezimalstellenBasis = 0
            _dezimalstellenLager = 0
            _dezimalstellenVK = 0
            _umrechnungsfaktorEK = 0
            _dezimalstellenEK = 0
            _mengeneinheit = String.Empty
            _mengeBasisEinheit = String.Empty
            _mengeLagerEinheit = String.Empty
            _mengeVKEinheit = String.Empty
            _mengeVPEinheit = String.Empty
            _mengeEKEinheit = String.Empty

            Dim _pos As MdeBelegPosition

            For Each _pos In Stueckliste
                _pos.Clear()
            Next

            ' _stueckliste is not Nothing here, because the Stueckliste getter in the loop above
            ' has created it.
            _stueckliste.Clear()

            _stuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypKeineStueckliste
            _mdeBelPosStID = 0
            _mengeFaktor = 0

            _status = 0

            ' The position counts as unchanged after Clear. The error object is only emptied, so
            ' its link to the parent errors stays.
            _dirty = False

            If _errors IsNot Nothing Then
                _errors.Clear()
            End If
            _rowGuid = String.Empty

        Catch ex As Exception
            LogError(ex, Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Löscht die Position
    ''' </summary>
    ''' <param name="useOwnTrans"></param>
    Public Function Delete(ByVal useOwnTrans As Boolean) As Boolean
        ' The references are deleted first, inside the caller's transaction or the one opened
        ' here, and then the position row itself. The child positions in Stueckliste are not
        ' deleted by this method.
        Dim strSql As String
        Dim ok As Boolean
        Dim ownTrans As Boolean
        Try

            ok = True

            If useOwnTrans Then
                _man.MainDevice.GenericConnection.BeginTransaction()
                ownTrans = True
            End If

            '----------------------------
            ' REFERENZEN LÖSCHEN
            Dim _referenz As MdePositionReferenz

            For Each _referenz In MdePosReferenzen
                ' ok is AND-ed, and the loop stops at the first reference that fails, so later
                ' references keep their rows.
                ok = ok And _referenz.Delete(False)
                If Not ok Then
                    Exit For
                End If
            Next

            'Referenzen aus collection entfernen
            If ok And MdePosReferenzen.Count > 0 Then
                ' The references are removed from memory only after all of them were deleted from
                ' the database.
                Do While _mdePosReferenzen.Count > 0
                    _mdePosReferenzen.RemoveAt(0)
                Loop
            End If

            '-------------------------------
            ' BELEGPOSITION LÖSCHEN
            If ok Then
                strSql = "DELETE FROM abaMdeBelegePositionen "
                strSql = strSql & " WHERE (Mandant = " & _man.Id & ")"
                strSql = strSql & " AND (MachineID = " & SqlStrings.ToSqlString(_machineID) & ")"
                strSql = strSql & " AND (SessionId = " & _sessionId & ")"
                strSql = strSql & " AND (MdeBelID = " & _mdeBelID & ")"
                strSql = strSql & " AND (MdeBelPosId = " & _mdeBelPosId & ")"
                _man.MainDevice.GenericConnection.ExecuteNonQuery(strSql)
            End If

            '-------------------------------
            ' TRANSAKTION HANDLING
            If ok Then
                ' Commit or rollback happens only when this call opened the transaction. With a
                ' caller's transaction the caller decides.
                If ownTrans Then
                    _man.MainDevice.GenericConnection.CommitTransaction()
                    ownTrans = False
                End If
            Else
                If ownTrans Then
                    _man.MainDevice.GenericConnection.RollbackTransaction()
                    ownTrans = False
                End If
            End If

            Delete = ok
        Catch ex As Exception
            ' After an exception, a transaction opened here is rolled back and the function
            ' returns its default False.
            If ownTrans Then
                _man.MainDevice.GenericConnection.RollbackTransaction()
                ownTrans = False
            End If
            LogError(ex, Errors)
        End Try
    End Function

    ''' <summary>
    ''' Kopiert eine MDE-BelegPosition 
    ''' </summary>
    ''' <param name="sourcePosition">Kopiervorlage</param>
    ''' <param name="deepCopy">True, wenn tiefe Kopie erzeugt werden soll. (Mengen, Seriennummern und Chargen)</param>
    ''' <param name="onlyInfos">true, wenn nur Infos der Position(Preise etc.) kopiert werden sollen. verweise auf die Artikelposition, sowie die Position selbst bleiben bestehen</param>
    Public Sub CopyValues(ByVal sourcePosition As MdeBelegPosition, Optional ByVal deepCopy As Boolean = False, Optional ByVal onlyInfos As Boolean = False)
        ' Copies the values of a source position into this one. With onlyInfos this position keeps
        ' its own keys and father id. With deepCopy the references are copied too, and the
        ' Stückliste is rebuilt from new positions of the same document.
        Dim i As Integer
        Dim sourceAttribute As UserDefinedField
        Dim sourceMengenRef As MdePositionReferenz
        Dim targetMengenRef As MdePositionReferenz

        Try

            '----------------------------------------------------
            ' KOPIEREN DER DATEN
            If sourcePosition Is Nothing Then
                Exit Sub
            End If

            With sourcePosition

                If Not onlyInfos Then

                    ' An empty source RowGuid leaves this position's RowGuid unchanged.
                    If Not Info.IsNullOrEmpty(.RowGuid) Then
                        Me.RowGuid = .RowGuid
                    End If
                    ' The keys go through their setters, so the references and children of this
                    ' position receive them as well.
                    Me.MachineID = .MachineID
                    Me.SessionId = .SessionId
                    Me.MdeBelID = .MdeBelID
                    Me.MdeBelPosId = .MdeBelPosId

                End If

                ' From here on the fields are written directly. The dirty flag, the 50-character
                ' cut and the error prefix update are bypassed.
                _posIndex = .PosIndex
                _artikelnummer = .Artikelnummer
                _auspraegungID = .AuspraegungID
                _posType = .lPosType
                _eanNummer = .EANNummer
                _bezeichnung1 = .Bezeichnung1
                _bezeichnung2 = .Bezeichnung2
                _liefertermin = .Liefertermin

                _mdeErfassungBeginn = .MdeErfassungBeginn
                _mdeErfassungEnde = .MdeErfassungEnde
                _mdeErfassungDauer = .MdeErfassungDauer
                _mdeErfassungPauseBeginn = .MdeErfassungPauseBeginn
                _mdeErfassungPauseEnde = .MdeErfassungPauseEnde
                _mdeErfassungPauseDauer = .MdeErfassungPauseDauer

                _mengeArt = .MengeArt
                _menge = .Menge
                _mengeBasis = .MengeBasis
                _mengeBasisMin = .MengeBasisMin
                _mengeBasisMax = .MengeBasisMax

                _mengeVerarbeitet = .MengeVerarbeitet
                _mengeneinheit = .Mengeneinheit
                ' Reading the source's factor and decimal properties triggers its lazy unit load.
                ' The init flag itself is not copied, so the first factor access on this position
                ' still runs InitMengenumrechnungen and SetMengeArt.
                _dezimalstellen = .Dezimalstellen
                _umrechnungsfaktor = .Umrechnungsfaktor

                _mengeBasisEinheit = .MengeBasisEinheit
                _dezimalstellenBasis = .DezimalstellenBasis

                _mengeLagerEinheit = .MengeLagerEinheit
                _dezimalstellenLager = .DezimalstellenLager
                _umrechnungsfaktorLME = .UmrechnungsfaktorLME

                _mengeVKEinheit = .MengeVKEinheit
                _dezimalstellenVK = .DezimalstellenVK
                _umrechnungsfaktorVK = .UmrechnungsfaktorVK
                _mengeVPEinheit = .MengeVPEinheit
                _umrechnungsfaktorVPVK = .UmrechnungsfaktorVPVK

                _mengeEKEinheit = .MengeEKEinheit
                _dezimalstellenEK = .DezimalstellenEK
                _umrechnungsfaktorEK = .UmrechnungsfaktorEK

                _einzelpreis = .Einzelpreis
                _istEinzelpreisManuell = .IstEinzelpreisManuell
                _gesamtpreis = .Gesamtpreis
                _rabatt = .Rabatt
                _rabattbetrag = .Rabattbetrag

                _herkunftsLPKennung = .HerkunftsLPKennung
                _lagerplatzID = .LagerplatzID
                _sollbelegBelPosId = .SollbelegBelPosId

                _farbeID = .FarbeID
                _farbeIDHex = .FarbeIDHex
                _istErsatzartikel = .IstErsatzartikel

                _chargenpflicht = .Chargenpflicht
                _nachweispflicht = .Nachweispflicht

                _stuecklistenTyp = .StuecklistenTyp


                If Not onlyInfos Then
                    _mdeBelPosStID = .MdeBelPosStID
                End If
                _mengeFaktor = .MengeFaktor


                _status = .Status
                _ladungstraeger = .Ladungstraeger

                _memo = .Memo
                ' Goes through the Friend setter, so the change number also reaches the references
                ' and children.
                Me.AenderungsNummer = .AenderungsNummer

                .Errors.CopyTo(Me.Errors)

                ' Userproperties übernehmen
                For Each sourceAttribute In .UserProperties
                    If UserProperties.Contains(sourceAttribute.Name) Then
                        UserProperties.Item(sourceAttribute.Name).Value = sourceAttribute.Value
                    End If
                Next sourceAttribute

                ' Eigenschaften übernehmen
                Me.Eigenschaften.CopyValues(.Eigenschaften)

                ' A shallow copy ends here, without references or Stückliste.
                If Not deepCopy Then
                    Exit Sub
                End If

                ' Mengenreferenzen übernehmen
                If sourcePosition.MdePosReferenzen IsNot Nothing Then
                    ' Each source reference gets a fresh reference through addMdePositionReferenz,
                    ' which carries this position's keys, and is then copied recursively with the
                    ' same flags.
                    For i = 0 To sourcePosition.MdePosReferenzen.Count - 1

                        sourceMengenRef = sourcePosition.MdePosReferenzen(i)

                        targetMengenRef = addMdePositionReferenz()
                        targetMengenRef.CopyValues(sourceMengenRef, deepCopy, onlyInfos)

                    Next i
                End If


                ' The father is looked up by this position's MdeBelPosStID, which was copied above
                ' unless onlyInfos is set. Inserting into the father's Stückliste also removes
                ' this position from the document's top level.
                If sourcePosition.MdeBelPosStID > 0 Then '' Position gehört zu einer Stückliste: in die Stückliste des Vaterelements einfügen

                    Dim found As Boolean = False
                    Dim mbp As MdeBelegPosition

                    For Each mbp In Me.Parent.MdePositionenAll
                        '' Es wird nach dem Vaterelement gesucht.
                        If mbp.MdeBelPosId = MdeBelPosStID Then
                            found = True
                            If Not mbp.addMdePositionStuecklistenItem(Me) Then
                                Throw New ApplicationException("Stücklistenelement hinzufügen fehlgeschlagen")
                            End If
                            Exit For
                        End If

                    Next

                    ' A father id with no matching position in the document makes the copy fail,
                    ' and the Catch below logs the error.
                    If Not found Then
                        Throw New ApplicationException("Stücklistenelement hinzufügen fehlgeschlagen, da Vaterelement nicht vorhanden.")
                    End If

                End If


                'Stückliste übernehmen
                Stueckliste.Clear()
                ' Each source child becomes a new position of the document. Because deepCopy is
                ' passed on, each copy runs the father lookup above with its own copied
                ' MdeBelPosStID.
                For Each pos As MdeBelegPosition In sourcePosition.Stueckliste
                    Dim copyPos As MdeBelegPosition = Me.Parent.addPosition()
                    copyPos.CopyValues(pos, deepCopy, onlyInfos)
                Next

            End With
        Catch ex As Exception
            LogError(ex, Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Vergleicht das aktuelle Objekt mit dem angegebenen Objekt und gibt true zurück, falls diese in den
    ''' wichtigsten Eigenschaften übereinstimmen
    ''' </summary>
    ''' <param name="pos">Vergleichsobjekt</param>
    Public Function Equal(ByVal pos As MdeBelegPosition) As Boolean
        ' Compares the keys, article data, quantities, prices, places, user fields, Eigenschaften,
        ' references and Stückliste items, the last two by position in their lists. Nothing
        ' compares False. RowGuid, AenderungsNummer, Ladungstraeger, IstErsatzartikel and the unit
        ' names are not compared.
        Dim i As Integer
        Dim mengeSource, mengeTarget As MdePositionReferenz
        Dim stuecklistenItemsource, stuecklistenItemTarget As MdeBelegPosition

        Try
            If pos Is Nothing Then
                Exit Try
            End If
            If Object.ReferenceEquals(Me, pos) Then
                Equal = True
                Exit Try
            End If

            With pos

                Equal = _machineID = .MachineID
                Equal = Equal And Me.SessionId = .SessionId
                Equal = Equal And _mdeBelID = .MdeBelID
                Equal = Equal And _mdeBelPosId = .MdeBelPosId
                Equal = Equal And Me.PosIndex = .PosIndex
                Equal = Equal And _artikelnummer = .Artikelnummer
                Equal = Equal And _auspraegungID = .AuspraegungID
                Equal = Equal And _posType = .lPosType
                Equal = Equal And _eanNummer = .EANNummer
                Equal = Equal And _bezeichnung1 = .Bezeichnung1
                Equal = Equal And _bezeichnung2 = .Bezeichnung2
                Equal = Equal And _liefertermin = .Liefertermin

                Equal = Equal And _mdeErfassungBeginn = .MdeErfassungBeginn
                Equal = Equal And _mdeErfassungEnde = .MdeErfassungEnde
                Equal = Equal And decimal.Compare(_mdeErfassungDauer, .MdeErfassungDauer) = 0
                Equal = Equal And _mdeErfassungPauseBeginn = .MdeErfassungPauseBeginn
                Equal = Equal And _mdeErfassungPauseEnde = .MdeErfassungPauseEnde
                Equal = Equal And decimal.Compare(_mdeErfassungPauseDauer, .MdeErfassungPauseDauer) = 0

                Equal = Equal And _mengeArt = .MengeArt
                Equal = Equal And _menge = .Menge
                Equal = Equal And _mengeBasis = .MengeBasis
                Equal = Equal And _mengeBasisMin = .MengeBasisMin
                Equal = Equal And _mengeBasisMax = .MengeBasisMax
                Equal = Equal And _mengeVerarbeitet = .MengeVerarbeitet
                Equal = Equal And _mengeneinheit = .Mengeneinheit

                Equal = Equal And _umrechnungsfaktor = .Umrechnungsfaktor
                Equal = Equal And _dezimalstellen = .Dezimalstellen

                Equal = Equal And _einzelpreis = .Einzelpreis
                Equal = Equal And _istEinzelpreisManuell = .IstEinzelpreisManuell

                Equal = Equal And _gesamtpreis = .Gesamtpreis
                Equal = Equal And _rabatt = .Rabatt
                Equal = Equal And _rabattbetrag = .Rabattbetrag

                Equal = Equal And _herkunftsLPKennung = .HerkunftsLPKennung
                Equal = Equal And _lagerplatzID = .LagerplatzID
                Equal = Equal And _sollbelegBelPosId = .SollbelegBelPosId
                Equal = Equal And _farbeID = .FarbeID
                Equal = Equal And _farbeIDHex = .FarbeIDHex
                Equal = Equal And _chargenpflicht = .Chargenpflicht
                Equal = Equal And _nachweispflicht = .Nachweispflicht

                Equal = Equal And _stuecklistenTyp = .StuecklistenTyp

                Equal = Equal And _mdeBelPosStID = .MdeBelPosStID
                Equal = Equal And decimal.Compare(_mengeFaktor, .MengeFaktor) = 0

                Equal = Equal And _status = .Status
                Equal = Equal And _memo = .Memo

                Dim attrib As UserDefinedField

                For Each attrib In .UserProperties
                    Equal = Equal And _
                        ConversionHelper.ToString(Me.UserProperties.Item(attrib.Name).Value) = _
                        ConversionHelper.ToString(attrib.Value)
                Next attrib

                Equal = Equal And Eigenschaften.Equals(.Eigenschaften)
            End With

            'Mengen
            Equal = Equal And Me.MdePosReferenzen.Count = pos.MdePosReferenzen.Count
            If Not Equal Then
                Exit Try
            End If
            For i = 0 To pos.MdePosReferenzen.Count - 1

                mengeSource = pos.MdePosReferenzen.Item(i)
                mengeTarget = Me.MdePosReferenzen.Item(i)

                Equal = Equal And mengeTarget.Equal(mengeSource)

            Next

            'Stückliste
            Equal = Equal And Stueckliste.Count = pos.Stueckliste.Count
            If Not Equal Then
                Exit Try
            End If
            For i = 0 To pos.Stueckliste.Count - 1

                stuecklistenItemsource = pos.Stueckliste.Item(i)
                stuecklistenItemTarget = Stueckliste.Item(i)

                Equal = Equal And stuecklistenItemTarget.Equal(stuecklistenItemsource)

            Next
        Catch ex As Exception
            LogError(ex, Errors)
            Equal = False
        End Try
    End Function

    ''' <summary>
    ''' Compares a fixed set of article, date, price, place and unit fields, and stops at the first
    ''' difference. Quantities, user fields and the Stückliste contents are compared only when their
    ''' flags are set. The StuecklistenTyp is compared in every case that gets past the fixed
    ''' fields.
    ''' </summary>
    Public Overloads Shared Function Equals(ByVal mdePos As MdeBelegPosition, _
                                            ByVal mdePos2 As MdeBelegPosition, _
                                            ByVal mitMengen As Boolean, _
                                            ByVal mitStuecklisten As Boolean, _
                                            ByVal mitUserProperties As Boolean) As Boolean
        If mdePos Is mdePos2 Then
            Return True
        ElseIf mdePos.lPosType <> mdePos2.lPosType Then
            Return False
        ElseIf mdePos.Artikelnummer <> mdePos2.Artikelnummer Then
            Return False
        ElseIf mdePos.EANNummer <> mdePos2.EANNummer Then
            Return False
        ElseIf mdePos.Bezeichnung1 <> mdePos2.Bezeichnung1 Then
            Return False
        ElseIf mdePos.Bezeichnung2 <> mdePos2.Bezeichnung2 Then
            Return False

        ElseIf mdePos.Liefertermin <> mdePos2.Liefertermin Then
            Return False
        ElseIf mdePos.Einzelpreis <> mdePos2.Einzelpreis Then
            Return False

        ElseIf mdePos.MdeErfassungBeginn <> mdePos2.MdeErfassungBeginn Then
            Return False
        ElseIf mdePos.MdeErfassungEnde <> mdePos2.MdeErfassungEnde Then
            Return False
        ElseIf mdePos.MdeErfassungDauer <> mdePos2.MdeErfassungDauer Then
            Return False
        ElseIf mdePos.MdeErfassungPauseBeginn <> mdePos2.MdeErfassungPauseBeginn Then
            Return False
        ElseIf mdePos.MdeErfassungPauseEnde <> mdePos2.MdeErfassungPauseEnde Then
            Return False
        ElseIf mdePos.MdeErfassungPauseDauer <> mdePos2.MdeErfassungPauseDauer Then
            Return False
        ElseIf mdePos.LagerplatzID <> mdePos2.LagerplatzID Then
            Return False

        ElseIf mdePos.HerkunftsLPKennung <> mdePos2.HerkunftsLPKennung Then
            Return False
        ElseIf mdePos.FarbeID <> mdePos2.FarbeID Then
            Return False
        ElseIf mdePos.FarbeIDHex <> mdePos2.FarbeIDHex Then
            Return False
        ElseIf mdePos.Status <> mdePos2.Status Then
            Return False
        ElseIf mdePos.Chargenpflicht <> mdePos2.Chargenpflicht Then
            Return False
        ElseIf mdePos.Nachweispflicht <> mdePos2.Nachweispflicht Then
            Return False

        ElseIf mdePos.MengeArt <> mdePos2.MengeArt Then
            Return False
        ElseIf mdePos.Mengeneinheit <> mdePos2.Mengeneinheit Then
            Return False
        ElseIf mdePos.Umrechnungsfaktor <> mdePos2.Umrechnungsfaktor Then
            Return False
        ElseIf mdePos.Dezimalstellen <> mdePos2.Dezimalstellen Then
            Return False
        Else
            ' Only MengeBasis and Menge are compared; the minimum, maximum and processed
            ' quantities are not.
            If mitMengen Then
                If mdePos.MengeBasis <> mdePos2.MengeBasis Then
                    Return False
                End If
                If mdePos.Menge <> mdePos2.Menge Then
                    Return False
                End If
            End If

            If mitUserProperties Then
                ' Field counts must match. Values are then compared by name, as strings produced
                ' by ConversionHelper.ToString.
                If mdePos.UserProperties.Count <> mdePos2.UserProperties.Count Then
                    Return False
                End If
                For Each userProp As UserDefinedField In mdePos.UserProperties
                    If ConversionHelper.ToString(mdePos.UserProperties(userProp.Name).Value) <> _
                       ConversionHelper.ToString(mdePos2.UserProperties(userProp.Name).Value) Then
                        Return False
                    End If
                Next
            End If

            If mdePos.StuecklistenTyp <> mdePos2.StuecklistenTyp Then
                Return False
            Else
                If mitStuecklisten Then
                    If mdePos.MengeFaktor <> mdePos2.MengeFaktor Then
                        Return False
                    End If
                    If mdePos.Stueckliste.Count <> mdePos2.Stueckliste.Count Then
                        Return False
                    End If
                    ' Children are compared pairwise by index, with the same three flags passed
                    ' on.
                    For i As Integer = 0 To mdePos.Stueckliste.Count - 1
                        Dim st1 As MdeBelegPosition = mdePos.Stueckliste.Item(i)
                        Dim st2 As MdeBelegPosition = mdePos2.Stueckliste.Item(i)
                        If Not MdeBelegPosition.Equals(st1, st2, mitMengen, mitStuecklisten, mitUserProperties) Then
                            Return False
                        End If
                    Next
                End If
                Return True

            End If
        End If
    End Function

    ''' <summary>
    ''' Setzt den Vater des Objekts; für Containment relationships sollte dann direkt add() der 
    ''' Collection-Eigenschaft aufgerufen werden. Diese Methode sollte nur bei Lesen der Objekte
    ''' benutzt werden um das Beziehungsgefüge herzustellen
    ''' </summary>
    ''' <param name="parent">Vater des aktuellen Objektes</param>
    Public Sub SetParentMdeBeleg(ByVal parent As MdeBeleg)
        ' Goes through the Parent setter, so the position is marked dirty.
        Me.Parent = parent
    End Sub

    ''' <summary>
    ''' Gibt die Menge der Belegposition in der gewünschten Mengeneinheit zurück;
    ''' dabei erfolgt gg. Umrechnung der in Basiseinheit erfassten Menge
    ''' nur bei Artikel aufrufen.
    ''' </summary>
    ''' <param name="mengenArt">Mengenart (Basis, Lager, Vertrieb)</param>
    ''' <returns>Umgerechnete Menge</returns>
    Public Function GetMenge(ByVal mengenArt As Renlarex.OfficeLine.Engine.ArtikelMengenart) As Decimal

        ' Converts the stored MengeBasis into the requested unit. Unlike ConvertBasisMenge, the
        ' Verkauf case here does not check the document type; for EK documents
        ' InitMengenumrechnungen may already have copied the supplier's EK factor into the VK
        ' fields. An unknown kind returns 0.
        Dim umgerechneteMenge As Decimal

        If Not _mengenumrechnungInited Then
            InitMengenumrechnungen()
        End If
        Select Case mengenArt
            Case ArtikelMengenart.ArtikelMengenartBasis

                umgerechneteMenge = MengeBasis

            Case ArtikelMengenart.ArtikelMengenartLager

                ' Transform receives False for the basis-to-unit direction here, and True in
                ' ConvertToBasisMenge for the reverse direction.
                umgerechneteMenge = ArtikelMengen.Transform(MengeBasis, _umrechnungsfaktorLME, False, _dezimalstellenLager)

            Case ArtikelMengenart.ArtikelMengenartVerkauf

                umgerechneteMenge = ArtikelMengen.Transform(MengeBasis, _umrechnungsfaktorVK, False, _dezimalstellenVK)

            Case ArtikelMengenart.ArtikelMengenartVerpackungVK

                ' As in ConvertBasisMenge, the packaging quantity uses the product of the VK
                ' and VPVK factors.
                umgerechneteMenge = ArtikelMengen.Transform(MengeBasis, _umrechnungsfaktorVK * _umrechnungsfaktorVPVK, False, _dezimalstellenVK)

            Case Else

        End Select
        Return umgerechneteMenge
    End Function

    ''' <summary> 
    ''' Erstellt ein LagerPositionsobjekt aus der aktuellen Position
    ''' </summary>
    Public Function ToLagerPos() As LagerPosition
        ' Builds a stock position from this line: the place (falling back to the origin place when
        ' LagerplatzID is 0), the quantities, the batch entries merged over all references, and
        ' the serial numbers.
        Dim lagerPos As LagerPosition = Nothing
        Dim chargenEintrag As ChargenEintrag = Nothing
        Dim mdePosRefChargen As MdePositionRefCh = Nothing
        Dim idx As Integer
        Dim idxSN As Integer
        Dim foundCharge As Boolean = False

        lagerPos = New LagerPosition
        lagerPos.ChargenCollection = New ChargenEintragCollection
        lagerPos.SeriennummernEintraege = New SeriennummernEintragCollection
        lagerPos.PlatzHandle = Me.LagerplatzID
        If lagerPos.PlatzHandle = 0 Then
            lagerPos.PlatzHandle = Me.HerkunftsLPKennung
        End If

        lagerPos.MengeBasis = Me.MengeBasis
        lagerPos.Menge = Me.Menge

        For Each mdeMengen As MdePositionReferenz In Me.MdePosReferenzen
            For idx = 0 To mdeMengen.MdePosRefChargen.Count - 1
                mdePosRefChargen = mdeMengen.MdePosRefChargen.Item(idx)
                'Argument: die Abfrage, ob Charge vorhanden ist, verhindert Mehrfacheinträge z.B. wenn ein und dieselbe Charge mehrfach abgebucht wird
                foundCharge = False

                ' Batches with the same Charge are summed: "A" 2 and "A" 3 from two references
                ' plus "B" 1 give the entries A 5 and B 1.
                For Each chrg As ChargenEintrag In lagerPos.ChargenCollection
                    If chrg.Charge = mdePosRefChargen.Charge Then
                        foundCharge = True
                        chargenEintrag = chrg
                        Exit For
                    End If
                Next


                If Not foundCharge Or chargenEintrag Is Nothing Then
                    chargenEintrag = New ChargenEintrag
                    chargenEintrag.Charge = mdePosRefChargen.Charge
                    chargenEintrag.Menge = mdePosRefChargen.Menge

                    lagerPos.ChargenCollection.Add(chargenEintrag)
                Else
                    chargenEintrag.Menge += mdePosRefChargen.Menge
                End If
            Next idx

            ' Seriennummern übernehmen
            For idxSN = 0 To mdeMengen.MdePosRefSeriennummern.Count - 1
                ' Serial numbers are appended as they come, without merging duplicates.
                lagerPos.SeriennummernEintraege.Add(mdeMengen.MdePosRefSeriennummern.Item(idxSN).ToSeriennummernEintrag())
            Next idxSN
        Next

        Return lagerPos
    End Function


    ''' <summary>
    ''' Uses ToLagerPos only for the batch and serial collections. PlatzHandle is taken straight
    ''' from LagerplatzID, and Menge is not set.
    ''' </summary>
    Public Function ToLagerPositionWithArtikelnummer() As LagerPositionWithArtikel

        ToLagerPositionWithArtikelnummer = New LagerPositionWithArtikel
        Dim lPos As LagerPosition = Nothing
        lPos = Me.ToLagerPos


        ToLagerPositionWithArtikelnummer.PlatzHandle = Me.LagerplatzID
        ToLagerPositionWithArtikelnummer.MengeBasis = Me.MengeBasis
        ToLagerPositionWithArtikelnummer.ChargenCollection = lPos.ChargenCollection
        ToLagerPositionWithArtikelnummer.SeriennummernEintraege = lPos.SeriennummernEintraege
        ToLagerPositionWithArtikelnummer.Artikelnummer = Me.Artikelnummer
        ToLagerPositionWithArtikelnummer.AuspraegungId = Me.AuspraegungID
        lPos = Nothing
    End Function

    ''' <summary>
    ''' Anzahl der Paletten der Belegposition
    ''' </summary>
    Public Function CountPaletten() As Integer

        ' Reads the field rather than the property, so counting does not create an empty reference
        ' collection. Two references with 3 and 1 pallet entries give 4.
        If _mdePosReferenzen Is Nothing Then
            Return 0
        End If

        Dim p As Integer = 0
        For Each r As MdePositionReferenz In _mdePosReferenzen
            For Each pal As MdePositionRefPal In r.MdePosRefPaletten
                p += 1
            Next
        Next

        Return p
    End Function

#Region "Artikel-Methoden"

    Public ReadOnly Property ArtikelHelper() As ArtikelHelperOL
        Get
            ' Created once from the current article number and variant and the Errors object, then
            ' returned unchanged.
            If _artikelHelper Is Nothing Then
                _artikelHelper = New ArtikelHelperOL(_man, _artikelnummer, _auspraegungID, Errors)
            End If
            Return _artikelHelper
        End Get
    End Property

    ''' <summary>
    ''' Stores the quantity kind with its unit, factor and decimals (the unit data as ConvertBasisMenge uses them).
    ''' </summary>
    Private Sub SetMengeArt(ByVal mengenArt As ArtikelMengenart)
        ' The kind is stored first. The lazy load may call back into this method once its flag is
        ' set, and the flag check stops that call from loading again.
        _mengeArt = CShort(mengenArt)
        If Not _mengenumrechnungInited Then InitMengenumrechnungen()
        Select Case mengenArt
            Case ArtikelMengenart.ArtikelMengenartBasis
                _mengeneinheit = _mengeBasisEinheit : _umrechnungsfaktor = 1D : _dezimalstellen = _dezimalstellenBasis
            Case ArtikelMengenart.ArtikelMengenartLager
                _mengeneinheit = _mengeLagerEinheit : _umrechnungsfaktor = _umrechnungsfaktorLME : _dezimalstellen = _dezimalstellenLager
            Case ArtikelMengenart.ArtikelMengenartVerkauf
                ' Reads Parent.MdeBelegKennzeichen, so Parent must be set for this kind. EK
                ' documents get the EK unit, factor and decimals.
                If MdeBelegarten.MdeBelegartIstEK(_man, Parent.MdeBelegKennzeichen) Then
                    _mengeneinheit = _mengeEKEinheit : _umrechnungsfaktor = _umrechnungsfaktorEK : _dezimalstellen = _dezimalstellenEK
                Else
                    _mengeneinheit = _mengeVKEinheit : _umrechnungsfaktor = _umrechnungsfaktorVK : _dezimalstellen = _dezimalstellenVK
                End If
            Case ArtikelMengenart.ArtikelMengenartVerpackungVK
                ' The packaging factor is the product of the VK and VPVK factors: 6 and 4 give 24.
                ' The VK decimals are reused.
                _mengeneinheit = _mengeVPEinheit : _umrechnungsfaktor = _umrechnungsfaktorVK * _umrechnungsfaktorVPVK : _dezimalstellen = _dezimalstellenVK
        End Select
    End Sub

    ''' <summary>
    ''' Mengen in Basiseinheit umrechnen
    ''' </summary>
    ''' <param name="MengeBasis"></param>
    ''' <param name="mengenArt"></param>
    Public Function ConvertBasisMenge(ByVal MengeBasis As Decimal, ByVal mengenArt As ArtikelMengenart) As Decimal

        ' Converts the quantity passed in, not the stored one. The Verkauf case picks the EK or VK
        ' factor from the parent document's type.
        Dim umgerechneteMenge As Decimal

        If Not _mengenumrechnungInited Then
            InitMengenumrechnungen()
        End If
        Select Case mengenArt
            Case ArtikelMengenart.ArtikelMengenartBasis

                umgerechneteMenge = MengeBasis

            Case ArtikelMengenart.ArtikelMengenartLager

                umgerechneteMenge = ArtikelMengen.Transform(MengeBasis, _umrechnungsfaktorLME, False, _dezimalstellenLager)

            Case ArtikelMengenart.ArtikelMengenartVerkauf

                If MdeBelegarten.MdeBelegartIstEK(_man, Parent.MdeBelegKennzeichen) Then
                    umgerechneteMenge = ArtikelMengen.Transform(MengeBasis, _umrechnungsfaktorEK, False, _dezimalstellenEK)
                Else
                    umgerechneteMenge = ArtikelMengen.Transform(MengeBasis, _umrechnungsfaktorVK, False, _dezimalstellenVK)
                End If

            Case ArtikelMengenart.ArtikelMengenartVerpackungVK

                umgerechneteMenge = ArtikelMengen.Transform(MengeBasis, _umrechnungsfaktorVK * _umrechnungsfaktorVPVK, False, _dezimalstellenVK)

            Case Else

        End Select
        Return umgerechneteMenge
    End Function

    ''' <summary>
    ''' Menge in Basiseinheit
    ''' </summary>
    ''' <param name="Menge"></param>
    ''' <param name="mengenArt"></param>
    Public Function ConvertToBasisMenge(ByVal Menge As Decimal, ByVal mengenArt As ArtikelMengenart) As Decimal

        ' Converts from the given kind back to basis units. Every result is rounded with the basis
        ' decimal count, whichever unit it started from.
        Dim umgerechneteMenge As Decimal

        If Not _mengenumrechnungInited Then
            InitMengenumrechnungen()
        End If

        Select Case mengenArt
            Case ArtikelMengenart.ArtikelMengenartBasis

                umgerechneteMenge = Menge

            Case ArtikelMengenart.ArtikelMengenartLager

                umgerechneteMenge = ArtikelMengen.Transform(Menge, _umrechnungsfaktorLME, True, _dezimalstellenBasis)

            Case ArtikelMengenart.ArtikelMengenartVerkauf

                If MdeBelegarten.MdeBelegartIstEK(_man, Parent.MdeBelegKennzeichen) Then
                    umgerechneteMenge = ArtikelMengen.Transform(Menge, _umrechnungsfaktorEK, True, _dezimalstellenBasis)
                Else
                    umgerechneteMenge = ArtikelMengen.Transform(Menge, _umrechnungsfaktorVK, True, _dezimalstellenBasis)
                End If

            Case ArtikelMengenart.ArtikelMengenartVerpackungVK

                umgerechneteMenge = ArtikelMengen.Transform(Menge, _umrechnungsfaktorVK * _umrechnungsfaktorVPVK, True, _dezimalstellenBasis)

            Case Else

        End Select
        Return umgerechneteMenge

    End Function

    ''' <summary>
    ''' Initialisiert die artikelspezifischen Daten der Position aus einem Datensaz mit Aritkeldaten.
    ''' Es wird apgenommen, dass das Objekt Artikel- oder Lieferanten-Bezug hat
    ''' </summary>
    ''' <param name="rsData"></param>
    Private Sub ReadArtikelData(ByVal rsData As IGenericRecordset)

        ' The article number and variant are written directly, while the names, unit, obligations
        ' and EAN go through their setters, so the 50-character cut and the dirty flag apply.
        Try
            If Not (rsData.EOF Or rsData.BOF) Then

                _artikelnummer = ConversionHelper.ToString(rsData("Artikelnummer"))
                _auspraegungID = ConversionHelper.ToInt32(rsData("AuspraegungID"))
                Bezeichnung1 = ConversionHelper.ToString(rsData("Bezeichnung1"))
                Bezeichnung2 = ConversionHelper.ToString(rsData("Bezeichnung2"))
                Mengeneinheit = ConversionHelper.ToString(rsData("Basismengeneinheit"))
                Nachweispflicht = ConversionHelper.ToInt16(rsData("Nachweispflicht"))
                Chargenpflicht = ConversionHelper.ToInt16(rsData("Chargenpflicht"))

                EANNummer = ConversionHelper.ToString(rsData("EANNummer"))

                ' The color columns are read inside their own empty Catch blocks, so an error
                ' while reading them does not stop the rest of the row from loading.
                Try
                    FarbeID = ConversionHelper.ToInt32(rsData("USER_FarbeID"))
                Catch ex As Exception

                End Try

                Try
                    FarbeIDHex = ConversionHelper.ToString(rsData("USER_FarbeIDHex"))
                Catch ex As Exception

                End Try
            Else
                ' Without a current row, only the EAN is cleared.
                EANNummer = String.Empty
            End If
        Catch ex As Exception
            LogError(ex, Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Initialisiert die Mengenumrechnungsfaktoren.
    ''' </summary>
    Friend Sub InitMengenumrechnungen()
        ' Loads the units, factors and decimals of the article with a parameterized query. For EK
        ' documents with a receiver set, it lets the supplier's entry override the EK and VK
        ' values. Exceptions are rethrown instead of logged.
        Dim sb As New StringBuilder
        Dim isInited As Boolean = False

        Try
            ' With an empty article number no query runs; only the zero-to-one factor fallback
            ' below is applied, and the flag stays False.
            If Not String.IsNullOrWhiteSpace(_artikelnummer) Then
                sb.Append("SELECT * FROM ELBELORArtikel WITH (ReadUncommitted)")
                sb.Append(" WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer")
                Dim cmd As IGenericCommand = _man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), True)
                cmd.AppendInParameter("Mandant", GetType(Short), _man.Id)
                cmd.AppendInParameter("Artikelnummer", GetType(String), _artikelnummer)

                Using rsCrit As IGenericReader = cmd.ExecuteReader()
                    If rsCrit.Read() Then
                        _dezimalstellenBasis = rsCrit.GetInt16("DezimalstellenBasis")

                        _umrechnungsfaktorLME = rsCrit.GetDecimal("UmrechnungsfaktorLME")
                        _dezimalstellenLager = rsCrit.GetInt16("DezimalstellenLager")

                        _umrechnungsfaktorVK = rsCrit.GetDecimal("UmrechnungsfaktorVK")
                        _dezimalstellenVK = rsCrit.GetInt16("DezimalstellenVK")

                        _umrechnungsfaktorVPVK = rsCrit.GetDecimal("UmrechnungsfaktorVPVK")

                        _mengeBasisEinheit = rsCrit.GetString("Basismengeneinheit")
                        _mengeLagerEinheit = rsCrit.GetString("Lagermengeneinheit")
                        _mengeVKEinheit = rsCrit.GetString("Verkaufsmengeneinheit")
                        _mengeVPEinheit = rsCrit.GetString("VerpackungseinheitVK")

                        ' The EK values default to the basis unit with factor 1 until a supplier
                        ' entry replaces them.
                        _mengeEKEinheit = _mengeBasisEinheit
                        _dezimalstellenEK = _dezimalstellenBasis
                        _umrechnungsfaktorEK = 1D
                        isInited = True
                    End If
                End Using

                'EK-bezogene Mengen müssen vom Lieferanteneintrag abgeholt werden
                If Parent IsNot Nothing Then

                    ' Parent.Empfaenger is used as the supplier key, and the supplier lookup runs
                    ' only when it is filled.
                    If Not String.IsNullOrEmpty(Parent.Empfaenger) Then ' Nur bearbeiten, wenn es sich um einen EK Beleg handelt

                        If MdeBelegarten.MdeBelegartIstEK(_man, Parent.MdeBelegKennzeichen) Then

                            sb = New StringBuilder
                            sb.Append("SELECT UmrechnungsfaktorEK, DezimalstellenEK, Einkaufsmengeneinheit, UmrechnungsfaktorVPEK")
                            sb.Append(" FROM ELBELORArtikelLieferant WITH (ReadUncommitted)")
                            sb.Append(" WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID AND Lieferant = @Lieferant")
                            cmd = _man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), True)

                            cmd.AppendInParameter("Mandant", GetType(Short), _man.Id)
                            cmd.AppendInParameter("Artikelnummer", GetType(String), _artikelnummer)
                            cmd.AppendInParameter("AuspraegungID", GetType(Integer), _auspraegungID)
                            cmd.AppendInParameter("Lieferant", GetType(String), Parent.Empfaenger)

                            Using rsCrit As IGenericReader = cmd.ExecuteReader()
                                If rsCrit.Read() Then
                                    '' Einkauf mengen umrechnung nur übernehmen, wenn auch in den Einkaufdaten die Einheit gesetzt ist.
                                    If rsCrit.GetString("Einkaufsmengeneinheit") <> String.Empty Then
                                        _mengeEKEinheit = rsCrit.GetString("Einkaufsmengeneinheit")

                                        _mengeVKEinheit = _mengeEKEinheit
                                        _dezimalstellenEK = rsCrit.GetInt16("DezimalstellenEK")
                                        _dezimalstellenVK = _dezimalstellenEK
                                        _umrechnungsfaktorEK = rsCrit.GetDecimal("UmrechnungsfaktorEK")
                                        _umrechnungsfaktorVK = _umrechnungsfaktorEK
                                        Dim umrechnungsfaktorVPEK As Decimal
                                        umrechnungsfaktorVPEK = rsCrit.GetDecimal("UmrechnungsfaktorVPEK")

                                    End If
                                End If
                            End Using
                        End If

                    End If

                End If

            End If

            ' A factor of 0 from the database is treated as 1, so conversions never multiply or
            ' divide by zero.
            If _umrechnungsfaktorLME = 0D Then
                _umrechnungsfaktorLME = 1D
            End If
            If _umrechnungsfaktorVK = 0D Then
                _umrechnungsfaktorVK = 1D
            End If
            If _umrechnungsfaktorVPVK = 0D Then
                _umrechnungsfaktorVPVK = 1D
            End If
            If _umrechnungsfaktorEK = 0D Then
                _umrechnungsfaktorEK = 1D
            End If

            ' The flag is set before SetMengeArt runs. SetMengeArt therefore sees the loaded
            ' values and does not start another load.
            If isInited Then
                _mengenumrechnungInited = True
                SetMengeArt(CType(_mengeArt, ArtikelMengenart))
            End If

        Catch ex As Exception

            Throw
        End Try
    End Sub

#End Region

#End Region

#Region "IDisposable Support"

    ''' <summary>
    ''' Interne Objekte dispose
    ''' </summary>
    Private Sub DisposeObjects()
        ' Releases the owned objects: references and children are disposed recursively, user
        ' fields and errors are emptied, and Eigenschaften is disposed. The Mandant and parent
        ' links are dropped, so the object can no longer reach the database afterwards.
        _man = Nothing
        _parent = Nothing

        If _mdePosReferenzen IsNot Nothing Then
            Dim mdeRes As MdePositionReferenz
            For Each mdeRes In _mdePosReferenzen
                mdeRes.Dispose()
            Next
            _mdePosReferenzen = Nothing
        End If

        If _mcolUserProperties IsNot Nothing Then
            _mcolUserProperties.Clear()
            _mcolUserProperties = Nothing
        End If

        If _errors IsNot Nothing Then
            _errors.Clear()
            _errors = Nothing
        End If

        If _stueckliste IsNot Nothing Then
            For Each pos As MdeBelegPosition In _stueckliste
                pos.Dispose()
            Next
            _stueckliste.Clear()
            _stueckliste = Nothing
        End If

        If _eigenschaften IsNot Nothing Then
            _eigenschaften.Dispose()
            _eigenschaften = Nothing
        End If

        If _artikelHelper IsNot Nothing Then
            _artikelHelper = Nothing
        End If

    End Sub

    ''' <summary>
    ''' The class defines no finalizer, so only a call with disposing True does any work.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            DisposeObjects()
        End If
    End Sub

#Region " IDisposable Support "
    ''' <summary>
    ''' The usual public Dispose entry point; GC.SuppressFinalize follows the standard pattern.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region
End Class
