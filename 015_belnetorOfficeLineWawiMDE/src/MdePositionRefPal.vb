' Holds one pallet entry that belongs to an MDE document position reference: its key fields,
' shipping unit and year, quantities, weights, dimensions, scan data and a child collection of
' colli entries. Each key setter marks the object dirty and pushes the new value to every colli,
' so the children always carry the parent's key. Initialize must supply the Mandant before user
' fields, Save, Delete, RueckmeldungGescannt or addMdePositionPaletteColli are used, because all
' of them read it. Rows are read through ReadKeys and written through
' MdeBelegPositionReferenzPalDataProvider. Most methods log exceptions into the lazily built
' Errors object instead of throwing.
Option Explicit On
Option Strict On

Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.Core.Tools
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten


Public Class MdePositionRefPal
    Implements IDisposable

    Private Const _modulname As String = "MdePositionRefPal"

#Region "Private Members"
    ''' <summary>
    ''' Set only by Initialize and cleared by Dispose; while it is Nothing, UserProperties returns
    ''' Nothing and the database methods fail on the first access to _man.
    ''' </summary>
    Private _man As Mandant
    Private _parent As MdePositionReferenz

    ''' <summary>
    ''' The seven fields from here to _referenzBelPosStId form the row key used by Delete and by the
    ''' data provider. ReadKeys writes them directly, so loading neither marks the object dirty nor
    ''' cascades to collis.
    ''' </summary>
    Private _machineID As String = String.Empty
    Private _sessionId As Integer
    Private _mdeBelID As Long
    Private _aenderungsNummer As Integer
    Private _mdeBelPosId As Integer
    Private _mdeBelPosPalId As Integer
    Private _referenzBelPosId As Integer
    Private _referenzBelPosStId As Integer

    ''' <summary>
    ''' Created on first use by the MdePosRefPalCollis getter. Every key setter enumerates it, so
    ''' the first key assignment already creates an empty collection.
    ''' </summary>
    Private _mdePosRefPalCollis As MdePosRefPalCollis

    Private _versandeinheit As String = String.Empty
    Private _belegJahr As Short
    Private _stID As Integer
    Private _referenzStID As Integer
    Private _menge As Decimal
    Private _mengeBasis As Decimal
    Private _gescanntMitVersandeinheit As String = String.Empty
    Private _gescanntMitBelegJahr As Short
    Private _bruttogewicht As Decimal
    Private _nettogewicht As Decimal
    Private _taragewicht As Decimal
    Private _laenge As Decimal
    Private _breite As Decimal
    Private _hoehe As Decimal
    Private _anzahlLagen As Integer
    Private _anzahlIEKartonProLage As Integer

    Private _rowGuid As String = String.Empty
    Private _errors As MDEApplicationStateInfo
    Private _dirty As Boolean
    ''' <summary>
    ''' Both pallet references are kept as Object and cast in the getters; CType of Nothing yields
    ''' Nothing, so an unset pallet reads as Nothing.
    ''' </summary>
    Private _palette As Object
    Private _palettePos As Object
    ''' <summary>
    ''' Only Clear touches this flag, resetting it to False.
    ''' </summary>
    Private _palInited As Boolean

    Private _mcolUserProperties As UserDefinedFieldCollection
    Private _garritixProperties As ParameterBag

#End Region

#Region "Properties"
    ''' <summary>
    ''' Setting Palette directly leaves the position alone, but any later PalettePosition assignment
    ''' overwrites the pallet with the position's own parent.
    ''' </summary>
    Public Property Palette() As IPalette
        Get
            Return CType(_palette, IPalette)
        End Get
        Set(ByVal Value As IPalette)
            _palette = Value
        End Set
    End Property

    Public Property PalettePosition() As IPalettePosition
        Get
            Return CType(_palettePos, IPalettePosition)

        End Get
        Set(ByVal Value As IPalettePosition)
            ' The pallet is always taken from the new position's ParentPalette, so pallet and
            ' position stay consistent; assigning Nothing clears both.
            _palettePos = Value
            If (Value Is Nothing) Then
                _palette = Nothing
            Else
                _palette = Value.ParentPalette
            End If

        End Set
    End Property

    Public ReadOnly Property MdePosRefPalCollis() As MdePosRefPalCollis
        Get
            ' The collection receives this object as its owner, so every colli created through it
            ' belongs to this pallet entry.
            If _mdePosRefPalCollis Is Nothing Then

                _mdePosRefPalCollis = New MdePosRefPalCollis(Me)
            End If
            Return _mdePosRefPalCollis
        End Get
    End Property

    Public Property Parent() As MdePositionReferenz
        Get
            Return _parent
        End Get
        Set(ByVal Value As MdePositionReferenz)
            ' Marks dirty even when the same parent is assigned again. An Errors object that
            ' already exists keeps the parent Errors it was built with.
            _parent = Value
            _dirty = True
        End Set
    End Property

    Public Property MachineID() As String
        Get
            Return _machineID
        End Get
        Set(ByVal Value As String)
            ' String.Equals treats Nothing and an empty string as different, so replacing an empty
            ' MachineID with Nothing still marks dirty and cascades.
            If Not String.Equals(Value, _machineID) Then

                _dirty = True
                _machineID = Value
                ' Cascade this operation
                Dim mc As MdePositionRefPalColli
                ' Each colli receives the same MachineID so that its key matches the parent's.
                ' Reading MdePosRefPalCollis here creates the collection if it is missing.
                For Each mc In Me.MdePosRefPalCollis
                    mc.MachineID = Value
                Next

            End If
        End Set
    End Property

    Public Property sessionId() As Integer
        Get
            Return _sessionId
        End Get
        Set(ByVal Value As Integer)
            ' Object.Equals on the boxed integers compares values, so assigning the current value
            ' changes nothing and cascades nothing.
            If Not Object.Equals(Value, _sessionId) Then

                _dirty = True
                _sessionId = Value

                ' Cascade this operation
                Dim mc As MdePositionRefPalColli
                For Each mc In Me.MdePosRefPalCollis
                    mc.SessionID = Value
                Next

            End If
        End Set
    End Property

    Public Property MdeBelID() As Long
        Get
            Return _mdeBelID
        End Get
        Set(ByVal Value As Long)
            If Not Object.Equals(Value, _mdeBelID) Then
                _dirty = True
                _mdeBelID = Value

                ' Cascade this operation
                Dim mc As MdePositionRefPalColli
                For Each mc In Me.MdePosRefPalCollis
                    mc.MdeBelID = Value
                Next

            End If
        End Set
    End Property

    Public Property MdeBelPosId() As Integer
        Get
            Return _mdeBelPosId
        End Get
        Set(ByVal Value As Integer)
            If Not Object.Equals(Value, _mdeBelPosId) Then
                _dirty = True
                _mdeBelPosId = Value

                ' Cascade this operation
                Dim mc As MdePositionRefPalColli
                For Each mc In Me.MdePosRefPalCollis
                    mc.MdeBelPosId = Value
                Next

            End If
        End Set
    End Property

    Public Property MdeBelPosPalID() As Integer
        Get
            Return _mdeBelPosPalId
        End Get
        Set(ByVal Value As Integer)
            If Not Object.Equals(Value, _mdeBelPosPalId) Then
                _dirty = True
                _mdeBelPosPalId = Value

                ' Cascade this operation
                Dim mc As MdePositionRefPalColli
                For Each mc In Me.MdePosRefPalCollis
                    mc.MdeBelPosPalID = Value
                Next

            End If
        End Set
    End Property

    Public Property ReferenzBelPosId() As Integer
        Get
            Return _referenzBelPosId
        End Get
        Set(ByVal Value As Integer)
            If Not Object.Equals(Value, _referenzBelPosId) Then
                _dirty = True
                _referenzBelPosId = Value

                ' Cascade this operation
                Dim mc As MdePositionRefPalColli
                For Each mc In Me.MdePosRefPalCollis
                    mc.ReferenzBelPosId = Value
                Next

            End If
        End Set
    End Property

    Public Property ReferenzBelPosStId() As Integer
        Get
            Return _referenzBelPosStId
        End Get
        Set(ByVal Value As Integer)
            If Not Object.Equals(Value, _referenzBelPosStId) Then
                _dirty = True
                _referenzBelPosStId = Value

                ' Cascade this operation
                Dim mc As MdePositionRefPalColli
                For Each mc In Me.MdePosRefPalCollis
                    mc.ReferenzBelPosStId = Value
                Next

            End If
        End Set
    End Property

    Public Property Dirty() As Boolean
        Get
            Return _dirty
        End Get
        Set(ByVal Value As Boolean)

            ' Only a False value is pushed to the collis, so clearing the flag resets the whole
            ' tree, while setting True marks only this entry.
            If Not Value Then
                Dim mc As MdePositionRefPalColli
                For Each mc In Me.MdePosRefPalCollis
                    mc.Dirty = Value
                Next

            End If

            _dirty = Value

        End Set
    End Property

    Public Property AenderungsNummer() As Integer
        Get
            Return _aenderungsNummer
        End Get
        Friend Set(ByVal Value As Integer)
            If Not Object.Equals(Value, _aenderungsNummer) Then
                _dirty = True
                _aenderungsNummer = Value

                ' Cascade this operation
                Dim mc As MdePositionRefPalColli
                For Each mc In Me.MdePosRefPalCollis
                    mc.AenderungsNummer = Value
                Next

            End If
        End Set
    End Property

    Public Property Versandeinheit() As String
        Get
            Return _versandeinheit
        End Get
        Set(ByVal Value As String)
            ' The OR keeps an existing dirty flag, so assigning an unchanged value never clears
            ' it. VB's <> treats Nothing and "" as equal, unlike MachineID's String.Equals, so
            ' switching between them does not mark dirty here.
            _dirty = _dirty Or (Value <> _versandeinheit)
            _versandeinheit = Value
        End Set
    End Property
    Public Property Belegjahr() As Short
        Get
            Return _belegJahr
        End Get
        Set(ByVal Value As Short)
            _dirty = _dirty Or (Value <> _belegJahr)
            _belegJahr = Value
        End Set
    End Property

    Public Property StID() As Integer
        Get
            Return _stID
        End Get
        Set(ByVal Value As Integer)
            ' Unlike the comparing setters, StID and ReferenzStID mark dirty on every assignment,
            ' even when the value is unchanged.
            _stID = Value
            _dirty = True
        End Set
    End Property

    Public Property ReferenzStID() As Integer
        Get
            Return _referenzStID
        End Get
        Set(ByVal Value As Integer)
            _referenzStID = Value
            _dirty = True
        End Set
    End Property

    Public Property Menge() As Decimal
        Get
            Return _menge
        End Get
        Set(ByVal Value As Decimal)
            _dirty = _dirty Or (Value <> _menge)
            _menge = Value
        End Set
    End Property

    Public Property MengeBasis() As Decimal
        Get
            Return _mengeBasis
        End Get
        Set(ByVal Value As Decimal)
            _dirty = _dirty Or (Value <> _mengeBasis)
            _mengeBasis = Value
        End Set
    End Property


    Public Property Bruttogewicht() As Decimal
        Get
            Return _bruttogewicht
        End Get
        Set(ByVal Value As Decimal)
            _dirty = _dirty Or (Value <> _bruttogewicht)
            _bruttogewicht = Value
        End Set
    End Property
    Public Property Nettogewicht() As Decimal
        Get
            Return _nettogewicht
        End Get
        Set(ByVal Value As Decimal)
            _dirty = _dirty Or (Value <> _nettogewicht)
            _nettogewicht = Value
        End Set
    End Property
    Public Property Taragewicht() As Decimal
        Get
            Return _taragewicht
        End Get
        Set(ByVal Value As Decimal)
            _dirty = _dirty Or (Value <> _taragewicht)
            _taragewicht = Value
        End Set
    End Property

    Public Property Laenge() As Decimal
        Get
            Return _laenge
        End Get
        Set(ByVal Value As Decimal)
            _dirty = _dirty Or (Value <> _laenge)
            _laenge = Value
        End Set
    End Property
    Public Property Breite() As Decimal
        Get
            Return _breite
        End Get
        Set(ByVal Value As Decimal)
            _dirty = _dirty Or (Value <> _breite)
            _breite = Value
        End Set
    End Property
    Public Property Hoehe() As Decimal
        Get
            Return _hoehe
        End Get
        Set(ByVal Value As Decimal)
            _dirty = _dirty Or (Value <> _hoehe)
            _hoehe = Value
        End Set
    End Property

    Public Property AnzahlLagen() As Integer
        Get
            Return _anzahlLagen
        End Get
        Set(ByVal Value As Integer)
            _dirty = _dirty Or (Value <> _anzahlLagen)
            _anzahlLagen = Value
        End Set
    End Property
    Public Property AnzahlIEKartonProLage() As Integer
        Get
            Return _anzahlIEKartonProLage
        End Get
        Set(ByVal Value As Integer)
            _dirty = _dirty Or (Value <> _anzahlIEKartonProLage)
            _anzahlIEKartonProLage = Value
        End Set
    End Property
    Public Property GescanntMitVersandeinheit() As String
        Get
            Return _gescanntMitVersandeinheit
        End Get
        Set(ByVal Value As String)
            _dirty = _dirty Or (Value <> _gescanntMitVersandeinheit)
            _gescanntMitVersandeinheit = Value
        End Set
    End Property
    Public Property GescanntMitBelegJahr() As Short
        Get
            Return _gescanntMitBelegJahr
        End Get
        Set(ByVal Value As Short)
            _dirty = _dirty Or (Value <> _gescanntMitBelegJahr)
            _gescanntMitBelegJahr = Value
        End Set
    End Property

    Public Property RowGuid() As String
        Get
            Return _rowGuid
        End Get
        Set(ByVal Value As String)
            _dirty = _dirty Or (Value <> _rowGuid)
            _rowGuid = Value
        End Set
    End Property

    Public Property UserProperties() As UserDefinedFieldCollection
        Get
            ' The field definitions for "MDE-BelegpositionPalette" are fetched once and cached.
            ' Without a Mandant the getter returns Nothing, and the default property below then
            ' fails on Contains.
            If _mcolUserProperties Is Nothing And Not _man Is Nothing Then

                _mcolUserProperties = _man.UserDefinedFieldManager.GetUserDefinedFields("MDE-BelegpositionPalette")

            End If
            Return _mcolUserProperties
        End Get
        Set(ByVal Value As UserDefinedFieldCollection)
            _mcolUserProperties = Value
        End Set

    End Property
    ''' <summary>
    ''' This is the default property, so obj("name") reads or writes a user field. Unknown names
    ''' read as DBNull.Value, and writes to unknown names are silently ignored.
    ''' </summary>
    Default Public Property UserDefinedProperty(ByVal name As String) As Object
        Get
            If UserProperties.Contains(name) Then
                Return UserProperties(name).Value
            End If

            Return DBNull.Value
        End Get
        Set(ByVal value As Object)
            If UserProperties.Contains(name) Then
                UserProperties(name).Value = value
            End If
        End Set

    End Property

    Public ReadOnly Property GarritixProperties() As ParameterBag
        Get
            ' Created on demand. Clear, CopyValues and Equal never touch this bag.
            If _garritixProperties Is Nothing Then

                _garritixProperties = New ParameterBag()
            End If
            Return _garritixProperties
        End Get
    End Property

    Public ReadOnly Property Errors() As MDEApplicationStateInfo
        Get
            ' Built once, on first access, from the parent's Errors if a parent exists and from
            ' the "Versandeinheit:Belegjahr" label current at that moment. For example, unit "A"
            ' and year 7 give "A:7"; later changes to those fields do not update the label.
            If (_errors Is Nothing) Then
                Dim p As MDEApplicationStateInfo = Nothing
                If Me.Parent IsNot Nothing Then
                    p = Me.Parent.Errors
                End If

                _errors = New MDEApplicationStateInfo(p, ToPalettenString())
            End If

            Return _errors
        End Get
    End Property

    Public ReadOnly Property istFehler() As Boolean
        Get
            ' Reading this also creates Errors if it does not exist yet, freezing its label as
            ' described above.
            Return Errors.NumberOfErrors > 0
        End Get
    End Property

    Public ReadOnly Property istWarnung() As Boolean
        Get
            Return Errors.NumberOfWarnings > 0
        End Get
    End Property

    Public ReadOnly Property Warnungen(Optional ByVal del As String = vbCrLf) As String
        Get
            Dim err As ApplicationStateInfoItem
            Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder
            ' The delimiter goes only between entries. Two warnings "x" and "y" give "x", vbCrLf,
            ' "y"; no warnings give an empty string. Fehler below joins errors the same way.
            For Each err In Errors.Warnings
                sb.Append(If(sb.Length > 0, del, String.Empty)).Append(err.Description)
            Next
            Return sb.ToString
        End Get
    End Property

    Public ReadOnly Property Fehler(Optional ByVal del As String = vbCrLf) As String
        Get
            Dim err As ApplicationStateInfoItem
            Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder
            For Each err In Errors.Errors
                sb.Append(If(sb.Length > 0, del, String.Empty)).Append(err.Description)
            Next
            Return sb.ToString
        End Get
    End Property

#End Region

#Region "Constructor"
    Public Sub New()
    End Sub
#End Region

#Region "Initialze"

    ''' <summary>
    ''' Only stores the Mandant, and the catch rethrows, so the result is always True and any
    ''' failure propagates.
    ''' </summary>
    Public Function Initialize(ByVal man As Mandant) As Boolean
        Try
            _man = man

            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "ToString"
    ''' <summary>
    ''' Always formats, even when empty; an empty unit with year 0 gives ":0". ToString instead
    ''' returns an empty string when the unit is empty.
    ''' </summary>
    Public Function ToPalettenString() As String
        Return String.Format("{0}:{1}", Versandeinheit, Belegjahr)
    End Function

    Public Overrides Function ToString() As String
        If Not String.IsNullOrEmpty(_versandeinheit) Then
            Return String.Format("{0}:{1}", _versandeinheit, _belegJahr)
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Same format as ToString, but built from the scanned unit and year, so it shows which pallet
    ''' the scan actually matched.
    ''' </summary>
    Public Function ToStringGescannt() As String
        If Not String.IsNullOrEmpty(_gescanntMitVersandeinheit) Then
            Return String.Format("{0}:{1}", _gescanntMitVersandeinheit, _gescanntMitBelegJahr)
        End If

        Return String.Empty
    End Function

#End Region

#Region "Create MdePositionRefPalColli "

    ''' <summary>
    ''' Creates a colli that copies this entry's seven key values and uses colliID unchanged as its
    ''' own ID, then appends it to the collection. On any exception it logs into Errors and returns
    ''' Nothing instead of a colli.
    ''' </summary>
    Public Function addMdePositionPaletteColli(ByVal colliID As Integer, ByVal grai As String) As MdePositionRefPalColli
        Try
            Dim c As New MdePositionRefPalColli()
            With c
                ' Initialize comes first, so the colli has the Mandant before its setters and
                ' Colli are used.
                .Initialize(_man)
                .Parent = Me
                .MachineID = MachineID
                .SessionID = Me.sessionId
                .MdeBelID = Me.MdeBelID
                .MdeBelPosId = Me.MdeBelPosId
                .MdeBelPosPalID = Me.MdeBelPosPalID
                .ReferenzBelPosId = ReferenzBelPosId
                .ReferenzBelPosStId = ReferenzBelPosStId

                .MdeBelPosPalColliID = colliID ' Index in collection
                .Colli.GRAI = grai
            End With

            Me.MdePosRefPalCollis.Add(c)
            Return c
        Catch ex As Exception
            Tools.LogError(ex, Errors)
            Return Nothing
        End Try
    End Function

    Public Overloads Function Save(lSaveMode As MdeEnum.MDE_SAVE_MODE, aenderungsNummer As Integer) As Boolean
        ' In archive mode the change number is stamped before saving. It goes through the Friend
        ' setter and so cascades to every colli before the provider writes.
        If lSaveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            Me.AenderungsNummer = aenderungsNummer
        End If
        MdeBelegPositionReferenzPalDataProvider.Save(_man, Me, lSaveMode)
        ' Only this entry's own flag is cleared; unlike Dirty = False, it does not reset the
        ' collis. Exceptions from the provider propagate, so the flag stays set when saving fails.
        _dirty = False
        Return True
    End Function

    Public Function Load(machId As String, sessionId As Integer, belegID As Long, belPosID As Integer, mdeBelPosPalID As Integer, referenzBelPosId As Integer, referenzBelPosStId As Integer, ByVal lSaveMode As MdeEnum.MDE_SAVE_MODE, ByVal aenderungsNummer As Integer) As Boolean
        ' Every call throws; rows are loaded through the data provider, which fills keys via
        ' ReadKeys.
        Throw New NotSupportedException("Load ist veraltet. MdeBelegPositionReferenzPalDataProvider.LoadMdeBelPosRefPaletten() verwenden.")
    End Function

    ''' <summary>
    ''' Fills only the key fields from the current reader row, bypassing the setters. The change
    ''' number is read only in archive mode, because only then does the row carry an AenderungsNr
    ''' column that this method reads.
    ''' </summary>
    Friend Function ReadKeys(reader As IGenericReader, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As Boolean
        _machineID = reader.GetString("MachineID")
        _sessionId = reader.GetInt32("SessionID")
        _mdeBelID = reader.GetInt64("MdeBelID")
        _mdeBelPosId = reader.GetInt32("MdeBelPosID")
        _mdeBelPosPalId = reader.GetInt32("MdeBelPosPalID")
        _referenzBelPosId = reader.GetInt32("ReferenzBelPosID")
        _referenzBelPosStId = reader.GetInt32("ReferenzBelPosStID")
        If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            _aenderungsNummer = reader.GetInt32("AenderungsNr")
        End If
    End Function

    ''' <summary>
    ''' Resets keys, unit, year, StIDs, scan fields and RowGuid, and drops user fields and errors.
    ''' Quantities, weights, dimensions, layer counts, the change number, the pallet references and
    ''' the collis keep their values.
    ''' </summary>
    Public Sub Clear()
        Try
            _machineID = String.Empty
            _sessionId = 0
            _mdeBelID = 0
            _mdeBelPosId = 0
            _mdeBelPosPalId = 0
            _referenzBelPosId = 0
            _referenzBelPosStId = 0
            _versandeinheit = String.Empty
            _belegJahr = 0
            _stID = 0
            _referenzStID = 0
            _gescanntMitVersandeinheit = String.Empty
            _gescanntMitBelegJahr = 0

            _rowGuid = String.Empty
            If _mcolUserProperties IsNot Nothing Then

                _mcolUserProperties.Clear()
                _mcolUserProperties = Nothing
            End If
            If _errors IsNot Nothing Then
                _errors.Clear()

                _errors = Nothing
            End If

            ' The fresh Errors object has no parent and is labelled from the cleared fields,
            ' giving ":0".
            _errors = New MDEApplicationStateInfo(Nothing, ToPalettenString())
            _dirty = False

            _palInited = False

        Catch ex As Exception
            Tools.LogError(ex, Errors)
        End Try
    End Sub

    Public Sub ClearFehler()
        Me.Errors.Clear()
        ' Marked dirty so that the cleared error state is written on the next save.
        _dirty = True
    End Sub

    ''' <summary>
    ''' Deletes exactly one row, matched on Mandant plus all seven key columns. Only MachineID is
    ''' quoted through SqlStrings.ToSqlString; the numbers are concatenated as they are. Colli rows
    ''' are not deleted here, it always returns True, and database errors propagate.
    ''' </summary>
    Public Overloads Function Delete() As Boolean
        Dim strSQL As String = "DELETE FROM abaMdeBelegePositionenReferenzPal" & String.Empty
        strSQL &= " WHERE (Mandant = " & _man.Id & ")"
        strSQL &= " AND (MachineID = " & SqlStrings.ToSqlString(_machineID) & ")"
        strSQL &= " AND (SessionId = " & _sessionId & ")"
        strSQL &= " AND (MdeBelID = " & _mdeBelID & ")"
        strSQL &= " AND (MdeBelPosId = " & _mdeBelPosId & ")"
        strSQL &= " AND (MdeBelPosPalID = " & _mdeBelPosPalId & ")"
        strSQL &= " AND (ReferenzBelPosId = " & _referenzBelPosId & ")"
        strSQL &= " AND (ReferenzBelPosStId = " & _referenzBelPosStId & ")"

        _man.MainDevice.GenericConnection.ExecuteNonQuery(strSQL)

        Return True
    End Function

    Public Sub CopyValues(ByVal sourcePosRefPal As MdePositionRefPal, ByVal deepCopy As Boolean, ByVal onlyInfos As Boolean)
        Try
            If sourcePosRefPal Is Nothing Then
                Return
            End If

            With sourcePosRefPal
                ' With onlyInfos the RowGuid and the first five keys stay as they are, so the copy
                ' keeps its own identity but still takes over the reference position and step IDs.
                If Not onlyInfos Then
                    ' An empty source RowGuid never overwrites an existing one.
                    If Not Info.IsNullOrEmpty(.RowGuid) Then
                        RowGuid = .RowGuid
                    End If
                    ' The values are copied through the setters, so dirty flags are updated and
                    ' key changes cascade to this entry's existing collis.
                    MachineID = .MachineID
                    sessionId = .sessionId
                    MdeBelID = .MdeBelID
                    MdeBelPosId = .MdeBelPosId
                    MdeBelPosPalID = .MdeBelPosPalID
                End If

                ReferenzBelPosId = .ReferenzBelPosId
                ReferenzBelPosStId = .ReferenzBelPosStId
                Belegjahr = .Belegjahr

                Versandeinheit = .Versandeinheit
                StID = .StID
                ReferenzStID = .ReferenzStID
                Menge = .Menge
                MengeBasis = .MengeBasis

                Bruttogewicht = .Bruttogewicht
                Nettogewicht = .Nettogewicht
                Taragewicht = .Taragewicht
                Laenge = .Laenge
                Breite = .Breite
                Hoehe = .Hoehe
                AnzahlLagen = .AnzahlLagen
                AnzahlIEKartonProLage = .AnzahlIEKartonProLage
                GescanntMitVersandeinheit = .GescanntMitVersandeinheit
                GescanntMitBelegJahr = .GescanntMitBelegJahr

                .Errors.CopyTo(Errors)

                ' The change number is written to the field directly, so it neither marks dirty
                ' nor cascades to the collis.
                Me._aenderungsNummer = .AenderungsNummer

                ' Only user fields defined on both objects are copied; fields that exist on one
                ' side only are skipped.
                For Each prop As UserDefinedField In .UserProperties
                    If UserProperties.Contains(prop.Name) Then
                        UserProperties(prop.Name).Value = prop.Value
                    End If
                Next

                ' Deep copy appends one colli per source colli using the source's ID and GRAI,
                ' without clearing existing collis first, so calling it twice duplicates them.
                If deepCopy Then

                    Dim posRefPalCollis As MdePositionRefPalColli

                    For Each posRefPalCollis In .MdePosRefPalCollis

                        Dim colli As MdePositionRefPalColli = Me.addMdePositionPaletteColli(posRefPalCollis.MdeBelPosPalColliID, posRefPalCollis.Colli.GRAI)
                        With colli
                            .CopyValues(posRefPalCollis, onlyInfos)
                        End With
                    Next
                End If
            End With

        Catch ex As Exception
            ' Any failure, including one partway through, is logged into this entry's Errors, and
            ' fields copied before the failure keep their new values.
            Tools.LogError(ex, Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True for the same instance. Otherwise it compares keys, unit and year, StIDs,
    ''' quantities, weights, dimensions and layer counts; it does not compare RowGuid, the scanned
    ''' unit and year, the change number or the collis.
    ''' </summary>
    Public Function Equal(ByVal posRefCh As MdePositionRefPal) As Boolean
        Try
            If posRefCh Is Nothing Then
                Return False
            End If

            If Object.ReferenceEquals(Me, posRefCh) Then
                Return True
            End If

            Dim result As Boolean

            With posRefCh

                ' The non-short-circuit And evaluates every comparison even after a mismatch, so
                ' the result is True only if every field matches.
                result = MachineID = .MachineID
                result = result And sessionId = .sessionId
                result = result And MdeBelID = .MdeBelID
                result = result And MdeBelPosId = .MdeBelPosId
                result = result And MdeBelPosPalID = .MdeBelPosPalID
                result = result And ReferenzBelPosId = .ReferenzBelPosId
                result = result And ReferenzBelPosStId = .ReferenzBelPosStId
                result = result And Belegjahr = .Belegjahr

                result = result And Versandeinheit = .Versandeinheit
                result = result And StID = .StID
                result = result And ReferenzStID = .ReferenzStID
                result = result And Menge = .Menge
                result = result And MengeBasis = .MengeBasis

                result = result And Bruttogewicht = .Bruttogewicht
                result = result And Nettogewicht = .Nettogewicht
                result = result And Taragewicht = .Taragewicht
                result = result And Laenge = .Laenge
                result = result And Breite = .Breite

                result = result And Hoehe = .Hoehe
                result = result And AnzahlLagen = .AnzahlLagen
                result = result And AnzahlIEKartonProLage = .AnzahlIEKartonProLage


                ' User fields are compared as strings via ConversionHelper. The loop runs over the
                ' other object's fields, so a field missing here makes the lookup throw, and the
                ' catch below then logs the exception.
                For Each prop As UserDefinedField In .UserProperties
                    result = result And ConversionHelper.ToString(UserProperties(prop.Name).Value) = ConversionHelper.ToString(prop.Value)
                Next

                Return result
            End With

        Catch ex As Exception
            ' After logging, the function falls through without a Return and yields False.
            Tools.LogError(ex, Errors)
        End Try
    End Function

    ''' <summary>
    ''' Marks the stored pallet rows of this entry's unit and year as scanned, using the given date,
    ''' transport unit and, optionally, storage location.
    ''' </summary>
    Public Sub RueckmeldungGescannt(ByVal gescanntDatum As Date, ByVal transportEinheit As String, ByVal lagerplatzIDNew As Integer)
        Try
            Dim sqlFilter As String = "(Mandant = " & _man.Id & ")"
            sqlFilter &= " AND (Versandeinheit = " & SqlStrings.ToSqlString(Me.Versandeinheit) & ")"
            sqlFilter &= " AND (Belegjahr = " & Me.Belegjahr & ")"
            sqlFilter &= " AND ((GescanntDatum IS NULL)"
            ' Date.FromOADate(0) is the OLE Automation base date, so a null date or any date at or
            ' before that base counts as not yet scanned.
            sqlFilter &= " OR (GescanntDatum <= " & DateTimeHelper.DateToAdo(Date.FromOADate(0)) & "))"
            ' Because the SET clause turns this flag to -1, a second call finds no matching rows
            ' and changes nothing.
            sqlFilter &= " AND (IstScanVerarbeitet = 0)"

            Dim esSeT As String = "GescanntDatum = " & DateTimeHelper.DateToAdo(gescanntDatum)
            esSeT &= ", IstScanVerarbeitet = -1"
            ' An empty transport unit writes NULL instead of an empty string.
            If Not Info.IsNullOrEmpty(transportEinheit) Then
                esSeT &= ", Transporteinheit = " & SqlStrings.ToSqlString(transportEinheit)
            Else
                esSeT &= ", Transporteinheit = NULL"
            End If

            esSeT &= ", IstGeloescht = 0"
            esSeT &= ", IstInBestand = -1"

            ' The storage location changes only for positive IDs; 0 or a negative value leaves it
            ' untouched.
            If lagerplatzIDNew > 0 Then
                esSeT &= ", LagerplatzID = " & lagerplatzIDNew
            End If

            Dim sql As String = "UPDATE abaPaletten" & String.Empty
            sql &= " SET " & esSeT
            sql &= " WHERE " & sqlFilter

            ' Failures are logged into Errors rather than thrown, so the caller cannot tell from
            ' this method whether any row was updated.
            _man.MainDevice.GenericConnection.ExecuteNonQuery(sql)

        Catch ex As Exception
            Tools.LogError(ex, Errors)
        End Try
    End Sub

    Public Sub SetParent(ByVal parent As MdePositionReferenz)
        ' Goes through the Parent setter, so the entry is marked dirty.
        Me.Parent = parent
    End Sub

#End Region

#Region "Private"

    ''' <summary>
    ''' After this, MdePosRefPalCollis and Errors rebuild new empty objects on their next access,
    ''' while UserProperties returns Nothing because the Mandant is gone.
    ''' </summary>
    Private Sub DisposeObjects()


        ' This object will not dispose but only de-reference any objects it holds
        _man = Nothing
        _parent = Nothing
        _palette = Nothing
        _palettePos = Nothing


        If _mdePosRefPalCollis IsNot Nothing Then
            ' The collection is cleared before it is dropped; whatever Clear does with the colli
            ' objects themselves is left to that collection.
            _mdePosRefPalCollis.Clear()
            _mdePosRefPalCollis = Nothing
        End If

        If _mcolUserProperties IsNot Nothing Then

            _mcolUserProperties.Clear()

            _mcolUserProperties = Nothing
        End If

        If _errors IsNot Nothing Then
            _errors.Clear()

            _errors = Nothing
        End If

    End Sub

#End Region

#Region "IDisposable Support"

    ''' <summary>
    ''' The class declares no finalizer, so disposing is False only when a derived class passes it,
    ''' and in that case nothing is released.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            DisposeObjects()
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
