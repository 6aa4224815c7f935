' Writes a packing list into obvetorMdePackliste (one header row per run) and
' obvetorMdePacklistePaletten (one row per pallet position or quantity line), in one of two modes
' that the constructor chooses. In delivery mode a document is loaded by its ID, and its
' positions' pallets are read from the pallet data provider. In MDE mode the positions and pallet
' references of a document passed through SetMdeBeleg are walked. PrepareFrachtzettel dispatches
' to the mode, and each mode writes the header first (which also obtains the JobID) and then the
' detail rows, all tagged with that JobID. Write errors are rethrown up to the mode method, which
' passes them to LogError with Errors instead of letting them escape, so callers must inspect
' Errors afterwards.
Imports Renlarex.OfficeLine.Wawi.Tools
Imports System.Text
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten

''' <summary>
''' Erneuert die Tabelle obvetorMdePackliste auf Manditats-Ebene.
''' </summary>
''' <remarks></remarks>
Public Class MdeFrachtzettelHelper

    ''' <summary>
    ''' Client context used for every command, lookup and address formatting; only the two-argument
    ''' constructors set it.
    ''' </summary>
    Private _man As Renlarex.OfficeLine.Engine.Mandant
    ''' <summary>
    ''' ID of the document loaded in delivery mode; the constructor rejects zero and negative
    ''' values.
    ''' </summary>
    Private _belIdELBELOR As Integer
    ''' <summary>
    ''' Set only through SetMdeBeleg; required in MDE mode, where header data and the reference ID
    ''' are read from it, optional in delivery mode, where it only receives the JobID.
    ''' </summary>
    Private _mdeBeleg As MdeBeleg

    Private _zielPaletten As PalettenCollectionBase

    ''' <summary>
    ''' Chooses the branch in PrepareFrachtzettel: True only after the constructor taking a document
    ''' ID, False after the other two.
    ''' </summary>
    Private _useAbfMethod As Boolean

    ''' <summary>
    ''' Packing-list job number shared by the header row and every pallet row; zero until the first
    ''' header write obtains it, after which later calls on the same instance reuse it.
    ''' </summary>
    Private _jobID As Integer
    Public ReadOnly Property JobID() As Integer
        Get
            Return _jobID
        End Get
    End Property

    Private _errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo
    Public ReadOnly Property Errors() As Renlarex.OfficeLine.Shared.ApplicationStateInfo
        Get
            ' Created on first access, so the collection always exists when the catch blocks hand
            ' it to LogError.
            If _errors Is Nothing Then
                _errors = New Renlarex.OfficeLine.Shared.ApplicationStateInfo
            End If
            Return _errors
        End Get
    End Property

#Region "Start für den Abf-Use Case"

#Region " Konstruktor "

    ''' <summary>
    ''' Erstellen einer Instanz
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' muss wegen Arge-Parallel-Installation existieren
    End Sub

    ''' <summary>
    ''' Erstellt eine Instanz zur Erzeugung der Frachtzettel
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="belIdELBELOR"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
                   ByVal belIdELBELOR As Integer)
        If man Is Nothing Then Throw New ArgumentNullException("Mandant")
        ' A non-positive ID is also reported as ArgumentNullException, so callers see the same
        ' exception type for a missing client and a bad ID.
        If belIdELBELOR <= 0 Then Throw New ArgumentNullException("Abf-Beleg")

        _man = man
        _belIdELBELOR = belIdELBELOR

        ' Routes PrepareFrachtzettel to prepareFrachtzettelAbf.
        _useAbfMethod = True
    End Sub

#End Region

#End Region

#Region "Start für den Zentral-Use Case"

#Region " Konstruktor (V2) "

    ''' <summary>
    ''' Erstellt eine Instanz zur Erzeugung der Frachtzettel
    ''' </summary>
    ''' <param name="man">Mandanten-Instanz</param>
    ''' <param name="zielPaletten">Collection von Paletten</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
                   ByVal zielPaletten As PalettenCollectionBase)
        ' Only the client is checked here; zielPaletten may be Nothing.
        If man Is Nothing Then Throw New ArgumentNullException("Mandant")

        _zielPaletten = zielPaletten
        _man = man

        ' Not True evaluates to False, so PrepareFrachtzettel takes the MDE branch.
        _useAbfMethod = Not True
    End Sub

#End Region

    ''' <summary>
    ''' Must be called before PrepareFrachtzettel in MDE mode; in delivery mode it is optional and
    ''' only lets the JobID be stored back into the document.
    ''' </summary>
    Public Sub SetMdeBeleg(ByVal mdeBeleg As MdeBeleg)
        If mdeBeleg Is Nothing Then Throw New ArgumentNullException("MDE-Beleg")
        _mdeBeleg = mdeBeleg
    End Sub

    ''' <summary>
    ''' Fügt die Frachtzettel auf Mandantenebene ein
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub PrepareFrachtzettel()

        ' In delivery mode a failed document load throws to the caller; every later failure in
        ' either mode is only recorded in Errors.
        If _useAbfMethod Then

            prepareFrachtzettelAbf()

        Else

            prepareFrachtzettelMde()

        End If

    End Sub

    Private Sub prepareFrachtzettelAbf()

        Dim beleg As New Renlarex.OfficeLine.Wawi.BelegEngine.Beleg(_man, Erfassungsart.Lieferung)

        ' The load sits outside the Try below, so an unloadable document raises
        ' OfficeLineException 25020 with the engine's error summary instead of being logged.
        If Not beleg.Load(_belIdELBELOR) Then Throw New Renlarex.OfficeLine.Shared.OfficeLineException(25020, beleg.Errors.GetDescriptionSummary())

        Try
            ' The header goes first because it sets _jobID, which every pallet row written below
            ' needs.
            writeFrachtzettelAbf(beleg)

            ' The running number counts pallets across the whole document and is never reset per
            ' position; it rises once per pallet whether or not any of its positions matched.
            ' Example: position A with two pallets gets 1 and 2, and position B with one pallet
            ' then gets 3.
            Dim lfdNr As Integer = 1
            Dim palProvider As IPalettenDataProvider = PalettenIntegrationFactory.CreatePalettenDataProvider

            ' Without a provider only the header row exists; leaving here also skips storing the
            ' JobID in the MDE document.
            If palProvider Is Nothing Then Exit Sub

            For Each beleg_position As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition In beleg.Positionen

                ' Ordered minus delivered for the linked order position; a negative remainder,
                ' e.g. 10 ordered and 12 delivered giving -2, is clamped to 0.
                Dim mengeNochZuLiefern As Decimal = getMengeNochZuLiefern(_man, beleg_position.VorgangspositionsHandleNew)
                If mengeNochZuLiefern < 0D Then mengeNochZuLiefern = 0D

                Dim palettenCollection As PalettenCollectionBase = palProvider.GetPaletten(_man, beleg_position)

                For palIndex As Integer = 0 To palettenCollection.Count - 1

                    Dim palette As IPalette = palettenCollection(palIndex)

                    For Each palettenPosition As IPalettePosition In palette.Positionen

                        Dim artikelnummer As String = beleg_position.Artikelnummer
                        ' Pallets of such a position may carry component articles, so a
                        ' bill-of-materials entry matching both the pallet position's article
                        ' number and AuspraegungID is searched; if found, artikelnummer takes that
                        ' component's number and the check below passes, otherwise the position's
                        ' own article is compared.
                        If beleg_position.Stuecklistentyp = Stuecklistentyp.NetDirektStueckliste Then
                            ' die Materialien untersuchen
                            Dim material As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste = Linq.Enumerable.FirstOrDefault(beleg_position.Stueckliste, Function(x As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste) x.Artikelnummer = palettenPosition.Artikelnummer And x.AuspraegungsHandle = palettenPosition.AuspraegungID)
                            If Not material Is Nothing Then
                                ' der Material-Artikel zur Palette wird als Auftragsposition ausgewiesen
                                artikelnummer = material.Artikelnummer
                            End If
                        End If

                        ' Only pallet positions carrying the chosen article are written; a pallet
                        ' holding articles X and Y for a position of article X yields one row.
                        If palettenPosition.Artikelnummer <> artikelnummer Then
                            ' kein Zuordnungstreffer ==> diese Palettenposition
                            ' passt nicht zu der beleg-Position
                            Continue For
                        End If

                        ' The running number and the remaining quantity travel to
                        ' frachtzettelPalettenFillCommand through the position's GARRITIX properties,
                        ' so they must be set before writeFrachtzettelPaletten is called. If they
                        ' are missing, both are written as 0.
                        beleg_position.GARRITIXProperties.IntegerValues("obvetorLfdNr") = lfdNr
                        beleg_position.GARRITIXProperties.DecimalValues("obvetorMengeNochZuLiefern") = mengeNochZuLiefern
                        ' The MDE reference is Nothing here, so the fill method takes IDs and
                        ' property-bag values from the position and article data from the pallet
                        ' position.
                        writeFrachtzettelPaletten(beleg_position, Nothing, palettenPosition)

                    Next

                    lfdNr += 1

                Next

                ' Auf Position-Ebene keine Änderungen mehr vornehmen!
            Next
            ' Auf Vorgang-Ebene keine Änderungen mehr vornehmen!


            ' JobID in die MdeBeleg-Instanz übernehmen
            If Not _mdeBeleg Is Nothing Then
                ' Only reached when every position was written without exception, since an error
                ' jumps to the Catch and skips this step.
                _mdeBeleg.GarritixProperties.IntegerValues("obvetorMdePacklisteJobID") = _jobID
            End If

        Catch ex As Exception
            ' Fehlerverarbeitung ...
            LogError(ex, Errors)
            ' ... Weitermachen.
        End Try
    End Sub

    ''' <summary>
    ''' MDE mode: header row first, then one pallet row per pallet reference (or one plain row per
    ''' reference) of each article position, then the JobID is stored in the MDE document.
    ''' </summary>
    Private Sub prepareFrachtzettelMde()

        Try

            ' Needs _mdeBeleg; if SetMdeBeleg was never called, the resulting exception ends up
            ' logged in Errors like any other.
            writeFrachtzettelMde()

            For Each mdePosition As MdeBelegPosition In _mdeBeleg.MdePositionen

                ' Only article positions produce rows; every other position type is skipped.
                If mdePosition.lPosType <> MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then
                    Continue For
                End If

                For Each mdePosRef As MdePositionReferenz In mdePosition.MdePosReferenzen

                    ' A reference with pallet assignments yields one row per pallet position; one
                    ' without yields a single row built from the reference's quantity and its
                    ' parent position's article data.
                    If mdePosRef.MdePosRefPaletten.Count > 0 Then
                        For Each mdePosRefPal As MdePositionRefPal In mdePosRef.MdePosRefPaletten

                            ' pos is Nothing here, so lfdNr, BelID, BelPosID and
                            ' MengeNochZuLiefern are all written as 0.
                            writeFrachtzettelPaletten(Nothing, mdePosRef, mdePosRefPal.PalettePosition)

                        Next
                    Else
                        ' die Menge wird nicht über Paletten disponiert
                        writeFrachtzettelPaletten(Nothing, mdePosRef, Nothing)
                    End If

                Next

            Next

            ' JobID in die MdeBeleg-Instanz übernehmen
            _mdeBeleg.GarritixProperties.IntegerValues("obvetorMdePacklisteJobID") = _jobID

        Catch ex As Exception
            ' Fehlerverarbeitung ...
            LogError(ex, Errors)
            ' ... Weitermachen.
        End Try
    End Sub

    ''' <summary>
    ''' Header insert for delivery mode: obtains the JobID if needed, formats the main address into
    ''' _anschrift, looks up the account's customer and phone numbers, then binds every value and
    ''' executes.
    ''' </summary>
    Private Sub writeFrachtzettelAbf(ByVal beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg)

        Try

            ' Obtained once per instance; a second PrepareFrachtzettel call writes another header
            ' under the same JobID.
            If _jobID <= 0 Then
                ' Steht bereit ...
                _jobID = Integration.BasicFunctions.GetBelnetorTan(_man, "obvetorMdePackliste", 1)
            End If

            ' InsertBefehl erzeugen
            Dim sqlCmd As New System.Text.StringBuilder
            sqlCmd.Append(" INSERT INTO obvetorMdePackliste ( ")
            ' Column list and value list come from the same template, so their order and names
            ' always line up: " {0}JobID, {0}Mandant" becomes " JobID, Mandant" with "" and "
            ' @JobID, @Mandant" with "@".
            sqlCmd.Append(String.Format(frachtzettelSqlInsertCommandTemplate(), ""))
            sqlCmd.Append(") VALUES (")
            sqlCmd.Append(String.Format(frachtzettelSqlInsertCommandTemplate(), "@"))
            sqlCmd.Append(")")

            ' InsertCommand vorbereiten
            Dim cmd As Renlarex.OfficeLine.Data.IGenericCommand = _man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlCmd.ToString(), True)

            '   Sqlbefehle für Stückliste
            Dim objMethods As New Renlarex.OfficeLine.Engine.WawiMethods(_man.MainDevice, _man.Id, _man.PropertyManager)

            ' Hilfsvariablen erstellen
            '   ... die Anschrift ...
            Dim strbAnschrift As New StringBuilder
            ' The result goes into the Anschrift column and stays readable through the Anschrift
            ' property after the call.
            _anschrift = _man.AdressManager.AdressFormatter.Format(Renlarex.OfficeLine.Engine.AdressManagement.AdressFormatType.Adress, _
                                                       beleg.A0Anrede, _
                                                       beleg.A0Name1, _
                                                       beleg.A0Name2, _
                                                       beleg.A0Zusatz, _
                                                       beleg.A0Strasse, _
                                                       beleg.A0Land, _
                                                       beleg.A0Postleitzahl, beleg.A0Ort)
            '   ... die kontakt-Telefonnummer ...
            strbAnschrift = New System.Text.StringBuilder
            ' The account number is quoted with ToSqlString because this filter is passed as text
            ' rather than as a bound parameter; the same filter serves both lookups below.
            strbAnschrift.AppendFormat("Mandant = {0} AND Kto = {1}", _man.Id.ToString(), Renlarex.Core.Tools.SqlStrings.ToSqlString(beleg.A0Konto))
            ' The address number keys the phone lookup, and the account's Referenznummer is
            ' written as Kundennummer.
            Dim adressnummer As Integer = _man.MainDevice.GenericConnection.Lookup.GetInt32("Adresse", "ELBELORKontokorrent WITH (ReadUnCommitted)", strbAnschrift.ToString())
            Dim kundennummer As String = _man.MainDevice.GenericConnection.Lookup.GetString("Referenznummer", "ELBELORKontokorrent WITH (ReadUnCommitted)", strbAnschrift.ToString())

            strbAnschrift = New System.Text.StringBuilder
            ' The address number from ELBELORKontokorrent is the key used to look up the phone numbers
            ' in ELBELORAdressen.
            strbAnschrift.AppendFormat("Mandant = {0} AND Adresse = {1}", _man.Id.ToString(), adressnummer.ToString())
            ' Telefon and Mobil are read from the same address row and go into the header
            ' unchanged.
            Dim telefonnummer As String = _man.MainDevice.GenericConnection.Lookup.GetString("Telefon", "ELBELORAdressen WITH (ReadUnCommitted)", strbAnschrift.ToString())
            Dim mobiltelefonnummer As String = _man.MainDevice.GenericConnection.Lookup.GetString("Mobilfunk", "ELBELORAdressen WITH (ReadUnCommitted)", strbAnschrift.ToString())

            ' InsertCommand aufbauen
            Me.frachtzettelFillCommand(beleg, telefonnummer, mobiltelefonnummer, kundennummer, cmd)
            ' Any failure here is rethrown to prepareFrachtzettelAbf, which logs it instead of
            ' writing pallet rows.
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            ' Fehlerverarbeitung ...
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Formatted address of the last header written; it is not reset, so an MDE header without a
    ''' resolvable originator keeps the previous value, or Nothing on a fresh instance.
    ''' </summary>
    Private _anschrift As String
    Public ReadOnly Property Anschrift() As String
        Get
            Return _anschrift
        End Get
    End Property

    ''' <summary>
    ''' Header insert for MDE mode: the recipient is traced from the document's reference through
    ''' its demand originator to a sales document, whose address fills _anschrift, name1 and name2.
    ''' </summary>
    Private Sub writeFrachtzettelMde()

        Try

            If _jobID <= 0 Then
                ' Steht bereit ...
                _jobID = Integration.BasicFunctions.GetBelnetorTan(_man, "obvetorMdePackliste", 1)
            End If

            ' InsertBefehl erzeugen
            Dim sqlCmd As New System.Text.StringBuilder
            sqlCmd.Append(" INSERT INTO obvetorMdePackliste ( ")
            sqlCmd.Append(String.Format(frachtzettelSqlInsertCommandTemplate(), ""))
            sqlCmd.Append(") VALUES (")
            sqlCmd.Append(String.Format(frachtzettelSqlInsertCommandTemplate(), "@"))
            sqlCmd.Append(")")

            ' InsertCommand vorbereiten
            Dim cmd As Renlarex.OfficeLine.Data.IGenericCommand = _man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlCmd.ToString(), True)

            ' den VerursacherID ermitteln
            Dim VerursacherID As Integer
            Dim sqlSelectVerursacher As New System.Text.StringBuilder
            ' ReferenzBelId is matched as BelID in the originator table; the VerursacherID found
            ' there is then used as a sales document position ID.
            sqlSelectVerursacher.AppendFormat("Mandant = {0} AND BelID = {1}", _man.Id.ToString(), _mdeBeleg.ReferenzBelId.ToString())
            VerursacherID = _man.MainDevice.GenericConnection.Lookup.GetInt32("VerursacherID", "ELBELORPpsFaBelegeBedarfVerursacher WITH (ReadUnCommitted)", sqlSelectVerursacher.ToString)

            Dim name1 As String = String.Empty
            Dim name2 As String = String.Empty
            ' Zero or less means no originator, so name1 and name2 stay empty and _anschrift is
            ' left as it was.
            If VerursacherID > 0 Then

                sqlSelectVerursacher = New System.Text.StringBuilder
                sqlSelectVerursacher.AppendFormat("Mandant = {0} AND BelPosID = {1}", _man.Id.ToString(), VerursacherID.ToString)
                ' Maps the originating position to the ID of its sales document.
                Dim iVKBelID As Integer = _man.MainDevice.GenericConnection.Lookup.GetInt32("BelID", "KHKVKBelegePositionen WITH (ReadUnCommitted)", sqlSelectVerursacher.ToString)

                ' die Adresse ermitteln
                sqlSelectVerursacher = New StringBuilder
                sqlSelectVerursacher.Append("SELECT A0Anrede, A0Name1, A0Name2, A0Zusatz")
                sqlSelectVerursacher.Append(", A0Strasse, A0Land, A0PLZ, A0Ort")
                sqlSelectVerursacher.Append(" FROM KHKVKBelege WITH (ReadUnCommitted)")
                sqlSelectVerursacher.Append(" WHERE Mandant = @Mandant AND BelID = @BelID")
                Dim cmdSelectVerursacher As Renlarex.OfficeLine.Data.IGenericCommand = _man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlSelectVerursacher.ToString, True)
                cmdSelectVerursacher.AppendInParameter("Mandant", GetType(Short), _man.Id)
                cmdSelectVerursacher.AppendInParameter("BelID", GetType(Integer), iVKBelID)
                Using reader As Renlarex.OfficeLine.Data.IGenericReader = cmdSelectVerursacher.ExecuteReader
                    ' Only the first row is read; with no row the names stay empty.
                    If reader.Read Then
                        _anschrift = _man.AdressManager.AdressFormatter.Format(Renlarex.OfficeLine.Engine.AdressManagement.AdressFormatType.Adress, _
                                                                               reader.GetString("A0Anrede"), _
                                                                               reader.GetString("A0Name1"), _
                                                                               reader.GetString("A0Name2"), _
                                                                               reader.GetString("A0Zusatz"), _
                                                                               reader.GetString("A0Strasse"), _
                                                                               reader.GetString("A0Land"), _
                                                                               reader.GetString("A0PLZ"), reader.GetString("A0Ort"))
                        name1 = reader.GetString("A0Name1")
                        name2 = reader.GetString("A0Name2")
                    End If
                End Using
            End If    'If VerursacherID > 0

            ' InsertCommand aufbauen
            Me.frachtzettelFillCommand(name1, name2, cmd)
            ' name1 and name2 are written into both the A0 and the A1 name columns.
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            ' Fehlerverarbeitung ...
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one detail row. Callers pass exactly one of pos and mdePosRef; palPos is Nothing
    ''' only in MDE mode, where mdePosRef then supplies the article data.
    ''' </summary>
    Private Sub writeFrachtzettelPaletten(ByVal pos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition, _
                                          ByVal mdePosRef As MdePositionReferenz, _
                                          ByVal palPos As IPalettePosition)

        Try

            ' InsertBefehl erzeugen
            Dim sqlCmd As New System.Text.StringBuilder
            sqlCmd.Append(" INSERT INTO obvetorMdePacklistePaletten ( ")
            sqlCmd.Append(String.Format(frachtzettelPalettenSqlInsertCommandTemplate(), ""))
            sqlCmd.Append(") VALUES (")
            sqlCmd.Append(String.Format(frachtzettelPalettenSqlInsertCommandTemplate(), "@"))
            sqlCmd.Append(")")

            ' InsertCommand vorbereiten
            Dim cmd As Renlarex.OfficeLine.Data.IGenericCommand = _man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlCmd.ToString(), True)

            ' InsertCommand endgültig auffüllen
            Me.frachtzettelPalettenFillCommand(pos, mdePosRef, palPos, cmd)
            ' Failures are rethrown to the mode method, which logs them and abandons the remaining
            ' rows.
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            ' Fehlerverarbeitung ...
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Füllt einen InsertCommand mit Daten
    ''' </summary>
    ''' <param name="beleg"></param>
    ''' <param name="telefon"></param>
    ''' <param name="mobil"></param>
    ''' <param name="command"></param>
    ''' <remarks></remarks>
    Private Sub frachtzettelFillCommand(ByVal beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg, _
                                        ByVal telefon As String, _
                                        ByVal mobil As String, _
                                        ByVal kundennummer As String, _
                                        ByVal command As Renlarex.OfficeLine.Data.IGenericCommand)

        ' Every @ name from frachtzettelSqlInsertCommandTemplate appears in the statement, so each
        ' one must get a parameter here and in the MDE overload.
        command.AppendInParameter("JobID", GetType(Integer), _jobID)
        command.AppendInParameter("Mandant", GetType(Short), _man.Id)
        ' Typ carries the document's Erfassungsart, which is Lieferung for documents loaded by
        ' prepareFrachtzettelAbf.
        command.AppendInParameter("Typ", GetType(Short), beleg.Erfassungsart)
        ' Delivery mode has no machine, so MachineID is an empty string.
        command.AppendInParameter("MachineID", GetType(String), "")
        command.AppendInParameter("BelID", GetType(Long), beleg.Handle)
        command.AppendInParameter("VorID", GetType(Integer), beleg.VorgangsHandle)
        command.AppendInParameter("Belegart", GetType(String), beleg.Belegart.Bezeichnung)
        command.AppendInParameter("Belegnummer", GetType(Integer), beleg.Belegnummer)
        command.AppendInParameter("BelegnummerFormatiert", GetType(String), beleg.BelegnummerFormatiert)
        command.AppendInParameter("Belegjahr", GetType(Short), beleg.Belegjahr)
        command.AppendInParameter("Belegdatum", GetType(DateTime), beleg.Belegdatum)
        command.AppendInParameter("Anschrift", GetType(String), _anschrift)
        command.AppendInParameter("A0Anrede", GetType(String), beleg.A0Anrede)
        ' A0Empfaenger receives the account number A0Konto.
        command.AppendInParameter("A0Empfaenger", GetType(String), beleg.A0Konto)
        command.AppendInParameter("A0Matchcode", GetType(String), beleg.A0Matchcode)
        command.AppendInParameter("A0Name1", GetType(String), beleg.A0Name1)
        command.AppendInParameter("A0Name2", GetType(String), beleg.A0Name2)
        command.AppendInParameter("Telefon", GetType(String), telefon)
        command.AppendInParameter("Mobil", GetType(String), mobil)
        command.AppendInParameter("A1AdressNr", GetType(Integer), beleg.A1AdressNummer)
        command.AppendInParameter("A1Anrede", GetType(String), beleg.A1Anrede)
        command.AppendInParameter("A1Name1", GetType(String), beleg.A1Name1)
        command.AppendInParameter("A1Name2", GetType(String), beleg.A1Name2)
        command.AppendInParameter("A1Zusatz", GetType(String), beleg.A1Zusatz)
        command.AppendInParameter("A1Strasse", GetType(String), beleg.A1Strasse)
        command.AppendInParameter("A1PLZ", GetType(String), beleg.A1Postleitzahl)
        command.AppendInParameter("A1Ort", GetType(String), beleg.A1Ort)
        command.AppendInParameter("Kundennummer", GetType(String), kundennummer)
        command.AppendInParameter("Referenznummer", GetType(String), beleg.Referenznummer)
        command.AppendInParameter("Referenzzeichen", GetType(String), beleg.Referenzzeichen)
        ' The capturing user comes from the document's user property USER_MdeErfasser, converted
        ' to text.
        command.AppendInParameter("Benutzer", GetType(String), Renlarex.Core.Tools.ConversionHelper.ToString(beleg.UserProperty("USER_MdeErfasser")))

    End Sub

    ''' <summary>
    ''' MDE-mode header values: document fields come from _mdeBeleg, the names from the originator
    ''' lookup, and fields with no source are written as empty strings or 0.
    ''' </summary>
    Private Sub frachtzettelFillCommand(ByVal name1 As String, _
                                        ByVal name2 As String, _
                                        ByVal command As Renlarex.OfficeLine.Data.IGenericCommand)

        command.AppendInParameter("JobID", GetType(Integer), _jobID)
        command.AppendInParameter("Mandant", GetType(Short), _man.Id)
        ' A fixed Typ of 9999 is written instead of an Erfassungsart value.
        command.AppendInParameter("Typ", GetType(Short), 9999)
        command.AppendInParameter("MachineID", GetType(String), _mdeBeleg.MachineID)
        command.AppendInParameter("BelID", GetType(Long), _mdeBeleg.MdeBelID)
        command.AppendInParameter("VorID", GetType(Integer), _mdeBeleg.VorgangID)
        command.AppendInParameter("Belegart", GetType(String), _mdeBeleg.MdeBelegArt)
        ' Belegnummer holds ReferenzBelId, the same ID used for the originator lookup.
        command.AppendInParameter("Belegnummer", GetType(Integer), _mdeBeleg.ReferenzBelId)
        command.AppendInParameter("BelegnummerFormatiert", GetType(String), _mdeBeleg.BelegnummerELBELOR)
        ' The year is derived from Belegdatum rather than read separately.
        command.AppendInParameter("Belegjahr", GetType(Short), _mdeBeleg.Belegdatum.Date.Year)
        command.AppendInParameter("Belegdatum", GetType(DateTime), _mdeBeleg.Belegdatum)
        command.AppendInParameter("Anschrift", GetType(String), _anschrift)
        command.AppendInParameter("A0Anrede", GetType(String), String.Empty) ' Daten fehlen!
        command.AppendInParameter("A0Empfaenger", GetType(String), _mdeBeleg.Empfaenger)
        command.AppendInParameter("A0Matchcode", GetType(String), _mdeBeleg.Matchcode)
        command.AppendInParameter("A0Name1", GetType(String), name1)
        command.AppendInParameter("A0Name2", GetType(String), name2)
        command.AppendInParameter("Telefon", GetType(String), String.Empty)
        command.AppendInParameter("Mobil", GetType(String), String.Empty)
        command.AppendInParameter("A1AdressNr", GetType(Integer), 0)
        command.AppendInParameter("A1Anrede", GetType(String), String.Empty) ' Daten fehlen!
        command.AppendInParameter("A1Name1", GetType(String), name1)
        command.AppendInParameter("A1Name2", GetType(String), name2)
        command.AppendInParameter("A1Zusatz", GetType(String), String.Empty)
        command.AppendInParameter("A1Strasse", GetType(String), String.Empty)
        command.AppendInParameter("A1PLZ", GetType(String), String.Empty)
        command.AppendInParameter("A1Ort", GetType(String), String.Empty)
        command.AppendInParameter("Kundennummer", GetType(String), String.Empty) ' Daten fehlen!
        command.AppendInParameter("Referenznummer", GetType(String), String.Empty) ' Daten fehlen!
        command.AppendInParameter("Referenzzeichen", GetType(String), String.Empty) ' Daten fehlen!
        command.AppendInParameter("Benutzer", GetType(String), _mdeBeleg.MdeErfasser)

    End Sub

    ''' <summary>
    ''' Füllt einen InsertCommand mit Daten
    ''' </summary>
    ''' <param name="pos"></param>
    ''' <param name="mdePosRef"></param>
    ''' <param name="palPos"></param>
    ''' <param name="command"></param>
    ''' <remarks></remarks>
    Private Sub frachtzettelPalettenFillCommand(ByVal pos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition, _
                                                ByVal mdePosRef As MdePositionReferenz, _
                                                ByVal palPos As IPalettePosition, _
                                                ByVal command As Renlarex.OfficeLine.Data.IGenericCommand)

        ' JobID links each detail row to the header written earlier in the same run.
        command.AppendInParameter("JobID", GetType(Integer), _jobID)
        command.AppendInParameter("Mandant", GetType(Short), _man.Id)

        ' Position data exists only in delivery mode; MDE rows reach the Else branch.
        If Not pos Is Nothing Then

            If pos.GARRITIXProperties.ExistParameter("obvetorLfdNr") Then
                command.AppendInParameter("lfdNr", GetType(Integer), pos.GARRITIXProperties.IntegerValues("obvetorLfdNr"))
            Else
                command.AppendInParameter("lfdNr", GetType(Integer), 0)
            End If

            ' BelID is the parent document's handle and BelPosID the position's own handle.
            command.AppendInParameter("BelID", GetType(Long), pos.Parent.Handle)
            command.AppendInParameter("BelPosID", GetType(Integer), pos.Handle)

            If pos.GARRITIXProperties.ExistParameter("obvetorMengeNochZuLiefern") Then
                command.AppendInParameter("MengeNochZuLiefern", GetType(Decimal), pos.GARRITIXProperties.DecimalValues("obvetorMengeNochZuLiefern"))
            Else
                command.AppendInParameter("MengeNochZuLiefern", GetType(Decimal), 0)
            End If

        Else
            ' keine Positions-Informationen vorhanden - füllen 'falls nicht nullable oder später verwendbar
            command.AppendInParameter("lfdNr", GetType(Integer), 0)
            ' MDE rows carry no document or position IDs; they are tied to the header only through
            ' JobID.
            command.AppendInParameter("BelID", GetType(Long), 0)
            command.AppendInParameter("BelPosID", GetType(Integer), 0)
            command.AppendInParameter("MengeNochZuLiefern", GetType(Decimal), 0)

        End If

        If Not palPos Is Nothing Then

            ' Shipping unit and year come from the pallet position.
            command.AppendInParameter("Versandeinheit", GetType(Long), palPos.Versandeinheit)
            command.AppendInParameter("Belegjahr", GetType(Short), palPos.Belegjahr)

            ' For a NetDirektStueckliste position the row shows the document position's set
            ' article and quantity, even though a component matched; otherwise the pallet
            ' position's own article and quantity are used.
            If pos IsNot Nothing AndAlso pos.Stuecklistentyp = Stuecklistentyp.NetDirektStueckliste Then

                command.AppendInParameter("Artikelnummer", GetType(String), pos.Artikelnummer)
                command.AppendInParameter("Bezeichnung1", GetType(String), pos.Bezeichnung1)
                command.AppendInParameter("Bezeichnung2", GetType(String), pos.Bezeichnung2)
                command.AppendInParameter("Menge", GetType(Decimal), pos.Menge)

            Else

                command.AppendInParameter("Artikelnummer", GetType(String), palPos.Artikelnummer)
                command.AppendInParameter("Bezeichnung1", GetType(String), palPos.Bezeichnung1)
                command.AppendInParameter("Bezeichnung2", GetType(String), palPos.Bezeichnung2)
                command.AppendInParameter("Menge", GetType(Decimal), palPos.Menge)

            End If

            ' Decimal places follow the pallet position's quantity kind: Basis, Lager, or VK and
            ' VKBasis share the VK value; any other kind leaves 0.
            Dim mengeNKS As Short = 0
            Select Case palPos.Mengeart
                Case MengeArt.Basis
                    mengeNKS = palPos.MengeBasisNKS
                Case MengeArt.Lager
                    mengeNKS = palPos.MengeLagerNks
                Case MengeArt.VK, MengeArt.VKBasis
                    mengeNKS = palPos.MengeVKNKS
            End Select
            command.AppendInParameter("MengeNks", GetType(Short), mengeNKS)
            command.AppendInParameter("Mengeneinheit", GetType(String), palPos.Mengeneinheit)
            command.AppendInParameter("Bruttogewicht", GetType(Decimal), palPos.Bruttogewicht)
            command.AppendInParameter("Nettogewicht", GetType(Decimal), palPos.Nettogewicht)
            command.AppendInParameter("Taragewicht", GetType(Decimal), palPos.Taragewicht)
            ' Without a load carrier both carrier columns get empty strings rather than NULL.
            If Not palPos.ParentPalette.Ladungstraeger Is Nothing Then
                command.AppendInParameter("Ladungstraeger", GetType(String), palPos.ParentPalette.Ladungstraeger.Kennzeichen)
                command.AppendInParameter("LadungstraegerMatchcode", GetType(String), palPos.ParentPalette.Ladungstraeger.Bezeichnung)
            Else
                command.AppendInParameter("Ladungstraeger", GetType(String), String.Empty)
                command.AppendInParameter("LadungstraegerMatchcode", GetType(String), String.Empty)
            End If
            ' Batch quantities are always formatted with the base-unit decimal places, whatever
            ' quantity kind was chosen above.
            command.AppendInParameter("Chargen", GetType(String), getChargenString(palPos.Chargen, palPos.MengeBasisNKS))

        Else
            ' keine Paletten-Daten vorhanden - füllen 'falls nicht nullable oder später verwendbar
            command.AppendInParameter("Versandeinheit", GetType(Long), System.DBNull.Value)
            ' Versandeinheit and Belegjahr become DBNull; this branch is reached only from MDE
            ' mode, so mdePosRef is always set here.
            command.AppendInParameter("Belegjahr", GetType(Short), System.DBNull.Value)

            ' Article data comes from the reference's parent MDE position, while the quantity is
            ' the reference's own.
            command.AppendInParameter("Artikelnummer", GetType(String), mdePosRef.Parent.Artikelnummer)
            command.AppendInParameter("Bezeichnung1", GetType(String), mdePosRef.Parent.Bezeichnung1)
            command.AppendInParameter("Bezeichnung2", GetType(String), mdePosRef.Parent.Bezeichnung2)
            command.AppendInParameter("Menge", GetType(Decimal), mdePosRef.Menge)

            Dim mengeNKS As Short = 0
            ' Same decimal-place rule as the pallet branch, read from the parent position's
            ' Dezimalstellen fields.
            Select Case mdePosRef.Parent.MengeArt
                Case MengeArt.Basis
                    mengeNKS = mdePosRef.Parent.DezimalstellenBasis
                Case MengeArt.Lager
                    mengeNKS = mdePosRef.Parent.DezimalstellenLager
                Case MengeArt.VK, MengeArt.VKBasis
                    mengeNKS = mdePosRef.Parent.DezimalstellenVK
            End Select
            command.AppendInParameter("MengeNks", GetType(Short), mengeNKS)
            command.AppendInParameter("Mengeneinheit", GetType(String), mdePosRef.Parent.Mengeneinheit)
            ' Without a pallet there are no weights, carrier or batches, so zeros and empty
            ' strings are written.
            command.AppendInParameter("Bruttogewicht", GetType(Decimal), 0)
            command.AppendInParameter("Nettogewicht", GetType(Decimal), 0)
            command.AppendInParameter("Taragewicht", GetType(Decimal), 0)
            command.AppendInParameter("Ladungstraeger", GetType(String), String.Empty)
            command.AppendInParameter("LadungstraegerMatchcode", GetType(String), String.Empty)
            command.AppendInParameter("Chargen", GetType(String), "")
        End If

    End Sub

    ''' <summary>
    ''' Builds "batch (quantity)" entries joined by ", ". Example with dezimalstellen 2: batches X
    ''' with 3.5 and Y with 0 give "X (3.50)".
    ''' </summary>
    Private Function getChargenString(ByVal chargen As ChargenCollection, ByVal dezimalstellen As Short) As String

        ' Nothing and an empty collection both yield an empty string.
        If chargen Is Nothing Then
            Return ""
        End If

        If chargen.Count = 0 Then
            Return ""
        End If

        Dim str As New StringBuilder
        ' With zero or negative dezimalstellen the loop adds nothing and the format stays "0", so
        ' quantities print as whole numbers.
        Dim formatString As String = "0"
        Dim sb As New StringBuilder
        For i As Integer = 1 To dezimalstellen
            sb.Append("0")
        Next

        If sb.Length > 0 Then
            formatString = String.Format("{0}.{1}", formatString, sb.ToString())
        End If

        For Each item As Charge In chargen
            ' Zero quantities are left out; if all of them are zero the result is empty.
            If (item.Menge = 0) Then
                Continue For
            End If
            ' The separator goes before every entry but the first, so no trailing comma is
            ' produced.
            If str.Length > 0 Then
                str.Append(", ")
            End If
            str.AppendFormat("{0} ({1})", item.Charge, item.Menge.ToString(formatString))
        Next

        Return str.ToString()

    End Function

    ''' <summary>
    ''' Erzeugt die Parameter für den SQL-Insert-Command der obvetorMdePackliste
    ''' </summary>
    ''' <returns>Vorlage mit Platzhalter {0}: leer für Namen, @ für Variablen</returns>
    ''' <remarks>Häufige Verwendung in den Funktionen writeFrachtzettelAbf() und writeFrachtzettelMde()</remarks>
    Private Function frachtzettelSqlInsertCommandTemplate() As String
        ' Each {0} is replaced by String.Format, giving either the column list or the parameter
        ' list; names must match those bound in both frachtzettelFillCommand overloads.
        Dim str As New StringBuilder
        str.Append(" {0}JobID")
        str.Append(", {0}Mandant")
        str.Append(", {0}Typ")
        str.Append(", {0}MachineID")
        str.Append(", {0}BelID")
        str.Append(", {0}VorID")

        str.Append(", {0}Belegart")
        str.Append(", {0}Belegnummer")
        str.Append(", {0}BelegnummerFormatiert")
        str.Append(", {0}Belegjahr")
        str.Append(", {0}Belegdatum")
        str.Append(", {0}Anschrift")

        str.Append(", {0}A0Anrede")
        str.Append(", {0}A0Empfaenger")
        str.Append(", {0}A0Matchcode")
        str.Append(", {0}A0Name1")
        str.Append(", {0}A0Name2")
        str.Append(", {0}Telefon")
        str.Append(", {0}Mobil")

        str.Append(", {0}A1AdressNr")
        str.Append(", {0}A1Anrede")
        str.Append(", {0}A1Name1")
        str.Append(", {0}A1Name2")
        str.Append(", {0}A1Zusatz")
        str.Append(", {0}A1Strasse")
        str.Append(", {0}A1PLZ")
        str.Append(", {0}A1Ort")

        str.Append(", {0}Kundennummer")
        str.Append(", {0}Referenznummer")
        str.Append(", {0}Referenzzeichen")
        str.Append(", {0}Benutzer")

        Return str.ToString()
    End Function

    ''' <summary>
    ''' Erzeugt die Parameter für den SQL-Insert-Command der obvetorMdePacklistePaletten
    ''' </summary>
    ''' <returns>Vorlage mit Platzhalter {0}: leer für Namen, @ für Variablen</returns>
    ''' <remarks>Häufige Verwendung in der Funktion writeFrachtzettelPaletten()</remarks>
    Private Function frachtzettelPalettenSqlInsertCommandTemplate() As String
        Dim str As New StringBuilder
        ' Must stay in step with the names bound in frachtzettelPalettenFillCommand, which adds
        ' one parameter per entry in both of its branches.
        str.Append(" {0}JobID")
        str.Append(", {0}Mandant")
        str.Append(", {0}lfdNr")
        str.Append(", {0}BelID")
        str.Append(", {0}BelPosID")

        str.Append(", {0}Versandeinheit")
        str.Append(", {0}Belegjahr")
        str.Append(", {0}Artikelnummer")
        str.Append(", {0}Bezeichnung1")
        str.Append(", {0}Bezeichnung2")
        str.Append(", {0}Menge")
        str.Append(", {0}MengeNochZuLiefern")
        str.Append(", {0}MengeNks")
        str.Append(", {0}Mengeneinheit")

        str.Append(", {0}Bruttogewicht")
        str.Append(", {0}Nettogewicht")
        str.Append(", {0}Taragewicht")
        str.Append(", {0}Ladungstraeger")
        str.Append(", {0}LadungstraegerMatchcode")
        str.Append(", {0}Chargen")

        Return str.ToString()
    End Function

    ''' <summary>
    ''' Open quantity of an order position as GGBestellt minus GGGeliefert, each NULL counted as 0.
    ''' </summary>
    Private Function getMengeNochZuLiefern(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal vorPosID As Integer) As Decimal
        ' ID 0 means no order link, so 0 is returned without querying.
        If vorPosID = 0 Then
            Return 0D
        End If
        Dim sql As New System.Text.StringBuilder
        sql.Append("SELECT ISNULL(GGBestellt, 0) - ISNULL(GGGeliefert, 0) AS Restmenge")
        sql.Append(" FROM KHKVKVorgaengePositionen WITH (ReadUnCommitted)")
        sql.Append(" WHERE Mandant = @Mandant AND VorPosID = @VorPosID")
        Dim cmd As Renlarex.OfficeLine.Data.IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("VorPosID", GetType(Integer), vorPosID)
        Try
            Using reader As Renlarex.OfficeLine.Data.IGenericReader = cmd.ExecuteReader
                ' When no row is found, the function ends without a Return and yields the Decimal
                ' default 0.
                If reader.Read Then
                    Return reader.GetDecimal("Restmenge")
                End If
            End Using
        Catch ex As Exception
            ' The rethrow reaches prepareFrachtzettelAbf's Catch, which stops the remaining
            ' positions.
            Throw
        End Try
    End Function

#End Region

End Class
