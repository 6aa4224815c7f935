' Shared helpers for a warehouse integration on top of the ERP data layer. They read the working
' date and year from the user configuration, draw numbers from a database counter procedure, and
' fill and validate storage-location bookings. They also look up staff numbers, send mail over
' SMTP, and keep a last-processing date per source. They turn property values into SQL literals,
' log errors and answer engine prompts without asking the user. CreateLagerPlatzBuchung depends on
' AppDate and ManJahr for its dates and on validateLagerplatzBuchung as its last step. SendMail
' routes failures to LogError when an error collection is given.
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports System.Text
Imports obvetorEnum
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Core.Engine.Interface
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.Shared.Core

Public Class BasicFunctions
    ''' <summary>
    ''' Key of the user-config value that AppDate parses; when it is missing or not a date, today's
    ''' date is used instead.
    ''' </summary>
    Private Const _appPropertyDate As String = "ELBELORDate"

#Region "Functions"
    ''' <summary>
    '''     Gibt das in der Config gesetzte Manipulationsjahr zurück
    ''' </summary>
    ''' <value>System.Int16 - Geschäftsmanipulationsjahr</value>
    ''' <returns>System.Int16 - Geschäftsmanipulationsjahr</returns>
    ''' <remarks>
    '''     Manipulationsjahr
    ''' </remarks>
    Public Shared ReadOnly Property ManJahr() As Short
        Get
            ' The current year is passed as the fallback when the user config holds no ELBELORManJahr
            ' value.
            Return ConversionHelper.ToInt16(Renlarex.Settings.OfficeLine.ConfigurationService.ConfigurationAccess.CurrentUserConfig.QueryValue(String.Empty, "ELBELORManJahr", Date.Now.Year, "Abf"))
        End Get
    End Property

#End Region

#Region "Erweiterungen"

    ''' <summary>
    '''     Gibt Das in der Config gesetzte Manipulationsdatum zurück
    ''' </summary>
    ''' <value>System.DateTime - Geschäftsmanipulationsdatum</value>
    ''' <returns>System.DateTime - Geschäftsmanipulationsdatum</returns>
    ''' <remarks>Manipulationsdatum</remarks>
    Public Shared ReadOnly Property AppDate() As Date
        Get
            ' Empty string is the default, so a missing setting goes through the IsDate check and
            ' falls back to today.
            Dim dt As String = ConversionHelper.ToString(Renlarex.Settings.OfficeLine.ConfigurationService.ConfigurationAccess.CurrentUserConfig.QueryValue("Abf", _appPropertyDate, String.Empty))
            If IsDate(dt) Then
                ' Only the date part is kept, so a stored time of day cannot shift comparisons
                ' that use AppDate as a booking date.
                Return ConversionHelper.ToDateTime(dt).Date
            End If
            Return Today.Date
        End Get
    End Property

#End Region

#Region "LagerFunctions"

    ''' <summary>
    ''' Ermittling einer Nummer in einer Zählertabelle.
    ''' Anwendung: 
    ''' Bonusprogramm: Aktionsdetails.Kontrollmerkmal, 
    ''' Bonusprogramm:BonusEV.BonusEVKennung
    ''' </summary>
    ''' <param name="man">Mandant-Instanz</param>
    ''' <param name="spName">Name der Stored Procedure</param>
    ''' <param name="key">Schlüsselfeld</param>
    ''' <param name="increment">Reservierung von Nummern</param>
    ''' <returns>Nummer</returns>
    ''' <remarks></remarks>
    Public Shared Function GetBelnetorTan(ByVal man As Mandant, ByVal spName As String, ByVal key As String, Optional ByVal increment As Integer = 1) As Integer
        ' Stays 0 when the procedure's batch returns no row.
        Dim retVal As Integer
        Dim sqlText As New System.Text.StringBuilder
        sqlText.Append(" DECLARE @Tan int")
        ' The batch passes the Mandant id, the quoted key and the increment, with @Tan as output.
        ' For example, key "K" and increment 5 give "EXEC dbo.obvetorGetTan <id>, 'K', 5, @Tan
        ' OUTPUT". The following SELECT turns the output value into a readable row.
        sqlText.AppendFormat(" EXEC {0} {1}, {2}, {3}, @Tan OUTPUT", spName, man.Id, SqlStrings.ToSqlString(key), increment)
        sqlText.Append(" SELECT @Tan AS NextNumber")
        Try
            ' A cloned connection is used rather than the shared main one; it is opened only if it
            ' is not already open and is disposed when the block ends.
            Using sqlConnection As IDbConnection = man.MainDevice.ConnectionAdoNet.CloneRealConnection
                If sqlConnection.State <> ConnectionState.Open Then
                    sqlConnection.Open()
                End If

                Using sqlCommand As IDbCommand = sqlConnection.CreateCommand
                    sqlCommand.CommandText = sqlText.ToString
                    sqlCommand.CommandType = CommandType.Text

                    Using nReader As IDataReader = sqlCommand.ExecuteReader
                        If nReader.Read Then
                            ' Only the first row is read; NextNumber is the alias given in the
                            ' SELECT of the batch.
                            retVal = ConversionHelper.ToInt32(nReader.Item("NextNumber"))
                        End If
                    End Using

                End Using
            End Using
        Catch ex As Exception
            ' Errors are passed on to the caller unchanged in type; nothing is swallowed here.
            Throw ex
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Ermittling einer Nummer in einer Zählertabelle.
    ''' Anwendung: 
    ''' Bonusprogramm: Aktionsdetails.Kontrollmerkmal, 
    ''' Bonusprogramm:BonusEV.BonusEVKennung
    ''' </summary>
    ''' <param name="man">Mandant-Instanz</param>
    ''' <param name="key">Schlüsselfeld</param>
    ''' <param name="increment">Reservierung von Nummern</param>
    ''' <returns>Nummer</returns>
    ''' <remarks></remarks>
    Public Shared Function GetBelnetorTan(ByVal man As Mandant, ByVal key As String, Optional ByVal increment As Integer = 1) As Integer
        ' Uses dbo.obvetorGetTan as the counter procedure.
        Return GetBelnetorTan(man, "dbo.obvetorGetTan", key, increment)
    End Function
#Region "STRING"

    Public Shared Function ResString(ByRef nId As Integer) As String
        ' Resource keys are formed as "str" plus the number, e.g. 12 looks up "str12".
        Return My.Resources.ResourceManager.GetString("str" & CStr(nId))
    End Function

#End Region

#Region "LagerPlatzbuchung"

    ''' <summary>
    '''     Erzeugt eine Lagerplatzbuchung und übernimmt Menge und Herkunft
    ''' </summary>
    ''' <param name="man">Mandantenobjekt</param>
    ''' <param name="artikelnummer">Artikelnummer</param>
    ''' <param name="auspraegungId">Auspraegung-Id</param>
    ''' <param name="lagerpos">Lagerposition</param>
    ''' <param name="lagerbewegungsart">Lagerbewegungsart</param>
    ''' <param name="referenz">Referenz</param>
    ''' <param name="herkunftlagerplatz">Herkunftslagerplatz-Id</param>
    ''' <param name="zielLagerplatz">Zielagerplatz-Id</param>
    ''' <returns>Lagerplatzbuchung</returns>
    ''' <remarks></remarks>
    Public Shared Function CreateLagerPlatzBuchung(ByVal man As Mandant,
                                                   ByVal artikelnummer As String,
                                                   ByVal auspraegungId As Integer,
                                                   ByVal lagerpos As LagerPosition,
                                                   ByVal lagerbewegungsart As String,
                                                   ByVal referenz As String,
                                                   ByVal herkunftlagerplatz As Integer,
                                                   ByVal zielLagerplatz As Integer) As belnetorLagerplatzBuchung

        ' AppDate and ManJahr each query the user configuration on every read, so all dates in
        ' this booking come from the current settings.
        Dim Buchung As New belnetorLagerplatzBuchung(man, AppDate, ManJahr)
        Buchung.HerkunftsLagerPlatz = New Lagerplatz(man, AppDate)
        Buchung.HerkunftsLagerPlatz.PlatzHandle = herkunftlagerplatz
        Buchung.ZielLagerPlatz = New Lagerplatz(man, AppDate)
        Buchung.ZielLagerPlatz.PlatzHandle = zielLagerplatz
        Buchung.Lagerbewegungsart = New Lagerbewegungsart(man, AppDate)
        Buchung.Lagerbewegungsart.Bewegungsart = lagerbewegungsart
        ' The handle is only assigned by the engine once the booking has been posted.
        Buchung.BuchungsHandle = 0 'erst NACH dem Buchen vorhanden
        Buchung.Referenz = referenz
        Buchung.Bewegungsdatum = AppDate
        Buchung.Artikelnummer = artikelnummer
        Buchung.AuspraegungsHandle = auspraegungId
        ' The article helper supplies unit conversion, the last purchase price and the tracking
        ' flags used below.
        Dim artikel As New ArtikelHelperOL(man, artikelnummer, auspraegungId, Nothing)
        Buchung.MengeBasis = lagerpos.MengeBasis
        ' MengeBasis stays in the base unit, while MengeLager is converted into the article's
        ' storage unit.
        Buchung.MengeLager = artikel.GetMenge(lagerpos.MengeBasis, ArtikelMengenart.LagerMengeneinheit)


        ' The cost price is the line total, not a unit price. For example, a last purchase price
        ' of 2.5 and a quantity of 4 give 10.
        Buchung.Einstandspreis = artikel.GetLetzterMEK * lagerpos.MengeBasis
        ' The guard skips the division for a zero quantity, which leaves Einzelpreis at its
        ' default. Otherwise the unit price is recovered, e.g. 10 / 4 = 2.5.
        If lagerpos.MengeBasis <> 0 Then
            Buchung.Einzelpreis = Buchung.Einstandspreis / lagerpos.MengeBasis
        End If

        ' Serial numbers are taken from the position only when the article's tracking bits include
        ' the serial flag.
        If BitOperations.IsTrue(artikel.Nachweispflicht, ArtikelNachweispflicht.Seriennummer) Then
            Buchung.SerienNummernPflichtigkeit = True
            Buchung.SerienNummernCollection = lagerpos.SeriennummernEintraege
        End If
        ' Batches are copied when the Chargenpflicht bits include the ChargenUndSeriennummer flag.
        If BitOperations.IsTrue(artikel.Chargenpflicht, ArtikelNachweispflicht.ChargenUndSeriennummer) Then
            Buchung.ChargenPflichtigkeit = True
            Buchung.ChargenCollection = lagerpos.ChargenCollection
        End If
        ' Outgoing and transfer bookings draw from stock, so a withdrawal must be set for them.
        If Buchung.Lagerbewegungsart.IstAbgang Or Buchung.Lagerbewegungsart.IstUmbuchung Then

            Dim lf As New LagerFunctions(man, AppDate, ManJahr)
            Dim s As String = lf.Entnahmeverfahren(Buchung.Artikelnummer)
            ' With no withdrawal method configured for the article, the full storage quantity is
            ' booked against stock handle 0, which leaves the choice of stock to the engine.
            If String.IsNullOrEmpty(s) Then
                Buchung.AbbuchBestand.BestandsHandle = 0
                Buchung.AbbuchBestand.Abbuchmenge = Buchung.MengeLager
            End If
        End If

        ' Throws an OfficeLineException on missing locations, so the return below only sees
        ' bookings that passed the checks.
        validateLagerplatzBuchung(Buchung)

        Return Buchung
    End Function

#End Region

#End Region

    Public Shared Function Mitarbeiternummer(man As Mandant, userName As String) As String
        ' The user name is quoted through SqlStrings.ToSqlString before being put into the filter.
        Dim sqlString As String = $"Mandant = {man.Id} AND UserName = {SqlStrings.ToSqlString(userName)}"
        ' The read uses ReadUnCommitted, so it does not wait on locks held by other sessions.
        Dim nummer As String = man.MainDevice.GenericConnection.Lookup.GetString("Nummer", "ELBELORMitarbeiter WITH (ReadUnCommitted)", sqlString)
        If Not String.IsNullOrEmpty(nummer) Then
            Return nummer
        End If
        ' When no staff number is stored, the login name itself is returned in its place.
        Return userName
    End Function

    ''' <summary>
    ''' Collects every failed check before throwing, so a transfer with both locations missing
    ''' reports both errors in one message.
    ''' </summary>
    Private Shared Function validateLagerplatzBuchung(lagerBuchung As belnetorLagerplatzBuchung) As Boolean
        Dim errors As New ApplicationStateInfo
        ' A location handle below 1 counts as unset. Incoming bookings need a target location, and
        ' outgoing bookings need a source location.
        If lagerBuchung.Lagerbewegungsart.IstZugang Then
            If lagerBuchung.ZielLagerPlatz.PlatzHandle < 1 Then
                'Zielagerplatz Leer
                errors.AppendError(25020, My.Resources.ErrorZielLagerPlatzInvalid)
            End If
        ElseIf lagerBuchung.Lagerbewegungsart.IstAbgang Then
            If lagerBuchung.HerkunftsLagerPlatz.PlatzHandle < 1 Then
                'Herkunftslagerplatz ist Leer
                errors.AppendError(25020, My.Resources.ErrorHerkunftsLagerPlatzInvalid)
            End If
        ElseIf lagerBuchung.Lagerbewegungsart.IstUmbuchung Then
            ' Transfers need both locations. Movement types that are none of the three kinds pass
            ' without checks.
            If lagerBuchung.ZielLagerPlatz.PlatzHandle < 1 Then
                'Zielagerplatz ist Leer
                errors.AppendError(25020, My.Resources.ErrorZielLagerPlatzInvalid)
            End If
            If lagerBuchung.HerkunftsLagerPlatz.PlatzHandle < 1 Then
                'Herkunftslagerplatz ist Leer
                errors.AppendError(25020, My.Resources.ErrorHerkunftsLagerPlatzInvalid)
            End If
        End If

        If errors.NumberOfErrors > 0 Then
            ' All collected messages are joined into one exception; the Return True below is
            ' reached only when no errors were collected.
            Throw New OfficeLineException(errors.GetDescriptionSummary)
        End If

        Return True
    End Function

    Public Shared Sub SendMail(ByVal man As Mandant, ByVal fromString As String, ByVal toString As String, ByVal ccString As String, ByVal subject As String, ByVal body As String, ByVal attachments As String, ByVal errors As ApplicationStateInfo)

        Try
            Using mail As New Net.Mail.MailMessage 'set the addresses
            ' With no sender given, the mail address stored for the current user in
            ' USysSecurityUser is used.
            If String.IsNullOrEmpty(fromString) Then
                fromString = man.MainDevice.Lookup.GetString("EMail", "USysSecurityUser", String.Format("UserName = {0}", SqlStrings.ToSqlString(man.Benutzer.Name)))
            End If
            mail.From = New Net.Mail.MailAddress(fromString)


            If Not String.IsNullOrEmpty(toString) Then
                ' Recipients are separated by semicolons, and each part is added as its own
                ' address.
                Dim arr As String() = toString.Split(";"c)
                For i As Integer = 0 To arr.Length - 1
                    mail.To.Add(arr(i))


                Next
            End If

            If Not String.IsNullOrEmpty(ccString) Then
                Dim arr As String() = ccString.Split(";"c)
                For i As Integer = 0 To arr.Length - 1
                    mail.CC.Add(arr(i))
                Next
            End If


            'set the content
            mail.Subject = subject
            ' The body is set as given; no HTML flag is set here.
            mail.Body = body

            If Not String.IsNullOrEmpty(attachments) Then
                ' Attachments are file paths separated by semicolons, and each one is opened as a
                ' file attachment.
                Dim arr As String() = attachments.Split(";"c)
                For i As Integer = 0 To arr.Length - 1

                    Dim attachment As New Net.Mail.Attachment(arr(i))
                    mail.Attachments.Add(attachment)
                Next

            End If

            ' The mail is sent through an SMTP client pointed at the host named "exchange".
            ' Disposing the message afterwards also releases the attachment files.
            Using smtp As New Net.Mail.SmtpClient("exchange")
                smtp.Send(mail)
            End Using
            End Using


        Catch ex As Exception
            ' Without an error collection the exception goes back to the caller; with one, it is
            ' logged and the sub returns normally.
            If errors Is Nothing Then
                Throw ex
            Else
                Tools.LogError(ex, errors)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Stored as a GARRITIX short value on the booking itself. A missing parameter reads as False.
    ''' </summary>
    Public Shared Property IgnoreGARRITIX(lagerBuchung As belnetorLagerplatzBuchung) As Boolean
        Get
            ' The flag is kept among the booking's short values under the name "IgnoreGARRITIX".
            If lagerBuchung.GarritixProperties.ExistParameter("IgnoreGARRITIX") Then
                Return ConversionHelper.ToBoolean(lagerBuchung.GarritixProperties.ShortValues("IgnoreGARRITIX"))
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            ' Setting the property creates the parameter if needed, so later reads go through the
            ' ExistParameter branch.
            lagerBuchung.GarritixProperties.ShortValues("IgnoreGARRITIX") = value
        End Set
    End Property

#Region "Verursacher für LetzteVerarbeitung"

    ''' <summary>
    '''     Ermittelt das Datum der letzten Verarbeitung
    ''' </summary>
    ''' <value>verursacher</value>
    ''' <returns>System.DateTime</returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property GetDatumAutomatischeVerarbeitung(ByVal man As Mandant, ByVal verursacher As String) As Date
        Get
            ' 0 as an OLE Automation date is 30 December 1899; it is returned when the query
            ' yields no row.
            Dim dt As Date = Date.FromOADate(0)
            Dim sText As String
            ' MAX picks the newest date across all rows for this Mandant and source.
            Const selAddActions As String = "SELECT MAX(letzteVerarbeitung) AS letzteVerarbeitung"
            Dim sWhere As String = String.Format(
                "(Mandant = {0})" _
                & " AND (Verursacher = {1})",
                man.Id, SqlStrings.ToSqlString(verursacher))
            sText = selAddActions
            sText &= " FROM obvetorAutoVerarbeitenStatus WITH (ReadUncommitted)"
            sText &= " WHERE " & sWhere
            ' The recordset is closed and disposed by hand below, after the single value has been
            ' read.
            Dim rs As IGenericRecordset = man.MainDevice.GenericConnection.OpenRecordset(sText)
            If Not rs.BOF And Not rs.EOF Then dt = ConversionHelper.ToDateTime(rs("letzteVerarbeitung"))
            rs.Close()
            rs.Dispose()
            Return dt
        End Get
    End Property

    ''' <summary>
    '''     Setzt das Datum der letzten Verarbeitung
    ''' </summary>
    ''' <value>verursacher, datum</value>
    ''' <returns>-</returns>
    ''' <remarks></remarks>
    Public Shared Sub SetDatumAutomatischeVerarbeitung(ByVal man As Mandant, ByVal verursacher As String, ByVal datum As Date)
        Dim sText As String
        With man.MainDevice.Lookup
            Dim sWhere As String = "(Mandant = " & man.Id & ")"
            sWhere &= " AND (Verursacher = " & SqlStrings.ToSqlString(verursacher) & ")"
            ' An existing row for this Mandant and source is updated, and otherwise a new row is
            ' inserted. The pair works as the key of the status table.
            If .RowExists("letzteVerarbeitung", "obvetorAutoVerarbeitenStatus", sWhere) Then
                ' DateTimeHelper.DateToAdo renders the date as SQL text; the same helper is used
                ' on the insert path.
                sText = "UPDATE obvetorAutoVerarbeitenStatus SET letzteVerarbeitung = " & DateTimeHelper.DateToAdo(datum)
                sText &= " WHERE " & sWhere
            Else
                sText = "INSERT INTO obvetorAutoVerarbeitenStatus"
                sText &= " ("
                sText &= "  Mandant"
                sText &= ", Verursacher"
                sText &= ", letzteVerarbeitung"
                sText &= " )"
                sText &= " VALUES"
                sText &= " ("
                sText &= man.Id
                sText &= ", " & SqlStrings.ToSqlString(verursacher)
                sText &= ", " & DateTimeHelper.DateToAdo(datum)
                sText &= " )"
            End If
            ' Both paths run through the same ExecuteNonQuery call.
            man.MainDevice.GenericConnection.ExecuteNonQuery(sText)
        End With
    End Sub

#End Region

#Region "Prüfe ob neues Feld existiert"

    ''' <summary>
    '''     Prüft ob ein Feld existiert, oder nicht
    ''' </summary>
    ''' <param name="man">Mandant-Instanz</param>
    ''' <param name="fieldname">Name des Feldes</param>
    ''' <returns>True/False</returns>
    ''' <remarks></remarks>
    Public Shared Function FieldExist(ByVal man As Mandant, ByVal fieldname As String, ByVal tablename As String) As Boolean
        Dim query As New StringBuilder
        Try
            ' Looks the column up in the sysobjects and syscolumns catalog views by table name and
            ' column name; any matching row means the field exists.
            query.Append("SELECT dbo.sysobjects.name AS Name, dbo.syscolumns.name AS ColumnName")
            query.Append(" FROM dbo.syscolumns INNER JOIN dbo.sysobjects")
            query.Append(" ON dbo.syscolumns.id = dbo.sysobjects.id")
            query.AppendFormat(" WHERE (dbo.sysobjects.name = {0}) AND (dbo.syscolumns.name = {1})", SqlStrings.ToSqlString(tablename), SqlStrings.ToSqlString(fieldname))

            Using rs As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(query.ToString)
                If rs.Read Then
                    rs.Close()
                    Return True
                End If
                rs.Close()
            End Using
            Return False
        Catch ex As Exception
            ' Any failure, including a connection error, is reported as a missing field rather
            ' than thrown.
            Return False
        Finally
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Konvertiert einen Merkmalwert in seine sql-Repräsentation.
    ''' </summary>
    ''' <param name="wert">Merkmalwert.</param>
    ''' <param name="merkmalTyp">Der Typ des zugehörigen Merkmals.</param>
    ''' <param name="sqlTyp">Die Zieldatenbank.</param>
    ''' <returns>Merkmalwert als SqlString.</returns>
    Public Shared Function ConvertPropertyValueToSql(ByVal wert As Object, ByVal merkmalTyp As olUserType, ByVal sqlTyp As sqlServerTypes) As String
        ' Starts as the SQL literal NULL, which is also the result for unmapped types and
        ' unparsable dates.
        Dim retVal As String = "NULL"

        Try
            Dim vt As ValueType
            ' Unwraps nullable values to their underlying type before conversion.
            If (Not (wert) Is Nothing) AndAlso IsNullableType(wert.GetType) Then
                Dim tUnderlying As System.Type

                tUnderlying = Nullable.GetUnderlyingType(wert.GetType)
                vt = Convert.ChangeType(wert, tUnderlying)
            ElseIf wert Is Nothing Then
                vt = wert
                wert = vt
            End If

            ' Wert darf nicht leer sein
            If IsDBNull(wert) Or IsNothing(wert) Then Return "NULL"

            Select Case sqlTyp
                Case SqlServerTypes.SqlBit
                    retVal = If(ConversionHelper.ToBoolean(wert), "1", "0")
                Case SqlServerTypes.SqlTinyint
                    ' Str always uses a period as the decimal separator and puts a leading space
                    ' before non-negative numbers. For example, 5 becomes " 5", which still reads
                    ' as a number in SQL text.
                    retVal = Str(ConversionHelper.ToInt16(wert))
                Case SqlServerTypes.SqlInt
                    retVal = Str(ConversionHelper.ToInt32(wert))
                Case SqlServerTypes.SqlBigint
                    retVal = Str(Convert.ChangeType(wert, TypeCode.Int64))
                Case SqlServerTypes.SqlSmallMoney, SqlServerTypes.SqlMoney, SqlServerTypes.SqlNumeric, SqlServerTypes.SqlReal24, SqlServerTypes.SqlReal53
                    ' All money, numeric and floating types go through Decimal. For example, 12.5
                    ' becomes " 12.5" whatever the current culture.
                    retVal = Str(ConversionHelper.ToDecimal(wert))
                Case SqlServerTypes.SqlChar, SqlServerTypes.SqlNChar, SqlServerTypes.SqlVarchar, SqlServerTypes.SqlNVarchar, SqlServerTypes.SqlText, SqlServerTypes.SqlNText
                    ' Text types are quoted through SqlStrings.ToSqlString.
                    retVal = SqlStrings.ToSqlString(wert)
                Case SqlServerTypes.SqlSmallDatetime, SqlServerTypes.SqlDatetime,
                    SqlServerTypes.SqlDatetime2, SqlServerTypes.SqlDatetimeOffset, SqlServerTypes.SqlTime
                    Dim s As Date = Date.MinValue
                    ' The value is parsed from its string form first; a string that cannot be
                    ' parsed gives NULL.
                    If Date.TryParse(wert.ToString, s) Then
                        ' Each of the three checks ends in the same DateToAdo call, so any date
                        ' that passes any of them is written with date and time.
                        If DateTimeHelper.IsValidDate(s) Then
                            retVal = DateTimeHelper.DateToAdo(s)
                        ElseIf DateTimeHelper.IsValidDateTime(s) Then
                            retVal = DateTimeHelper.DateToAdo(s)
                        ElseIf DateTimeHelper.IsDate(s) Then
                            retVal = DateTimeHelper.DateToAdo(s)
                        Else
                            retVal = "NULL"
                        End If
                    Else
                        retVal = "NULL"
                    End If
                Case SqlServerTypes.SqlDate
                    If DateTimeHelper.IsValidDate(wert) Then
                        ' For SqlDate, a valid date goes through the DateToAdo overload with False
                        ' as its second argument. A date that passes only the looser IsDate check
                        ' uses the one-argument form.
                        retVal = DateTimeHelper.DateToAdo(CDate(wert), False)
                    ElseIf DateTimeHelper.IsDate(wert) Then
                        retVal = DateTimeHelper.DateToAdo(CDate(wert))
                    Else
                        retVal = "NULL"
                    End If
                Case obvetorEnum.sqlServerTypes.sqlElbelorBoolean
                    ' The ELBELOR boolean type is stored as its database boolean value rendered
                    ' with Str.
                    retVal = Str(ConversionHelper.ToDBBoolean(wert))

                Case Else
                    retVal = "NULL"
            End Select

        Catch ex As Exception
            Throw ex
        End Try
        Return retVal
    End Function

    Private Shared Function IsNullableType(ByVal myType As Type) As Boolean
        ' True only for constructed Nullable(Of T) types; plain value types and reference types
        ' give False.
        Return (myType.IsGenericType AndAlso (myType.GetGenericTypeDefinition() Is GetType(Nullable(Of ))))
    End Function

#Region "Error Handling"
    Public Shared Sub LogError(ex As Exception, errors As ApplicationStateInfo)
        Dim errString As String = String.Empty

        ' When no collection is passed, a local one is created so AppendError can run, and the
        ' message then reaches only the trace log.
        If errors Is Nothing Then
            errors = New ApplicationStateInfo
        End If
        ' In debug mode the stack trace is added to the message; otherwise only the exception
        ' message is recorded.
        If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then
            errString = String.Format("Message: {0} | StackTrace: {1}", ex.Message, ex.StackTrace)
        Else
            errString = ex.Message
        End If
        ' Every logged error uses code 25020, the same code the booking validation uses.
        errors.AppendError(25020, errString)

        Tools.TraceLog().[Error](errString)
    End Sub
#End Region

#Region "NoPrompt"

    ''' <summary>
    ''' Answers engine prompts by message number so that automated runs do not stop for user input.
    ''' Numbers not listed leave e.Result as it was.
    ''' </summary>
    Public Shared Sub Message_MessageBox(sender As Object, e As Renlarex.OfficeLine.Wawi.Basic.MessageBoxEventArgs)
        Select Case (e.MessageNumber)
            ' Yes lets dependent keys be generated, which is needed to create assembly header
            ' positions automatically.
            Case 42700 '' The parent record did not contain all required key fields generating dependent key(s)
                ''Wichtig, um automatisiert Baugruppenkopfpos. anzulegen
                e.Result = MsgBoxResult.Yes
            Case 41034 '' Artikel wird in den anzulegenden Auftrag übernommen?
                e.Result = MsgBoxResult.Yes
            ' No is answered to the questions about orders or document templates created with the
            ' same Dia.
            Case 41183, 41184 '' Auftrag wurde mit dem gleichen Dia angelegt.? Beleg(Belegvorlage) wurde mit dem gleichen Dia angelegt.?
                e.Result = MsgBoxResult.No
            ' Saving without changes keeps the batch and serial mode in documents whose storage
            ' locations are assigned automatically.
            Case 42703 '' Keine Änderung vorhanden. Daten trotzdem speichern?
                ''Taskmanager: Automatische Lagerplatz von Aufträge chargen-/serienpflichtig sind
                ''So bleibt der Chargen-/Serienmodus in den Belegen erhalten
                e.Result = MsgBoxResult.Yes
        End Select
    End Sub

#End Region

End Class
