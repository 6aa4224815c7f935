' Holds one MDE feedback record for production booking (an activity or a downtime) in memory,
' stores it in abaMdeRueckMeldungen or, with a revision number, in abaMdeArchivRueckmeldungen, and
' turns it into a PPS Rueckmeldung engine record. Initialize must run first, because it sets the
' tenant and the scan mode that almost every database call relies on. Property setters update
' fields and a sticky _dirty flag; Load, Save and Delete find rows by the same five key values.
' Save2PPSRueckmeldung builds the engine record through GetPpsRueckmeldung and GetStundensatz,
' validates it, books it in a transaction and writes the resulting handle and status back through
' Save. Errors and warnings build up in one shared ApplicationStateInfo.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Shared
Imports System.Text
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten

''' <summary>
''' A row is identified by tenant, MachineID, MdeRueckMeldungID, ReferenzBelId and ReferenzBelPosId.
''' Save, Delete and the ArbeitsplatzNummer setter use _man without checking it. Only Load,
''' Save2PPSRueckmeldung and ProtokollAddRecord throw an OfficeLineException when Initialize has not
''' been called.
''' </summary>
Public Class MdeRueckMeldung

#Region "Members"

  Private Const _modulname As String = "MdeRueckMeldung"

  ''' <summary>
  ''' Tenant context, set only by Initialize; every lookup, recordset and transaction goes through
  ''' its MainDevice.GenericConnection.
  ''' </summary>
  Private _man As Mandant

  Private _machineID As String = String.Empty
  Private _mderUeckmeldungID As Integer
  Private _faRueckmeldungID As Integer
  Private _referenzBelID As Integer
  Private _referenzBelPosId As Integer
  ''' <summary>
  ''' Filled from the stored row by Load, or after the first successful Save; an empty value means
  ''' the row's guid has not been read back yet.
  ''' </summary>
  Private _rowGuid As String = String.Empty

  Private _errors As ApplicationStateInfo
  ''' <summary>
  ''' Set by setters when a new value differs from the old one, and by ClearFehler; cleared only by
  ''' a successful Load or Save and by Clear.
  ''' </summary>
  Private _dirty As Boolean

  ''' <summary>
  ''' Only 1 (activity, "AP") and 5 (downtime, "SS") are handled by GetStundensatz and
  ''' GetPpsRueckmeldung; any other value produces no engine record.
  ''' </summary>
  Private _typ As Short
  Private _istRuesten As Boolean
  Private _mitarbeiternummer As String = String.Empty
  Private _datumZeitStart As Date
  Private _datumZeitEnde As Date
  Private _menge As Decimal
  Private _mengeGut As Decimal
  Private _istEnde As Boolean
  Private _pauseBeginn As Date
  Private _pauseEnde As Date
  Private _stillstandnummer As String = String.Empty
  Private _arbeitsplatzNummer As String = String.Empty
  Private _arbeitsplatzNummerIntern As String = String.Empty
  ''' <summary>
  ''' Multiplies the booked duration in GetStundensatz; Load replaces a stored 0 with 1 so that
  ''' costs are not forced to zero.
  ''' </summary>
  Private _leistungsgrad As Decimal

  ''' <summary>
  ''' Written to the table but set only by Load, CopyValues and the failure path of
  ''' Save2PPSRueckmeldung, which uses 1; ProtokollAddRecord treats 0 differently from every other
  ''' value.
  ''' </summary>
  Private _status As Short
  Private _statusbearbeiter As String = String.Empty
  Private _statusdatum As Date
  Private _mdeFehler As String = String.Empty
  Private _mdeWarnungen As String = String.Empty

  ''' <summary>
  ''' Unit rates and totals for type 1, computed by GetStundensatz and copied into the engine
  ''' record; they are never stored in the MDE tables.
  ''' </summary>
  Private _apApStd As Decimal
  Private _apLoStd As Decimal
  Private _apApKosten As Decimal
  Private _apLoKosten As Decimal
  ''' <summary>
  ''' Both shares start at 1 and are not reassigned anywhere in this class, so multiplying by them
  ''' in GetStundensatz leaves the type 1 totals unchanged.
  ''' </summary>
  Private _arbeitsplatzanteil As Decimal = 1D
  Private _lohnanteil As Decimal = 1D

  ''' <summary>
  ''' Unit rates, totals and extra costs for type 5 (downtime); GetStundensatz resets them to zero
  ''' before each computation.
  ''' </summary>
  Private _ssApStd As Decimal
  Private _ssApKosten As Decimal
  Private _ssLoStd As Decimal
  Private _ssLoKosten As Decimal
  Private _ssZusatzkosten As Decimal

  ''' <summary>
  ''' Save fills an empty start value with the current user's name, so the first saver is kept on
  ''' later saves; the end value is only written, never set here.
  ''' </summary>
  Private _mdeErfasserStart As String = String.Empty
  Private _mdeErfasserEnde As String = String.Empty

  ''' <summary>
  ''' Revision number of an archive row: Save in archive mode sets it to the highest stored number
  ''' plus one, and Load reads it back.
  ''' </summary>
  Private _aenderungsNummer As Integer

  ''' <summary>
  ''' Read once in Initialize; it decides how ArbeitsplatzNummer is mapped to
  ''' ArbeitsplatzNummerIntern in the setter and in Load.
  ''' </summary>
  Private _scanModus As MdeEnum.MdePpsZeiterfassungScanModus

  Private Const _pps_RUECK_TYP_SS_STRING As String = "SS"

  ''' <summary>
  ''' Formula ids passed to RessourceEinzelPreis to choose the rate: workplace set-up, workplace
  ''' operation, labour set-up and labour operation, as the comments in GetStundensatz label them.
  ''' </summary>
  Private Const _frmStundensatzApRu As Short = 1
  Private Const _frmStundensatzApBe As Short = 2
  Private Const _frmStundensatzLoRu As Short = 3
  Private Const _frmStundensatzLoBe As Short = 4
#End Region

#Region "Properties"

  Public ReadOnly Property ScanModus As MdeEnum.MdePpsZeiterfassungScanModus
    Get
      Return _scanModus
    End Get
  End Property

  Public Property MachineID As String
    Set(value As String)
      ' The Or keeps _dirty True once any setter has seen a change, even if a later set restores
      ' the old value; only Save, Load or Clear reset it.
      _dirty = _dirty Or value <> _machineID
      _machineID = value
    End Set
    Get
      Return _machineID
    End Get
  End Property

  Public Property ReferenzBelPosId As Integer
    Set(value As Integer)
      _dirty = _dirty Or value <> _referenzBelPosId
      _referenzBelPosId = value
    End Set
    Get
      Return _referenzBelPosId
    End Get
  End Property

  Public Property ReferenzBelId As Integer
    Set(value As Integer)
      _dirty = _dirty Or value <> _referenzBelID
      _referenzBelID = value
    End Set
    Get
      Return _referenzBelID
    End Get
  End Property

  Public Property MdeRueckMeldungID As Integer
    Set(value As Integer)
      _dirty = _dirty Or value <> _mderUeckmeldungID
      _mderUeckmeldungID = value
    End Set
    Get
      Return _mderUeckmeldungID
    End Get
  End Property

  Public Property FARueckmeldungID As Integer
    Set(value As Integer)
      _dirty = _dirty Or value <> _faRueckmeldungID
      _faRueckmeldungID = value
    End Set
    Get
      Return _faRueckmeldungID
    End Get
  End Property

  Public Property ArbeitsplatzNummerIntern As String
    Set(value As String)
      _dirty = _dirty Or value <> _arbeitsplatzNummerIntern
      _arbeitsplatzNummerIntern = value
    End Set
    Get
      Return _arbeitsplatzNummerIntern
    End Get
  End Property

  Public Property ArbeitsplatzNummer As String
    Set(value As String)
      _dirty = _dirty Or value <> _arbeitsplatzNummer
      _arbeitsplatzNummer = value
      ' In operation (Arbeitsgang) scan mode the value is an operation number, and the internal
      ' number becomes that operation's default resource of type 1. In workplace mode the value is
      ' copied as is; in any other mode the internal number is left unchanged. A database lookup
      ' runs here, so _man must be set.
      If _scanModus = MdeEnum.MdePpsZeiterfassungScanModus.Arbeitsgang Then
        Dim lKriterium As String = String.Format("Mandant = {0} AND Arbeitsgangnummer = {1} AND DefaultRessourceTyp = 1", _man.Id, SqlStrings.ToSqlString(_arbeitsplatzNummer))
        _arbeitsplatzNummerIntern = _man.MainDevice.GenericConnection.Lookup.GetString("DefaultRessourceNummer", "ELBELORPpsArbeitsgaenge WITH (ReadUnCommitted)", lKriterium)
      ElseIf _scanModus = MdeEnum.MdePpsZeiterfassungScanModus.Arbeitsplatz Then
        _arbeitsplatzNummerIntern = _arbeitsplatzNummer
      End If
    End Set
    Get
      Return _arbeitsplatzNummer
    End Get
  End Property

  Public Property RowGuid As String
    Set(value As String)
      _dirty = _dirty Or value <> _rowGuid
      _rowGuid = value
    End Set
    Get
      Return _rowGuid
    End Get
  End Property

  ''' <summary>
  ''' Joins the four identifying values with colons, e.g. MachineID "M1", ID 7, document 100,
  ''' position 3 gives "M1:7:100:3". The tenant is not part of it; Validate puts it into its
  ''' messages.
  ''' </summary>
  Public ReadOnly Property RueckmeldungNummer As String
    Get
      Dim lRueckMeldungnummer As String = MachineID & ":" & MdeRueckMeldungID & ":" & ReferenzBelId & ":" & ReferenzBelPosId
      Return lRueckMeldungnummer
    End Get
  End Property

  Public ReadOnly Property Status As Short
    Get
      Return _status
    End Get
  End Property

  Public ReadOnly Property Statusbearbeiter As String
    Get
      Return _statusbearbeiter
    End Get
  End Property

  Public ReadOnly Property Statusdatum As Date
    Get
      Return _statusdatum
    End Get
  End Property

  Public ReadOnly Property MdeErfasserStart As String
    Get
      Return _mdeErfasserStart
    End Get
  End Property

  Public ReadOnly Property MdeErfasserEnde As String
    Get
      Return _mdeErfasserEnde
    End Get
  End Property

  Public ReadOnly Property MdeFehler As String
    Get
      Return _mdeFehler
    End Get
  End Property

  Public ReadOnly Property MdeWarnungen As String
    Get
      Return _mdeWarnungen
    End Get
  End Property

  ''' <summary>
  ''' The setter compares the new info with the old one only while the record is still clean, using
  ''' an empty info when none exists. The getter creates an empty info on first access, so Errors
  ''' never returns Nothing.
  ''' </summary>
  Public Property Errors As ApplicationStateInfo
    Set(value As ApplicationStateInfo)
      If Not _dirty Then
        _dirty = Not ToolsErrors.ErrorsEqual(If(_errors, New ApplicationStateInfo), value)
      End If
      _errors = value
    End Set
    Get
      If _errors Is Nothing Then
        _errors = New ApplicationStateInfo
      End If
      Return _errors
    End Get
  End Property

  Public ReadOnly Property AenderungsNummer As Integer
    Get
      Return _aenderungsNummer
    End Get
  End Property

  Public Property Typ As Short
    Set(value As Short)
      _dirty = _dirty Or value <> _typ
      _typ = value
    End Set
    Get
      Return _typ
    End Get
  End Property

  ''' <summary>
  ''' Maps Typ to the short code used in protocol entries: 1 gives "AP", 5 gives "SS", anything else
  ''' gives "?".
  ''' </summary>
  Public ReadOnly Property TypString As String
    Get
      If Me.Typ = 1 Then
        Return "AP"
      ElseIf Me.Typ = 5 Then
        Return _pps_RUECK_TYP_SS_STRING
      End If
      Return "?"
    End Get
  End Property

  ''' <summary>
  ''' Diese Property ist vorhanden um eine kompatiblilität zum PPSRueckmeldeBeleg zu erzeugen. Es kann dann über diese Schnittsgelle
  ''' der Journalliste angezeigt werden
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Property PosType As Short
    Set(value As Short)
      ' Writes the same field as Typ, so PosType and Typ always hold one value.
      _dirty = _dirty Or value <> _typ
      _typ = value
    End Set
    Get
      Return Typ
    End Get
  End Property

  Public Property IstRuesten As Boolean
    Set(value As Boolean)
      _dirty = _dirty Or value <> _istRuesten
      _istRuesten = value
    End Set
    Get
      Return _istRuesten
    End Get
  End Property

  Public Property Mitarbeiternummer As String
    Set(value As String)
      _dirty = _dirty Or value <> _mitarbeiternummer
      _mitarbeiternummer = value
    End Set
    Get
      Return _mitarbeiternummer
    End Get
  End Property

  Public Property DatumZeitStart As Date
    Set(value As Date)
      _dirty = _dirty Or value <> _datumZeitStart
      _datumZeitStart = value
    End Set
    Get
      Return _datumZeitStart
    End Get
  End Property

  Public Property DatumZeitEnde As Date
    Set(value As Date)
      _dirty = _dirty Or value <> _datumZeitEnde
      _datumZeitEnde = value
    End Set
    Get
      Return _datumZeitEnde
    End Get
  End Property

  Public Property PauseBeginn As Date
    Set(value As Date)
      _dirty = _dirty Or value <> _pauseBeginn
      _pauseBeginn = value
    End Set
    Get
      Return _pauseBeginn
    End Get
  End Property

  Public Property PauseEnde As Date
    Set(value As Date)
      _dirty = _dirty Or value <> _pauseEnde
      _pauseEnde = value
    End Set
    Get
      Return _pauseEnde
    End Get
  End Property

  Public Property Menge As Decimal
    Set(value As Decimal)
      _dirty = _dirty Or value <> _menge
      _menge = value
    End Set
    Get
      Return _menge
    End Get
  End Property

  Public Property Leistungsgrad As Decimal
    Set(value As Decimal)
      _dirty = _dirty Or value <> _leistungsgrad
      _leistungsgrad = value
    End Set
    Get
      Return _leistungsgrad
    End Get
  End Property

  Public Property MengeGut As Decimal
    Set(value As Decimal)
      _dirty = _dirty Or value <> _mengeGut
      _mengeGut = value
    End Set
    Get
      Return _mengeGut
    End Get
  End Property

  Public Property IstEnde As Boolean
    Set(value As Boolean)
      _dirty = _dirty Or value <> _istEnde
      _istEnde = value
    End Set
    Get
      Return _istEnde
    End Get
  End Property

  Public Property Stillstandnummer As String
    Set(value As String)
      _dirty = _dirty Or value <> _stillstandnummer
      _stillstandnummer = value
    End Set
    Get
      Return _stillstandnummer
    End Get
  End Property

#Region "Errors / Warnungen"

  ''' <summary>
  ''' Reads through the Errors property, so asking for it creates an empty info if none exists.
  ''' </summary>
  Public ReadOnly Property istFehler As Boolean
    Get
      Return (Errors.NumberOfErrors > 0)
    End Get
  End Property

  Public ReadOnly Property istWarnung As Boolean
    Get
      Return (Errors.NumberOfWarnings > 0)
    End Get
  End Property

  ''' <summary>
  ''' Joins the warning descriptions with del (a new line by default); with no warnings the result
  ''' is an empty string, e.g. warnings "A" and "B" with "; " give "A; B".
  ''' </summary>
  Public ReadOnly Property Warnungen(Optional ByVal del As String = ControlChars.NewLine) As String
    Get
      Dim items As ApplicationStateInfoItem
      Dim sb As New StringBuilder
      For Each items In Errors.Warnings
        If sb.Length > 0 Then sb.Append(del)
        sb.Append(items.Description)
      Next
      Return sb.ToString
    End Get
  End Property

  ''' <summary>
  ''' Built the same way as Warnungen, but from the error items; Save2PPSRueckmeldung stores this
  ''' text in _mdeFehler on failure.
  ''' </summary>
  Public ReadOnly Property Fehler(Optional ByVal del As String = ControlChars.NewLine) As String
    Get
      Dim items As ApplicationStateInfoItem
      Dim sb As New StringBuilder
      For Each items In Errors.Errors
        If sb.Length > 0 Then sb.Append(del)
        sb.Append(items.Description)
      Next
      Return sb.ToString
    End Get
  End Property
#End Region
#End Region

#Region "Methods"

  ''' <summary>
  ''' Stores the tenant and reads property 250200481 from its property manager as the scan mode; any
  ''' exception is rethrown unchanged.
  ''' </summary>
  Public Function Initialize(ByVal man As Mandant) As Boolean
    Try
      _man = man
      _scanModus = ConversionHelper.ToInt16(_man.PropertyManager.GetValue(250200481))
      Return True
    Catch ex As Exception
      Throw
    End Try
  End Function

  ''' <summary>
  ''' Standard mode updates the row matched by GetClause, or adds it if none exists. Archive mode
  ''' always adds a new revision, because the key clause is extended with a revision number that
  ''' does not exist yet. Returns False and logs to Errors on any exception instead of throwing.
  ''' </summary>
  Public Function Save(ByVal lSaveMode As MdeEnum.MDE_SAVE_MODE) As Boolean

    Dim bResult As Boolean
    Dim rs As IGenericRecordset = Nothing
    Dim szClause As String
    Dim sz As String

    Try
      bResult = True

      szClause = GetClause()

      If lSaveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
        sz = "SELECT * FROM abaMdeArchivRueckmeldungen" & String.Empty
        ' Hier wird die Änderungsnummer Der Position festgelegt
        _aenderungsNummer = ConversionHelper.ToInt32(_man.MainDevice.GenericConnection.Lookup.Max("AenderungsNr", "abaMdeArchivRueckmeldungen", szClause)) + 1
        ' hier wird die ÄNderungsnummer im primary key gesetzt
        szClause += " AND (AenderungsNr = " + _aenderungsNummer.ToString + ")"
      Else
        sz = "SELECT * FROM abaMdeRueckMeldungen "
      End If
      sz += " WHERE " + szClause

      rs = _man.MainDevice.GenericConnection.OpenRecordset(sz, False)
      ' An empty result means a new row; otherwise every listed column of the existing row is
      ' overwritten with the current field values.
      If rs.BOF Or rs.EOF Then
        rs.AddNew()
      End If

      rs("Mandant") = _man.Id
      rs("MachineID") = _machineID
      rs("ReferenzBelID") = _referenzBelID
      rs("ReferenzBelPosID") = _referenzBelPosId
      rs("MDERueckmeldungID") = _mderUeckmeldungID
      rs("FARueckmeldungID") = _faRueckmeldungID

      rs("Typ") = _typ
      rs("IstRuesten") = _istRuesten
      rs("Mitarbeiternummer") = _mitarbeiternummer
      ' Dates that DateTimeHelper.IsValidDate rejects, such as the zero dates that Clear sets, are
      ' written as DBNull rather than as a date value.
      rs("DatumZeitStart") = IIf(DateTimeHelper.IsValidDate(_datumZeitStart), _datumZeitStart, DBNull.Value)
      rs("DatumZeitEnde") = IIf(DateTimeHelper.IsValidDate(_datumZeitEnde), _datumZeitEnde, DBNull.Value)
      rs("Menge") = _menge
      rs("MengeGut") = _mengeGut
      rs("IstEnde") = _istEnde
      rs("PauseStart") = IIf(DateTimeHelper.IsValidDate(_pauseBeginn), _pauseBeginn, DBNull.Value)
      rs("PauseEnde") = IIf(DateTimeHelper.IsValidDate(_pauseEnde), _pauseEnde, DBNull.Value)
      rs("Stillstandnummer") = _stillstandnummer

      rs("Status") = _status
      rs("StatusBearbeiter") = _statusbearbeiter
      rs("StatusDatum") = IIf(DateTimeHelper.IsValidDate(_statusdatum), _statusdatum, DBNull.Value)
      rs("MdeFehler") = _mdeFehler
      rs("MdeWarnungen") = _mdeWarnungen
      rs("ArbeitsplatzNummer") = _arbeitsplatzNummer
      rs("Leistungsgrad") = _leistungsgrad

      ' Only the first save of an empty value records the user, so a row keeps its original
      ' creator through later saves and archive copies.
      If Info.IsNullOrEmpty(_mdeErfasserStart) Then
        _mdeErfasserStart = _man.Benutzer.Name
      End If
      rs("MdeErfasserStart") = _mdeErfasserStart
      rs("MdeErfasserEnde") = _mdeErfasserEnde
      If _rowGuid <> String.Empty Then
      End If
      If lSaveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
        ' Writing the revision is what makes the archive row unique under the extended key used
        ' above.
        rs("AenderungsNr") = _aenderungsNummer
      End If

      rs.Update()

      ' RowGuid is read back from the record after Update, and only when it is still empty, so a
      ' guid taken over by Load or CopyValues is kept.
      If _rowGuid = String.Empty Then _rowGuid = ConversionHelper.ToString(rs("RowGuid"))
      bResult = True
      ' _dirty is cleared only here, after Update succeeded; the Catch below leaves it unchanged.
      _dirty = False
      ToolsErrors.DisposeRecordset(rs)

    Catch ex As Exception
      bResult = False
      ToolsErrors.DisposeRecordset(rs)
      LogError(ex, Errors)

    End Try

    Return bResult

  End Function

  ''' <summary>
  ''' Builds the key from the parameters rather than from the fields, adding the revision in archive
  ''' mode. Returns False and leaves every field unchanged when no row matches; returns False with
  ''' the exception logged to Errors when reading fails. A missing tenant throws before the Try, so
  ''' that case is not logged.
  ''' </summary>
  Public Function Load(ByVal machineID As String, ByVal mdeRueckMeldungID As Integer, ByVal referenzBelId As Integer, ByVal referenzBelPosId As Integer, ByVal lMode As MdeEnum.MDE_SAVE_MODE, ByVal aenderungsNummer As Integer) As Boolean

    Dim bResult As Boolean
    Dim rs As IGenericRecordset = Nothing
    Dim szClause As String
    Dim sz As String

    If _man Is Nothing Then
      Throw New OfficeLineException("Mandant ist nicht initialisiert.")
    End If

    Try
      szClause = "(" & "Mandant = " & CInt(_man.Id) & ")"
      szClause += " AND (MachineID = " & SqlStrings.ToSqlString(machineID) & ")"
      szClause += " AND (MDERueckmeldungID = " & mdeRueckMeldungID & ")"
      szClause += " AND (ReferenzBelID = " & referenzBelId & ")"
      szClause += " AND (ReferenzBelPosID = " & referenzBelPosId & ")"

      If lMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
        sz = "SELECT * FROM abaMdeArchivRueckmeldungen "
        szClause += " AND (AenderungsNr = " & CInt(aenderungsNummer) & ")"
      Else
        sz = "SELECT * FROM abaMdeRueckMeldungen "
      End If
      sz += " WHERE " + szClause

      rs = _man.MainDevice.GenericConnection.OpenRecordset(sz, True)

      ' Only a found row changes state; MachineID and all other fields are taken from the row, not
      ' from the parameters.
      If Not (rs.BOF Or rs.EOF) Then
        _machineID = ConversionHelper.ToString(rs("MachineID"))
        If lMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
          _aenderungsNummer = ConversionHelper.ToInt32(rs("AenderungsNr"))
        End If

        _referenzBelPosId = ConversionHelper.ToInt32(rs("ReferenzBelPosID"))
        _referenzBelID = ConversionHelper.ToInt32(rs("ReferenzBelID"))
        _mderUeckmeldungID = ConversionHelper.ToInt32(rs("MDERueckmeldungID"))
        _faRueckmeldungID = ConversionHelper.ToInt32(rs("FARueckmeldungID"))

        _typ = ConversionHelper.ToInt16(rs("Typ"))
        _istRuesten = ConversionHelper.ToBoolean(rs("IstRuesten"))
        _mitarbeiternummer = ConversionHelper.ToString(rs("Mitarbeiternummer"))
        _datumZeitStart = ConversionHelper.ToDateTime(rs("DatumZeitStart"))
        _datumZeitEnde = ConversionHelper.ToDateTime(rs("DatumZeitEnde"))

        _menge = ConversionHelper.ToDecimal(rs("Menge"))
        _mengeGut = ConversionHelper.ToDecimal(rs("MengeGut"))
        _istEnde = ConversionHelper.ToBoolean(rs("IstEnde"))
        _pauseBeginn = ConversionHelper.ToDateTime(rs("PauseStart"))
        _pauseEnde = ConversionHelper.ToDateTime(rs("PauseEnde"))
        _stillstandnummer = ConversionHelper.ToString(rs("Stillstandnummer"))

        _status = ConversionHelper.ToInt16(rs("Status"))
        _statusbearbeiter = ConversionHelper.ToString(rs("StatusBearbeiter"))
        _statusdatum = ConversionHelper.ToDateTime(rs("StatusDatum"))
        _mdeFehler = ConversionHelper.ToString(rs("MdeFehler"))
        _mdeWarnungen = ConversionHelper.ToString(rs("MdeWarnungen"))
        _mdeErfasserStart = ConversionHelper.ToString(rs("MdeErfasserStart"))
        _mdeErfasserEnde = ConversionHelper.ToString(rs("MdeErfasserEnde"))
        _leistungsgrad = ConversionHelper.ToDecimal(rs("Leistungsgrad"))
        ' A stored Leistungsgrad of 0 becomes 1, e.g. 2 hours at 0 would cost nothing in
        ' GetStundensatz, while at 1 they cost the full 2 hours.
        If _leistungsgrad = Decimal.Zero Then _leistungsgrad = 1
        ' When the row holds no workplace or operation number, it is taken from the matching
        ' ELBELORPpsFaBelegePositionen position: Arbeitsgangnummer in operation mode,
        ' RessourceNummer in workplace mode. The internal number is then derived as in the
        ' ArbeitsplatzNummer setter. In other scan modes both numbers keep their previous values.
        If _scanModus = MdeEnum.MdePpsZeiterfassungScanModus.Arbeitsgang Then
          _arbeitsplatzNummer = ConversionHelper.ToString(rs("ArbeitsplatzNummer"))
          If Info.IsNullOrEmpty(_arbeitsplatzNummer) Then
            ' Bis und mit Version 907 wurde die ArbeitsgangNummer in der ELBELORPpsFaBelegePositionen gespeicher und nicht in der Rückmeldung
            _arbeitsplatzNummer = _man.MainDevice.GenericConnection.Lookup.GetString("Arbeitsgangnummer", "ELBELORPpsFaBelegePositionen", "Mandant = " & CInt(_man.Id) & " AND BelPosID = " & referenzBelPosId)
          End If
          Dim lKriterium As String = String.Format("Mandant = {0} AND Arbeitsgangnummer = {1} AND DefaultRessourceTyp = 1", _man.Id, SqlStrings.ToSqlString(_arbeitsplatzNummer))
          _arbeitsplatzNummerIntern = _man.MainDevice.GenericConnection.Lookup.GetString("DefaultRessourceNummer", "ELBELORPpsArbeitsgaenge WITH (ReadUnCommitted)", lKriterium)
        ElseIf _scanModus = MdeEnum.MdePpsZeiterfassungScanModus.Arbeitsplatz Then
          _arbeitsplatzNummer = ConversionHelper.ToString(rs("ArbeitsplatzNummer"))
          If Info.IsNullOrEmpty(_arbeitsplatzNummer) Then
            ' Bis und mit Version 907 wurde die AP in der ELBELORPpsFaBelegePositionen gespeicher und nicht in der Rückmeldung
            _arbeitsplatzNummer = _man.MainDevice.GenericConnection.Lookup.GetString("RessourceNummer", "ELBELORPpsFaBelegePositionen", "Mandant = " & CInt(_man.Id) & " AND BelPosID = " & referenzBelPosId)
          End If
          _arbeitsplatzNummerIntern = _arbeitsplatzNummer
        End If
        _rowGuid = ConversionHelper.ToString(rs("RowGuid"))

        _dirty = False
        bResult = True
      End If
      ' The recordset is closed here on success; the Catch releases it through
      ' ToolsErrors.DisposeRecordset instead.
      rs.Close()
      rs.Dispose()

    Catch ex As Exception
      LogError(ex, Errors)
      ToolsErrors.DisposeRecordset(rs)
    End Try

    Return bResult
  End Function

  ''' <summary>
  ''' Resets the key, data, capturer and guid fields and the error info, and marks the record clean.
  ''' _man, the scan mode, the status and message fields, both workplace numbers and the revision
  ''' number are left as they are.
  ''' </summary>
  Public Sub Clear()

    Try
      _machineID = String.Empty
      _referenzBelPosId = 0
      _referenzBelID = 0
      _mderUeckmeldungID = 0
      _faRueckmeldungID = 0

      _typ = 0
      _istRuesten = False
      _mitarbeiternummer = String.Empty
      ' Unlike Load, Clear leaves Leistungsgrad at 0; a record saved right after Clear stores 0,
      ' which Load later turns into 1.
      _leistungsgrad = 0
      ' The OLE Automation zero date is the value that counts as "no date" for the IsValidDate
      ' checks in Save.
      _datumZeitStart = Date.FromOADate(0)
      _datumZeitEnde = Date.FromOADate(0)
      _menge = 0
      _mengeGut = 0
      _istEnde = False
      _pauseBeginn = Date.FromOADate(0)
      _pauseEnde = Date.FromOADate(0)
      _stillstandnummer = String.Empty

      _mdeErfasserStart = String.Empty
      _mdeErfasserEnde = String.Empty

      _rowGuid = String.Empty

      _errors = New ApplicationStateInfo
      _dirty = False

    Catch ex As Exception
      LogError(ex, Errors)

    End Try

  End Sub

  ''' <summary>
  ''' Drops all errors and warnings but marks the record dirty, because Save writes the error and
  ''' warning texts.
  ''' </summary>
  Public Sub ClearFehler()

    '--- Nur Fehlermeldungen löschen -----------------------------
    _errors = New ApplicationStateInfo
    _dirty = True

  End Sub

  ''' <summary>
  ''' Deletes only from the standard table, by the current key fields; there is no Try, so a
  ''' database error reaches the caller, and otherwise the result is True.
  ''' </summary>
  Public Function Delete() As Boolean
    Dim sz As String

    sz = "DELETE FROM abaMdeRueckMeldungen "
    sz += " WHERE " + GetClause()

    _man.MainDevice.GenericConnection.ExecuteNonQuery(sz)

    Return True
  End Function

  ''' <summary>
  ''' Key and data values go through the public setters, so _dirty reflects real changes. With
  ''' onlyInfos set, RowGuid is not taken over, and an empty source guid never replaces one. A
  ''' Nothing source returns at once.
  ''' </summary>
  Public Sub CopyValues(ByVal source As MdeRueckMeldung, ByVal onlyInfos As Boolean)
    Try
      If source Is Nothing Then
        Return
      End If

      Dim s As MdeRueckMeldung = source
      If Not onlyInfos Then
        If Not Info.IsNullOrEmpty(s.RowGuid) Then RowGuid = s.RowGuid
      End If
      ReferenzBelPosId = s.ReferenzBelPosId
      ReferenzBelId = s.ReferenzBelId
      MdeRueckMeldungID = s.MdeRueckMeldungID
      FARueckmeldungID = s.FARueckmeldungID
      MachineID = s.MachineID

      Typ = s.Typ
      Menge = s.Menge
      MengeGut = s.MengeGut
      DatumZeitEnde = s.DatumZeitEnde
      DatumZeitStart = s.DatumZeitStart
      PauseBeginn = s.PauseBeginn
      PauseEnde = s.PauseEnde
      IstEnde = s.IstEnde
      IstRuesten = s.IstRuesten
      Mitarbeiternummer = s.Mitarbeiternummer
      Stillstandnummer = s.Stillstandnummer
      Leistungsgrad = s.Leistungsgrad

      ' These fields are assigned directly, bypassing the ArbeitsplatzNummer setter, so no lookup
      ' runs and the source's internal number is taken over as is; these assignments do not change
      ' _dirty.
      _arbeitsplatzNummer = s.ArbeitsplatzNummer
      _arbeitsplatzNummerIntern = s.ArbeitsplatzNummerIntern
      _status = s.Status
      _mdeWarnungen = s.MdeWarnungen
      _statusdatum = s.Statusdatum
      _mdeFehler = s.MdeFehler
      _mdeWarnungen = s.MdeWarnungen
      _aenderungsNummer = s.AenderungsNummer

      ' Going through the Errors setter lets the error comparison mark the record dirty when the
      ' two infos differ.
      Errors = s.Errors

      s = Nothing

    Catch ex As Exception
      LogError(ex, Errors)

    End Try

  End Sub

  ''' <summary>
  ''' Nothing gives False and the same reference gives True; otherwise each listed field must match.
  ''' RowGuid, the revision, the capturers, Statusbearbeiter and the errors are not compared. After
  ''' a logged exception the function ends without a Return and so yields False.
  ''' </summary>
  Public Function Equal(ByVal posRM As MdeRueckMeldung) As Boolean
    Dim lResult As Boolean

    Try
      If posRM Is Nothing Then Return lResult

      If Me Is posRM Then lResult = True : Return lResult

      With posRM
        lResult = MachineID = .MachineID
        lResult = lResult And ReferenzBelId = .ReferenzBelId
        lResult = lResult And ReferenzBelPosId = .ReferenzBelPosId
        lResult = lResult And MdeRueckMeldungID = .MdeRueckMeldungID
        lResult = lResult And FARueckmeldungID = .FARueckmeldungID
        lResult = lResult And Typ = .Typ
        lResult = lResult And Menge = .Menge
        lResult = lResult And MengeGut = .MengeGut
        lResult = lResult And DatumZeitEnde = .DatumZeitEnde
        lResult = lResult And DatumZeitStart = .DatumZeitStart
        lResult = lResult And PauseBeginn = .PauseBeginn
        lResult = lResult And PauseEnde = .PauseEnde
        lResult = lResult And IstEnde = .IstEnde
        lResult = lResult And IstRuesten = .IstRuesten
        lResult = lResult And Mitarbeiternummer = .Mitarbeiternummer
        lResult = lResult And Stillstandnummer = .Stillstandnummer
        lResult = lResult And ArbeitsplatzNummer = .ArbeitsplatzNummer
        lResult = lResult And ArbeitsplatzNummerIntern = .ArbeitsplatzNummerIntern

        lResult = lResult And Status = .Status
        lResult = lResult And MdeWarnungen = .MdeWarnungen
        lResult = lResult And Statusdatum = .Statusdatum
        lResult = lResult And MdeFehler = .MdeFehler
        lResult = lResult And MdeWarnungen = .MdeWarnungen
        lResult = lResult And Leistungsgrad = .Leistungsgrad
      End With
      Return lResult

    Catch ex As Exception
      LogError(ex, Errors)

    End Try

  End Function

  ''' <summary>
  ''' Order: build the engine record, check the licence, validate, return True at once if an engine
  ''' handle is already stored, then book within one transaction. errorInfo is created when Nothing
  ''' and, being ByRef, gives the caller the collected messages. A normal failure falls to the
  ''' status marking at the end and returns False; an exception is rethrown after the Finally rolls
  ''' back any open transaction.
  ''' </summary>
  Public Function Save2PPSRueckmeldung(ByRef addIn As Object, ByVal silentValidation As Boolean, ByRef errorInfo As ApplicationStateInfo) As Boolean
    Dim lDoCommit As Boolean = False
    Dim garritix As GarritixContextMdeRueckmeldung
    If _man Is Nothing Then
      Throw New OfficeLineException("Mandant ist nicht initialisiert.")
    End If

    Try
      ' GetPpsRueckmeldung runs before the licence check and validation; it already computes costs
      ' through GetStundensatz and returns Nothing for types other than 1 and 5.
      Dim rueckmeldung As Rueckmeldung = GetPpsRueckmeldung()

      If errorInfo Is Nothing Then errorInfo = New ApplicationStateInfo

      If Not Security.Lizenzpruefung(_man, MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_PPS_ZEITERFASSUNG, addIn, silentValidation, errorInfo) Then
        Return False
      End If

      If Not Validate() Then
        Errors.CopyTo(errorInfo)
        Return False
      End If

      ' When Info.IsNullOrEmpty does not treat the stored engine handle as empty, the record
      ' counts as already transferred and True is returned without a second booking.
      If Not Info.IsNullOrEmpty(_faRueckmeldungID) Then
        Return True
      End If

      ' Die Rückmeldung bereitet die Errors über das callback 
      ' vor. Deshalb nicht die gleiche Schnittstelle
      If Not rueckmeldung Is Nothing Then

        ' The transaction is opened only when an engine object exists. From here every Return
        ' before the commit leaves lDoCommit True, so the Finally block rolls back, including a
        ' cancel from the before-save GARRITIX.
        _man.MainDevice.GenericConnection.BeginTransaction()
        lDoCommit = True

        ' The context carries this object, the engine record and this object's Errors, so
        ' definitions run by ExecuteGARRITIX can add messages or set Cancel.
        garritix = New GarritixContextMdeRueckmeldung(Me, rueckmeldung, Me.Errors)
        _man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeRueckmeldungBeforeSavePpsRueckmeldung), garritix)
        If garritix.Cancel Then
          Return False
        End If
        garritix = Nothing

        If rueckmeldung.Save(True, True, False) Then

          ' UPDATE ELBELORPpsRueckmeldungen: 
          '   "USER_PauseStart", "USER_PauseEnde", "USER_Leistungsgrad"
          ' Mantis #0003002 Zeiterfassung muss auf der Rückmeldung immer aktuallisiert werden, damit es beim abziehen eine Aktuallisierung gibt

          Dim sbUpdate As New StringBuilder
          ' Extra columns of the booked engine row are written afterwards, matched by tenant, the
          ' engine's record handle and its batch handle. The Arbeitsgang column and its parameter
          ' are both added only in operation scan mode; the two conditions must stay in step so
          ' that the SQL and its parameters match.
          sbUpdate.Append("UPDATE ELBELORPpsRueckmeldungen")
          sbUpdate.Append(" SET USER_PauseStart = @PauseStart")
          sbUpdate.Append(", USER_PauseEnde = @PauseEnde")
          sbUpdate.Append(", USER_Leistungsgrad = @Leistungsgrad")
          If _scanModus = MdeEnum.MdePpsZeiterfassungScanModus.Arbeitsgang Then
            sbUpdate.Append(", USER_Arbeitsgang = @Arbeitsgang")
          End If
          sbUpdate.Append(" WHERE Mandant = @Mandant")
          sbUpdate.Append("  AND RueckmeldungID = @RueckmeldungID")
          sbUpdate.Append("  AND BatchID = @BatchID")

          Dim sql1 As IGenericCommand = _man.MainDevice.GenericConnection.CreateSqlStringCommand(sbUpdate.ToString, True)
          sql1.AppendInParameter("Mandant", GetType(Int16), _man.Id)
          sql1.AppendInParameter("BatchID", GetType(Int32), rueckmeldung.BatchHandle)
          sql1.AppendInParameter("RueckmeldungID", GetType(Int32), rueckmeldung.RueckmeldungsHandle)
          sql1.AppendInParameter("PauseStart", GetType(Date), PauseBeginn)
          sql1.AppendInParameter("PauseEnde", GetType(Date), PauseEnde)
          sql1.AppendInParameter("Leistungsgrad", GetType(Decimal), Leistungsgrad)
          If _scanModus = MdeEnum.MdePpsZeiterfassungScanModus.Arbeitsgang Then
            sql1.AppendInParameter("Arbeitsgang", GetType(String), ArbeitsplatzNummer)
          End If
          Try
            sql1.ExecuteNonQuery()
          Catch ex As Exception
          End Try

          ' Storing the engine handle before Save means that a later call returns early at the
          ' handle check instead of booking again.
          _faRueckmeldungID = rueckmeldung.RueckmeldungsHandle
          _statusbearbeiter = _man.Benutzer.Name
          _statusdatum = Now
          ' The MDE row is saved inside the same transaction; only when that succeeds do the
          ' after-save definitions run and the booking commit. If it fails, its errors go to
          ' errorInfo and the failure marking below runs.
          If Save(MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD) Then
            garritix = New GarritixContextMdeRueckmeldung(Me, rueckmeldung, Me.Errors)
            _man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeRueckmeldungAfterSavePpsRueckmeldung), garritix)
            garritix = Nothing
            If lDoCommit Then _man.MainDevice.GenericConnection.CommitTransaction()
            lDoCommit = False
            Return True
          Else
            Errors.CopyTo(errorInfo)
          End If
        Else
          ' Engine errors are copied into both infos, so that the Fehler text written below
          ' includes them.
          rueckmeldung.Errors.CopyTo(errorInfo)
          rueckmeldung.Errors.CopyTo(Errors)
        End If
      Else
        ' This branch is reached for types other than 1 and 5, before any transaction is opened;
        ' it leads into the failure marking below.
        If lDoCommit Then _man.MainDevice.GenericConnection.RollbackTransaction()
        lDoCommit = False
      End If

      ' Failure marking: status 1, error and warning texts joined by new lines, the current user
      ' and time, stored with a standard Save. If a transaction is open it is committed together
      ' with this row. The Try then ends without a Return, so the function yields False.
      _status = 1
      _mdeFehler = Fehler
      _mdeWarnungen = Warnungen
      _statusbearbeiter = _man.Benutzer.Name
      _statusdatum = Now
      Save(MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD)

      If lDoCommit Then _man.MainDevice.GenericConnection.CommitTransaction()
      lDoCommit = False
    Catch ex As Exception
      Throw
    Finally
      If lDoCommit Then _man.MainDevice.GenericConnection.RollbackTransaction()
    End Try

  End Function

  ''' <summary>
  ''' Writes one protocol entry for this record. Status 0 is passed as 1 and 0 in the two counter
  ''' arguments, any other status as 0 and 1. The engine handle is passed both as a number and as
  ''' text, and the summary of Errors is passed last.
  ''' </summary>
  Public Sub ProtokollAddRecord(ByVal protokollJobId As Integer)

    If _man Is Nothing Then
      Throw New OfficeLineException("Mandant ist nicht initialisiert.")
    End If

    MdeBasicFunctions.MdeProtokollAddRecord(_man, protokollJobId,
        MdeEnum.MDE_PROTOKOLL_TYPEN.MDE_PROTOKOLL_TYP_MDE_BELEG_AUTOVERARBEITEN,
        MachineID, 0, MdeRueckMeldungID, TypString, "PpsZeitRückmeldung", TypString, "PpsZeitRückmeldung", ConversionHelper.ToInt32(FARueckmeldungID), CType(FARueckmeldungID, String),
        Statusdatum, BasicFunctions.ManJahr, String.Empty, String.Empty, IIf(_status = 0, 1, 0), IIf(_status = 0, 0, 1),
        0, 0, String.Empty, Errors.GetDescriptionSummary)
  End Sub

#Region "private Methods"

  ''' <summary>
  ''' Adds an error when ReferenzBelId or DatumZeitEnde counts as empty for Info.IsNullOrEmpty. The
  ''' result checks the whole Errors collection, so entries left over from an earlier logged Load or
  ''' Save also fail validation unless ClearFehler ran first.
  ''' </summary>
  Private Function Validate() As Boolean

    If Info.IsNullOrEmpty(ReferenzBelId) Then
      Errors.AppendError(5703, StringHelper.ReplaceString(MdeConst.LoadResString(703), String.Empty, RueckmeldungNummer), False)
    End If
    If Info.IsNullOrEmpty(DatumZeitEnde) Then
      Errors.AppendError(5705, StringHelper.ReplaceString(MdeConst.LoadResString(705), String.Empty, RueckmeldungNummer), False)
    End If

    Return (Errors.Count = 0)

  End Function

  ''' <summary>
  ''' Key used by Save and Delete, e.g. tenant 1, machine M1, ID 7, document 100, position 3 gives
  ''' "(Mandant = 1) AND (MachineID = …M1…) AND (MDERueckmeldungID = 7) AND (ReferenzBelID = 100)
  ''' AND (ReferenzBelPosID = 3)".
  ''' </summary>
  Private Function GetClause() As String
    Dim sz As New System.Text.StringBuilder

    sz.AppendFormat("(Mandant = {0})", _man.Id)
    sz.AppendFormat(" AND (MachineID = {0})", SqlStrings.ToSqlString(_machineID))
    sz.AppendFormat(" AND (MDERueckmeldungID = {0})", _mderUeckmeldungID)
    sz.AppendFormat(" AND (ReferenzBelID = {0})", _referenzBelID)
    sz.AppendFormat(" AND (ReferenzBelPosID = {0})", _referenzBelPosId)

    Return sz.ToString

  End Function

  ''' <summary>
  ''' Fills the _ap* fields for type 1 and the _ss* fields for type 5, which GetPpsRueckmeldung
  ''' reads right after calling it; for other types nothing changes.
  ''' </summary>
  Private Sub GetStundensatz()
    Dim rs As IGenericRecordset
    Dim sz As String
    ' This local _menge hides the field of the same name, so all totals below use the duration,
    ' not the booked quantity. The day difference times 24 gives hours if
    ' ConversionHelper.ToDecimal returns the OA day count, e.g. 08:00 to 10:30 is 2.5 h, times
    ' Leistungsgrad 1.2 gives 3.
    Dim _menge As Decimal = ConversionHelper.ToDecimal(Date.FromOADate(Me.DatumZeitEnde.ToOADate - Me.DatumZeitStart.ToOADate)) * 24 * Me.Leistungsgrad
    Dim bSIsNachkalkulation As Boolean
    Dim bSIsLohnKosten As Boolean
    Dim bSIsArbeitsplatzKosten As Boolean
    Dim bsIsZusatzkosten As Boolean


    Select Case Typ
      Case 1
        ' The workplace rate uses the set-up or the operation formula, depending on IstRuesten;
        ' without an internal workplace it is zero.
        If Not Info.IsNullOrEmpty(ArbeitsplatzNummerIntern) Then
          If IstRuesten Then
            ' Arbeitsplatz-Rüsten
            _apApStd = Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceEinzelPreis(_man, 1, ArbeitsplatzNummerIntern, _frmStundensatzApRu, 0)
          Else
            ' Arbeitsplatz-Betrieb
            _apApStd = Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceEinzelPreis(_man, 1, ArbeitsplatzNummerIntern, _frmStundensatzApBe, 0)
          End If
        Else
          _apApStd = Decimal.Zero
        End If
        ' An employee number takes precedence: the employee's Verrechnungssatz times 60. Only
        ' without one is the workplace's labour rate for set-up or operation used.
        If Not Info.IsNullOrEmpty(Mitarbeiternummer) Then
          _apLoStd = ConversionHelper.ToDecimal(_man.MainDevice.GenericConnection.Lookup.GetDecimal("Verrechnungssatz", "ELBELORMitarbeiter", "Mandant = " & CInt(_man.Id) & " AND Nummer = " & SqlStrings.ToSqlString(Mitarbeiternummer), Decimal.Zero) * 60)
        Else
          If ConversionHelper.ToBoolean(IstRuesten) Then
            ' Lohn-Rüsten
            _apLoStd = Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceEinzelPreis(_man, 1, ArbeitsplatzNummerIntern, _frmStundensatzLoRu, 0)
          Else
            ' Lohn-Betrieb
            _apLoStd = Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceEinzelPreis(_man, 1, ArbeitsplatzNummerIntern, _frmStundensatzLoBe, 0)
          End If
        End If

        ' Each total is RessourceGesamtPreis applied to the duration and the matching unit rate,
        ' then scaled by its share.
        _apApKosten = Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceGesamtPreis(_menge, _apApStd)
        _apLoKosten = Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceGesamtPreis(_menge, _apLoStd)

        ' Anteil Arbeitsplatz
        _apApKosten = _apApKosten * _arbeitsplatzanteil

        ' Anteil Lohn
        _apLoKosten = _apLoKosten * _lohnanteil

      ' All downtime values start at zero; the four flags stay False when there is no downtime
      ' number or no matching reason row, and then every downtime cost stays zero.
      Case 5
        _ssApStd = Decimal.Zero
        _ssApKosten = Decimal.Zero
        _ssLoStd = Decimal.Zero
        _ssLoKosten = Decimal.Zero
        _ssZusatzkosten = Decimal.Zero
        If Not Info.IsNullOrEmpty(Stillstandnummer) Then
          sz = "SELECT * FROM ELBELORPpsStillstandsbegruendungen WHERE Mandant=" & CInt(_man.Id) & " AND Stillstandnummer = " & SqlStrings.ToSqlString(Stillstandnummer)
          rs = _man.MainDevice.GenericConnection.OpenRecordset(sz)
          If rs.EOF = False Then
            bSIsNachkalkulation = ConversionHelper.ToBoolean(rs("IstNachkalkulation"))
            bSIsLohnKosten = ConversionHelper.ToBoolean(rs("IstLohnkosten"))
            bSIsArbeitsplatzKosten = ConversionHelper.ToBoolean(rs("IstArbeitsplatzkosten"))
            bsIsZusatzkosten = ConversionHelper.ToBoolean(rs("IstZusatzkosten"))
          End If
          rs.Close()
          rs.Dispose()
        End If

        ' Extra costs come from the internal workplace's Zusatzkosten, and only when the downtime
        ' reason enables them and an internal workplace is known.
        If bsIsZusatzkosten Then
          If Info.IsNullOrEmpty(_ssZusatzkosten) Then
            ' die Zusatzkosten wurden nicht bereits in der GUI errechnet, deshalb wird dies hir automatisch gemacht
            If Not Info.IsNullOrEmpty(ArbeitsplatzNummerIntern) Then
              _ssZusatzkosten = ConversionHelper.ToDecimal(_man.MainDevice.GenericConnection.Lookup.GetValue("Zusatzkosten", "ELBELORPpsArbeitsplaetze", "Mandant = " & CInt(_man.Id) & " AND Arbeitsplatznummer = " & SqlStrings.ToSqlString(ArbeitsplatzNummerIntern), "0"))
            End If
          End If
        End If


        ' Set-up or operation decides which formula supplies the workplace and labour rates. Each
        ' kind of cost is computed only when the downtime reason enables it, and a rate is looked
        ' up only while it is still empty.
        If IstRuesten Then
          'Arbeitsplatz rüsten Kosten
          If bSIsArbeitsplatzKosten Then
            If Info.IsNullOrEmpty(_ssApStd) Then
              _ssApStd = Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceEinzelPreis(_man, 1, ArbeitsplatzNummerIntern, _frmStundensatzApRu, 0)
            End If
            _ssApKosten = Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceGesamtPreis(_menge, _ssApStd)
          End If
          ' Arbeitsplatz Lohn
          If bSIsLohnKosten Then
            If Info.IsNullOrEmpty(_ssLoStd) Then
              ' Labour rate precedence: employee Verrechnungssatz times 60, otherwise the
              ' workplace set-up labour rate, otherwise zero.
              If Not Info.IsNullOrEmpty(Mitarbeiternummer) Then
                ' Lohn aus Personalstamm
                _ssLoStd = ConversionHelper.ToDecimal(_man.MainDevice.GenericConnection.Lookup.GetDecimal("Verrechnungssatz", "ELBELORMitarbeiter", "Mandant = " & CInt(_man.Id) & " AND Nummer = " & SqlStrings.ToSqlString(Mitarbeiternummer), Decimal.Zero) * 60)
              ElseIf Not Info.IsNullOrEmpty(ArbeitsplatzNummerIntern) Then
                ' Lohn aus Arbeitsplatzstamm
                ' Modus Rüsten
                _ssLoStd = Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceEinzelPreis(_man, 1, ArbeitsplatzNummerIntern, _frmStundensatzLoRu, 0)
              Else
                _ssLoStd = Decimal.Zero
              End If
            End If
            _ssLoKosten = Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceGesamtPreis(_menge, ConversionHelper.ToDecimal(_ssLoStd))
          End If
        Else
          ' Arbeitsplatzkosten Betrieb
          If bSIsArbeitsplatzKosten Then
            If Info.IsNullOrEmpty(_ssApStd) Then
              _ssApStd = Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceEinzelPreis(_man, 1, ArbeitsplatzNummerIntern, _frmStundensatzApBe, 0)
            End If
            _ssApKosten = Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceGesamtPreis(_menge, _ssApStd)
          End If
          ' Arbeitsplatz lohn Kosten Betrieb
          If bSIsLohnKosten Then
            If Info.IsNullOrEmpty(_ssLoStd) Then
              ' Same precedence as in the set-up branch, but with the operation formula for the
              ' workplace labour rate.
              If Not Info.IsNullOrEmpty(Mitarbeiternummer) Then
                ' Lohn aus Personalstamm
                _ssLoStd = ConversionHelper.ToDecimal(_man.MainDevice.GenericConnection.Lookup.GetDecimal("Verrechnungssatz", "ELBELORMitarbeiter", "Mandant = " & CInt(_man.Id) & " AND Nummer = " & SqlStrings.ToSqlString(Mitarbeiternummer), Decimal.Zero) * 60)
              ElseIf Not Info.IsNullOrEmpty(ArbeitsplatzNummerIntern) Then
                ' Lohn aus Arbeitsplatzstamm
                ' Modus Betrieb
                _ssLoStd = Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceEinzelPreis(_man, 1, ArbeitsplatzNummerIntern, _frmStundensatzLoBe, 0)
              Else
                _ssLoStd = Decimal.Zero
              End If
            End If
            _ssLoKosten = Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceGesamtPreis(_menge, _ssLoStd)
          End If
        End If
    End Select
  End Sub

  ''' <summary>
  ''' Bildet eine <see cref="Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung"/> aus der MdeRueckMeldung
  ''' </summary>
  ''' <returns><see cref="Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung"/></returns>
  ''' <remarks>***OL.PPS***</remarks>
  Private Function GetPpsRueckmeldung() As Rueckmeldung
    ' Unsupported types return Nothing here, before any cost lookup runs or any engine object is
    ' created.
    Select Case Typ
      Case 1, 5

      Case Else
        ' Der Rueckmeldungstyp wird nicht bearbeitet
        Return Nothing
    End Select

    '#LOGIK 2.2.1
    '- Einlesen des Stundensatzes Rüsten, Arbeiten, Stillstand Rüsten und Stillstand Arbeiten (siehe Table ELBELORPpsArbeitsplaetzeStundensaetze)
    '#LOGIK 2.2.1.1.1	Für die Arbeitsplatzzeit "Andere Arbeitsplatzzeit" (AP-Zeit) darf kein Arbeitsplatzanteil mit den Lohnanteil erfasst werden.
    '#LOGIK 2.2.1.1.2.1	Für die Arbeitsplatzzeit "SS-Zeit" gilt dies nicht. Hier können beide Zeiten zusammen gebucht werden.

    GetStundensatz()

    Dim RueckmeldungArtikelNummer As String
    Dim RueckmeldungArtikelAuspraegung As Integer

    Dim rueckmeldung As New Rueckmeldung
    ' JIRA 6029: Der Rückmeldehandle von einer neuen Rückmeldung muss immer auf 0 gesetzt sein,
    '            ansonsten wird die bestehende Rückmeldungen aktualisiert und nicht eine neue hinzugefügt
    '            wie es sein sollte.
    rueckmeldung.Init(_man)
    ' The record handle must be 0 after Init so that the engine adds a new feedback record instead
    ' of updating an existing one.
    rueckmeldung.RueckmeldungsHandle = 0

    Select Case Typ
      Case 1
        ' Tätigkeit = 1 (APP)'##
        ' --> Behandlung im PPS-Rückmeldung-Modul -----
        'FROM ELBELORPpsFaBelege WHERE Mandant = 1 AND BelID = $E0001$ AND BelPosType In (1) ORDER BY BelPosID;
        RueckmeldungArtikelNummer = ConversionHelper.ToString(_man.MainDevice.GenericConnection.Lookup.GetValue("Artikelnummer", "ELBELORPpsFaBelege", "Mandant = " & CInt(_man.Id) & " AND BelID = " & ReferenzBelId, String.Empty))
        RueckmeldungArtikelAuspraegung = ConversionHelper.ToInt32(_man.MainDevice.GenericConnection.Lookup.GetValue("AuspraegungID", "ELBELORPpsFaBelege", "Mandant=" & CInt(_man.Id) & " AND BelID = " & ReferenzBelId, 0))

        ' Activity booking: the engine gets the document and position handles, the employee, the
        ' internal workplace, the time span, the quantities and the end flag.
        rueckmeldung.RueckmeldungTyp = 1
        rueckmeldung.BelegHandle = ReferenzBelId
        rueckmeldung.BelegPositionsHandle = ReferenzBelPosId
        rueckmeldung.Mitarbeiternummer = Mitarbeiternummer
        rueckmeldung.Arbeitsplatznummer = ArbeitsplatzNummerIntern

        rueckmeldung.DatumZeitStart = DatumZeitStart
        rueckmeldung.DatumZeitEnde = DatumZeitEnde

        rueckmeldung.IstRuesten = IstRuesten
        rueckmeldung.Menge = Menge
        rueckmeldung.MengeGut = MengeGut
        rueckmeldung.IstEnde = IstEnde

        ' For set-up, the unit rates and totals go into the Ruesten fields and the Betrieb fields
        ' are zeroed; for operation it is the other way round.
        If rueckmeldung.IstRuesten Then
          rueckmeldung.ArbeitsplatzKostenRuestenIst = _apApStd
          rueckmeldung.ArbeitsplatzKostenBetriebIst = Decimal.Zero

          rueckmeldung.LohnKostenRuestenIst = _apLoStd
          rueckmeldung.LohnKostenBetriebIst = Decimal.Zero

          rueckmeldung.ArbeitsplatzKostenRuestenGesamtIst = _apApKosten
          rueckmeldung.ArbeitsplatzKostenBetriebGesamtIst = Decimal.Zero

          rueckmeldung.LohnKostenRuestenGesamtIst = _apLoKosten
          rueckmeldung.LohnKostenBetriebGesamtIst = Decimal.Zero
        Else
          rueckmeldung.ArbeitsplatzKostenRuestenIst = Decimal.Zero
          rueckmeldung.ArbeitsplatzKostenBetriebIst = _apApStd

          rueckmeldung.LohnKostenRuestenIst = Decimal.Zero
          rueckmeldung.LohnKostenBetriebIst = _apLoStd

          rueckmeldung.ArbeitsplatzKostenRuestenGesamtIst = Decimal.Zero
          rueckmeldung.ArbeitsplatzKostenBetriebGesamtIst = _apApKosten

          rueckmeldung.LohnKostenRuestenGesamtIst = Decimal.Zero
          rueckmeldung.LohnKostenBetriebGesamtIst = _apLoKosten
        End If

        ' Both factors are fixed at 1, since the shares were already applied to the totals in
        ' GetStundensatz.
        rueckmeldung.ArbeitsplatzanteilFaktor = 1
        rueckmeldung.LohnanteilFaktor = 1

        rueckmeldung.Wkz = _man.WaehrungsManager.GetEigenwaehrung(-1).Wkz

        ' belnetor.OfficeLine.Integration
        rueckmeldung.MandantenJahr = BasicFunctions.ManJahr

      Case 5
        ' Stillstand = 5 (SS)'##
        'FROM ELBELORPpsFaBelegePositionen WHERE Mandant = 1 AND BelID = $E0006$ AND BelPosType In (5) ORDER BY BelPosID;
        ' --> Spezialbehandlung ----- ANFANG ------


        rueckmeldung.RueckmeldungTyp = 5

        rueckmeldung.BelegHandle = ReferenzBelId
        rueckmeldung.BelegPositionsHandle = ReferenzBelPosId

        ' Stillstandsdaten Mitarbeiternummer, Arbeitsplatznummer und Stillstandnummer
        rueckmeldung.Mitarbeiternummer = Mitarbeiternummer
        rueckmeldung.Arbeitsplatznummer = ArbeitsplatzNummerIntern
        rueckmeldung.Stillstandnummer = Stillstandnummer
        rueckmeldung.Zusatzkosten = _ssZusatzkosten

        rueckmeldung.DatumZeitStart = DatumZeitStart
        rueckmeldung.DatumZeitEnde = DatumZeitEnde

        rueckmeldung.IstRuesten = IstRuesten

        ' Downtime costs are split between Ruesten and Betrieb by IstRuesten, the same way as for
        ' activities.
        If rueckmeldung.IstRuesten Then
          rueckmeldung.ArbeitsplatzKostenRuestenIst = _ssApStd
          rueckmeldung.ArbeitsplatzKostenBetriebIst = Decimal.Zero

          rueckmeldung.LohnKostenRuestenIst = _ssLoStd
          rueckmeldung.LohnKostenBetriebIst = Decimal.Zero

          rueckmeldung.ArbeitsplatzKostenRuestenGesamtIst = _ssApKosten
          rueckmeldung.ArbeitsplatzKostenBetriebGesamtIst = Decimal.Zero

          rueckmeldung.LohnKostenRuestenGesamtIst = _ssLoKosten
          rueckmeldung.LohnKostenBetriebGesamtIst = Decimal.Zero
        Else
          rueckmeldung.ArbeitsplatzKostenRuestenIst = Decimal.Zero
          rueckmeldung.ArbeitsplatzKostenBetriebIst = _ssApStd

          rueckmeldung.LohnKostenRuestenIst = Decimal.Zero
          rueckmeldung.LohnKostenBetriebIst = _ssLoStd

          rueckmeldung.ArbeitsplatzKostenRuestenGesamtIst = Decimal.Zero
          rueckmeldung.ArbeitsplatzKostenBetriebGesamtIst = _ssApKosten

          rueckmeldung.LohnKostenRuestenGesamtIst = Decimal.Zero
          rueckmeldung.LohnKostenBetriebGesamtIst = _ssLoKosten
        End If

        rueckmeldung.Wkz = _man.WaehrungsManager.GetEigenwaehrung(-1).Wkz

        ' belnetor.OfficeLine.Integration
        rueckmeldung.MandantenJahr = BasicFunctions.ManJahr
        ' --> Spezialbehandlung ----- ENDE ------

      Case Else
        ' Der Rueckmeldungstyp wird nicht bearbeitet
        Return Nothing
    End Select

    ' Informationen im Rückmeldetext schreiben
    Dim rueckmeldeText As String = String.Empty
    ' Starting from an empty text, MachineID and MdeRueckMeldungID are set as named parameters in
    ' the engine record's Zusatztext.
    rueckmeldeText = Expression.SetParameter(rueckmeldeText, "MDE-MachineID", Me.MachineID)
    rueckmeldeText = Expression.SetParameter(rueckmeldeText, "MDE-MDERueckmeldungID", CStr(Me.MdeRueckMeldungID))
    rueckmeldung.Zusatztext = rueckmeldeText

    Return rueckmeldung
  End Function
#End Region

#End Region

End Class
