' Writes one feedback record (Rueckmeldung) and its dependent data to the database. Collected
' errors are first folded into the message text and the status. For type 2 feedback whose Status
' is 0, an article statistics row in ELBELORPpsStatArtikel is inserted, or its quantity is
' increased. The audit fields are then filled, and the row in ELBELORPpsRueckmeldungen is updated
' or inserted through one parameterised command whose parameters serve both statement forms.
' Follow-up saves then run in a fixed order: originator data for type 6, storage location
' assignment, splits and serial number assignment.
Option Strict On
Option Explicit On

Imports System.Data.SqlClient
Imports System.Diagnostics.CodeAnalysis
Imports Renlarex.Core.Exceptions
Imports Renlarex.Core.MathHelper
Imports Renlarex.Core.Tools
Imports Renlarex.Core.Tools.StrComparison
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps.Kalender
Imports Renlarex.OfficeLine.Pps.Kapazitaetsplanung.Config
Imports Renlarex.OfficeLine.Pps.Pelriro
Imports Renlarex.OfficeLine.Pps.SernrZuordnung
Imports Renlarex.OfficeLine.Pps.WawiFct
Imports Renlarex.OfficeLine.Shared

Partial Public Class Rueckmeldung

    ''' <summary>
    ''' Chooses between UPDATE and INSERT with a lookup on Mandant, RueckmeldungID and BatchID, then
    ''' executes the chosen statement. It returns True whenever it reaches the end, so failures
    ''' surface only as exceptions from the database calls or as entries added to Errors. Errors
    ''' added by the serial number step come after Meldung and Status were stored, so they are not
    ''' in the written row.
    ''' </summary>
    Private Function SaveRueckmeldungPhysically() As Boolean
        'transformation of Errors
        Dim errorBuilder As New Text.StringBuilder(2048)
        ' Holds the text of whichever main statement, UPDATE or INSERT, is chosen below; it is
        ' built once and handed to CreateSqlStringCommand.
        Dim sqlCommand As New Text.StringBuilder(2048)
        Dim command As IGenericCommand
        ' The statistics SQL is built by concatenating literals rather than parameters, so every
        ' value is passed through Str, DateToAdo or ToSqlString to get a form usable inside the
        ' statement text.
        Dim rueckmeldungPhysSql As String
        ' Quantity written to the statistics row: on update, the stored Menge plus this feedback's
        ' Menge; on insert, this feedback's Menge alone.
        Dim rueckmeldungPhysMenge As Decimal

        'Errors konvertieren
        For Each err As ApplicationStateInfoItem In Me.Errors
            ' Each description is followed by a line break; with no errors the builder stays empty
            ' and Meldung is left unchanged.
            errorBuilder.Append(err.Description + vbNewLine)
        Next

        ' Appends instead of replacing, so any text already in Meldung is kept in front of the new
        ' error descriptions.
        Me.Meldung += errorBuilder.ToString()
        ' The bit index handed to SetBit is the number of collected errors, not a fixed flag
        ' position; the statistics branch below tests Status for 0 after this call.
        Me.Status = BitOperations.SetBit(Me.Status, Me.Errors.Count, True)

        ' Wenn Rückmeldung vom Typ 2 ist und erfolgreich gebucht wurde ...
        If Me.RueckmeldungTyp = 2 AndAlso Me.Status = 0 Then
            ' ... Update Physisch (Artikel) vornehemen
            If Me._mandant.MainDevice.Lookup.RowExists("RueckmeldungID", "ELBELORPpsStatArtikel", "Mandant = " & Me._mandant.Id & " AND RueckmeldungID = " & Me.RueckmeldungsHandle) Then
                ' Update
                rueckmeldungPhysMenge = _mandant.MainDevice.Lookup.GetDecimal("Menge", "ELBELORPpsStatArtikel", "Mandant = " & Me._mandant.Id & " AND RueckmeldungID = " & Me.RueckmeldungsHandle, 0)
                ' Accumulates instead of overwriting: a stored Menge of 10 and a feedback Menge of
                ' 5 give 15. The lookup is given 0 as its default value.
                rueckmeldungPhysMenge = rueckmeldungPhysMenge + Me.Menge

                ' Str always uses a period as the decimal separator and puts a leading space
                ' before non-negative values, so 15.5 becomes " 15.5", which reads as a numeric
                ' literal in the SQL text. The update stores only the date part of DatumZeitStart
                ' and derives the period from that same date.
                rueckmeldungPhysSql = "UPDATE ELBELORPpsStatArtikel SET Menge = " & Str(rueckmeldungPhysMenge) & _
                    ",Datum = " & DateTimeHelper.DateToAdo(Me.DatumZeitStart.Date) & _
                    ",Periode = " & Me._mandant.PeriodenManager.Perioden.Date2Periode(Me.DatumZeitStart.Date).Value & _
                    ",Projekt = " & SqlStrings.ToSqlString(Me.Projektnummer) & _
                    " WHERE Mandant = " & Me._mandant.Id & " AND RueckmeldungID = " & Me.RueckmeldungsHandle
            Else
                ' Insert
                rueckmeldungPhysSql = "INSERT INTO ELBELORPpsStatArtikel (Mandant,Artikelnummer,BelID,BelPosID,Datum,Periode,Menge,RueckmeldungID,Projekt,AuspraegungID" & _
                     ") VALUES (" & Me._mandant.Id & "," & SqlStrings.ToSqlString(Me.Artikelnummer) & "," &
                     Me.BelegHandle & "," & Me.BelegPositionsHandle & "," & DateTimeHelper.DateToAdo(Me.DatumZeitStart, False) &
                     "," & Me._mandant.PeriodenManager.Perioden.Date2Periode(Me.DatumZeitStart.Date).Value & "," & Str(Me.Menge) & "," &
                     Me.RueckmeldungsHandle & "," & SqlStrings.ToSqlString(Me.Projektnummer) & "," & Me.AuspraegungsHandle & ")"
            End If
            ' Runs as a plain SQL string, outside the parameterised command used for the main row.
            ' The statistics row is matched only by Mandant and RueckmeldungID, not by BatchID.
            Me._mandant.MainDevice.GenericConnection.ExecuteNonQuery(rueckmeldungPhysSql)
        End If

        ' The creator is set only when empty, so saving an existing record again keeps the user
        ' who first created it.
        If (Me.UserErstellt = String.Empty) Then Me.UserErstellt = Me._mandant.Benutzer.Name

        ' The changing user and the change date are overwritten on every save, with the current
        ' user and Now.
        Me.UserGeaendert = Me._mandant.Benutzer.Name
        ' A creation date that IsValidDate rejects is replaced by Now; a valid one from an earlier
        ' save is kept.
        If Not DateTimeHelper.IsValidDate(Me.DatumErstellt) Then Me.DatumErstellt = Now
        Me.DatumGeaendert = Now

        ' The existence check includes BatchID, so the same RueckmeldungID under another batch
        ' leads to an INSERT, not an UPDATE.
        If Me._mandant.MainDevice.Lookup.RowExists("RueckmeldungID", "ELBELORPpsRueckmeldungen", "Mandant = " & Me._mandant.Id & " AND RueckmeldungID = " & Me.RueckmeldungsHandle & " AND BatchID = " & Me.BatchHandle) Then
            ' UPDATE
            sqlCommand.Append("UPDATE ELBELORPpsRueckmeldungen " & _
                                 "SET " & _
                                    "Typ = @typ, " & _
                                    "BelID = @belegId, " & _
                                    "BelPosID = @belegPositionId, " & _
                                    "Arbeitsplatznummer = @arbeitsplatznummer, " & _
                                    "Mitarbeiternummer = @mitarbeiternummer, " & _
                                    "Artikelnummer = @artikelnummer, " & _
                                    "Werkzeugnummer = @werkzeugnummer, " & _
                                    "IstEinmalpreis = @istEinmalpreis, " & _
                                    "IstRuesten = @istRuesten, " & _
                                    "IstEnde = @istEnde, " & _
                                    "DatumZeitStart = @datumZeitStart, " & _
                                    "DatumZeitEnde = @datumZeitEnde, " & _
                                    "Menge = @menge, " & _
                                    "Schwund = @schwund, " & _
                                    "MengeGut = @mengeGut, " & _
                                    "PlatzID = @platzId, " & _
                                    "LagerjobId = @lagerjobId, " & _
                                    "LagerbuchId = @lagerbuchId, " & _
                                    "Text = @text, " & _
                                    "RueckmeldungIDVerursacher = @rueckmeldungIdVerursacher, " & _
                                    "Status = @status, " & _
                                    "Meldung = @meldung, " & _
                                    "Lieferant = @lieferant, " & _
                                    "IstApKostenRuesten = @istApKostenRuesten, " & _
                                    "IstApKostenBetrieb = @istApKostenBetrieb, " & _
                                    "IstLokostenRuesten = @istLoKostenRuesten, " & _
                                    "IstLokostenBetrieb = @istLoKostenBetrieb, " & _
                                    "IstApkostenRuestenGes = @istApKostenRuestenGesamt, " & _
                                    "IstApkostenBetriebGes = @istApKostenBetriebGesamt, " & _
                                    "IstLokostenRuestenGes = @istLoKostenRuestenGesamt, " & _
                                    "IstLokostenBetriebGes = @istLoKostenBetriebGesamt, " & _
                                    "IstEinzelpreis = @istEinzelpreis, " & _
                                    "IstGesamtpreis = @istGesamtpreis, " & _
                                    "EinzelpreisManuell = @einzelpreisManuell, " & _
                                    "WKZ = @wkz, " & _
                                    "Stillstandnummer = @stillstandnummer, " & _
                                    "Zusatzkosten = @zusatzkosten, " & _
                                    "Pause = @pause, " & _
                                    "IstPausenabzug = @istPausenabzug, " & _
                                    "Projekt = @projekt, " & _
                                    "AuspraegungID = @auspraegungId, " & _
                                    "IstManuell = @istManuell, " & _
                                    "Arbeitsplatzanteil = @arbeitsplatzanteil, " & _
                                    "Lohnanteil = @lohnanteil, " & _
                                    "Referenz = @referenz, " & _
                                    "DatumErstellt = @datumErstellt, " & _
                                    "Datumgeaendert = @datumGeaendert, " & _
                                    "UserErstellt = @userErstellt, " & _
                                    "Usergeaendert = @userGeaendert, " & _
                                    "StatusBatch = @statusBatch, " & _
                                    "UnterRmAuto = @unterRmAuto, " & _
                                    "IstVerursacherManuell = @istverursachermanuell " & _
                                 "WHERE Mandant = @mandantId AND RueckmeldungID = @rueckmeldungId AND BatchID = @batchId")

        Else
            ' INSERT
            sqlCommand.Append("INSERT INTO ELBELORPpsRueckmeldungen " & _
                                 "(" & _
                                    "Mandant, " & _
                                    "RueckmeldungID, " & _
                                    "BatchID, " & _
                                    "Typ, " & _
                                    "BelID, " & _
                                    "BelPosID, " & _
                                    "Arbeitsplatznummer, " & _
                                    "Mitarbeiternummer, " & _
                                    "Artikelnummer, " & _
                                    "Werkzeugnummer, " & _
                                    "IstEinmalPreis, " & _
                                    "IstRuesten, " & _
                                    "IstEnde, " & _
                                    "DatumZeitStart, " & _
                                    "DatumZeitEnde, " & _
                                    "Menge, " & _
                                    "Schwund, " & _
                                    "MengeGut, " & _
                                    "PlatzID, " & _
                                    "LagerjobId, " & _
                                    "LagerbuchId, " & _
                                    "Text, " & _
                                    "RueckmeldungIDVerursacher, " & _
                                    "Status, " & _
                                    "Meldung, " & _
                                    "Lieferant, " & _
                                    "IstApKostenRuesten, " & _
                                    "IstApKostenBetrieb, " & _
                                    "IstLokostenRuesten, " & _
                                    "IstLokostenBetrieb, " & _
                                    "IstApkostenRuestenGes, " & _
                                    "IstApkostenBetriebGes, " & _
                                    "IstLokostenRuestenGes, " & _
                                    "IstLokostenBetriebGes, " & _
                                    "IstEinzelpreis, " & _
                                    "IstGesamtpreis, " & _
                                    "EinzelpreisManuell, " & _
                                    "WKZ, " & _
                                    "Stillstandnummer, " & _
                                    "Zusatzkosten, " & _
                                    "Pause, " & _
                                    "IstPausenabzug, " & _
                                    "Projekt, " & _
                                    "AuspraegungID, " & _
                                    "IstManuell, " & _
                                    "Arbeitsplatzanteil, " & _
                                    "Lohnanteil, " & _
                                    "Referenz, " & _
                                    "UserErstellt, " & _
                                    "Usergeaendert, " & _
                                    "DatumErstellt, " & _
                                    "Datumgeaendert, " & _
                                    "StatusBatch, " & _
                                    "UnterRmAuto, " & _
                                    "IstVerursacherManuell" & _
                                 ") VALUES (" & _
                                    "@mandantId, " & _
                                    "@rueckmeldungId, " & _
                                    "@batchId, " & _
                                    "@typ, " & _
                                    "@belegId, " & _
                                    "@belegPositionId, " & _
                                    "@arbeitsplatznummer, " & _
                                    "@mitarbeiternummer, " & _
                                    "@artikelnummer, " & _
                                    "@werkzeugnummer, " & _
                                    "@istEinmalpreis, " & _
                                    "@istRuesten, " & _
                                    "@istEnde, " & _
                                    "@datumZeitStart, " & _
                                    "@datumZeitEnde, " & _
                                    "@menge, " & _
                                    "@schwund, " & _
                                    "@mengeGut, " & _
                                    "@platzId, " & _
                                    "@lagerjobId, " & _
                                    "@lagerbuchId, " & _
                                    "@text, " & _
                                    "@rueckmeldungIdVerursacher, " & _
                                    "@status, " & _
                                    "@meldung, " & _
                                    "@lieferant, " & _
                                    "@istApKostenRuesten, " & _
                                    "@istApKostenBetrieb, " & _
                                    "@istLoKostenRuesten, " & _
                                    "@istLoKostenBetrieb, " & _
                                    "@istApKostenRuestenGesamt, " & _
                                    "@istApKostenBetriebGesamt, " & _
                                    "@istLoKostenRuestenGesamt, " & _
                                    "@istLoKostenBetriebGesamt, " & _
                                    "@istEinzelpreis, " & _
                                    "@istGesamtpreis, " & _
                                    "@einzelpreisManuell, " & _
                                    "@wkz, " & _
                                    "@stillstandnummer, " & _
                                    "@zusatzkosten, " & _
                                    "@pause, " & _
                                    "@istPausenabzug, " & _
                                    "@projekt, " & _
                                    "@auspraegungId, " & _
                                    "@istManuell, " & _
                                    "@arbeitsplatzanteil, " & _
                                    "@lohnanteil, " & _
                                    "@referenz, " & _
                                    "@userErstellt, " & _
                                    "@userGeaendert, " & _
                                    "@datumErstellt, " & _
                                    "@datumgeaendert, " & _
                                    "@statusBatch, " & _
                                    "@unterRmAuto, " & _
                                    "@istverursachermanuell" & _
                                 ")")


        End If

        ' The command text is fixed here. Every parameter below is added to this one command and
        ' must cover each @ name in whichever statement was chosen.
        command = Me._mandant.MainDevice.GenericConnection.CreateSqlStringCommand(sqlCommand.ToString())

        ' Both statement forms share this parameter list. The INSERT uses every name as a value;
        ' the UPDATE uses mandantId, rueckmeldungId and batchId only in its WHERE clause.
        With command

            ''Pflichfelder
            .AppendInParameter("typ", GetType(Short), Me.RueckmeldungTyp)

            ' Document and document position handles are stored as plain integers; they are the
            ' same values written to BelID and BelPosID of the statistics row on insert.
            .AppendInParameter("belegId", GetType(Integer), Me.BelegHandle)
            .AppendInParameter("belegPositionId", GetType(Integer), Me.BelegPositionsHandle)
            .AppendInParameter("arbeitsplatznummer", GetType(String), Me.Arbeitsplatznummer)
            .AppendInParameter("mitarbeiternummer", GetType(String), Me.Mitarbeiternummer)
            .AppendInParameter("artikelnummer", GetType(String), Me.Artikelnummer)
            .AppendInParameter("werkzeugnummer", GetType(String), Me.Werkzeugnummer)
            ' Boolean properties pass through ToDBBoolean and are sent as Short.
            .AppendInParameter("istEinmalpreis", GetType(Short), ConversionHelper.ToDBBoolean(Me.IstEinmalpreis))
            .AppendInParameter("istRuesten", GetType(Short), ConversionHelper.ToDBBoolean(Me.IstRuesten))
            .AppendInParameter("istEnde", GetType(Short), ConversionHelper.ToDBBoolean(Me.IstEnde))

            ' Unlike the statistics row, which stores only the date and its period, the main row
            ' receives the full DatumZeitStart and DatumZeitEnde values through this helper, which
            ' takes the command itself.
            Tools.AppendInParameterOrDbNull(command, "datumZeitStart", Me.DatumZeitStart)
            Tools.AppendInParameterOrDbNull(command, "datumZeitEnde", Me.DatumZeitEnde)

            'Daten
            .AppendInParameter("menge", GetType(Decimal), Me.Menge)
            ' Menge, SchwundMenge and MengeGut are stored as three separate columns; this method
            ' does not check how they relate.
            .AppendInParameter("schwund", GetType(Decimal), Me.SchwundMenge)
            .AppendInParameter("mengeGut", GetType(Decimal), Me.MengeGut)
            ' The storage place, storage job and storage booking handles are written as plain
            ' integers.
            .AppendInParameter("platzId", GetType(Integer), Me.LagerplatzHandle)
            .AppendInParameter("lagerjobId", GetType(Integer), Me.LagerJobHandle)
            .AppendInParameter("lagerbuchId", GetType(Integer), Me.LagerbuchungsHandle)
            .AppendInParameter("text", GetType(String), Me.Zusatztext)
            ' Link to the originating feedback; for type 6, the related originator data is saved
            ' after this row by VerursacherSave.
            .AppendInParameter("rueckmeldungIdVerursacher", GetType(Integer), Me.RueckmeldungsHandleVerursacher)

            'Status und Meldung
            .AppendInParameter("status", GetType(Short), Me.Status)
            ' At this point Meldung already contains the error descriptions appended at the start
            ' of the method.
            .AppendInParameter("meldung", GetType(String), Me.Meldung)

            'Kosten und Referenzdaten etc.
            .AppendInParameter("lieferant", GetType(String), Me.LieferantKonto)
            ' The actual cost values are stored as held by the object; this method only transfers
            ' them and does no arithmetic on them.
            .AppendInParameter("istApKostenRuesten", GetType(Decimal), Me.ArbeitsplatzKostenRuestenIst)
            .AppendInParameter("istApKostenBetrieb", GetType(Decimal), Me.ArbeitsplatzKostenBetriebIst)
            .AppendInParameter("istLoKostenRuesten", GetType(Decimal), Me.LohnKostenRuestenIst)
            .AppendInParameter("istLoKostenBetrieb", GetType(Decimal), Me.LohnKostenBetriebIst)
            .AppendInParameter("istApKostenRuestenGesamt", GetType(Decimal), Me.ArbeitsplatzKostenRuestenGesamtIst)
            .AppendInParameter("istApKostenBetriebGesamt", GetType(Decimal), Me.ArbeitsplatzKostenBetriebGesamtIst)
            .AppendInParameter("istLoKostenRuestenGesamt", GetType(Decimal), Me.LohnKostenRuestenGesamtIst)
            .AppendInParameter("istLoKostenBetriebGesamt", GetType(Decimal), Me.LohnKostenBetriebGesamtIst)
            .AppendInParameter("istEinzelpreis", GetType(Decimal), Me.EinzelpreisIst)

            ' For type 6 with no good quantity, the total price is forced to 0. A GesamtpreisIst
            ' of 120 with a MengeGut of 0 stores 0, while a MengeGut of 3 stores 120 unchanged.
            ' Every other type stores GesamtpreisIst as is.
            If RueckmeldungTyp = 6 Then
                If MengeGut = 0 Then
                    .AppendInParameter("IstGesamtpreis", GetType(Decimal), 0)
                Else
                    .AppendInParameter("istGesamtpreis", GetType(Decimal), Me.GesamtpreisIst)
                End If
            Else
                .AppendInParameter("istGesamtpreis", GetType(Decimal), Me.GesamtpreisIst)
            End If

            ' Unlike the other flags, IstEinzelpreisManuell is passed without ToDBBoolean.
            .AppendInParameter("einzelpreisManuell", GetType(Short), Me.IstEinzelpreisManuell)
            ' The currency code is not a property of this object; it is taken from the client's
            ' own currency on every save.
            .AppendInParameter("wkz", GetType(String), Me._mandant.WaehrungsManager.GetEigenwaehrung(-1).Wkz)
            .AppendInParameter("stillstandnummer", GetType(String), Me.Stillstandnummer)
            .AppendInParameter("zusatzkosten", GetType(Decimal), Me.Zusatzkosten)

            .AppendInParameter("pause", GetType(Decimal), Me.Pause)
            .AppendInParameter("istPausenabzug", GetType(Short), ConversionHelper.ToDBBoolean(Me.MitPausenabzug))
            .AppendInParameter("projekt", GetType(String), Me.Projektnummer)
            .AppendInParameter("auspraegungId", GetType(Integer), Me.AuspraegungsHandle)
            .AppendInParameter("istManuell", GetType(Short), ConversionHelper.ToDBBoolean(Me.IstManuellGebucht))
            .AppendInParameter("arbeitsplatzanteil", GetType(Decimal), Me.ArbeitsplatzanteilFaktor)
            .AppendInParameter("lohnanteil", GetType(Decimal), Me.LohnanteilFaktor)
            .AppendInParameter("referenz", GetType(String), Me.Referenz)
            ' The audit values assigned earlier in this method are passed here, so those
            ' assignments must stay before this point.
            .AppendInParameter("datumErstellt", GetType(Date), Me.DatumErstellt)
            .AppendInParameter("datumGeaendert", GetType(Date), Me.DatumGeaendert)
            .AppendInParameter("userErstellt", GetType(String), Me.UserErstellt)
            .AppendInParameter("userGeaendert", GetType(String), Me.UserGeaendert)
            ' StatusBatch is stored separately from Status and is not touched by the error
            ' handling at the start.
            .AppendInParameter("statusBatch", GetType(Short), Me.StatusBatch)
            .AppendInParameter("unterRmAuto", GetType(Short), ConversionHelper.ToDBBoolean(Me.CreateRueckmeldungenSubAuto))

            'WHERE: 
            .AppendInParameter("mandantId", GetType(Integer), Me._mandant.Id)
            ' Key values for the UPDATE's WHERE clause and for the INSERT's key columns. They
            ' match the values used in the existence check above.
            .AppendInParameter("rueckmeldungId", GetType(Integer), Me.RueckmeldungsHandle)
            .AppendInParameter("batchId", GetType(Integer), Me.BatchHandle)
            ' Appended after the key parameters although it belongs to the data columns; both
            ' statements reference @istverursachermanuell.
            .AppendInParameter("istverursachermanuell", GetType(Short), ConversionHelper.ToDBBoolean(Me.IstVerursacherManuell))
        End With
        ' The main row is written before any dependent data, so the follow-up saves below run
        ' after the feedback row exists.
        command.ExecuteNonQuery()

        ' Only type 6 saves originator data, and only after the main row has been written.
        If RueckmeldungTyp = 6 Then Me.VerursacherSave()

        ' The storage location assignment is saved for every type, whatever the value of Status.
        Me.LagerplatzzuordnungSave()

        ' Save Splits
        If Me.Split IsNot Nothing Then
            ' The split receives the current batch handle first, so its bookings are written under
            ' the same batch as this feedback.
            Me.Split.BatchHandle = Me.BatchHandle
            Me.Split.SplitbuchungenWrite()
        End If

        '###Serialnummerzuordnung###
        If _serienNummerZuordnung IsNot Nothing Then
            ' Serial numbers are validated and saved only when their data was read; otherwise this
            ' step does nothing.
            If _serienNummerZuordnung.ReadDone Then
                ' A failed validation does not stop the save: both errors and warnings are added
                ' to Errors, and Save is still attempted.
                If Not _serienNummerZuordnung.Validate(False) Then
                    Me.Errors.Add(_serienNummerZuordnung.Errors)
                    Me.Errors.Add(_serienNummerZuordnung.Warnings)
                End If

                ' A failed save adds only the assignment's errors, not its warnings.
                If Not _serienNummerZuordnung.Save(False) Then
                    Me.Errors.Add(_serienNummerZuordnung.Errors)
                End If
            End If
        End If

        ' Returns True even when the serial number steps added errors; callers must inspect Errors
        ' to see them.
        Return True
    End Function
End Class
