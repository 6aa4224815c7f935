' Books the good quantity of a production feedback into stock and can rebuild the disposition
' entry that a feedback affects. LagerzugangBuchen prices the quantity and opens a new LagerJob.
' It then makes sure Lagerplaetze holds positions whose quantities add up to MengeGut and runs
' SeriennummernAutoVergabe. After that it validates one LagerplatzBuchung per position and either
' queues it in LagerbuchungBatchlauf or copies its errors. A position keeps its new booking handle
' in LagerbuchungHandle when it passes and gets 0 when it fails; LagerentnahmeDispoUndo sums the
' positions with a handle and replaces the ELBELORDispoArtikel row of the order position with a
' negative open quantity derived from Sollmenge and IstMenge.
Imports System.Text
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.Core.Tools
Imports Renlarex.Core
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Pps.Tool

Partial Public Class Rueckmeldung

    ''' <summary>
    ''' Always returns True, and the early exits only skip work. The stored dispo row is deleted
    ''' first. It is written again only when the order position is found, is active, is not of
    ''' Materialteileart "IT", and the recomputed quantity is not zero.
    ''' </summary>
    Private Function LagerentnahmeDispoUndo() As Boolean

        Dim lagerbestand As Decimal
        ' Without a position handle there is no dispo row keyed to this feedback, so nothing is
        ' touched.
        If BelegPositionsHandle = 0 Then Return True


        ' The lookup falls back to False, so an order missing from ELBELORPpsFaBelege counts as
        ' not eingelastet and leaves the dispo data unchanged.
        Dim ist_eingelastet As Boolean = _mandant.MainDevice.Lookup.GetBoolean(
                                                                            "IstEingelastet",
                                                                            "ELBELORPpsFaBelege",
                                                                            "Mandant = " & _mandant.Id &
                                                                            " AND BelID = " & BelegHandle,
                                                                            False)

        If Not ist_eingelastet Then Return True

        ' The sum over Lagerplaetze is used only when stock management is on and the first
        ' position names a place; a PlatzHandle or LagerbuchungHandle of 0 counts as False. Only
        ' positions with a non-zero LagerbuchungHandle count, and LagerzugangBuchen leaves that
        ' handle non-zero only for positions that passed validation.
        If MitLagerfuehrung AndAlso Not Lagerplaetze Is Nothing AndAlso Lagerplaetze.Count > 0 AndAlso Lagerplaetze(0).PlatzHandle Then
            For Each lagerplatzposition In Lagerplaetze
                If lagerplatzposition.LagerbuchungHandle Then
                    lagerbestand += lagerplatzposition.Menge
                End If
            Next
        Else
            ' Otherwise the whole good quantity is taken as booked.
            lagerbestand = MengeGut
        End If


        ' A booked quantity of zero leaves the existing dispo row in place. Any non-zero value,
        ' including a negative one, goes on.
        If lagerbestand Then

            'Dispo zuerst löschen
            Dim sql As String = "DELETE FROM ELBELORDispoArtikel " &
                "WHERE Mandant = " & _mandant.Id & " AND BelPosID = " & BelegHandle &
                " AND BelPosStID = " & BelegPositionsHandle

            ' The delete runs before the position is read. When the later checks end the method
            ' early, the row stays removed and nothing replaces it.
            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sql)


            Dim command As IGenericCommand

            Dim fertigungsmenge As Decimal
            Dim fertigungsistmenge As Decimal

            ' One row per position is expected. The join adds the order's Projekt, and the WHERE
            ' uses the same Mandant, BelegHandle and BelegPositionsHandle as the delete.
            sql = "SELECT ELBELORPpsFaBelegePositionen.Sollmenge, ELBELORPpsFaBelegePositionen.IstMenge, " &
                      "ELBELORPpsFaBelegePositionen.Bedarfstermin, ELBELORPpsFaBelegePositionen.Sollendtermin, " &
                      "ELBELORPpsFaBelegePositionen.Aktiv, " &
                      " ELBELORPpsFaBelege.Projekt, ELBELORPpsFaBelegePositionen.Fremdfertiger, " &
                        "ELBELORPpsFabelegePositionen.Materialteileart" &
                      " FROM ELBELORPpsFaBelegePositionen WITH(Readuncommitted) " &
                      "INNER JOIN ELBELORPpsFaBelege WITH(Readuncommitted) ON " &
                      "ELBELORPpsFaBelegePositionen.Mandant = ELBELORPpsFaBelege.Mandant AND " &
                      "ELBELORPpsFaBelegePositionen.BelID = ELBELORPpsFaBelege.BelID " &
                      "WHERE ELBELORPpsFaBelegePositionen.Mandant = " & _mandant.Id &
                      " AND ELBELORPpsFaBelegePositionen.BelID = " & BelegHandle &
                      " AND ELBELORPpsFaBelegePositionen.BelPosID = " & BelegPositionsHandle

            Using dispoReader As IGenericReader =
                _mandant.MainDevice.GenericConnection.ExecuteReader(sql, GenericReaderBehaviour.SingleRow)

                If dispoReader.Read() Then

                    fertigungsmenge = dispoReader.GetDecimal("SollMenge")

                    fertigungsistmenge = dispoReader.GetDecimal("IstMenge")
                    ' Materialteileart "IT" and inactive positions get no dispo row at all; the
                    ' method returns with the old row already deleted.
                    If dispoReader.GetString("Materialteileart") = "IT" Or
                        dispoReader.GetDBBoolean("Aktiv") = False Then
                        Return True
                    End If

                    'Menge = (GesamtistMenge+Rückmeldungsmenge)- letzteeingelasteneFaMenge
                    lagerbestand = (fertigungsistmenge - lagerbestand)
                    ' Open quantity from the order: with Sollmenge 100, IstMenge 30 and 10 booked
                    ' by this feedback, 30 - 10 = 20 is positive, so 100 - 20 = 80 is used. With
                    ' IstMenge 10 and 10 booked, the difference is 0, so the full 100 is used.
                    If lagerbestand > 0 Then
                        lagerbestand = fertigungsmenge - lagerbestand
                    Else
                        lagerbestand = fertigungsmenge
                    End If

                    ' The conversion with UmrechnungsfaktorLme into NksBasis decimals is skipped
                    ' for a factor of 1, and the value is used as computed.
                    If UmrechnungsfaktorLme <> 1 Then
                        lagerbestand = ArtikelMengen.Transform(lagerbestand, UmrechnungsfaktorLme, True, NksBasis, 0)
                    End If


                    If lagerbestand <> 0 Then

                        ' The open quantity is stored as a negative value in the Menge column.
                        lagerbestand = lagerbestand * -1
                        ' The insert uses the same BelPosID/BelPosStID pair as the delete above,
                        ' so it replaces exactly the row that was removed. All values go in as
                        ' parameters.
                        sql = "INSERT INTO ELBELORDispoArtikel " &
                                  "(Mandant, BelPosID, BelPosStID, Type, Artikelnummer, AuspraegungID, " &
                                  "Liefertermin, Lieferwoche, " &
                                  "Menge, Materialteileart, Lieferant, Projektnummer) " &
                                  "VALUES  " &
                                  "(@mandantId, @belegId, @belegPositionId, @type, @artikelnummer, @auspraegungId,  " &
                                  "@liefertermin, @lieferwoche, " &
                                  "@menge, @materialteileart, @lieferant, @projektnummer)"


                        command = _mandant.MainDevice.GenericConnection.CreateSqlStringCommand(sql)

                        With command
                            .AppendInParameter("mandantId", GetType(System.Int16), _mandant.Id)
                            .AppendInParameter("belegId", GetType(System.Int32), BelegHandle)
                            .AppendInParameter("belegPositionId", GetType(System.Int32), BelegPositionsHandle)
                            ' Type is written as the fixed Int16 value 70.
                            .AppendInParameter("type", GetType(System.Int16), CShort(70))
                            .AppendInParameter("artikelnummer", GetType(System.String), Artikelnummer)
                            .AppendInParameter("auspraegungId", GetType(System.Int32), AuspraegungsHandle)


                            ' A null Bedarfstermin and one equal to the default date both fall
                            ' back to Sollendtermin. Lieferwoche is the DIN 1355 calendar week of
                            ' the chosen date, converted with ToInt32.
                            If dispoReader.GetNullableDateTime("Bedarfstermin").GetValueOrDefault() <> Nothing Then
                                .AppendInParameter("liefertermin", GetType(Date), dispoReader.GetDateTime("Bedarfstermin").Date)
                                .AppendInParameter("lieferwoche", GetType(System.Int32), CalendarWeekDIN1355.FromDate(dispoReader.GetDateTime("Bedarfstermin").Date).ToInt32)
                            Else
                                .AppendInParameter("liefertermin", GetType(Date), dispoReader.GetDateTime("Sollendtermin").Date)
                                .AppendInParameter("lieferwoche", GetType(System.Int32), CalendarWeekDIN1355.FromDate(dispoReader.GetDateTime("Sollendtermin").Date).ToInt32)
                            End If

                            .AppendInParameter("menge", GetType(System.Decimal), lagerbestand)
                            .AppendInParameter("materialteileart", GetType(System.String), dispoReader.GetString("Materialteileart"))
                            .AppendInParameter("lieferant", GetType(System.String), dispoReader.GetString("Fremdfertiger"))
                            .AppendInParameter("projektnummer", GetType(System.String), dispoReader.GetString("Projekt"))
                        End With
                        command.ExecuteNonQuery()

                    End If ' Lagerbestand <> 0


                End If  'reader.read

            End Using 'data Reader

        End If 'lagerbestand

        ' Reached both when no dispo work was needed and when the row was rewritten, so callers
        ' cannot tell these cases apart from the result.
        Return True


    End Function

    ''' <summary>
    ''' Books MengeGut into stock with one LagerplatzBuchung per entry in Lagerplaetze. A positive
    ''' quantity becomes movement "ZF" into the place and a negative one becomes "EF" out of it.
    ''' Prices are set before the zero check, so EinzelpreisIst and GesamtpreisIst are updated even
    ''' when nothing is booked. Problems found here are appended to Errors.
    ''' </summary>
    Private Sub LagerzugangBuchen()

        Dim lagerbestand As Decimal
        Dim vollstaendigGelagert As Boolean
        Dim buchungVarianteSerienausschuss As Boolean
        Dim lagerbuchung As New LagerplatzBuchung(_mandant, DatumZeitStart, MandantenJahr, False)
        Dim lagerplatzZugang As New Lagerplatz(_mandant, DatumZeitStart)
        Dim lagerplatzAbgang As New Lagerplatz(_mandant, DatumZeitStart)
        Dim errCurrentItem As ApplicationStateInfoItem

        'Einzelpreis und Gesamtpreis in den jeweiligen Porperty setzen
        If Me.RueckmeldungTyp <> 7 Then EinzelpreisIst = EinstandspreisRecalcGet(False)

        ' GesamtpreisIst follows the sign of MengeGut, so it is negative for a withdrawal.
        GesamtpreisIst = EinzelpreisIst * MengeGut


        'Sonderfall Menge liegt 0
        If MengeGut = 0 Then Return

        'Sonderfall Menge Entnahme liegt 0
        'Anpassung der sonderfallbehandlung für Ausschuß
        'If RueckmeldungTyp, GETAllSetArt, ist Menge entnahme gleich Null 
        'Probleme mit Lagerbestandsbuchung unter der Null ( Menge = -Menge)

        Dim umrechnungsMengeGut = ArtikelMengen.Transform(MengeGut, UmrechnungsfaktorLme, True, NksBasis, 0)

        ' The unit cost is derived from the total price, divided by the converted quantity and
        ' rounded to 4 places.
        EinstandspreisEinzeln = Mathematic.Round(GesamtpreisIst / umrechnungsMengeGut, 4)

        If Not RueckmeldungTyp = 4 Then
            If MengeGut = 0 Then Return
        End If
        'Bestandsziel Rückmeldung
        If Not LagerJob Is Nothing Then LagerJob = Nothing

        'Job für Bestandsvorgang
        LagerJob = New LagerJob(_mandant, _
                                DatumZeitStart, MandantenJahr, False)

        ' Any earlier LagerJob is discarded. Each call builds a fresh job, and the
        ' LagerbuchungBatchlauf entries below refer to it.
        With LagerJob
            ' A DatumZeitEnde equal to the default date means there is no end time, so today's
            ' date is used. The same rule sets each booking's Bewegungsdatum below.
            If DatumZeitEnde = Nothing Then
                .Erfassungsdatum = Today
            Else
                .Erfassungsdatum = DatumZeitEnde.Date
            End If
            .Benutzer = _mandant.Benutzer.Name

            ' Example: BelegHandle 12 with a positive MengeGut gives "FA 12 " followed by the
            ' Zugang message. RueckmeldungTyp 7 then appends "-VS".
            If MengeGut > 0 Then
                .Standardtext = "FA " & BelegHandle & " " & My.Resources.MessageZugang
            Else
                .Standardtext = "FA " & BelegHandle & " " & My.Resources.MessageEntnahme
            End If

            'Immer zu erkennen ,ob Zugangs- oder Entnahmebuchung aus Vormerkstation
            If RueckmeldungTyp = 7 Then .Standardtext += "-VS"

            ' Memo defaults to the standard text when it is empty.
            If .Memo = String.Empty Then .Memo = .Standardtext
            ' The job handle is drawn from the number range of ELBELORLagerplatzbuchungenJobs for
            ' this Mandant. Each booking later draws its own handle from
            ' ELBELORLagerplatzbuchungen.
            .JobHandleNew = _mandant.MainDevice.GetTan(
                    "ELBELORLagerplatzbuchungenJobs", CType(_mandant, MandantBase).Id)

        End With


        'Lagerpositionen zuordnen 19.05.2004----------------------------------------------------------

        If Lagerplaetze Is Nothing Then
            ' With no positions supplied, a single position over the whole MengeGut is built for
            ' LagerplatzHandle. A handle of 0 gets the placeholder name "*", which later leaves
            ' out the place prefix in error texts.
            Lagerplaetze = New LagerPositionCollection
            Dim currentLagerplatzposition As New LagerPosition
            currentLagerplatzposition.PlatzHandle = LagerplatzHandle

            If currentLagerplatzposition.PlatzHandle Then
                currentLagerplatzposition.Kurzbezeichnung = LagerHelper.GetLagerkennung(_mandant, currentLagerplatzposition.PlatzHandle)
            Else
                currentLagerplatzposition.Kurzbezeichnung = "*"
            End If

            currentLagerplatzposition.Menge = MengeGut

            ' The collection is keyed by Kurzbezeichnung.
            Lagerplaetze.Add(currentLagerplatzposition, currentLagerplatzposition.Kurzbezeichnung)

            ' LagerplatzzuordnungAutoCreate runs only for this generated single position, not for
            ' positions passed in.
            LagerplatzzuordnungAutoCreate()
        End If

        For Each lagerplatzposition In Lagerplaetze
            lagerbestand += lagerplatzposition.Menge
        Next

        ' The positions must split MengeGut exactly. For example, MengeGut 10 with positions of 6
        ' and 3 sums to 9, so error 5080 is recorded and no position is booked.
        If lagerbestand <> MengeGut Then

            Errors.AppendError(5080, My.Resources.ErrorPositionNoLagerFormat(BelegHandle, RueckmeldungsHandle))


        Else

            ' Serial numbers are generated before the loop so that each position can hand its
            ' SeriennummernEintraege to its booking.
            SeriennummernAutoVergabe()

            ' A non-empty Entnahmeverfahren counts as fully stored.
            If Entnahmeverfahren = String.Empty Then
                vollstaendigGelagert = False
            Else
                vollstaendigGelagert = True
            End If

            'Bestandsbuchung für jeden Lagerplatz
            For Each lagerplatzposition In Lagerplaetze

                buchungVarianteSerienausschuss = False
                lagerbuchung = New LagerplatzBuchung(_mandant, DatumZeitStart, MandantenJahr, False)

                ' A new booking per position keeps the previous position's collections, quantities
                ' and errors from carrying over.
                If MengeGut > 0 Then
                    lagerbuchung.Lagerbewegungsart.Bewegungsart = "ZF"
                    lagerplatzZugang.PlatzHandle = lagerplatzposition.PlatzHandle
                Else

                    lagerbuchung.Lagerbewegungsart.Bewegungsart = "EF"
                    lagerplatzAbgang.PlatzHandle = lagerplatzposition.PlatzHandle
                End If

                'Lagerbuchung ausfüllen

                lagerbuchung.Artikelnummer = Artikelnummer
                lagerbuchung.AuspraegungsHandle = AuspraegungsHandle
                lagerbuchung.ChargenPflichtigkeit = _istChargenPflichtig
                lagerbuchung.SerienNummernPflichtigkeit = _istNachweisPflichtig

                'Setzen der KennzeichenBestandBuchen
                'Rückmeldung ganz eingelagert = Bestandbuchung sofort, sonst Buchung in Daten
                '21.04.2004 Einlagerungsverfahren zusätzlich zu entnahmeverfahren prüfen
                If vollstaendigGelagert OrElse _mandant.PropertyManager.PropertiesAllUsers.LagerwirtschaftEinlagerungsmethode = 30 Then
                    'Bestandsziele haben je Position / Platz gesondert zu lfd. Nr.
                    'Bestandbuchung mit 
                    'Variante: Kennzeichen Bestandbuchung aktivieren
                    lagerplatzposition.BestandBuchen = True
                    'Sonderfall Serienausschuss Kennzeichen sofort buchen für GetAllSet()
                    'Durch die bestandsziele ist im GetAllSet()
                    'Status bei Bestandsziele nicht eingelagert für die Variante Serienausschuss belegt
                    KennzeichenBestandBuchen = True
                Else
                    'Bestandsziel 
                    'Variante: Kennzeichen Bestandbuchung deaktivieren
                    'Patch  relog[30309/15025]
                    'Durch die Änderungen Auspr_ID Pfade in Normale Bestandsziele
                    'Nicht ganze Einlagerung mit Multilagerplatz für die Variante Serienausschuss 
                    'Nach der Buchung als Status bei Bestandsziele nicht eingelagert belegt sein soll
                    'kann die Bestandbuchung erst nach der Umbuchung ausgeführt werden
                    lagerplatzposition.BestandBuchen = False
                    ' The condition does not depend on the position, so every position gets the
                    ' same BestandBuchen value. The class-wide KennzeichenBestandBuchen ends with
                    ' that value too: True when Entnahmeverfahren is set or Einlagerungsmethode is
                    ' 30.
                    KennzeichenBestandBuchen = False
                End If

                'Seriennummern
                If lagerbuchung.SerienNummernPflichtigkeit Then
                    'AP-14809 / REL-35466
                    'Die Seriennummern eines Lagerplatzes mitgeben.
                    lagerbuchung.SerienNummernCollection = lagerplatzposition.SeriennummernEintraege
                    ' An empty collection replaces Nothing so the booking never receives a null
                    ' list. Positions can lack entries when automatic numbering is off.
                    If lagerbuchung.SerienNummernCollection Is Nothing Then lagerbuchung.SerienNummernCollection = New SeriennummernEintragCollection
                End If

                'Chargen
                If lagerbuchung.ChargenPflichtigkeit Then
                    'AP-14809 / REL-35466
                    'Die Chargen eines Lagerplatzes mitgeben.
                    lagerbuchung.ChargenCollection = lagerplatzposition.ChargenCollection
                    If lagerbuchung.ChargenCollection Is Nothing Then lagerbuchung.ChargenCollection = New ChargenEintragCollection
                End If

                ' Stock of the article is loaded only on the place the movement uses. The other
                ' Lagerplatz stays without a handle.
                If MengeGut > 0 Then
                    lagerplatzZugang.GetBestandArtikel(Artikelnummer, _
                                                    AuspraegungsHandle)
                Else


                    lagerplatzAbgang.GetBestandArtikel(Artikelnummer, _
                                                    AuspraegungsHandle)
                End If

                ' MengeLager keeps the position quantity as entered. MengeBasis is converted with
                ' UmrechnungsfaktorLme into NksBasis decimals and written back to the position.
                lagerbuchung.MengeBasis = lagerplatzposition.Menge

                lagerbuchung.MengeLager = lagerplatzposition.Menge

                'Transformation
                'Bestands Buchung in NKS Basis
                lagerbuchung.MengeBasis = ArtikelMengen.Transform(lagerbuchung.MengeBasis, _
                                                                   UmrechnungsfaktorLme, _
                                                                   True, _
                                                                   NksBasis, _
                                                                   0)

                lagerplatzposition.MengeBasis = lagerbuchung.MengeBasis

                If DatumZeitEnde = Nothing Then
                    lagerbuchung.Bewegungsdatum = Today
                Else
                    lagerbuchung.Bewegungsdatum = DatumZeitEnde.Date
                End If


                ' Referenz ties the booking to the order. Einstandspreis below is the position's
                ' share of the total price, not a unit price: GesamtpreisIst 50, MengeGut 10 and a
                ' position of 4 give 50 * 4 / 10 = 20.
                lagerbuchung.Referenz = BelegHandle

                'Einstandspreis: keine Basismenge
                'Position GesamtPreis
                lagerbuchung.Einstandspreis = Mathematic.Round((GesamtpreisIst * lagerplatzposition.Menge) / MengeGut, 4)


                ' Withdrawals carry negative quantities up to here. The direction is already given
                ' by "EF", so MengeLager, MengeBasis and negative batch quantities are made
                ' positive; for example, -5 becomes 5.
                If lagerbuchung.MengeLager < 0 Then

                    lagerbuchung.MengeLager *= -1
                    lagerbuchung.MengeBasis *= -1
                    'Chargenmengen muessen ebenfalls positiv sein
                    '04.05.2004
                    If Not lagerbuchung.ChargenCollection Is Nothing Then
                        ' Only negative batch quantities are changed; zero and positive ones stay
                        ' as they are.
                        For Each currentChargenEintrag In lagerbuchung.ChargenCollection
                            'Auch unsinniger Weise negative Mengen in den Chargen-Mengen positiv stellen
                            If currentChargenEintrag.Menge >= 0 Then Continue For
                            currentChargenEintrag.Menge = currentChargenEintrag.Menge * -1
                        Next
                    End If
                End If


                ' Each booking draws its own handle. The position stores it as both the new and
                ' the current booking handle, and LagerentnahmeDispoUndo later counts only
                ' positions where this handle is non-zero.
                lagerbuchung.BuchungsHandleNew = _mandant.MainDevice.GetTan(
                    "ELBELORLagerplatzbuchungen", CType(_mandant, MandantBase).Id)
                lagerplatzposition.RueckmeldungHandle = RueckmeldungsHandle

                lagerplatzposition.LagerbuchungHandleNew = lagerbuchung.BuchungsHandleNew
                'BuchungsHandle übernehmen
                lagerplatzposition.LagerbuchungHandle = lagerbuchung.BuchungsHandleNew


                ' The position, with its BestandBuchen flag and handles, is attached to the
                ' booking before validation.
                lagerbuchung.LagerPosition = lagerplatzposition


                lagerbuchung.LagerBewegungsProtokollDeactivate() = True
                'Bestandsbuchung testen


                If lagerbuchung.Validate(lagerplatzAbgang, _
                                         lagerplatzZugang, _
                                         True, _
                                         False, _
                                         lagerplatzposition.BestandBuchen) _
                    AndAlso Not SeriennummernBereitsGebucht(lagerbuchung) Then


                    'Bestandsziele haben je Position / Platz gesondert zu lfd. Nr.
                    'Bestandbuchung mit 
                    'Variante: Kennzeichen Bestandbuchung aktivieren
                    If lagerplatzposition.BestandBuchen = False Then
                        ' Only positions with BestandBuchen False are queued under LagerJob. In
                        ' this branch Entnahmeverfahren is always empty, so the last argument is
                        ' False. Positions with BestandBuchen True are only validated here, with
                        ' that flag passed to Validate.
                        LagerbuchungBatchlauf.Add( _
                                                 LagerJob, _
                                                 lagerbuchung, _
                                                 lagerplatzAbgang, _
                                                 lagerplatzZugang, _
                                                 True, _
                                                 Not Entnahmeverfahren = String.Empty)
                    End If


                Else


                    ' A failed validation, or serial numbers that are already booked, clear the
                    ' handle so the position is not counted as booked.
                    lagerplatzposition.LagerbuchungHandle = 0
                    buchungVarianteSerienausschuss = True

                End If


                ' Errors.Count is checked for each item, so only the first message added to an
                ' empty Errors gets the ErrorLagerbuchungFormat header with BelegHandle and
                ' RueckmeldungsHandle. Later messages, from this or further positions, keep only
                ' the place prefix, which is left out for "*".
                If buchungVarianteSerienausschuss Then
                    'Fehlermeldungen der Bestandsbuchung uebernehmen
                    For Each errCurrentItem In lagerbuchung.Errors

                        If Errors.Count = 0 Then
                            If lagerplatzposition.Kurzbezeichnung = "*" Then
                                Errors.AppendError(errCurrentItem.Number, _
                                                    My.Resources.ErrorLagerbuchungFormat(BelegHandle, RueckmeldungsHandle, errCurrentItem.Description))
                            Else
                                Errors.AppendError(errCurrentItem.Number, _
                                                    My.Resources.ErrorLagerbuchungFormat(BelegHandle, RueckmeldungsHandle, lagerplatzposition.Kurzbezeichnung & " " & errCurrentItem.Description))
                            End If
                        Else
                            If lagerplatzposition.Kurzbezeichnung = "*" Then
                                Errors.AppendError(errCurrentItem.Number, errCurrentItem.Description)
                            Else
                                Errors.AppendError(errCurrentItem.Number, lagerplatzposition.Kurzbezeichnung & " " & errCurrentItem.Description)

                            End If
                        End If
                    Next
                End If
                ' Fresh Lagerplatz objects for each position keep the PlatzHandle and stock loaded
                ' for one place out of the next booking.
                lagerplatzAbgang = New Lagerplatz(_mandant, DatumZeitStart)
                lagerplatzZugang = New Lagerplatz(_mandant, DatumZeitStart)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Fills empty serial-number lists when automatic numbering is enabled for all users and the
    ''' article needs proof. Positions that already have entries are left as they are.
    ''' </summary>
    Private Sub SeriennummernAutoVergabe()
        If ConversionHelper.ToBoolean(_mandant.PropertyManager.PropertiesAllUsers.PpsSeriennummernvergabe) = False Then Return
        If IstNachweisPflichtig = False Then Return

        Dim serienummernVergabe As New SerienNummer

        If Not Lagerplaetze Is Nothing Then

            For Each lagerplatzposition In Lagerplaetze
                ' Every position gets a non-null collection, including those with zero or negative
                ' quantity, which get no numbers.
                If lagerplatzposition.SeriennummernEintraege Is Nothing Then lagerplatzposition.SeriennummernEintraege = New SeriennummernEintragCollection

                ' AutoVergabe is asked for as many numbers as the position quantity, for example 3
                ' for a position of 3, and fills them into the position's own collection.
                If lagerplatzposition.Menge > 0 Then
                    'Seriennummern auto generieren
                    If lagerplatzposition.SeriennummernEintraege.Count = 0 Then
                        'Wurden noch keine Nummern vergeben
                        serienummernVergabe.AutoVergabe(_mandantenJahr, lagerplatzposition.SeriennummernEintraege, Artikelnummer, _mandant, Projektnummer, BelegHandle, lagerplatzposition.Menge)
                    End If
                End If
            Next lagerplatzposition

        End If
    End Sub

End Class
