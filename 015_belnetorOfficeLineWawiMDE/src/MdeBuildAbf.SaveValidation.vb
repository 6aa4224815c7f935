' Prepares and checks a document (Beleg) built from a mobile capture record before it is saved. It
' fills surcharges from a data reader, finds a reference document for a process, carries the
' delivery date onto positions and copies the captured signature into the signature table for the
' document. saveBelegValidation is the central path. It stops early on recorded errors, a pending
' rollback, a failed licence or device check or a period outside the document year. It then
' adjusts positions, calculates the document twice, moves due dates and finally calls the
' document's own Validate. All steps share the Errors collection and the MdeBeleg state of the
' partial class, and they report problems as numbered errors there.
Imports System.Text
Imports belnetor.OfficeLine.Integration
Imports belnetor.Sage100.Wawi.Mde 'fürs ODS-lesen
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Data.Devices.GenericDevice
Imports Renlarex.OfficeLine.Garritix
Imports Renlarex.OfficeLine.Garritix.Csv.CsvDocuments
Imports Renlarex.OfficeLine.Wawi
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.OfficeLine.Wawi.MDE.MdeBelegartenCache
Imports Renlarex.OfficeLine.Wawi.NotifyEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports belnetor.OfficeLine.Erweiterungen.Chargen
Imports belnetor.Sage100.Integration
Imports belnetor.Sage100.Integration.Telrirel
Imports belnetor.Sage100.Integration.Pps
Imports belnetor.Sage100.Integration.Lager
Imports belnetor.OfficeLine.Wawi.abaTools
Imports Renlarex.OfficeLine.Shared


Partial Public Class MdeBuildAbf
    Inherits MdeBuildBase

    ''' <summary>
    ''' Copies one surcharge row from the reader into the given surcharge, so the reader must
    ''' already be positioned on a row that has the read columns. The ZuschlagID read first also
    ''' drives the lookup of the surcharge type for the current Mandant.
    ''' </summary>
    Public Sub setZuschlagProperties(beleg As Beleg, ByRef zuschlag As BelegZuschlag, readerInfo As IGenericReader)
        'Zuschlag Handle zuweisen!
        zuschlag.Handle = readerInfo.GetInt32("ZuschlagID")

        ' The where clause uses the handle assigned just above, so the lookup must stay after that
        ' assignment.
        Dim whereZuschlageArt As String = String.Format("ZuschlagID = {0} AND Mandant = {1}", zuschlag.Handle, Man.Id.ToString())

        'Zuschlagsart Handle zuweisen!
        zuschlag.Zuschlagsart = Man.MainDevice.GenericConnection.Lookup.GetString("Zuschlagsart", "ELBELORZuschlagsarten", whereZuschlageArt)

        'Handle abrufen und dann abhandeln
        zuschlag.Zuschlagsbetrag = readerInfo.GetDecimal("Zuschlag")

        'Internzuschlag
        zuschlag.ZuschlagsbetragIntern = readerInfo.GetDecimal("ZuschlagIntern")

        'Staffelwert
        zuschlag.StaffelWert = readerInfo.GetDecimal("AbWert")

        'Steuercode und - falls vorhanden - den Steuerbetrag
        zuschlag.Steuercode = readerInfo.GetInt16("Steuercode")
        zuschlag.Steuerbetrag = readerInfo.GetDecimal("Steuerbetrag")

        'Bezug
        zuschlag.VorgangspositionsHandle = readerInfo.GetInt32("VorPosID")
        zuschlag.Sortierung = readerInfo.GetInt16("Sortierung")
        zuschlag.Kontocode = readerInfo.GetInt16("Erloescode")
        zuschlag.Sachkonto = readerInfo.GetString("Sachkonto")


        'Steuerperiode
        zuschlag.Steuerklasse = readerInfo.GetInt16("Steuerklasse")
        zuschlag.SteuerPeriode = readerInfo.GetInt32("Steuerperiode")

        'Gleichgewichtsstatistikwerte
        If beleg.VKIstSchlussrechnungInErfassung = True And beleg.Erfassungsart = Erfassungsart.Verkauf Then
            ' The balance statistic columns are read only for a sales final invoice still in
            ' capture; for every other document these two reader columns are not accessed.
            zuschlag.VKGleichgewichtsstatistikBerechnet = readerInfo.GetDecimal("GGBerechnet")
            zuschlag.VKIstSchlussrechnungGleichgewichtsstatistikErfuellt = readerInfo.GetBoolean("GGErfuelltProjekt")
        End If


        'Folgende Regeln gelten für den 
        If zuschlag.Steuerklasse = 0 Then
            ' A tax class of 0 is filled from the tax code only for codes 1 and 2. For example,
            ' Steuerklasse 0 with Steuercode 2 becomes Steuerklasse 2, while Steuercode 3 leaves
            ' it at 0.
            If zuschlag.Steuercode = 1 Or zuschlag.Steuercode = 2 Then
                zuschlag.Steuerklasse = zuschlag.Steuercode
            End If
        End If

    End Sub


    ''' <summary>
    ''' Fails only when the recipient is empty and the process ID is 0 at the same time. In that
    ''' case error 5502 is appended, and because that branch has no Return the function yields the
    ''' default False.
    ''' </summary>
    Private Function Validate() As Boolean
        If (MdeBeleg.Empfaenger.IsNullOrEmpty) And MdeBeleg.VorgangID = 0 Then
            'Wenn weder Empfänger noch Vorgang befüllt sind soll keine Auftragsbestätigung erstellt werden
            Errors.AppendError(5502, My.Resources.Resources.errBelegEmpfaengerFehlt)
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns the BelID of the matching document with the highest BelID that is linked to the
    ''' given process for the current Mandant, or 0 when no row matches. The table prefix switches
    ''' on _erfassungsArt, so a purchase query reads ELBELOREKBelege and any other value reads the
    ''' VK tables.
    ''' </summary>
    Private Function getReferenzBelIdFromVorgang(vorgangId As Integer) As Integer
        Dim sqlCommand As New StringBuilder
        Dim erfassung As String = If(_erfassungsArt = Erfassungsart.Einkauf, "EK", "VK")

        sqlCommand.AppendFormat("SELECT ELBELOR{0}Belege.BelId FROM ELBELOR{0}Belege WITH(ReadUncommitted) ", erfassung)
        sqlCommand.AppendFormat(" LEFT JOIN ELBELOR{0}BelegeVorgaenge WITH(ReadUncommitted) ", erfassung)
        sqlCommand.AppendFormat("      ON (ELBELOR{0}Belege.BelID=ELBELOR{0}BelegeVorgaenge.BelID ", erfassung)
        sqlCommand.AppendFormat("      AND ELBELOR{0}BelegeVorgaenge.Mandant=ELBELOR{0}Belege.Mandant) ", erfassung)
        sqlCommand.AppendFormat(" INNER JOIN ELBELOR{0}Belegarten WITH(ReadUncommitted) ", erfassung)
        sqlCommand.AppendFormat("      ON ELBELOR{0}Belege.Belegkennzeichen = ELBELOR{0}Belegarten.Kennzeichen ", erfassung)
        sqlCommand.AppendFormat("  WHERE ELBELOR{0}Belege.Mandant = {1} ", erfassung, Man.Id)
        sqlCommand.AppendFormat("   AND ELBELOR{0}BelegeVorgaenge.VorID = {1}", erfassung, vorgangId)
        ' On the sales side only document types with Projekt = 0 qualify; purchase queries carry
        ' no project filter.
        If _erfassungsArt = Erfassungsart.Verkauf Then
            'Bei einer VK-Positionsberechnung auf ein Projekt kann evt. eine Projektauftragsbestätigung als Bezugsvorgang hinzugefügt sein
            'Daher wird nach der Projektauftragsbestätigung als Referenzbeleg gesucht jedoch wenn diese nicht gefunden wird
            'wird eine normale Auftragsbestätigung gesucht
            sqlCommand.AppendFormat(" AND ELBELOR{0}Belegarten.Projekt = 0", erfassung)
        End If
        ' Collective documents are excluded on both sides.
        sqlCommand.AppendFormat(" AND ELBELOR{0}Belegarten.IstSammelbeleg = 0 ", erfassung)
        sqlCommand.AppendFormat(" ORDER BY ELBELOR{0}Belege.BelID DESC", erfassung)

        Using reader = Man.MainDevice.GenericConnection.ExecuteReader(sqlCommand.ToString)
            ' Only the first row is read, which the descending sort makes the highest BelID.
            If reader.Read Then
                Return ConversionHelper.ToInt32(reader("BelId"))
            End If
        End Using
        Return 0
    End Function

    ''' <summary>
    ''' Derives the delivery week from the delivery date using DIN 1355 weeks. When positions exist,
    ''' it then copies both values to the positions that qualify.
    ''' </summary>
    Private Sub RefreshLiefertermin(belegMandant As Mandant, beleg As Beleg)
        Dim k As Integer
        Dim i As Integer
        Dim projektpositionen As BelegPosition
        Dim belegArt As Belegart
        Dim verkaufsProjekt As Int16

        belegArt = _belegArten.Belegart(belegMandant, beleg.Erfassungsart, beleg.Kennzeichen)
        i = beleg.Positionen.Count    'Größe

        If beleg.Liefertermin.IsValidDate() Then
            beleg.Lieferwoche = CalendarWeekDIN1355.FromDate(beleg.Liefertermin).ToInt32
        End If

        If beleg.Liefertermin.IsValidDate And i > 0 Then
            ' VKProjekt values 1 and 2 are kept and any other value becomes -1, so verkaufsProjekt
            ' is never 0 and the loop always runs once the date is valid and positions exist.
            If (belegArt.VKProjekt = 1) Or (belegArt.VKProjekt = 2) Then
                verkaufsProjekt = belegArt.VKProjekt
            Else
                verkaufsProjekt = -1
            End If
            If verkaufsProjekt <> 0 Then
                For k = 0 To i - 1
                    projektpositionen = beleg.Positionen.ItemByIndex(k)
                    ' Position and Lohn lines always take the document date. Types with a numeric
                    ' value above 4 take it only when verkaufsProjekt is positive, that is, when
                    ' VKProjekt is 1 or 2; with any other VKProjekt a type-5 position keeps its
                    ' own date.
                    If projektpositionen.Positionstyp = Positionstyp.Position Or projektpositionen.Positionstyp = Positionstyp.Lohn Or ((CInt(projektpositionen.Positionstyp) > 4) And verkaufsProjekt > 0) Then
                        projektpositionen.Lieferwoche = beleg.Lieferwoche
                        projektpositionen.Liefertermin = beleg.Liefertermin
                    End If
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Copies signature and signature format from the capture header row into the EK or VK
    ''' signature table for the saved document. The header row is matched by Mandant, SessionId,
    ''' MachineID and MdeBelID. Returns True when there is nothing to do, and False only after an
    ''' exception has been logged.
    ''' </summary>
    Private Function saveUnterschrift(beleg As Beleg) As Boolean
        Dim sqlColumns As String
        Dim existMdeBeleg As Boolean = False
        Dim sqlCommand As New StringBuilder
        Dim sqlWhere As New StringBuilder
        Dim sqlWhereSub As StringBuilder
        Dim existBeleg As Boolean = False
        Dim mdeBelegTab As String

        Try
            ' A handle of 0 or less means the document has no database ID yet, so there is no
            ' BelID to attach a signature to.
            If beleg.Handle <= 0 Then
                Return True
            End If

            sqlWhere = New StringBuilder
            sqlWhere.AppendFormat("(Mandant = {0})", Man.Id)
            sqlWhere.AppendFormat(" AND (BelID = {0})", beleg.Handle)
            If beleg.Erfassungsart = Erfassungsart.Einkauf Then
                mdeBelegTab = "abaMdeEKBelege"
                ' This existence check decides below between updating the existing row and
                ' inserting a new one.
                existMdeBeleg = Man.MainDevice.GenericConnection.Lookup.RowExists("BelID", "abaMdeEKBelege", sqlWhere.ToString)
            ElseIf beleg.Erfassungsart = Erfassungsart.Verkauf Then
                mdeBelegTab = "abaMdeVKBelege"
                existMdeBeleg = Man.MainDevice.GenericConnection.Lookup.RowExists("BelID", "abaMdeVKBelege", sqlWhere.ToString)
            Else
                Return True
            End If

            sqlWhere = New StringBuilder
            sqlWhere.AppendFormat("({0}.Mandant = {1})", "abaMdeBelege", Man.Id)
            sqlWhere.AppendFormat(" AND ({0}.SessionId = {1})", "abaMdeBelege", MdeBeleg.SessionId)
            sqlWhere.AppendFormat(" AND ({0}.MachineID = {1})", "abaMdeBelege", MdeBeleg.MachineID.ToSqlString)
            sqlWhere.AppendFormat(" AND ({0}.MdeBelID = {1})", "abaMdeBelege", MdeBeleg.MdeBelID)

            ' An existing row for the BelID is overwritten by an UPDATE ... FROM that joins the
            ' capture header row.
            If existMdeBeleg Then
                'Speichert die Unterschrift im Beleg
                sqlCommand = New StringBuilder
                sqlCommand.Append("UPDATE " & mdeBelegTab)
                sqlCommand.AppendFormat(" SET Unterschrift = {0}.Unterschrift", "abaMdeBelege")
                sqlCommand.AppendFormat(", UnterschriftFormat = {0}.UnterschriftFormat", "abaMdeBelege")
                sqlCommand.AppendFormat(" FROM {0} WITH (ReadUncommitted)", "abaMdeBelege")

                sqlCommand.AppendFormat(" INNER JOIN {0}", mdeBelegTab)
                sqlCommand.AppendFormat(" ON {0}.Mandant = {1}.Mandant", mdeBelegTab, "abaMdeBelege")
                sqlCommand.AppendFormat(" AND {0}.BelID = {1}", mdeBelegTab, beleg.Handle)

                sqlCommand.Append(" WHERE " & sqlWhere.ToString)
                Man.MainDevice.GenericConnection.ExecuteNonQuery(sqlCommand.ToString, True, False)
            Else
                ' Without an existing row, a new one is inserted only when the capture header has
                ' both signature and format set; otherwise the method returns True without
                ' writing.
                sqlWhereSub = New StringBuilder
                sqlWhereSub.Append(sqlWhere.ToString)
                sqlWhereSub.AppendFormat("AND ({0}.Unterschrift IS NOT NULL)", "abaMdeBelege")
                sqlWhereSub.AppendFormat("AND ({0}.UnterschriftFormat IS NOT NULL)", "abaMdeBelege")
                existBeleg = Man.MainDevice.GenericConnection.Lookup.RowExists("MdeBelID", "abaMdeBelege", sqlWhereSub.ToString)

                'Kein AB für Unterschrift
                If existBeleg = False Then
                    Return True
                End If

                sqlColumns = "Mandant, BelID, Unterschrift, UnterschriftFormat"

                sqlCommand = New StringBuilder
                sqlCommand.AppendFormat("INSERT INTO {0}( {1} ) ", mdeBelegTab, sqlColumns)
                ' The INSERT ... SELECT writes Mandant and BelID as literals and takes the
                ' signature columns from the matching header row.
                sqlCommand.AppendFormat(" SELECT {0} AS Mandant, {1} AS BelID, Unterschrift, UnterschriftFormat", Man.Id, beleg.Handle)
                sqlCommand.AppendFormat(" FROM {0} WITH (ReadUncommitted)", "abaMdeBelege")
                sqlCommand.AppendFormat(" WHERE {0}", sqlWhere.ToString)

                Man.MainDevice.GenericConnection.ExecuteNonQuery(sqlCommand.ToString, True)
            End If

            Return True
        Catch ex As Exception
            LogError(ex, Errors)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The order matters here. Checks on already recorded errors and transaction state come first,
    ''' then the licence and device checks, then the changes and calculations on the document, and
    ''' the document's own Validate runs last on the final values. Returns True only when all of
    ''' these pass, and any exception is logged and gives False.
    ''' </summary>
    Private Function saveBelegValidation(beleg As Beleg, silentValidation As Boolean) As Boolean
        Try

            ' With automatic processing even warnings stop the save; otherwise only errors stop
            ' it.
            If (AutoVerarbeiten) And (Errors.NumberOfWarnings > 0) Then
                Return False
            End If

            If Errors.NumberOfErrors > 0 Then
                Return False
            End If

            ' A transaction already marked for rollback would discard further writes, so
            ' processing stops with error 5400.
            If Man.MainDevice.GenericConnection.PendingRollback Then
                Errors.AppendError(5400, "Verarbeitung abgebrochen, da die Transaktion bereits den Rollback Status besitzt.")
                Return False
            End If

            ' The app type for the licence and device checks follows the capture document type. A
            ' type that is neither EK nor VK falls back to the unknown app type instead of failing
            ' here.
            Dim appType As MdeEnum.SECURITY_APPS
            If MdeBelegarten.MdeBelegartIstEK(Man, MdeBeleg.MdeBelegKennzeichen) Then
                appType = MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_EK
            ElseIf MdeBelegarten.MdeBelegartIstVK(Man, MdeBeleg.MdeBelegKennzeichen) Then
                appType = MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_VK
            Else
                appType = MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_UNKNOWN
            End If

            If Security.Lizenzpruefung(Man, appType, Nothing, silentValidation, Errors) = False Then
                Return False
            End If
            If Security.ValidateMdeDevice(Man, appType, MdeBeleg.MachineID, silentValidation, Errors) = False Then
                Return False
            End If

            ' The period divided by 1000 must equal the document year. For example, a Periode of
            ' 2024005 gives 2024.005, which converts to 2024 and must match Belegjahr.
            If (ConversionHelper.ToInt16(beleg.Periode / 1000) = beleg.Belegjahr) = False Then
                Errors.AppendError(5532, String.Format(My.Resources.Resources.errBelegdatumX0AusserhalbGeschaeftsjahrX1, beleg.Belegdatum.ToShortDateString, beleg.Belegjahr))
                Return False
            End If

            'Vorgang-Check sicherstellen...
            If (MdeBeleg.VorgangID > 0) Then
                ' A mismatch only appends error 5607 and does not return, so the rest of this
                ' method still runs and the error stays in Errors.
                If Not beleg.VorgangsHandle = MdeBeleg.VorgangID Then
                    Errors.AppendError(5607, String.Format(My.Resources.Resources.errVorgangMismach, beleg.VorgangsHandle))
                End If
            End If

            'Dem Beleg wird eine Ladungsträgerliste zugewiesen um später in der LgLadungsträgerposition zu eine LT-Nummer und LT-Art zu ermöglichen.
            If MdeBeleg.LadungstraegerContainer IsNot Nothing Then
                beleg.GarritixProperties.ObjectValues.Item("abaLadungstraegerCon") = MdeBeleg.LadungstraegerContainer
            End If


            ' Collective documents skip the absolute discount split.
            If (MdeBeleg.ReferenzBelId > 0) And Not beleg.Belegart.Sammelbeleg Then
                'Absolutrabatte für Positionen müssen automatisch aufgeteilt werden. 
                'Wenn das nicht der Fall ist dannw erden bestehende Preise mehrfach rabattiert.
                CheckAbsolutrabatt(beleg)
            End If

            'Lagerplatz Wareneingang eintragen
            If Man.PropertyManager.PropertiesAllUsers.LagerwirtschaftEinlagerungsmethode = 20 Then
                ' The location is taken only when the parameter exists and holds a positive value;
                ' otherwise the document keeps its current goods receipt location.
                If MdeBeleg.GarritixProperties.ExistParameter("belnetorLagerplatzBeleg") AndAlso ConversionHelper.ToInt32(MdeBeleg.GarritixProperties.IntegerValues("belnetorLagerplatzBeleg")) > 0 Then

                    beleg.LagerplatzHandleWareneingangslager = ConversionHelper.ToInt32(MdeBeleg.GarritixProperties.IntegerValues("belnetorLagerplatzBeleg"))
                End If

            End If

            ' Positions are added, removed and renumbered before the quantity check and the
            ' calculation, so both of these see the final set of positions.
            addPositionenOhneFreigabe(beleg)

            'Überflüssige Positionen löschen
            mRemoveEmptyPos(beleg)

            'Referenzbelidentifikation und Positionsummerierung
            refreshPosNumber(beleg)

            ' A failed bill-of-materials quantity check ends validation before any calculation.
            If validateAbfBelegStuecklistenMenge(beleg) = False Then
                Return False
            End If

            ValidateAbfBeleg(beleg)

            'Belegrabatte berechnen
            beleg.Calculate(True)

            For Each item In beleg.Zuschlaege
                System.Diagnostics.Debug.Print(String.Format("Zuschlag '{0}':   Zuschlagsbetrag '{1}'; Sortierung '{2}'; StaffelWert '{3}'", item.Zuschlagsart, item.Zuschlagsbetrag, item.Sortierung, item.StaffelWert))
            Next

            ' The document is calculated twice, first with True and then with False. The debug
            ' loop in between prints each surcharge as it stands after the first pass.
            beleg.Calculate(False)

            'Initialisieren des Valutadatums
            InitValutaDate(beleg)

            'Zahlungskonditionen neu verteilen.
            RecalcZahlungskonditionen(beleg)

            ' Any exception while looking up the shipping printer is swallowed, so a missing
            ' printer does not stop validation.
            If MdeBelegarten.MdeBelegartIstVK(Man, MdeBeleg.MdeBelegKennzeichen) Then
                Try
                    beleg.UserProperty("USER_Versanddrucker") = MdeBasicFunctions.GetVersandDrucker(Man, MdeBeleg.MdeErfasser)
                Catch ex As Exception
                End Try
            End If


            ' The document's own errors are summarised into a single error 5200 in this class's
            ' Errors, so the caller finds them in one place.
            If beleg.Validate() = False Then
                Debug.Print(String.Format(My.Resources.Resources.ErrCallMethodFailed, TypeName(beleg) & ".Validate", beleg.Errors.GetDescriptionSummary))

                Errors.AppendError(5200, String.Format(My.Resources.Resources.ErrCallMethodFailed, TypeName(beleg) & ".Validate", beleg.Errors.GetDescriptionSummary), New Object() {False})
                Return False
            End If

            Return True
        Catch ex As Exception
            LogError(ex, Errors)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Reads the Bearbeiter of a reference document from the EK or VK document table. Returns an
    ''' empty string for a non-positive ID, for any other capture type, or when the lookup throws.
    ''' </summary>
    Private Shared Function GetOLBearbeiter(belegMandant As Mandant, referenzBelID As Integer, belegErfassungsart As Erfassungsart) As String
        Dim sqlWhere As New StringBuilder

        If referenzBelID <= 0 Then
            Return String.Empty
        End If

        Try
            sqlWhere.AppendFormat("Mandant = {0} AND BelID = {1}", belegMandant.Id.ToString, referenzBelID.ToString)
            If belegErfassungsart = Erfassungsart.Einkauf Then
                Return belegMandant.MainDevice.GenericConnection.Lookup.GetString("Bearbeiter", "KHKEKBelege WITH (ReadUnCommitted)", sqlWhere.ToString)
            ElseIf belegErfassungsart = Erfassungsart.Verkauf Then
                Return belegMandant.MainDevice.GenericConnection.Lookup.GetString("Bearbeiter", "KHKVKBelege WITH (ReadUnCommitted)", sqlWhere.ToString)
            End If
        Catch ex As Exception
            Return String.Empty
        End Try

        Return String.Empty

    End Function

    ''' <summary>
    ''' Raises any due date earlier than the document date to the document date. For example, a due
    ''' date of day 1 with a document dated day 5 becomes day 5, while later due dates stay
    ''' unchanged.
    ''' </summary>
    Private Shared Sub InitValutaDate(beleg As Beleg)
        ' Without a payment condition list there is nothing to adjust.
        If beleg.ZKDs Is Nothing Then
            Return
        End If

        For Each zkd In beleg.ZKDs
            If beleg.Belegdatum > zkd.Faelligkeit Then
                zkd.Faelligkeit = beleg.Belegdatum
            End If
        Next

    End Sub

End Class
