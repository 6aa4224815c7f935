' Turns a mobile data capture document into production feedback records, one per position
' reference, and stores them in a single database transaction. Execute first runs
' PrepareRueckmeldungen, which builds the records into the shared _rueckmeldungen list and links
' palette positions to them. It then calls save, which persists that list, runs the palette
' manager, and commits or rolls back. Initialize must run before Execute, because it creates the
' list and reads the Nachstellung flag that save depends on. The outcome is written back as the
' document's status.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine
Imports belnetor.OfficeLine.Wawi.Extension

Public Class MbeBuildMaterialverbrauch
    Inherits MdeBuildBaseCore

    ''' <summary>
    ''' Read from the "Nachstellung" parameter of the document type; when True, each record is
    ''' flagged in its user fields right after it is saved.
    ''' </summary>
    Private _nachstellung As Boolean = False
    ''' <summary>
    ''' Created in Initialize, filled by PrepareRueckmeldungen and consumed by save, so Execute
    ''' relies on Initialize having run first.
    ''' </summary>
    Private _rueckmeldungen As List(Of Rueckmeldung)

    Public Overrides Function Initialize(ByVal man As Mandant, ByVal belegjahr As Short, ByVal mdeBeleg As MdeBeleg, ByVal errors As ApplicationStateInfo, ByVal autoVerarbeiten As Boolean) As Boolean
        MyBase.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten)

        ' Reads the "Command" column of the document type row whose Kennzeichen matches this
        ' document; the Nachstellung parameter is then parsed out of that string.
        Dim mdebelegart As String = ConversionHelper.ToString(CType(man.MainDevice, GenericDevice).GenericConnection.Lookup.GetValue("Command", "abaMdeBelegarten", String.Format("Kennzeichen = {0}", SqlStrings.ToSqlString(mdeBeleg.MdeBelegKennzeichen))))
        Me._nachstellung = ConversionHelper.ToBoolean(Expression.GetParameter(mdebelegart, "Nachstellung"))

        _rueckmeldungen = New List(Of Rueckmeldung)

        Return True
    End Function


    Public Overrides Sub Execute()
        Try
            ' Holds the inverse of success: it stays True when preparation fails, so the status
            ' gets False; a successful save sets it to False, so the status gets True.
            Dim save = True
            MdeBelegVorbereiten()

            OnMeterInit(New TaskMeterInitEventArgs("Rueckmeldungen werden vorbereitet", MdeBeleg.MdePositionen.Count))

            If PrepareRueckmeldungen() Then
                save = Not Me.save()
            End If

            UpdateBelegStatus(Not save, 0, "")

            ' Copies only when the document keeps its own error collection, so entries are never
            ' copied into themselves.
            If Not Me.MdeBeleg.Errors Is Me.Errors Then Me.Errors.CopyTo(Me.MdeBeleg.Errors)
            SaveBelegStatus()
        Catch ex As Exception
            ' An exception, such as an unknown production document from PrepareRueckmeldungen,
            ' skips both the status update and SaveBelegStatus; only the meter is removed.
            Integration.Tools.LogError(ex, Me.Errors)
        Finally
            OnMeterRemove(New EventArgs())
        End Try
    End Sub
    
    Private Sub UpdateUserNachstellung(ByVal rm As Rueckmeldung)
        Dim sql As New Text.StringBuilder
        sql.Append("Update abaPpsRueckmeldungenUserFields SET USER_Nachstellung = -1 ")
        sql.AppendFormat(" WHERE Mandant = {0} AND RueckmeldungID = {1}", Me.Man.Id, rm.RueckmeldungsHandle)

        Try
            CType(Man.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sql.ToString)
        Catch ex As Exception
        End Try
    End Sub

    Private Function save() As Boolean
        Dim result As Boolean
        Dim inTransaction As Boolean = False
        Dim hasError As Boolean

        Try
            ' Every record save, flag update and palette step below shares this one transaction.
            CType(Me.Man.MainDevice, GenericDevice).GenericConnection.BeginTransaction()

            inTransaction = True

            'Nun, alles vorbereitet um den Beleg zu speichern

            OnMeterInit(New TaskMeterInitEventArgs("Rueckmeldungen werden vorbereitet", _rueckmeldungen.Count))

            For Each rm In _rueckmeldungen
                Dim isOK = rm.Save(True, True, False)

                ' Runs after every save of an adjustment document, whatever its outcome; exceptions
                ' from this update are ignored.
                If _nachstellung Then UpdateUserNachstellung(rm)

                ' Because Or evaluates both sides, the error count is checked even when Save
                ' reported success; copied errors later decide whether to commit.
                If Not isOK Or rm.Errors.Count > 0 Then rm.Errors.CopyTo(Me.Errors)

                Dim e As New TaskMeterUpdateEventArgs
                OnMeterUpdate(e)
                If e.Cancel Then
                    Me.Errors.AppendError(25020, My.Resources.Resources.ErrorCanceledByUser)
                    result = False
                    ' Exit Try skips the remaining records and the commit, so Finally rolls back
                    ' everything saved so far.
                    Exit Try
                End If

            Next


            ' Palette steps run inside the transaction after all records are saved, so any error
            ' they log also blocks the commit.
            If Me.PalettenManager IsNot Nothing Then
                Me.PalettenManager.ExecuteBeforeOL()

                Me.PalettenManager.IgnoreGARRITIX = True
                Me.PalettenManager.ExecuteAfterOL()

            End If

            If Me.AutoVerarbeiten Then
                ' With automatic processing, warnings block the commit as well: zero errors and
                ' one warning make hasError True and result False.
                hasError = (Me.Errors.NumberOfWarnings > 0)
            End If
            If Not hasError Then hasError = (Me.Errors.NumberOfErrors > 0)

            ' The commit happens only when hasError is not set; otherwise Finally rolls back the
            ' records and palettes.
            If Not hasError Then
                CType(Me.Man.MainDevice, GenericDevice).GenericConnection.CommitTransaction()
                inTransaction = False
            End If



            result = Not hasError
        Catch ex As Exception
            ' After an exception, result keeps its default False.
            Integration.Tools.LogError(ex, Me.Errors)
        Finally
            ' Reached only after an exception, a cancel or an error, because a commit clears the flag.
            If inTransaction Then
                CType(Me.Man.MainDevice, GenericDevice).GenericConnection.RollbackTransaction()
                inTransaction = False
            End If

            OnMeterRemove(New EventArgs())
        End Try

        Return result
    End Function

    Private Function PrepareRueckmeldungen() As Boolean
        Dim positionen = Me.MdeBeleg.MdePositionen

        For Each pos In positionen
            Dim e As New TaskMeterUpdateEventArgs
            ' The meter advances once per position, matching the count set in Execute.
            OnMeterUpdate(e)
            If e.Cancel Then
                Me.Errors.AppendError(25020, My.Resources.Resources.ErrorCanceledByUser)
                Return False
            End If

            'FaBelData holen !

            Dim fabeln = "", auspraegungsId = 0

            Dim c As New Text.StringBuilder
            ' Depends only on the document's FaBelID, so every position runs the same query.
            c.AppendFormat("select Artikelnummer, AuspraegungID from ELBELORPpsFaBelege where Mandant = {0} and BelID = {1}", Me.Man.Id, Me.MdeBeleg.FaBelID)

            Using r = CType(Me.Man.MainDevice, GenericDevice).GenericConnection.ExecuteReader(c.ToString)
                If r.Read Then
                    fabeln = ConversionHelper.ToString(r("Artikelnummer"))
                    auspraegungsId = ConversionHelper.ToInt32(r("AuspraegungID"))
                End If
            End Using

            ' Without a matching row or article number, preparation aborts with an exception that
            ' reaches Execute.
            If String.IsNullOrEmpty(fabeln) Then
                Throw New OfficeLineException(String.Format("Unbekannte FaBeleg: {0}", Me.MdeBeleg.FaBelID))
            End If

            'Nun die einzelnen Positionen holen, eine je Rezeptur
            For Each pr In pos.MdePosReferenzen
                ' Each reference gives one record, so a position with three references adds three
                ' records.
                Dim rm = PPSIntegration.GetRueckmeldung(Me.Man, Me.MdeBeleg.FaBelID, 2, pr.ToLagerPositionWithArtikelnummer, Me.Errors)

                ' An invalid capture start or end falls back to the date of the document that owns
                ' the position.
                If Not DateTimeHelper.IsValidDateTime(pr.Parent.MdeErfassungBeginn) Then
                    rm.DatumZeitStart = pr.Parent.Parent.Belegdatum
                Else
                    rm.DatumZeitStart = pr.Parent.MdeErfassungBeginn
                End If

                If Not DateTimeHelper.IsValidDateTime(pr.Parent.MdeErfassungEnde) Then
                    rm.DatumZeitEnde = pr.Parent.Parent.Belegdatum
                Else
                    rm.DatumZeitEnde = pr.Parent.MdeErfassungEnde
                End If

                _rueckmeldungen.Add(rm)

                ' Without a palette manager, the records are still collected but no palettes are
                ' linked.
                If Me.PalettenManager Is Nothing Then Continue For

                'So, und wenn es eine Paletten bzw Versandeinheit gibt, dann auch hinzufügen.

                For Each ppos In pr.MdePosRefPaletten
                    ' A palette failure is logged and the loop continues, but the logged error
                    ' makes this function return False.
                    Try
                        Dim palettepos As IPalettePosition = Me.PalettenManager.GetPalettePos(ppos.Versandeinheit, ppos.Belegjahr, ppos.StID)

                        Me.PalettenManager.AddPalette(palettepos, pr.ToLagerPos, Nothing, Nothing, rm)
                    Catch ex As Exception
                        Integration.Tools.LogError(ex, Me.Errors)
                    End Try
                Next
            Next
        Next

        OnMeterRemove(New EventArgs())

        ' Counts every error in Me.Errors, including any recorded before this call.
        Return (Me.Errors.NumberOfErrors = 0)
    End Function

End Class
