' Holds one MDE position reference row, with its child lot, serial-number and pallet references,
' and turns it into stock positions and production feedback objects. Each key setter stores only a
' changed value, marks the object dirty and copies the value to every child, so children stay
' keyed to this reference. Call Initialize with the client (Mandant) first, because creating
' children, Delete, Save and the feedback builders all use it. Errors collect in a per-object
' state info chained to the parent position's errors. Most methods log exceptions there and return
' Nothing or False instead of throwing.
Imports System.Text
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi
Imports Renlarex.OfficeLine.Wawi.Tools
Imports belnetor.OfficeLine.Integration.Tools
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine
Imports Renlarex.OfficeLine.Shared

''' <summary>
''' Implements IDisposable so that an owner can detach the parent and release child references and
''' error state through DisposeObjects.
''' </summary>
Public Class MdePositionReferenz
    Implements IDisposable

#Region "Variablen / Eigenschaften"
    Private Const _modulname As String = "MdePositionReferenz"
    ''' <summary>
    ''' Set only by Initialize. Delete and the feedback builders dereference it directly, and the
    ''' Add methods hand it to each new child, so Initialize has to run before any of them.
    ''' </summary>
    Private _man As Renlarex.OfficeLine.Engine.Mandant

    ' übergeordnetes Objekt
    Private _parent As MdeBelegPosition

#Region "MDE Positionsreferenz-Daten"
    ' eindeutiger Schlüssel
    Private _machineId As String = String.Empty ' Integralbestandteil Primärschlüssel
    Private _sessionId As Integer ' Integralbestandteil Primärschlüssel
    ''' <summary>
    ''' A Long, unlike the other key ids, which is why ReadKeys reads it with GetInt64.
    ''' </summary>
    Private _mdeBelId As Long
    ''' <summary>
    ''' Change number. ReadKeys reads it only in archive mode, and Save assigns it only in archive
    ''' mode.
    ''' </summary>
    Private _aenderungsNummer As Integer

    ' eindeutiger Schlüssel
    Private _mdeBelPosId As Integer
    Private _referenzTyp As String = String.Empty
    Private _referenznummer As String = String.Empty
    Private _referenzBelId As Integer
    ''' <summary>
    ''' The setters of this field and the next three (address number, shipping mode, delivery terms)
    ''' mark the object dirty on every assignment, even when the value is unchanged. All other value
    ''' setters first compare with the stored value.
    ''' </summary>
    Private _referenzA0Empfaenger As String = String.Empty
    Private _referenzA1AdressNr As Integer
    Private _versandart As String = String.Empty
    Private _lieferbedingung As String = String.Empty

    ' eindeutiger Schlüssel
    Private _referenzBelPosId As Integer
    ' eindeutiger Schlüssel
    Private _referenzBelPosStId As Integer
    ''' <summary>
    ''' The feedback builders convert MengeBasis to the storage unit through
    ''' Parent.ConvertBasisMenge. ToLagerPos copies both Menge and MengeBasis unchanged.
    ''' </summary>
    Private _menge As Decimal
    Private _mengeBasis As Decimal
    Private _mengeVerarbeitet As Decimal
    Private _mengeBasisGescannt As Decimal
    Private _kostenstelle As String = String.Empty
    Private _kostentraeger As String = String.Empty
    Private _vorPosId As Integer
    Private _liefertermin As DateTime
    ''' <summary>
    ''' These three collections stay Nothing until their read-only properties create them on first
    ''' read. CountPaletten and DisposeObjects check the fields directly so that they never create
    ''' empty collections.
    ''' </summary>
    Private _mdePosRefChargen As MdePosRefChargen
    Private _mdePosRefSeriennummern As MdePosRefSNummern
    Private _mdePosRefPaletten As MdePosRefPaletten

    Private _istVerarbeitet As Boolean
    ''' <summary>
    ''' CopyValues copies these ELBELOR fields, Equal compares them and Clear resets them.
    ''' </summary>
    Private _belegnummerElbelor As String = String.Empty
    Private _belIdElbelor As Integer
    Private _belPosIdElbelor As Integer
#End Region

    ''' <summary>
    ''' Created on first read of Errors and chained to the parent position's errors at that moment.
    ''' </summary>
    Private _errors As MDEApplicationStateInfo ' Fehler
    ' entspricht Guid in Datenbank
    Private _rowGuid As String = String.Empty
    ''' <summary>
    ''' Raised by nearly every setter and by ClearFehler. It is lowered only when Dirty is set to
    ''' False or Clear runs.
    ''' </summary>
    Private _dirty As Boolean
    ''' <summary>
    ''' Fixed the first time CollectionKey is read while it is empty.
    ''' </summary>
    Private _collectionKey As String

    ' Rueckmeldung
    Private _mdePosRefRmCol As MdeRueckMeldung
    Private _type As Short ' reserviert für verschiedene Typen von PosReferenzen

#Region "Zwischenzustand für Verarbeitung"
    ''' <summary>
    ''' Intermediate processing state reachable only through the Friend ZielKomPalette property.
    ''' Clear, CopyValues and Equal leave it untouched.
    ''' </summary>
    Private _zielKomPalette As Integration.Paletten.IPalette
#End Region

    '#### Zielobjekte von PosRef nach Integration.

    Public Property ParametersBag As New Renlarex.OfficeLine.Shared.ParameterBag
    Public Property ZielBelegPosition As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition
    Public Property ZielLagerbuchung As Renlarex.OfficeLine.Wawi.LagerEngine.LagerplatzBuchung
    Public Property ZielPpsRueckmeldung As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung

#End Region

#Region "Eigenschaften"
    Friend Property ZielKomPalette As Integration.Paletten.IPalette
        Get
            Return _zielKomPalette
        End Get
        Set(value As Integration.Paletten.IPalette)
            _zielKomPalette = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning a parent marks the object dirty every time, even when the same parent is set
    ''' again. Errors links to the parent's errors only if Errors has not yet been read.
    ''' </summary>
    Public Property Parent As MdeBelegPosition
        Set(p As MdeBelegPosition)
            _parent = p
            _dirty = True
        End Set
        Get
            Return _parent
        End Get
    End Property


    ''' <summary>
    ''' When empty, the key is taken from ToString and stored, e.g. "M1:5:2:17:0". Later changes to
    ''' the key fields do not change a key that has already been read.
    ''' </summary>
    Public Property CollectionKey As String
        Set(p As String)
            _collectionKey = p
        End Set
        Get
            If String.IsNullOrEmpty(_collectionKey) Then _collectionKey = ToString()
            Return _collectionKey
        End Get
    End Property


    ''' <summary>
    ''' Only a changed value is stored. It is then written into every lot, serial and pallet child.
    ''' Reading the collection properties in the loops creates them if they are still Nothing.
    ''' </summary>
    Public Property MachineID As String
        Set(value As String)
            If (Not Equals(value, _machineId)) Then
                _dirty = True
                _machineId = value
                For Each chargenPosRef In Me.MdePosRefChargen
                    chargenPosRef.MachineID = value
                Next

                For Each snPosRef In MdePosRefSeriennummern
                    snPosRef.MachineID = value
                Next

                For Each palPosRef In Me.MdePosRefPaletten
                    palPosRef.MachineID = value
                Next
            End If
        End Set
        Get
            Return _machineId
        End Get
    End Property

    Public Property SessionId As Integer
        Set(value As Integer)
            ' Object.Equals compares the boxed integers by value, so assigning the current session
            ' id again changes nothing and leaves the children untouched.
            If (Not Equals(value, _sessionId)) Then
                _dirty = True
                _sessionId = value

                For Each chargenPosRef In Me.MdePosRefChargen
                    chargenPosRef.sessionId = value
                Next

                For Each snPosRef In MdePosRefSeriennummern
                    snPosRef.sessionId = value
                Next

                For Each palPosRef In Me.MdePosRefPaletten
                    palPosRef.sessionId = value
                Next
            End If
        End Set
        Get
            Return _sessionId
        End Get
    End Property

    Public Property MdeBelID As Long
        Set(value As Long)
            ' Propagated to all children like the other key parts.
            If (Not Equals(value, _mdeBelId)) Then
                _dirty = True
                _mdeBelId = value

                For Each chargenPosRef In Me.MdePosRefChargen
                    chargenPosRef.MdeBelID = value
                Next

                For Each snPosRef In MdePosRefSeriennummern
                    snPosRef.MdeBelID = value
                Next

                For Each palPosRef In Me.MdePosRefPaletten
                    palPosRef.MdeBelID = value
                Next
            End If
        End Set
        Get
            Return _mdeBelId
        End Get
    End Property

    Public Property MdeBelPosId As Integer
        Set(value As Integer)
            ' Same cascade as the other key setters: this object is marked dirty and every child
            ' receives the new position id.
            If (Not Equals(value, _mdeBelPosId)) Then
                _dirty = True
                _mdeBelPosId = value
                For Each chargenPosRef In Me.MdePosRefChargen
                    chargenPosRef.MdeBelPosId = value
                Next

                For Each snPosRef In MdePosRefSeriennummern
                    snPosRef.MdeBelPosId = value
                Next

                For Each palPosRef In Me.MdePosRefPaletten
                    palPosRef.MdeBelPosId = value
                Next
            End If
        End Set
        Get
            Return _mdeBelPosId
        End Get
    End Property

    ''' <summary>
    ''' False cascades to every child, so the whole tree is marked clean at once. True marks only
    ''' this object and leaves the children's flags as they are.
    ''' </summary>
    Public Property Dirty As Boolean
        Set(value As Boolean)
            If Not value Then
                For Each chargenPosRef In Me.MdePosRefChargen
                    chargenPosRef.Dirty = value
                Next

                For Each snPosRef In MdePosRefSeriennummern
                    snPosRef.Dirty = value
                Next

                For Each palPosRef In Me.MdePosRefPaletten
                    palPosRef.Dirty = value
                Next
            End If
            _dirty = value
        End Set
        Get
            Return _dirty
        End Get
    End Property

    ''' <summary>
    ''' The setter is Friend. Save (in archive mode) and CopyValues assign it, and the new number is
    ''' pushed to every child as well.
    ''' </summary>
    Public Property AenderungsNummer As Integer
        Friend Set(value As Integer)
            If (Not Equals(value, _aenderungsNummer)) Then
                _dirty = True
                _aenderungsNummer = value
                For Each chargenPosRef In Me.MdePosRefChargen
                    chargenPosRef.AenderungsNummer = value
                Next

                For Each snPosRef In MdePosRefSeriennummern
                    snPosRef.AenderungsNummer = value
                Next

                For Each palPosRef In Me.MdePosRefPaletten
                    palPosRef.AenderungsNummer = value
                Next
            End If
        End Set
        Get
            Return _aenderungsNummer
        End Get
    End Property

    ''' <summary>
    ''' InitPpsGesamtFertigmeldung looks up the production order document only when this equals "FA"
    ''' and ReferenzBelPosId is positive.
    ''' </summary>
    Public Property ReferenzTyp As String
        Set(value As String)
            If (Not Equals(value, _referenzTyp)) Then
                _dirty = True
                _referenzTyp = value
            End If
        End Set
        Get
            Return _referenzTyp
        End Get
    End Property

    Public Property Referenznummer As String
        Set(value As String)
            If (Not Equals(value, _referenznummer)) Then
                _dirty = True
                _referenznummer = value
            End If
        End Set
        Get
            Return _referenznummer
        End Get
    End Property

    Public Property ReferenzBelId As Integer
        Set(value As Integer)
            If (Not Equals(value, _referenzBelId)) Then
                _dirty = True
                _referenzBelId = value
            End If
        End Set
        Get
            Return _referenzBelId
        End Get
    End Property

    Public Property ReferenzA0Empfaenger As String
        Set(value As String)
            _dirty = True
            _referenzA0Empfaenger = value
        End Set
        Get
            Return _referenzA0Empfaenger
        End Get
    End Property

    Public Property ReferenzA1AdressNr As Integer
        Set(value As Integer)
            _dirty = True
            _referenzA1AdressNr = value
        End Set
        Get
            Return _referenzA1AdressNr
        End Get
    End Property

    Public Property Versandart As String
        Set(value As String)
            _dirty = True
            _versandart = value
        End Set
        Get
            Return _versandart
        End Get
    End Property

    Public Property Lieferbedingung As String
        Set(value As String)
            _dirty = True
            _lieferbedingung = value
        End Set
        Get
            Return _lieferbedingung
        End Get
    End Property

    ''' <summary>
    ''' Part of the row key used by Delete, ToString and the Errors label, and propagated to all
    ''' children. InitPpsRueckmeldung uses it to find the production order document in
    ''' ELBELORPpsFaBelegePositionen.
    ''' </summary>
    Public Property ReferenzBelPosId As Integer
        Set(value As Integer)
            If (Not Equals(value, _referenzBelPosId)) Then
                _dirty = True
                _referenzBelPosId = value
                For Each chargenPosRef In Me.MdePosRefChargen
                    chargenPosRef.ReferenzBelPosId = value
                Next

                For Each snPosRef In MdePosRefSeriennummern
                    snPosRef.ReferenzBelPosId = value
                Next

                For Each palPosRef In Me.MdePosRefPaletten
                    palPosRef.ReferenzBelPosId = value
                Next
            End If
        End Set
        Get
            Return _referenzBelPosId
        End Get
    End Property

    Public Property ReferenzBelPosStId As Integer
        Set(value As Integer)
            ' The last key part. It marks the object dirty and reaches all children exactly like
            ' ReferenzBelPosId.
            If (Not Equals(value, _referenzBelPosStId)) Then
                _referenzBelPosStId = value
                _dirty = True
                For Each chargenPosRef In Me.MdePosRefChargen
                    chargenPosRef.ReferenzBelPosStId = value
                Next

                For Each snPosRef In MdePosRefSeriennummern
                    snPosRef.ReferenzBelPosStId = value
                Next

                For Each palPosRef In Me.MdePosRefPaletten
                    palPosRef.ReferenzBelPosStId = value
                Next
            End If
        End Set
        Get
            Return _referenzBelPosStId
        End Get
    End Property

    ''' <summary>
    ''' Plain value properties like this one change only this object. Only key parts and the change
    ''' number cascade to the children.
    ''' </summary>
    Public Property Menge As Decimal
        Set(value As Decimal)
            If (Not Equals(value, _menge)) Then
                _dirty = True
                _menge = value
            End If
        End Set
        Get
            Return _menge
        End Get
    End Property

    Public Property MengeBasis As Decimal
        Set(value As Decimal)
            If (Not Equals(value, _mengeBasis)) Then
                _dirty = True
                _mengeBasis = value
            End If
        End Set
        Get
            Return _mengeBasis
        End Get
    End Property

    Public Property MengeVerarbeitet As Decimal
        Set(value As Decimal)
            ' Decimal values are compared by value through Object.Equals, so 1.0 and 1.00 count as
            ' equal and do not mark the object dirty.
            If (Not Equals(value, _mengeVerarbeitet)) Then
                _dirty = True
                _mengeVerarbeitet = value
            End If
        End Set
        Get
            Return _mengeVerarbeitet
        End Get
    End Property


    Public Property MengeBasisGescannt As Decimal
        Set(value As Decimal)
            If (Not Equals(value, _mengeBasisGescannt)) Then
                _dirty = True
                _mengeBasisGescannt = value
            End If
        End Set
        Get
            Return _mengeBasisGescannt
        End Get
    End Property

    Public Property VorPosId As Integer
        Set(value As Integer)
            If (Not Equals(value, _vorPosId)) Then
                _dirty = True
                _vorPosId = value
            End If
        End Set
        Get
            Return _vorPosId
        End Get
    End Property

    ''' <summary>
    ''' Compared by value. Clear resets it to the OLE Automation zero date.
    ''' </summary>
    Public Property Liefertermin As DateTime
        Set(value As DateTime)
            If (Not Equals(value, _liefertermin)) Then
                _dirty = True
                _liefertermin = value
            End If
        End Set
        Get
            Return _liefertermin
        End Get
    End Property


    Public Property Kostenstelle As String
        Set(value As String)
            If (Not Equals(value, _kostenstelle)) Then
                _dirty = True
                _kostenstelle = value
            End If
        End Set
        Get
            Return _kostenstelle
        End Get
    End Property


    Public Property Kostentraeger As String
        Set(value As String)
            If (Not Equals(value, _kostentraeger)) Then
                _dirty = True
                _kostentraeger = value
            End If
        End Set
        Get
            Return _kostentraeger
        End Get
    End Property

    ''' <summary>
    ''' Compared by Equal and copied by CopyValues together with the ELBELOR fields.
    ''' </summary>
    Public Property IstVerarbeitet As Boolean
        Set(value As Boolean)
            If (Not Equals(value, _istVerarbeitet)) Then
                _dirty = True
                _istVerarbeitet = value
            End If
        End Set
        Get
            Return _istVerarbeitet
        End Get
    End Property

    Public Property BelIdELBELOR As Integer
        Set(value As Integer)
            If (Not Equals(value, _belIdElbelor)) Then
                _dirty = True
                _belIdElbelor = value
            End If
        End Set
        Get
            Return _belIdElbelor
        End Get
    End Property

    Public Property BelegnummerELBELOR As String
        Set(value As String)
            If (Not Equals(value, _belegnummerElbelor)) Then
                _dirty = True
                _belegnummerElbelor = value
            End If
        End Set
        Get
            Return _belegnummerElbelor
        End Get
    End Property

    Public Property BelPosIdELBELOR As Integer
        Set(value As Integer)
            If (Not Equals(value, _belPosIdElbelor)) Then
                _dirty = True
                _belPosIdElbelor = value
            End If
        End Set
        Get
            Return _belPosIdElbelor
        End Get
    End Property

    Public Property Typ As Short
        Set(p As Short)
            If (Not Equals(p, _type)) Then
                _dirty = True
                _type = p
            End If
        End Set
        Get
            Return _type
        End Get
    End Property


    ''' <summary>
    ''' Not compared by Equal; CopyValues copies it only when the source value is not empty.
    ''' </summary>
    Public Property RowGuid As String
        Set(value As String)
            If (Not Equals(value, _rowGuid)) Then
                _dirty = True
                _rowGuid = value
            End If
        End Set
        Get
            Return _rowGuid
        End Get
    End Property

    ''' <summary>
    ''' Builds a new collection on every read, with one entry per lot child holding its lot and
    ''' quantity. Equal lots are not merged, and changing the returned entries does not change the
    ''' children.
    ''' </summary>
    Public ReadOnly Property Chargen As LagerEngine.ChargenEintragCollection
        Get
            Dim chargenCol As New LagerEngine.ChargenEintragCollection
            For Each chargenPosRef In Me.MdePosRefChargen
                Dim ch As New LagerEngine.ChargenEintrag With {
                    .Charge = chargenPosRef.Charge,
                    .Menge = chargenPosRef.Menge
                }
                chargenCol.Add(ch)
            Next

            Return chargenCol
        End Get
    End Property

    ''' <summary>
    ''' A new collection on every read, built from each serial child's ToSeriennummernEintrag in
    ''' child order.
    ''' </summary>
    Public ReadOnly Property Seriennummern As LagerEngine.SeriennummernEintragCollection
        Get
            Dim snCol As New LagerEngine.SeriennummernEintragCollection
            For Each snPosRef In MdePosRefSeriennummern
                snCol.Add(snPosRef.ToSeriennummernEintrag)
            Next

            Return snCol
        End Get
    End Property


    Public ReadOnly Property MdePosRefSeriennummern() As MdePosRefSNummern
        Get
            ' Created lazily, so reading this property, including inside the key setters' loops,
            ' never returns Nothing.
            If (_mdePosRefSeriennummern Is Nothing) Then
                _mdePosRefSeriennummern = New MdePosRefSNummern
            End If

            Return _mdePosRefSeriennummern
        End Get
    End Property


    Public ReadOnly Property MdePosRefChargen() As MdePosRefChargen
        Get
            If (_mdePosRefChargen Is Nothing) Then
                _mdePosRefChargen = New MdePosRefChargen
            End If

            Return _mdePosRefChargen
        End Get
    End Property

    Public ReadOnly Property MdePosRefPaletten() As MdePosRefPaletten
        Get
            If (_mdePosRefPaletten Is Nothing) Then
                _mdePosRefPaletten = New MdePosRefPaletten
            End If

            Return _mdePosRefPaletten
        End Get
    End Property

    ''' <summary>
    ''' Created on first read and kept for the object's lifetime. Clear does not reset it.
    ''' </summary>
    Private _garritixProperties As Renlarex.OfficeLine.Shared.ParameterBag
    Public ReadOnly Property GarritixProperties As Renlarex.OfficeLine.Shared.ParameterBag
        Get
            If _garritixProperties Is Nothing Then
                _garritixProperties = New Renlarex.OfficeLine.Shared.ParameterBag()
            End If
            Return _garritixProperties
        End Get
    End Property

    ''' <summary>
    ''' The label records the reference ids at first access: ReferenzBelPosId 17 and StId 0 give
    ''' "PosRef 17 (StID 0)". Later id changes do not relabel it. Without a parent the error chain
    ''' starts here.
    ''' </summary>
    Public ReadOnly Property Errors() As MDEApplicationStateInfo
        Get
            If _errors Is Nothing Then
                Dim parentError As MDEApplicationStateInfo = Nothing
                If Parent IsNot Nothing Then
                    parentError = Parent.Errors
                End If
                _errors = New MDEApplicationStateInfo(parentError, String.Format("PosRef {0} (StID {1})", Me.ReferenzBelPosId, Me.ReferenzBelPosStId))
            End If
            Return _errors
        End Get
    End Property
    ''' <summary>
    ''' Reading this property, or IstWarnung, creates Errors if needed.
    ''' </summary>
    Public ReadOnly Property IstFehler As Boolean
        Get
            Return (Errors.NumberOfErrors > 0)
        End Get
    End Property

    Public ReadOnly Property IstWarnung As Boolean
        Get
            Return (Errors.NumberOfWarnings > 0)
        End Get
    End Property

    ''' <summary>
    ''' Joins the warning descriptions with del, which defaults to a newline. Warnings "A" and "B"
    ''' give "A", newline, "B"; no warnings give an empty string.
    ''' </summary>
    Public ReadOnly Property Warnungen(Optional ByVal del As String = ControlChars.NewLine) As String
        Get
            Dim tmp As New StringBuilder

            For Each tmpAppStateInfoItem As ApplicationStateInfoItem In Errors.Warnings
                If tmp.Length > 0 Then tmp.Append(del)
                tmp.Append(tmpAppStateInfoItem.Description)
            Next
            Return tmp.ToString
        End Get
    End Property


    ''' <summary>
    ''' Same joining as Warnungen, but over the error entries.
    ''' </summary>
    Public ReadOnly Property Fehler(Optional ByVal del As String = ControlChars.NewLine) As String
        Get
            Dim tmp As New StringBuilder

            For Each tmpAppStateInfoItem As ApplicationStateInfoItem In Errors.Errors
                If tmp.Length > 0 Then tmp.Append(del)
                tmp.Append(tmpAppStateInfoItem.Description)
            Next
            Return tmp.ToString
        End Get
    End Property

#End Region


#Region "Methoden"
    ''' <summary>
    ''' Stores the client and returns True. Any exception is rethrown unchanged.
    ''' </summary>
    Public Function Initialize(ByVal man As Renlarex.OfficeLine.Engine.Mandant) As Boolean

        Try
            _man = man
            Return True


        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Declared with Overloads, not Overrides, so it applies only to calls made through this type,
    ''' such as the one in CollectionKey. A call through an Object reference uses the base ToString.
    ''' Example: machine "M1", document 5, position 2, reference 17, stock id 0 gives "M1:5:2:17:0".
    ''' </summary>
    Public Overloads Function ToString() As String
        Return String.Format("{0}:{1}:{2}:{3}:{4}", MachineID, MdeBelID, MdeBelPosId, ReferenzBelPosId, ReferenzBelPosStId)
    End Function

#Region "Fehlerbehandlung"

    ''' <summary>
    ''' Clears this object's errors and, when unterobjekte is True, those of every child. The object
    ''' is marked dirty in either case.
    ''' </summary>
    Public Sub ClearFehler(ByVal unterobjekte As Boolean)
        Errors.Clear()

        If (unterobjekte) Then
            For Each chargenPosRef In Me.MdePosRefChargen
                chargenPosRef.ClearFehler()
            Next

            For Each snPosRef In MdePosRefSeriennummern
                snPosRef.ClearFehler()
            Next

            For Each palette In Me.MdePosRefPaletten
                palette.ClearFehler()
            Next
        End If

        _dirty = True
    End Sub


#End Region

    ''' <summary>
    ''' Creates a serial child and gives it this object's client, parent link, machine, session,
    ''' document, position and reference ids. Then it appends the child and returns it. Later key
    ''' changes reach the child through the cascading setters. On an exception the error is logged
    ''' to Errors and Nothing is returned.
    ''' </summary>
    Public Function AddMdePositionSeriennummer(ByVal serienNummer As String) As MdePositionRefSn
        Try
            Dim obj As New MdePositionRefSn
            With obj

                Call .Initialize(_man)
                .Parent = Me
                .MachineID = Me.MachineID
                .sessionId = Me.SessionId
                .MdeBelID = Me.MdeBelID
                .MdeBelPosId = Me.MdeBelPosId
                .ReferenzBelPosId = Me.ReferenzBelPosId
                .ReferenzBelPosStId = Me.ReferenzBelPosStId
                .Seriennummer = serienNummer

            End With
            Me.MdePosRefSeriennummern.Add(obj)
            Return obj
        Catch ex As Exception
            LogError(ex, Errors)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same pattern as AddMdePositionSeriennummer, but for a lot child identified by charge.
    ''' </summary>
    Public Function AddMdePositionCharge(ByVal charge As String) As MdePositionRefCh
        Try
            Dim obj As New MdePositionRefCh
            With obj

                Call .Initialize(_man)
                .Parent = Me
                .MachineID = Me.MachineID
                .sessionId = Me.SessionId
                .MdeBelID = Me.MdeBelID
                .MdeBelPosId = Me.MdeBelPosId
                .ReferenzBelPosId = Me.ReferenzBelPosId
                .ReferenzBelPosStId = Me.ReferenzBelPosStId
                .Charge = charge

            End With
            Call Me.MdePosRefChargen.Add(obj)
            Return obj
        Catch ex As Exception
            LogError(ex, Errors)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Reads the backing fields directly, which hold the same values as the properties. Unlike the
    ''' lot and serial adders, a failure is not logged: it is rethrown as an OfficeLineException.
    ''' </summary>
    Public Function AddMdePositionPalette(ByVal versandeinheit As String, ByVal belegJahr As Short, stID As Int32, referenzStID As Int32) As MdePositionRefPal

        Try
            Dim obj As New MdePositionRefPal
            With obj

                Call .Initialize(_man)
                .Parent = Me
                .MachineID = _machineId
                .sessionId = _sessionId
                .MdeBelID = _mdeBelId
                .MdeBelPosId = _mdeBelPosId
                .ReferenzBelPosId = _referenzBelPosId
                .ReferenzBelPosStId = _referenzBelPosStId
                .Versandeinheit = versandeinheit
                .Belegjahr = belegJahr
                .StID = stID
                .ReferenzStID = referenzStID

            End With
            Call Me.MdePosRefPaletten.Add(obj)
            Return obj
        Catch ex As Exception

            ' The message is the errAddPalette resource with the term for shipping units replaced.
            ' The shipping unit goes into its placeholder, the parent error prefix goes in front
            ' and the original exception text goes in parentheses, all under code 5403.
            Dim msg As String = MdeBasicFunctions.MdeReplaceBezVersandeinheit(_man, My.Resources.errAddPalette)
            msg = String.Format(msg, versandeinheit)
            msg = String.Format("{0}{1} ({2})", Me.Errors.ParentErrorPrefix, msg, ex.Message)
            Throw New OfficeLineException(5403, msg)

        End Try
    End Function

    ''' <summary>
    ''' Forwards to the full overload, so its failures also surface as OfficeLineException 5403.
    ''' </summary>
    Public Function AddMdePositionPalette(ByVal versandeinheit As String, Optional ByVal belegJahr As Short = 0) As MdePositionRefPal

        ' Both stock ids are 0, and the year is 0 when none is given.
        Return AddMdePositionPalette(versandeinheit, belegJahr, 0, 0)

    End Function

    ''' <summary>
    ''' Deletes the children first (serials, then lots, then pallets), stopping at the first child
    ''' whose Delete returns False. Then it deletes this row by client and full key. With
    ''' useOwnTrans it opens, commits or rolls back its own transaction. Otherwise it runs in the
    ''' caller's transaction and leaves commit or rollback to the caller.
    ''' </summary>
    Public Function Delete(useOwnTrans As Boolean) As Boolean

        Dim startedTrans As Boolean
        Try

            Dim sql As String
            Dim success As Boolean = True


            If (useOwnTrans) Then
                _man.MainDevice.GenericConnection.BeginTransaction()
                startedTrans = True
            End If

            'Seriennummern löschen
            For Each mdeSeriennummernReferenz In MdePosRefSeriennummern
                ' And evaluates both operands, but Exit For still stops at the first failure, so
                ' the remaining children are left alone.
                success = success And mdeSeriennummernReferenz.Delete()
                If Not success Then
                    Exit For
                End If
            Next

            ' The in-memory children of a kind are removed only after every one of them was
            ' deleted successfully. After a failure they stay in the collection.
            If success And Me.MdePosRefSeriennummern.Count > 0 Then
                Do Until _mdePosRefSeriennummern.Count <= 0
                    _mdePosRefSeriennummern.RemoveAt(0)
                Loop

            End If

            'Chargen löschen
            If (success) Then
                For Each chargenReferenz In Me.MdePosRefChargen
                    success = success And chargenReferenz.Delete
                    If Not success Then
                        Exit For
                    End If
                Next
            End If

            If success And Me.MdePosRefChargen.Count > 0 Then
                Do Until _mdePosRefChargen.Count <= 0
                    _mdePosRefChargen.RemoveAt(0)
                Loop

            End If

            'Paletten löschen
            If (success) Then
                For Each palettenReferenz In Me.MdePosRefPaletten
                    success = success And palettenReferenz.Delete
                    If Not success Then
                        Exit For
                    End If
                Next
            End If

            If success And Me.MdePosRefPaletten.Count > 0 Then
                Do Until _mdePosRefPaletten.Count <= 0
                    _mdePosRefPaletten.RemoveAt(0)
                Loop

            End If
            ' The statement combines the client id, the numeric key fields and the machine id
            ' passed through SqlStrings.ToSqlString. All seven conditions must match for the row
            ' to be deleted.
            If (success) Then
                sql = "DELETE FROM abaMdeBelegePositionenReferenz "
                sql += " WHERE " & "(Mandant = " & _man.Id & ")"
                sql += " AND " & "(MachineID = " & SqlStrings.ToSqlString(_machineId) & ")"
                sql += " AND " & "(SessionId = " & _sessionId & ")"
                sql += " AND " & "(MdeBelID = " & _mdeBelId & ")"
                sql += " AND " & "(MdeBelPosId = " & _mdeBelPosId & ")"
                sql += " AND " & "(ReferenzBelPosId = " & _referenzBelPosId & ")"
                sql += " AND " & "(ReferenzBelPosStId = " & _referenzBelPosStId & ")"

                Try
                    _man.MainDevice.GenericConnection.ExecuteNonQuery(sql)
                Catch ex As Exception
                    ' A failing statement only clears success. That leads to the rollback below
                    ' and a False result instead of an exception.
                    success = False
                End Try
            End If

            If (success) Then
                If (startedTrans) Then

                    _man.MainDevice.GenericConnection.CommitTransaction()
                    startedTrans = False

                End If

            Else
                If (startedTrans) Then

                    _man.MainDevice.GenericConnection.RollbackTransaction()
                    startedTrans = False

                End If
            End If

            Return success

        Catch ex As Exception
            LogError(ex, Errors)
            If (startedTrans) Then

                _man.MainDevice.GenericConnection.RollbackTransaction()
                startedTrans = False

            End If

        End Try

        Return False

    End Function

    ''' <summary>
    ''' [Obsolet] Position einlesen
    ''' </summary>
    ''' <param name="machId">Schlüsselattribut</param>
    ''' <param name="sessionId">Schlüsselattribut</param>
    ''' <param name="belegID">Schlüsselattribut</param>
    ''' <param name="belPosID">Schlüsselattribut</param>
    Public Function Load(machId As String, sessionId As Integer, belegID As Long, belPosID As Integer, referenzBelPosId As Integer, referenzBelPosStId As Integer, lSaveMode As MdeEnum.MDE_SAVE_MODE, aenderungsNummer As Integer) As Boolean
        ' All parameters are ignored, and every call throws NotSupportedException naming the data
        ' provider's loader.
        Throw New NotSupportedException("Load ist veraltet. MdeBelegPositionReferenzDataProvider.LoadMdeBelegPositionReferenzen() verwenden.")
    End Function

    ''' <summary>
    ''' Fills the key from a reader row. The first four parts are written to the fields directly, so
    ''' they neither mark the object dirty nor reach the children. The change number is read only in
    ''' archive mode. The two reference ids go through their setters, which mark the object dirty
    ''' when the values differ and push them to the children.
    ''' </summary>
    Friend Function ReadKeys(ByVal reader As IGenericReader, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As Boolean
        Me._machineId = reader.GetString("MachineID")
        Me._sessionId = reader.GetInt32("SessionID")
        Me._mdeBelId = reader.GetInt64("MdeBelID")
        Me._mdeBelPosId = reader.GetInt32("MdeBelPosID")

        If (saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE) Then
            Me._aenderungsNummer = reader.GetInt32("AenderungsNr")
        End If
        Me.ReferenzBelPosId = reader.GetInt32("ReferenzBelPosID")
        Me.ReferenzBelPosStId = reader.GetInt32("ReferenzBelPosStID")

    End Function

    ''' <summary>
    ''' In archive mode, first stamps the change number on this object and all its children. It then
    ''' hands the whole object to MdeBelegPositionReferenzDataProvider.Save and returns True
    ''' whenever that call returns. Exceptions from that call are not caught here.
    ''' </summary>
    Public Function Save(ByVal lSaveMode As MdeEnum.MDE_SAVE_MODE, ByVal aenderungsNummer As Integer) As Boolean

        If (lSaveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE) Then
            Me.AenderungsNummer = aenderungsNummer
        End If

        MdeBelegPositionReferenzDataProvider.Save(_man, Me, lSaveMode)

        Return True
    End Function

    ''' <summary>
    ''' Clears every child and then drops the collections, so the next read of each collection
    ''' starts empty. Key, quantity, status and ELBELOR fields, the errors and the Guid are reset,
    ''' and the object is left not dirty. An exception is logged and stops the reset where it
    ''' occurred.
    ''' </summary>
    Public Sub Clear()
        Try
            For Each chargenPosRef In Me.MdePosRefChargen
                chargenPosRef.Clear()
            Next
            _mdePosRefChargen = Nothing

            For Each snPosRef In MdePosRefSeriennummern
                snPosRef.Clear()
            Next
            _mdePosRefSeriennummern = Nothing

            For Each palPosRef In Me.MdePosRefPaletten
                palPosRef.Clear()
            Next
            _mdePosRefPaletten = Nothing


            Me._machineId = String.Empty
            Me._sessionId = 0
            Me._mdeBelId = 0
            Me._mdeBelPosId = 0
            Me._referenzBelPosId = 0
            Me._referenzBelPosStId = 0

            Me._referenzTyp = String.Empty
            Me._referenznummer = String.Empty
            Me._referenzBelId = 0

            Me._menge = 0
            Me._mengeBasis = 0
            Me._mengeVerarbeitet = 0
            Me._mengeBasisGescannt = 0
            Me._kostenstelle = String.Empty
            Me._kostentraeger = String.Empty
            Me._vorPosId = 0
            ' The OLE Automation zero date acts as the reset value of the delivery date.
            Me._liefertermin = Date.FromOADate(0)

            Me._istVerarbeitet = False
            Me._belegnummerElbelor = String.Empty
            Me._belIdElbelor = 0
            Me._belPosIdElbelor = 0

            Me._dirty = False
            Me.Errors.Clear()
            Me._rowGuid = String.Empty

        Catch ex As Exception
            LogError(ex, Errors)
            Return
        End Try
    End Sub


    ''' <summary>
    ''' Copies through the public setters, so changed values mark this object dirty and key values
    ''' cascade to existing children. onlyInfos leaves this object's RowGuid and first four key
    ''' parts untouched. The source's errors are always copied in. A Nothing source does nothing.
    ''' </summary>
    Public Sub CopyValues(ByVal sourcePosRef As MdePositionReferenz, Optional ByVal deepCopy As Boolean = False, Optional ByVal onlyInfos As Boolean = False)
        Try
            If (sourcePosRef Is Nothing) Then
                Return
            End If

            With sourcePosRef
                If Not onlyInfos Then

                    ' A source with an empty Guid leaves this object's Guid in place.
                    If (Not Info.IsNullOrEmpty(.RowGuid)) Then
                        Me.RowGuid = .RowGuid
                    End If
                    Me.MachineID = .MachineID
                    Me.SessionId = .SessionId
                    Me.MdeBelID = .MdeBelID
                    Me.MdeBelPosId = .MdeBelPosId
                End If
                Me.ReferenzTyp = .ReferenzTyp
                Me.Referenznummer = .Referenznummer
                Me.ReferenzA0Empfaenger = .ReferenzA0Empfaenger
                Me.ReferenzA1AdressNr = .ReferenzA1AdressNr
                Me.ReferenzBelId = .ReferenzBelId
                Me.ReferenzBelPosId = .ReferenzBelPosId
                Me.ReferenzBelPosStId = .ReferenzBelPosStId
                Me.IstVerarbeitet = .IstVerarbeitet
                Me.BelegnummerELBELOR = .BelegnummerELBELOR
                Me.BelIdELBELOR = .BelIdELBELOR
                Me.BelPosIdELBELOR = .BelPosIdELBELOR
                Me.Menge = .Menge
                Me.MengeBasis = .MengeBasis
                Me.MengeVerarbeitet = .MengeVerarbeitet
                Me.MengeBasisGescannt = .MengeBasisGescannt
                Me.VorPosId = .VorPosId
                Me.Liefertermin = .Liefertermin
                Me.Kostenstelle = .Kostenstelle
                Me.Kostentraeger = .Kostentraeger
                Me.AenderungsNummer = .AenderungsNummer
                .Errors.CopyTo(Me.Errors)
            End With

            ' With deepCopy, each source child is added through the Add methods, which key it from
            ' this object, and then copies its values. Existing children are kept, so copying
            ' twice appends the children twice.
            If Not deepCopy Then
                Return
            End If
            ' This check always passes, because reading the source's collection property creates
            ' an empty collection when none exists.
            If (sourcePosRef.MdePosRefChargen IsNot Nothing) Then

                For i As Integer = 0 To sourcePosRef.MdePosRefChargen.Count - 1
                    Dim pc As MdePositionRefCh = sourcePosRef.MdePosRefChargen(i)
                    Dim chargenReferenz As MdePositionRefCh = Me.AddMdePositionCharge(pc.Charge)
                    chargenReferenz.CopyValues(pc, onlyInfos)
                Next

            End If
            If (sourcePosRef.MdePosRefSeriennummern IsNot Nothing) Then

                For i As Integer = 0 To sourcePosRef.MdePosRefSeriennummern.Count - 1
                    Dim ps As MdePositionRefSn = sourcePosRef.MdePosRefSeriennummern(i)
                    Dim sticketReferenz As MdePositionRefSn = Me.AddMdePositionSeriennummer(ps.Seriennummer)
                    sticketReferenz.CopyValues(ps, onlyInfos)
                Next

            End If
            If (sourcePosRef.MdePosRefPaletten IsNot Nothing) Then

                For i As Integer = 0 To sourcePosRef.MdePosRefPaletten.Count - 1
                    Dim pp As MdePositionRefPal = sourcePosRef.MdePosRefPaletten(i)
                    ' Pallet children are created from the shipping unit and year alone, so the
                    ' overload starts them with both stock ids at 0.
                    Dim palReferenz As MdePositionRefPal = Me.AddMdePositionPalette(pp.Versandeinheit, pp.Belegjahr)
                    palReferenz.CopyValues(pp, deepCopy, onlyInfos)
                Next

            End If

        Catch ex As Exception
            LogError(ex, Errors)
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Compares keys, status, ELBELOR, reference and quantity fields, then each child list by count
    ''' and pairwise by index. The same children in a different order compare unequal. Recipient,
    ''' address number, shipping mode, delivery terms, RowGuid, Typ and the change number are not
    ''' compared.
    ''' </summary>
    Public Function Equal(ByVal posRef As MdePositionReferenz) As Boolean

        Try
            If (posRef Is Nothing) Then
                ' Nothing returned from a Boolean function becomes False, so a Nothing argument
                ' compares unequal. The catch below gives False the same way.
                Return Nothing
            End If
            If (Me Is posRef) Then
                Return True
            End If


            With posRef
                ' The function's own name holds the running result, and whatever it holds at the
                ' end is returned.
                Equal = True
                Equal = Equal And (Equals(Me.MachineID, .MachineID))
                Equal = Equal And (Equals(Me.SessionId, .SessionId))
                Equal = Equal And (Equals(Me.MdeBelID, .MdeBelID))
                Equal = Equal And (Equals(Me.MdeBelPosId, .MdeBelPosId))
                Equal = Equal And (Equals(Me.IstVerarbeitet, .IstVerarbeitet))
                Equal = Equal And (Equals(Me.BelIdELBELOR, .BelIdELBELOR))
                Equal = Equal And String.Equals(Me.BelegnummerELBELOR, .BelegnummerELBELOR)
                Equal = Equal And Equals(Me.BelPosIdELBELOR, .BelPosIdELBELOR)
                Equal = Equal And (Equals(Me.ReferenzBelPosId, .ReferenzBelPosId))
                Equal = Equal And (Equals(Me.ReferenzBelPosStId, .ReferenzBelPosStId))
                Equal = Equal And (Equals(Me.ReferenzTyp, .ReferenzTyp))
                Equal = Equal And (Equals(Me.ReferenzBelId, .ReferenzBelId))
                Equal = Equal And (Equals(Me.Referenznummer, .Referenznummer))
                Equal = Equal And (Equals(Me.Menge, .Menge))
                Equal = Equal And (Equals(Me.MengeBasis, .MengeBasis))
                Equal = Equal And (Equals(Me.MengeVerarbeitet, .MengeVerarbeitet))
                Equal = Equal And (Equals(Me.MengeBasisGescannt, .MengeBasisGescannt))
                Equal = Equal And (Equals(Me.VorPosId, .VorPosId))
                Equal = Equal And (Equals(Me.Liefertermin, .Liefertermin))
                Equal = Equal And String.Equals(Me.Kostenstelle, .Kostenstelle)
                Equal = Equal And String.Equals(Me.Kostentraeger, .Kostentraeger)
            End With


            ' Gleiche Chargenreferenzen
            Equal = Equal And Me.MdePosRefChargen.Count = posRef.MdePosRefChargen.Count
            If (Not Equal) Then
                Return Equal
            End If

            For i As Integer = 0 To posRef.MdePosRefChargen.Count - 1
                Dim ch As MdePositionRefCh = posRef.MdePosRefChargen(i)
                Dim chDest As MdePositionRefCh = Me.MdePosRefChargen(i)
                Equal = Equal And chDest.Equal(ch)
                If (Not Equal) Then
                    Return Equal
                End If
            Next

            ' Gleich Seriennummernreferenzen
            Equal = Equal And MdePosRefSeriennummern.Count = posRef.MdePosRefSeriennummern.Count

            If Not Equal Then
                Return Equal
            End If
            For i As Integer = 0 To posRef.MdePosRefSeriennummern.Count - 1
                Dim sn As MdePositionRefSn = posRef.MdePosRefSeriennummern(i)
                Dim snDest As MdePositionRefSn = MdePosRefSeriennummern(i)
                Equal = Equal And snDest.Equal(sn)

                If Not Equal Then
                    Return Equal
                End If
            Next

            ' Gleiche Paletten
            Equal = Equal And (Me.MdePosRefPaletten.Count = posRef.MdePosRefPaletten.Count)
            If Not Equal Then
                Return Equal
            End If
            For i As Integer = 0 To posRef.MdePosRefPaletten.Count - 1
                Dim p As MdePositionRefPal = posRef.MdePosRefPaletten(i)
                Dim pDest As MdePositionRefPal = Me.MdePosRefPaletten(i)
                ' This loop has no early exit. The value left after it is returned when the
                ' function ends.
                Equal = Equal And pDest.Equal(p)

            Next

        Catch ex As Exception
            LogError(ex, Errors)
            Return Nothing
        End Try
    End Function

    Public Sub SetParent(ByVal parent As MdeBelegPosition)
        ' Goes through the Parent setter, so the object is marked dirty.
        Me.Parent = parent
    End Sub

    ''' <summary>
    ''' Erzeugt ein neues Rueckmeldungsobjekt aus den Daten der Position bzw. Referenzposition.
    ''' </summary>
    Friend Function InitPpsRueckmeldung(ByVal faId As Integer, ByVal errorInfo As ApplicationStateInfo, meldung As String) As Rueckmeldung

        ' Uses this reference's full base quantity. The other overload takes a partial quantity,
        ' for example one split part.
        Return InitPpsRueckmeldung(faId, Me.MengeBasis, errorInfo, meldung)

    End Function

    ''' <summary>
    ''' Builds a production feedback. The type comes from the grandparent document's
    ''' Belegkennzeichen. Only AR and FM get document, article, stock, date, quantity, price, lot,
    ''' serial and split data; any other type only records warning 25020. Every result gets the MDE
    ''' key parameters and, if given, meldung. Exceptions are logged to Errors and give Nothing.
    ''' Parent and Parent.Parent must be set.
    ''' </summary>
    Friend Function InitPpsRueckmeldung(ByVal faId As Integer, ByVal mengeBasis As Decimal, ByVal errorInfo As ApplicationStateInfo, meldung As String) As Rueckmeldung

        Try


            Dim ppsRueckmeldungsTyp As MdeEnum.PPS_RUECK_TYPEN = MdeBasicFunctions.glPPSRueckmeldungsTyp(Parent.Parent.Belegkennzeichen)
            Dim ppsRueckmeldung As New Rueckmeldung
            ppsRueckmeldung.Init(_man)
            'Bewegungdaten
            ppsRueckmeldung.RueckmeldungsHandle = 0
            Dim faBelId As Integer = 0
            Dim belPosId As Integer = Me.ReferenzBelPosId
            Dim belPosStid As Integer = Me.ReferenzBelPosStId
            belPosStid = 0

            ' Fertigungsnummer und bel Id der Hauptposition ermitteln
            Dim selectionCriteria As String = String.Format("(Mandant = {0}) AND (BelPosID = {1})", _man.Id, belPosId)
            ' Looks up the production order document of the referenced position. The default 0
            ' means none was found, and faId is then used as the document handle.
            faBelId = ConversionHelper.ToInt32(_man.MainDevice.GenericConnection.Lookup.GetValue("BelID", "ELBELORPpsFaBelegePositionen", selectionCriteria, 0))

            ppsRueckmeldung.Init(_man)
            ppsRueckmeldung.MandantenJahr = Parent.Parent.Belegjahr
            ppsRueckmeldung.RueckmeldungsHandle = 0
            ppsRueckmeldung.RueckmeldungTyp = CShort(ppsRueckmeldungsTyp)
            ppsRueckmeldung.Mitarbeiternummer = Integration.BasicFunctions.Mitarbeiternummer(_man, Parent.Parent.MdeErfasser)
            ppsRueckmeldung.Arbeitsplatznummer = String.Empty


            Select Case ppsRueckmeldungsTyp
                Case MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_AR, MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_FM

                    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++
                    'Zuerst die Copy-Eigenschaften belegen
                    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++
                    'Belegdaten
                    If (faBelId = 0) Then
                        ppsRueckmeldung.BelegHandle = faId
                    Else
                        ppsRueckmeldung.BelegHandle = faBelId
                    End If

                    ' A reference id of zero or less gives position handle 0.
                    If (belPosId > 0) Then
                        ppsRueckmeldung.BelegPositionsHandle = belPosId
                    Else
                        ppsRueckmeldung.BelegPositionsHandle = 0
                    End If

                    'Artikel
                    ppsRueckmeldung.Artikelnummer = Parent.Artikelnummer
                    ppsRueckmeldung.AuspraegungsHandle = Parent.AuspraegungID

                    'Lagerdaten
                    'Lagerkomponenten auf vorhandene Position testen
                    If (belPosId = 0 And ppsRueckmeldungsTyp = MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_AR) Then
                        Dim selectionCriteriaMa As New System.Text.StringBuilder
                        selectionCriteriaMa.AppendFormat("(Mandant = {0}) AND (BelID = {1})", _man.Id, faId)
                        selectionCriteriaMa.Append(" AND (RessourceTyp = 'MA')")
                        selectionCriteriaMa.AppendFormat(" AND (RessourceNummer = {0}) AND (AuspraegungID = {1})", SqlStrings.ToSqlString(ppsRueckmeldung.Artikelnummer), ppsRueckmeldung.AuspraegungsHandle)
                        If (_man.MainDevice.GenericConnection.Lookup.RowCount("ELBELORPpsFaBelegePositionen", selectionCriteriaMa.ToString) = 1) Then
                            belPosId = ConversionHelper.ToInt32(_man.MainDevice.GenericConnection.Lookup.GetValue("BelPosID", "ELBELORPpsFaBelegePositionen", selectionCriteriaMa.ToString, 0))
                            ppsRueckmeldung.BelegPositionsHandle = belPosId
                        End If
                    End If

                    ' AR takes the position's origin storage place (HerkunftsLPKennung); FM takes
                    ' its storage place (LagerplatzID).
                    If (ppsRueckmeldungsTyp = MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_AR) Then
                        ppsRueckmeldung.LagerplatzHandle = Parent.HerkunftsLPKennung
                    ElseIf ppsRueckmeldungsTyp = MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_FM Then
                        ppsRueckmeldung.LagerplatzHandle = Parent.LagerplatzID
                    End If

                    'Datum/Zeiten
                    If (DateTimeHelper.IsValidDateTime(Parent.MdeErfassungBeginn)) Then
                        ppsRueckmeldung.DatumZeitStart = Parent.MdeErfassungBeginn
                    Else
                        ppsRueckmeldung.DatumZeitStart = Parent.Parent.Belegdatum
                    End If

                    If (DateTimeHelper.IsValidDateTime(Parent.MdeErfassungEnde)) Then
                        ppsRueckmeldung.DatumZeitEnde = Parent.MdeErfassungEnde
                    Else
                        ppsRueckmeldung.DatumZeitEnde = Parent.Parent.Belegdatum
                    End If

                    ' The base quantity is converted to the storage unit, and all of it counts as
                    ' good quantity. The total price is derived from that quantity and the
                    ' resource unit price.
                    ppsRueckmeldung.Menge = Parent.ConvertBasisMenge(mengeBasis, ArtikelMengenart.Lager)
                    ppsRueckmeldung.MengeGut = ppsRueckmeldung.Menge
                    ppsRueckmeldung.UmrechnungsfaktorLme = Parent.UmrechnungsfaktorLME
                    ppsRueckmeldung.NksBasis = Parent.DezimalstellenBasis
                    ppsRueckmeldung.NksLager = Parent.DezimalstellenLager
                    ppsRueckmeldung.EinzelpreisIst = Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceEinzelPreis(_man, CShort(ppsRueckmeldungsTyp), Parent.Artikelnummer, 0, Parent.AuspraegungID)
                    ppsRueckmeldung.GesamtpreisIst = Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceGesamtPreis(ppsRueckmeldung.Menge, ppsRueckmeldung.EinzelpreisIst)

                    ' Lagerplätze füllen
                    If (ppsRueckmeldung.Lagerplaetze Is Nothing) Then
                        ppsRueckmeldung.Lagerplaetze = New LagerEngine.LagerPositionCollection
                    End If

                    ' Prüfen ob Lagerplatz aus Mdeposition an Kopfartikel schon vorkommt?
                    Dim bNewObj As Boolean = False
                    Dim lagerPos As LagerEngine.LagerPosition = Nothing

                    ' An existing storage entry with the same place handle receives the
                    ' quantities. Otherwise a new entry, added under its short label, is created.
                    ' The flag is True when an entry was found.
                    For i As Integer = 0 To ppsRueckmeldung.Lagerplaetze.Count - 1

                        lagerPos = ppsRueckmeldung.Lagerplaetze(i)
                        If (lagerPos.PlatzHandle = ppsRueckmeldung.LagerplatzHandle) Then
                            'MDE-Lagerplatz gefunden, nur Menge addieren
                            bNewObj = True
                            Exit For
                        End If
                    Next

                    If (Not bNewObj) Then
                        'Neuer Lagerplatz
                        lagerPos = New LagerEngine.LagerPosition With {
                            .PlatzHandle = ppsRueckmeldung.LagerplatzHandle,
                            .Kurzbezeichnung = LagerHelper.GetLagerkennung(_man, ppsRueckmeldung.LagerplatzHandle)
                        }
                        ppsRueckmeldung.Lagerplaetze.Add(lagerPos, lagerPos.Kurzbezeichnung)
                    End If

                    ' Storage and base quantities accumulate on the chosen entry. The base
                    ' quantities of all entries are then refreshed with the feedback's conversion
                    ' factor and base decimals.
                    lagerPos.Menge += ppsRueckmeldung.MengeGut
                    lagerPos.MengeBasis += mengeBasis

                    ' Lagerplätze aktualisieren, Basismenge muss angepasst werden
                    Integration.LagerIntegration.RefreshLagerposBasisMenge(ppsRueckmeldung.Lagerplaetze, ppsRueckmeldung.UmrechnungsfaktorLme, ppsRueckmeldung.NksBasis)

                    ' Chargen
                    If (ConversionHelper.ToBoolean(Parent.Chargenpflicht)) Then
                        RueckmeldungAddChargen(lagerPos, Me.Chargen)
                        If (lagerPos IsNot Nothing) Then
                            ' liegt eine Menge gesplittet, bedeutet, auch die Menge muss angepasst sein.
                            If (mengeBasis <> Me.MengeBasis) Then
                                If (Me.MdePosRefChargen.Count > 0 AndAlso lagerPos.ChargenCollection.Count = 0) Then
                                    ' Falls keine Chargen in PosRef-Ch eingegeben wurden, 
                                    ' aber chargenpflichtig oder aber in Basisposition Chargen eingegeben wurden,
                                    ' Chargendaten in erste Position schreiben (ansonsten rueckmeldung.berechneEND fehlerhaft)
                                    Dim chEntryFromPosRef = Me.MdePosRefChargen(0).ToChargenEintrag()
                                    lagerPos.ChargenCollection.Add(chEntryFromPosRef)
                                End If

                                Me.SetChargenMenge(lagerPos.ChargenCollection, mengeBasis)
                            End If

                        End If

                    End If
                    ' Seriennummern
                    If (ConversionHelper.ToBoolean(Parent.Nachweispflicht)) Then
                        ' Serial numbers are merged only for positions that require them.
                        ' Duplicates go to errorInfo.
                        RueckmeldungAddSeriennummern(lagerPos, Me.Seriennummern, errorInfo)
                    End If

                    'Split
                    Dim splitDaten As Split = Nothing
                    ' A split set is read for the article and variant. Each split line for the
                    ' feedback's article receives a new storage list holding this entry, its place
                    ' and the feedback quantity.
                    If (splitDaten Is Nothing) Then
                        splitDaten = New Split(_man)
                    End If

                    splitDaten.RueckmeldungsHandle = 0
                    splitDaten.Artikelnummer = Parent.Artikelnummer
                    splitDaten.AuspraegungsHandle = Parent.AuspraegungID
                    splitDaten.SplitDatenRead()

                    If (splitDaten.Positionen.Count > 0) Then
                        Dim found As Boolean
                        'Verarbeiten
                        For Each tmpSplitPos As SplitPosition In splitDaten.Positionen.Values
                            If tmpSplitPos.Artikelnummer = ppsRueckmeldung.Artikelnummer Then
                                tmpSplitPos.Lagerplaetze = New LagerEngine.LagerPositionCollection
                                tmpSplitPos.LagerplatzHandle = lagerPos.PlatzHandle
                                tmpSplitPos.Lagerplaetze.Add(lagerPos)
                                tmpSplitPos.Menge = ppsRueckmeldung.Menge
                                found = True
                            End If
                        Next
                        ' Lines exist but none matches the article: the exception is caught below,
                        ' logged, and the function returns Nothing.
                        If (Not found) Then
                            Throw New OfficeLineException("Split Positionen falsch")
                        End If
                    End If

                    If (DateTimeHelper.IsValidDateTime(Parent.MdeErfassungBeginn)) Then
                        ppsRueckmeldung.DatumErstellt = Parent.MdeErfassungBeginn
                    Else
                        ppsRueckmeldung.DatumErstellt = Parent.Parent.Belegdatum
                    End If
                    ppsRueckmeldung.Split = splitDaten

                Case Else
                    If (errorInfo Is Nothing) Then
                        ' Without errorInfo, the warning is written to both this object and its
                        ' parent position.
                        Me.Errors.AppendWarning(25020, "Rückmeldungstyp konnte nicht ermitelt werden.")
                        Me.Parent.Errors.AppendWarning(25020, "Rückmeldungstyp konnte nicht ermitelt werden.")
                    Else
                        errorInfo.AppendWarning(25020, "Rückmeldungstyp konnte nicht ermitelt werden.")
                    End If
            End Select

            'Immer mitholen
            Dim params As String = String.Empty
            ' Set for every feedback, whatever its type: session, machine, document, position id
            ' and index, and both reference ids as parameters in Zusatztext.
            params = Expression.SetParameter(params, "MDE-Session", CStr(SessionId))
            params = Expression.SetParameter(params, "MDE-MachineID", MachineID)
            params = Expression.SetParameter(params, "MDE-BelegID", CStr(Me.MdeBelID))
            params = Expression.SetParameter(params, "MDE-BelPosID", CStr(Me.MdeBelPosId))
            params = Expression.SetParameter(params, "MDE-Position", CStr(Parent.PosIndex))
            params = Expression.SetParameter(params, "MDE-PositionReferenz", CStr(Me.ReferenzBelPosId))
            params = Expression.SetParameter(params, "MDE-PositionReferenzSt", CStr(Me.ReferenzBelPosStId))
            ppsRueckmeldung.Zusatztext = params

            If (Not String.IsNullOrEmpty(meldung)) Then
                Dim currentMeldung As String = ppsRueckmeldung.Meldung
                ' meldung is appended on a new line unless the current message already contains
                ' it, so repeated calls do not duplicate it.
                If (Not currentMeldung.Contains(meldung)) Then
                    currentMeldung = currentMeldung & Environment.NewLine & meldung
                End If

                ppsRueckmeldung.Meldung = currentMeldung
            End If

            Return ppsRueckmeldung

        Catch ex As Exception
            LogError(ex, Me.Errors)
            Return Nothing

        End Try


    End Function

    Public Function InitPpsGesamtFertigmeldung(ByVal faId As Integer, ByVal errors As ApplicationStateInfo) As GesamtRueckmeldung
        ' Public entry point using the full base quantity of this reference.
        Return InitPpsGesamtFertigmeldung(faId, Me.MengeBasis, errors)
    End Function

    ''' <summary>
    ''' Builds a total completion feedback only for types GFM and GFM2. For any other type nothing
    ''' is built and the function ends with Nothing. GFM2 also completes subassemblies. The
    ''' production order itself is never closed here, and the feedback runs in its own transaction.
    ''' </summary>
    Friend Function InitPpsGesamtFertigmeldung(ByVal faId As Integer, ByVal mengeBasisWert As Decimal, ByVal errorInfo As ApplicationStateInfo) As GesamtRueckmeldung

        Try

            Dim ppsRueckmeldungsTyp As MdeEnum.PPS_RUECK_TYPEN
            Dim lagerPos As LagerEngine.LagerPosition = Nothing

            '++++++++++++++++++++++++++++++++++++++++++++++++++++
            ' GESAMTFERTIGMELDUNG
            '++++++++++++++++++++++++++++++++++++++++++++++++++++

            ppsRueckmeldungsTyp = MdeBasicFunctions.glPPSRueckmeldungsTyp(Parent.Parent.Belegkennzeichen)
            If (ppsRueckmeldungsTyp = MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_GFM Or ppsRueckmeldungsTyp = MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_GFM2) Then
                Dim selectionCriteria As String
                Dim faBelId As Integer = 0


                '++++++++++++++++++++++++++++++++++++++++++++++++++++
                ' feststellen, was das für ein Beleg ist
                '++++++++++++++++++++++++++++++++++++++++++++++++++++
                If (Me.ReferenzTyp = "FA" AndAlso Me.ReferenzBelPosId > 0) Then
                    ' feststellen ob das eine Fertigungsauftragsposition ist..
                    selectionCriteria = String.Format("(Mandant = {0}) AND (BelPosID = {1})", _man.Id, Me.ReferenzBelPosId)
                    faBelId = ConversionHelper.ToInt32(_man.MainDevice.GenericConnection.Lookup.GetValue("BelID", "ELBELORPpsFaBelegePositionen", selectionCriteria, 0))
                End If

                '++++++++++++++++++++++++++++++++++++++++++++++++++++
                ' Objekt initialisieren
                '++++++++++++++++++++++++++++++++++++++++++++++++++++
                Dim gesamtMeldung As New GesamtRueckmeldung
                gesamtMeldung.Init(_man)
                gesamtMeldung.MandantenJahr = Parent.Parent.Belegjahr

                If (faBelId = 0) Then
                    gesamtMeldung.BelegHandleFA = faId
                Else
                    gesamtMeldung.BelegHandleFA = faBelId
                End If

                gesamtMeldung.Mitarbeiternummer = Integration.BasicFunctions.Mitarbeiternummer(_man, Parent.Parent.MdeErfasser)
                gesamtMeldung.Errors = New ApplicationStateInfo
                ' The actual quantity is the given base quantity converted to the storage unit.
                gesamtMeldung.IstMenge = ConversionHelper.ToDecimal(Parent.ConvertBasisMenge(mengeBasisWert, ArtikelMengenart.Lager))


                ' Lagerplätze füllen
                If (gesamtMeldung.Lagerplaetze Is Nothing) Then
                    gesamtMeldung.Lagerplaetze = New LagerEngine.LagerPositionCollection
                End If

                Dim bFound As Boolean = False
                Dim i As Integer
                ' The position's storage place is searched for and merged into exactly as in
                ' InitPpsRueckmeldung.
                Dim placeToSearch As Integer = Parent.LagerplatzID
                If (placeToSearch = 0) Then
                    placeToSearch = Parent.LagerplatzID
                End If


                For i = 0 To gesamtMeldung.Lagerplaetze.Count - 1
                    lagerPos = gesamtMeldung.Lagerplaetze(i)
                    If (lagerPos.PlatzHandle = placeToSearch) Then
                        'MDE-Lagerplatz gefunden, nur Menge addieren
                        bFound = True
                        Exit For
                    End If
                Next

                If (Not bFound) Then
                    'Neuer Lagerplatz
                    lagerPos = New LagerEngine.LagerPosition With {
                         .PlatzHandle = placeToSearch,
                         .Kurzbezeichnung = LagerHelper.GetLagerkennung(_man, placeToSearch)
                     }
                    gesamtMeldung.Lagerplaetze.Add(lagerPos, lagerPos.Kurzbezeichnung)
                End If


                lagerPos.Menge += gesamtMeldung.IstMenge
                lagerPos.MengeBasis += mengeBasisWert

                ' Lagerplätze aktualisieren, Basismenge muss angepasst werden
                Integration.LagerIntegration.RefreshLagerposBasisMenge(gesamtMeldung.Lagerplaetze, Parent.UmrechnungsfaktorLME, Parent.DezimalstellenBasis)

                ' Chargen
                If (ConversionHelper.ToBoolean(Me.Parent.Chargenpflicht)) Then
                    RueckmeldungAddChargen(lagerPos, Me.Chargen)

                    If (lagerPos IsNot Nothing) Then
                        ' liegt eine Menge gesplittet, bedeutet, auch die Menge muss angepasst sein.
                        If (Me.MengeBasis <> mengeBasisWert) Then
                            If (Me.MdePosRefChargen.Count > 0 AndAlso lagerPos.ChargenCollection.Count = 0) Then
                                ' Falls keine Chargen in PosRef-Ch eingegeben wurden, 
                                ' aber chargenpflichtig oder aber in Basisposition Chargen eingegeben wurden,
                                ' Chargendaten in erste Position schreiben (ansonsten rueckmeldung.berechneEND fehlerhaft)
                                Dim chEntryFromPosRef = Me.MdePosRefChargen(0).ToChargenEintrag()
                                lagerPos.ChargenCollection.Add(chEntryFromPosRef)
                            End If
                            ' Menge anpassen
                            Me.SetChargenMenge(lagerPos.ChargenCollection, mengeBasisWert)
                        End If
                    End If

                End If
                ' Seriennummern
                If (ConversionHelper.ToBoolean(Parent.Nachweispflicht)) Then
                    RueckmeldungAddSeriennummern(lagerPos, Seriennummern, errorInfo)
                End If

                gesamtMeldung.MitFertigungsauftragBeenden = False
                gesamtMeldung.MitUnterbaugruppenFertigmelden = (ppsRueckmeldungsTyp = MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_GFM2)
                gesamtMeldung.MitTransaktion = True
                ' The completion date is the document date, not the capture time.
                gesamtMeldung.DatumGesamtfertigmeldung = Me.Parent.Parent.Belegdatum

                Return gesamtMeldung

            End If

        Catch ex As Exception

            LogError(ex, Me.Errors)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Fits the lot quantities to chargenMengeNeu. In order, lots are kept while the sum stays
    ''' within the target, the crossing lot is cut to the remainder and later lots are cut to 0.
    ''' Zero lots are then removed, and any shortfall goes to the first lot. Example: 5, 3, 4 with
    ''' target 6 gives 5, 1, 0 and then 5, 1. A single lot of 2 with target 5 becomes 5. Nothing or
    ''' a negative target changes nothing.
    ''' </summary>
    Private Sub SetChargenMenge(ByVal chargenCol As LagerEngine.ChargenEintragCollection, ByVal chargenMengeNeu As Decimal)
        If (chargenCol Is Nothing) Then Return
        If (chargenMengeNeu < 0) Then Return

        Dim summeMenge As Decimal
        Dim chEr As LagerEngine.ChargenEintrag
        Dim meMenge As Decimal
        summeMenge = 0

        ' decrease extra quantities 
        For Each chEr In chargenCol
            If ((summeMenge + chEr.Menge) > chargenMengeNeu) Then
                'überhang bereinigen
                meMenge = chargenMengeNeu - summeMenge
                ' A negative remainder is clamped, so later lots are cut to 0 rather than below.
                If meMenge < 0 Then
                    meMenge = 0
                End If

                chEr.Menge = Math.Min(chEr.Menge, meMenge)
                summeMenge += chEr.Menge
            Else
                summeMenge += chEr.Menge
            End If
        Next

        ' Walks backwards so that RemoveAt does not shift entries not yet visited. At least one
        ' entry is always kept, even when all are zero.
        For i = chargenCol.Count - 1 To 0 Step -1
            Dim chargenEintrag = chargenCol(i)
            If chargenEintrag.Menge = 0 Then
                ' Position löschen
                If (chargenCol.Count > 1) Then
                    chargenCol.RemoveAt(i)
                End If
            End If
        Next

        If (summeMenge = chargenMengeNeu) Then
            Return

        ElseIf (summeMenge > chargenMengeNeu) Then
            ' die Menge ist in den Pos alle richtig, muss nicht 
            ' nachgerechnet werden, es reichen die Pos und die mengen!
            Return

        ElseIf (summeMenge < chargenMengeNeu) Then
            ' falls fehlende Menge in ersten Eintrag kopieren
            Dim differenzMenge As Decimal = chargenMengeNeu - summeMenge
            ' Probieren ob die Differenz auf den ersten Wert passt
            If (chargenCol.Count > 0) Then
                Dim c = chargenCol(0)
                c.Menge += differenzMenge
            End If
        End If

    End Sub

#Region "Konvert zu anderen Objekten"

    ''' <summary>
    ''' Builds a stock position from this reference. The place is the origin storage place, or the
    ''' position's storage place when that is 0. Lot children with the same lot are merged: lots A
    ''' 2, B 1, A 3 give A 5, B 1. Every serial child is added in order.
    ''' </summary>
    Public Function ToLagerPos() As LagerEngine.LagerPosition

        Dim ch As MdePositionRefCh = Nothing
        Dim chargeEintrag As LagerEngine.ChargenEintrag = Nothing
        Dim i As Integer
        Dim j As Integer
        Dim objExists As Boolean = False

        Dim lagerPos As New LagerEngine.LagerPosition With {
            .ChargenCollection = New LagerEngine.ChargenEintragCollection,
            .SeriennummernEintraege = New LagerEngine.SeriennummernEintragCollection,
            .PlatzHandle = Me.Parent.HerkunftsLPKennung
        }


        If (lagerPos.PlatzHandle = 0) Then
            lagerPos.PlatzHandle = Me.Parent.LagerplatzID
        End If

        lagerPos.MengeBasis = Me.MengeBasis
        lagerPos.Menge = Me.Menge

        For i = 0 To Me.MdePosRefChargen.Count - 1
            ch = Me.MdePosRefChargen(i)
            objExists = False


            For Each chargenEintrag As LagerEngine.ChargenEintrag In lagerPos.ChargenCollection
                If (chargenEintrag.Charge = ch.Charge) Then
                    objExists = True
                    chargeEintrag = chargenEintrag
                    Exit For
                End If
            Next

            ' A new lot entry is created whenever no existing entry matched, and then the child's
            ' quantity is added to it.
            If (Not objExists Or chargeEintrag Is Nothing) Then
                chargeEintrag = New LagerEngine.ChargenEintrag
                chargeEintrag.Charge = ch.Charge
                lagerPos.ChargenCollection.Add(chargeEintrag)
            End If

            chargeEintrag.Menge += ch.Menge
        Next

        For j = 0 To MdePosRefSeriennummern.Count - 1
            lagerPos.SeriennummernEintraege.Add(MdePosRefSeriennummern(j).ToSeriennummernEintrag)
        Next

        Return lagerPos

    End Function

    ''' <summary>
    ''' Erzeugt basierend auf DIESER Posref ein Integrations-LagerPosition-Objekt
    ''' um die Lagerbuchung damit zu tätigen. Es wird NUR die Artikelnummer aus der
    ''' Originalposition hinzugefügt.
    ''' </summary>
    Public Function ToLagerPositionWithArtikelnummer() As Integration.LagerPositionWithArtikel
        ' Unlike ToLagerPos, uses the position's storage place directly, only the base quantity,
        ' and the lot and serial lists exactly as the Chargen and Seriennummern properties build
        ' them, without merging. The article and variant come from the parent position.
        Dim rval As New Integration.LagerPositionWithArtikel With {
            .PlatzHandle = Me.Parent.LagerplatzID,
            .MengeBasis = MengeBasis,
            .ChargenCollection = Chargen,
            .SeriennummernEintraege = Seriennummern,
            .Artikelnummer = Me.Parent.Artikelnummer,
            .AuspraegungId = Me.Parent.AuspraegungID
        }

        Return rval
    End Function

    ''' <summary>
    ''' Reads the field so that counting never creates the collection. Returns 0 when it was never
    ''' created.
    ''' </summary>
    Public Function CountPaletten() As Integer
        If _mdePosRefPaletten Is Nothing Then Return 0

        Return _mdePosRefPaletten.Count
    End Function
#End Region

    ''' <summary>
    ''' Merges lots into lagerPos. Entries with an empty lot or zero quantity are skipped. A lot
    ''' equal to an existing entry, ignoring case under the invariant culture, adds its quantity
    ''' there. Otherwise a new entry with lot, quantity and stock handle is appended. Returns True
    ''' after merging; with no collection, or after a logged exception, the default False.
    ''' </summary>
    Private Function RueckmeldungAddChargen(ByVal lagerPos As LagerEngine.LagerPosition, ByVal colChargen As LagerEngine.ChargenEintragCollection) As Boolean
        Try

            If (colChargen IsNot Nothing) Then
                If (lagerPos.ChargenCollection Is Nothing) Then
                    lagerPos.ChargenCollection = New LagerEngine.ChargenEintragCollection
                End If

                For Each ch As LagerEngine.ChargenEintrag In colChargen
                    Dim bNewEntry As Boolean = False
                    If (Not Info.IsNullOrEmpty(ch.Charge) And ch.Menge <> 0) Then

                        For Each tmpChargenEintrag As LagerEngine.ChargenEintrag In lagerPos.ChargenCollection

                            If (String.Equals(tmpChargenEintrag.Charge, ch.Charge, StringComparison.InvariantCultureIgnoreCase)) Then
                                ' The flag is True when a matching entry was found and has already
                                ' received the quantity.
                                bNewEntry = True
                                tmpChargenEintrag.Menge += ch.Menge
                                Exit For
                            End If
                        Next

                        If Not (bNewEntry) Then
                            ' Menge hinzufügen
                            Dim tmpChargenEintrag As LagerEngine.ChargenEintrag = New LagerEngine.ChargenEintrag With {
                                .Charge = ch.Charge,
                                .Menge = ch.Menge,
                                .BestandsHandle = ch.BestandsHandle
                            }
                            lagerPos.ChargenCollection.Add(tmpChargenEintrag)
                        End If
                    End If
                Next

                Return True
            End If

        Catch ex As Exception
            LogError(ex, Errors)
        End Try
    End Function

    ''' <summary>
    ''' Appends each non-empty serial number not yet on lagerPos. A number already present, compared
    ''' by String.Equals and so case-sensitive, is reported on errorInfo as error 5408 using
    ''' resource text 608, and skipped. With no collection, Exit Try ends the function with the
    ''' default False. After a logged exception it returns False.
    ''' </summary>
    Private Function RueckmeldungAddSeriennummern(ByVal lagerPos As LagerEngine.LagerPosition, ByVal colSeriennummern As LagerEngine.SeriennummernEintragCollection, ByVal errorInfo As ApplicationStateInfo) As Boolean
        Dim sn As LagerEngine.SeriennummernEintrag = Nothing
        Dim snEi As LagerEngine.SeriennummernEintrag = Nothing

        Try
            If (colSeriennummern Is Nothing) Then Exit Try

            If lagerPos.SeriennummernEintraege Is Nothing Then
                lagerPos.SeriennummernEintraege = New LagerEngine.SeriennummernEintragCollection
            End If

            Dim i As Integer
            For i = 0 To colSeriennummern.Count - 1
                Dim entryExists As Boolean = False

                snEi = colSeriennummern(i)

                If (Not Info.IsNullOrEmpty(snEi.Seriennummer)) Then

                    For Each snEintrag As LagerEngine.SeriennummernEintrag In lagerPos.SeriennummernEintraege
                        sn = snEintrag
                        If (String.Equals(sn.Seriennummer, snEi.Seriennummer)) Then
                            errorInfo.AppendError(5408, StringHelper.ReplaceString(MdeConst.LoadResString(608), String.Empty, ConversionHelper.ToString(sn)))
                            entryExists = True
                            Exit For
                        End If
                    Next

                    If (Not entryExists) Then
                        lagerPos.SeriennummernEintraege.Add(snEi)
                    End If

                End If

            Next


            Return True

        Catch ex As Exception
            LogError(ex, Errors)
            Return False
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Detaches the parent, disposes every child and drops the collections, then clears and drops
    ''' the feedback collection and the errors. Each field is checked first, so disposal never
    ''' creates an empty collection just to dispose it.
    ''' </summary>
    Private Sub DisposeObjects()

        _parent = Nothing

        ' Charge
        If (_mdePosRefChargen IsNot Nothing) Then
            For Each chargenPosRef In Me.MdePosRefChargen
                chargenPosRef.Dispose()
            Next
            _mdePosRefChargen = Nothing
        End If

        ' Seriennummer
        If (_mdePosRefSeriennummern IsNot Nothing) Then
            For Each sn In MdePosRefSeriennummern
                sn.Dispose()
            Next
            _mdePosRefSeriennummern = Nothing
        End If

        ' Palette
        If (_mdePosRefPaletten IsNot Nothing) Then
            For Each palPosRef In Me.MdePosRefPaletten
                palPosRef.Dispose()
            Next
            _mdePosRefPaletten = Nothing
        End If

        ' Rückmeldungen
        If (_mdePosRefRmCol IsNot Nothing) Then
            _mdePosRefRmCol.Clear()
            _mdePosRefRmCol = Nothing
        End If

        If (_errors IsNot Nothing) Then

            _errors.Clear()
            _errors = Nothing
        End If
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Cleanup runs only when disposing is True, that is, when called from Dispose. Derived classes
    ''' can override this to add their own cleanup.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            DisposeObjects()
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Tells the runtime that the finalizer no longer needs to run for this object.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
