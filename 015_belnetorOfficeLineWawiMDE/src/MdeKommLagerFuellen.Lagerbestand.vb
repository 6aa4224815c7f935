Option Explicit On
Option Strict On

Imports belnetor.OfficeLine.Wawi.Extension
Imports System.Text
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.Core.Tools
Imports belnetor.OfficeLine.Integration
Imports belnetor.Sage100.Integration.Lager

Partial Public Class MdeKommLagerFuellen
   Implements IDisposable

#Region "Private Member"

#End Region

#Region "Private Procedures"

   ''' <summary>
   ''' Writes one stock row per stocked demand row, plus batch rows for batch-managed articles, into
   ''' the Bestand work tables for this ConnID.
   ''' </summary>
   Private Sub CalculateLagerbestand()
      If Me._modeMengenBerechnung = MdeKommLagerCalcMode.MdeKommLagerCalcModeBestand Then
         ' Bestand mode throws at once, before any recordset is opened.
         Throw New NotSupportedException("")
      End If

      Dim intRecordCount As Integer
      Dim rsLagerfuehrendeArtikel As IGenericRecordset = Nothing
      Dim rsArtikelLagerbestand As IGenericRecordset = Nothing
      Dim rsArtikelLagerbestandChargen As IGenericRecordset = Nothing
      Dim i As Integer
      Dim blnErrorCancelByUser As Boolean = False
      Try
         If _mrsArtikelLagerMengen IsNot Nothing Then
            ' Only an already opened work recordset is reopened here, without a filter. When none
            ' is open, it stays Nothing.
            OpenArtikelLagerMengenRecordset("")
         End If

         'Cursor kann nur lesen und ist nur vorwärts scrollbar
         ' und es wird explizit ermittelte Datensätze geholpt aktualisiert
         rsArtikelLagerbestand = MdeKommLagerFuellenDataProvider.OpenKommLagerFuellenBestandRecordset(Me.Mandant, Me.ConnID, False)

         'cursor kann nur lesen und ist nur vorwärts scrollbar
         ' und es wird explizit ermittelte Datensätze geholpt aktualisiert
         rsArtikelLagerbestandChargen = MdeKommLagerFuellenDataProvider.OpenKommLagerFuellenBestandChargenRecordset(Me.Mandant, Me.ConnID)

         ' Only MengeLaut with kumulated positions reads demand at the level of the target mode.
         ' Every other combination reads it per target bin. The same condition selects the stock
         ' query further down, and the two must stay in step.
         If Me._modeMengenBerechnung = MdeKommLagerCalcMode.MdeKommLagerCalcModeMengeLaut AndAlso Me.MdeSollbelegLagerposMode = MdeKommLagerSollbelegLagerposMode.LagerposModeKumuliert Then
            Select Case Me.GetZielLagerMode
               Case MdeLagerMode.LagerModeStandort
                  rsLagerfuehrendeArtikel = MdeKommLagerFuellenDataProvider.OpenKommLagerFuellenBedarfRecordset(Me.Mandant, Me.ConnID, MdeLagerMode.LagerModeStandort)
               Case MdeLagerMode.LagerModeKommissionierzone
                  rsLagerfuehrendeArtikel = MdeKommLagerFuellenDataProvider.OpenKommLagerFuellenBedarfRecordset(Me.Mandant, Me.ConnID, MdeLagerMode.LagerModeKommissionierzone)
               Case MdeLagerMode.LagerModeLager
                  rsLagerfuehrendeArtikel = MdeKommLagerFuellenDataProvider.OpenKommLagerFuellenBedarfRecordset(Me.Mandant, Me.ConnID, MdeLagerMode.LagerModeLager)
               Case MdeLagerMode.LagerModeLagerplatz
                  rsLagerfuehrendeArtikel = MdeKommLagerFuellenDataProvider.OpenKommLagerFuellenBedarfRecordset(Me.Mandant, Me.ConnID, MdeLagerMode.LagerModeLagerplatz)
            End Select
         Else
            rsLagerfuehrendeArtikel = MdeKommLagerFuellenDataProvider.OpenKommLagerFuellenBedarfRecordset(Me.Mandant, Me.ConnID, MdeLagerMode.LagerModeLagerplatz)
         End If


         intRecordCount = 0
         If (Not rsLagerfuehrendeArtikel.BOF And Not rsLagerfuehrendeArtikel.EOF) Then

            ' The cursor is moved to the end and back before RecordCount is read, and only when
            ' the set has rows. An empty set starts the meter at 0.
            rsLagerfuehrendeArtikel.MoveLast()
            rsLagerfuehrendeArtikel.MoveFirst()

            intRecordCount = rsLagerfuehrendeArtikel.RecordCount
         End If


         RaiseEvent MeterInit(Me, New TaskMeterInitEventArgs(My.Resources.LagerbestaendeWerdenErmittelt, intRecordCount))

         While (Not rsLagerfuehrendeArtikel.EOF)
            If blnErrorCancelByUser Then

               Errors.AppendWarning(5405, My.Resources.ErrorCanceledByUser)
               Exit While
            End If


            Dim ArtikelHelperOL As ArtikelHelperOL = Nothing
            If rsLagerfuehrendeArtikel.GetString("Artikelnummer") <> "" Then
               ArtikelHelperOL = GetArtikelHelperOl(rsLagerfuehrendeArtikel.GetString("Artikelnummer"), rsLagerfuehrendeArtikel.GetInt32("AuspraegungID"))

               If (ArtikelHelperOL.Errors.NumberOfErrors > 0) Then
                  Throw New OfficeLineException(ArtikelHelperOL.Errors.GetDescriptionSummary())
               End If
            End If

            If ArtikelHelperOL Is Nothing Then
               ' An empty article number skips just this row. The remaining rows are still
               ' processed, and the meter advances as for any other row.
               rsLagerfuehrendeArtikel.MoveNext()
               RaiseEvent MeterUpdate(Me, New TaskMeterUpdateEventArgs)
               Continue While
            End If

            If ArtikelHelperOL.Lagerfuehrung Then

               Dim decLagerBestandLager As Decimal = 0
               Dim decGesamtBestandLager As Decimal = 0
               Dim objChargenEintragColPlatz As ChargenEintragCollection = New ChargenEintragCollection


               If ArtikelTestAktiv AndAlso String.Equals(rsLagerfuehrendeArtikel.GetString("Artikelnummer"), ArtikelnummerTest, StringComparison.InvariantCultureIgnoreCase) Then

               End If

               ' Must use the same condition as the demand query above, so that stock is read at
               ' the level the demand rows were grouped by.
               If Me._modeMengenBerechnung = MdeKommLagerCalcMode.MdeKommLagerCalcModeMengeLaut AndAlso Me.MdeSollbelegLagerposMode = MdeKommLagerSollbelegLagerposMode.LagerposModeKumuliert Then

                  Select Case Me.GetZielLagerMode

                     Case MdeLagerMode.LagerModeStandort
                        ' The stock of every storage key at the target site is added up, and the
                        ' batch entries of all keys are merged into one collection. The index is
                        ' cast to Int16, so more than 32767 keys would overflow.
                        Dim strZielLagerkennung As String = LagerIntegration.Lagerstandort2LagerkennungenList(_mandant, _zielStandort, ";")
                        Dim count = Expression.Count(strZielLagerkennung, ";")
                        For i = 1 To count

                           Dim lagerkennung = Expression.Parse(strZielLagerkennung, CType(i, Int16), ";")
                           Dim decLagerbestand As Decimal = MdeKommLagerFuellenDataProvider.GetArtikelLagerBestand(_mandant, rsLagerfuehrendeArtikel.GetString("Artikelnummer"), rsLagerfuehrendeArtikel.GetInt32("AuspraegungID"), lagerkennung)
                           decLagerBestandLager += decLagerbestand

                           If BitOperations.IsTrue(ArtikelHelperOL.Chargenpflicht, 2) Then
                              Dim ChargeEintragCol = MdeKommLagerFuellenDataProvider.GetArtikelLagerBestandChargen(_mandant, rsLagerfuehrendeArtikel.GetString("Artikelnummer"), rsLagerfuehrendeArtikel.GetInt32("AuspraegungID"), lagerkennung)
                              If ChargeEintragCol.Any Then
                                 objChargenEintragColPlatz = objChargenEintragColPlatz.Merge(ChargeEintragCol)
                              End If
                           End If
                        Next
                     Case MdeLagerMode.LagerModeKommissionierzone
                        ' Same summing as for a site, but over the bins of the target zone. Each
                        ' bin id is parsed back to Int32.
                        Dim strZielLagerkennung As String = String.Join(";", LagerData.GetLagerplaetzeByKommissionierzone(_mandant, _zielKommissionierzone))
                        Dim count = Expression.Count(strZielLagerkennung, ";")
                        For i = 1 To count
                           Dim platzId = ConversionHelper.ToInt32(Expression.Parse(strZielLagerkennung, CType(i, Int16), ";"))
                           Dim decLagerbestand As Decimal = MdeKommLagerFuellenDataProvider.GetArtikelLagerplatzBestand(_mandant, rsLagerfuehrendeArtikel.GetString("Artikelnummer"), rsLagerfuehrendeArtikel.GetInt32("AuspraegungID"), platzId)
                           decLagerBestandLager += decLagerbestand

                           If BitOperations.IsTrue(ArtikelHelperOL.Chargenpflicht, 2) Then
                              Dim objChargenEintragCol = MdeKommLagerFuellenDataProvider.GetArtikelLagerplatzBestandChargen(_mandant, rsLagerfuehrendeArtikel.GetString("Artikelnummer"), rsLagerfuehrendeArtikel.GetInt32("AuspraegungID"), platzId)
                              If objChargenEintragCol.Any Then
                                 objChargenEintragColPlatz = objChargenEintragColPlatz.Merge(objChargenEintragCol)
                              End If
                           End If
                        Next

                     Case MdeLagerMode.LagerModeLager
                        ' For a single storage key or bin, the stock is assigned rather than
                        ' added, and the batch collection is replaced.
                        decLagerBestandLager = MdeKommLagerFuellenDataProvider.GetArtikelLagerBestand(_mandant, rsLagerfuehrendeArtikel.GetString("Artikelnummer"), rsLagerfuehrendeArtikel.GetInt32("AuspraegungID"), rsLagerfuehrendeArtikel.GetString("ZielLagerkennung"))

                        If BitOperations.IsTrue(ArtikelHelperOL.Chargenpflicht, 2) Then
                           objChargenEintragColPlatz = MdeKommLagerFuellenDataProvider.GetArtikelLagerBestandChargen(_mandant, rsLagerfuehrendeArtikel.GetString("Artikelnummer"), rsLagerfuehrendeArtikel.GetInt32("AuspraegungID"), rsLagerfuehrendeArtikel.GetString("ZielLagerkennung"))
                        End If

                     Case MdeLagerMode.LagerModeLagerplatz
                        decLagerBestandLager = MdeKommLagerFuellenDataProvider.GetArtikelLagerplatzBestand(_mandant, rsLagerfuehrendeArtikel.GetString("Artikelnummer"), rsLagerfuehrendeArtikel.GetInt32("AuspraegungID"), rsLagerfuehrendeArtikel.GetInt32("ZiellagerplatzID"))

                        If BitOperations.IsTrue(ArtikelHelperOL.Chargenpflicht, 2) Then
                           objChargenEintragColPlatz = MdeKommLagerFuellenDataProvider.GetArtikelLagerplatzBestandChargen(_mandant, rsLagerfuehrendeArtikel.GetString("Artikelnummer"), rsLagerfuehrendeArtikel.GetInt32("AuspraegungID"), rsLagerfuehrendeArtikel.GetInt32("ZiellagerplatzID"))
                        End If
                  End Select

               Else

                  decLagerBestandLager = MdeKommLagerFuellenDataProvider.GetArtikelLagerplatzBestand(_mandant, rsLagerfuehrendeArtikel.GetString("Artikelnummer"), rsLagerfuehrendeArtikel.GetInt32("AuspraegungID"), rsLagerfuehrendeArtikel.GetInt32("ZiellagerplatzID"))

                  If BitOperations.IsTrue(ArtikelHelperOL.Chargenpflicht, 2) Then
                     objChargenEintragColPlatz = MdeKommLagerFuellenDataProvider.GetArtikelLagerplatzBestandChargen(_mandant, rsLagerfuehrendeArtikel.GetString("Artikelnummer"), rsLagerfuehrendeArtikel.GetInt32("AuspraegungID"), rsLagerfuehrendeArtikel.GetInt32("ZiellagerplatzID"))
                  End If
               End If

               decGesamtBestandLager = MdeKommLagerFuellenDataProvider.GetArtikelLagerBestand(_mandant, rsLagerfuehrendeArtikel.GetString("Artikelnummer"), rsLagerfuehrendeArtikel.GetInt32("AuspraegungID"), "")

               ' One stock row is written for every stocked demand row, even when the stock found
               ' is 0. PlatzID and Lagerkennung come from the demand row even when the stock was
               ' summed over a whole site or zone.
               rsArtikelLagerbestand.AddNew()

               With rsArtikelLagerbestand
                  .Item("ConnID") = Me.ConnID
                  .Item("Mandant") = _mandant.Id
                  .Item("PlatzID") = rsLagerfuehrendeArtikel.GetInt32("ZiellagerplatzID")
                  .Item("Lagerkennung") = rsLagerfuehrendeArtikel.GetString("ZielLagerkennung")
                  .Item("Artikelnummer") = rsLagerfuehrendeArtikel.GetString("Artikelnummer")
                  .Item("AuspraegungID") = rsLagerfuehrendeArtikel.GetInt32("AuspraegungID")
                  .Item("BestandLager") = decLagerBestandLager
                  ' The base quantity is converted from the stock-unit amount using the article's
                  ' conversion data.
                  .Item("BestandBasis") = ArtikelHelperOL.GetMengeBasis(decLagerBestandLager, ArtikelMengenart.Lagermenge)

                  ' RecalcMengenByLagerbestand reads GesamtBestandBasis and GesamtBestandLager
                  ' from the Bestand recordset to compute the rest stock.
                  .Item("GesamtBestandLager") = decGesamtBestandLager
                  .Item("GesamtBestandBasis") = ArtikelHelperOL.GetMengeBasis(decGesamtBestandLager, ArtikelMengenart.Lagermenge)

                  .Item("UmrechnungsFaktorLME") = ArtikelHelperOL.UmrechnungsfaktorLME
                  .Item("Basismengeneinheit") = ArtikelHelperOL.Basismengeneinheit
                  .Item("Lagermengeneinheit") = ArtikelHelperOL.Lagermengeneinheit
                  .Item("DezimalstellenBasis") = ArtikelHelperOL.DezimalstellenBasis
                  .Item("DezimalstellenLager") = ArtikelHelperOL.DezimalstellenLager

                  .Update()
               End With

               If BitOperations.IsTrue(ArtikelHelperOL.Chargenpflicht, 2) Then

                  If objChargenEintragColPlatz IsNot Nothing Then
                     ' One batch row is written per batch entry, keyed like the stock row plus
                     ' Charge. The expiry date is looked up for each batch.
                     For Each objChargenEintrag As ChargenEintrag In objChargenEintragColPlatz

                        rsArtikelLagerbestandChargen.AddNew()

                        With rsArtikelLagerbestandChargen
                           .Item("ConnID") = Me.ConnID
                           .Item("Mandant") = _mandant.Id
                           .Item("PlatzID") = rsLagerfuehrendeArtikel.GetInt32("ZiellagerplatzID")
                           .Item("Lagerkennung") = rsLagerfuehrendeArtikel.GetString("ZielLagerkennung")
                           .Item("Artikelnummer") = rsLagerfuehrendeArtikel.GetString("Artikelnummer")
                           .Item("AuspraegungID") = rsLagerfuehrendeArtikel.GetInt32("AuspraegungID")
                           .Item("Charge") = objChargenEintrag.Charge
                           .Item("Verfallsdatum") = MdeChargenFunctions.ChargeGetVerfallsdatum(Mandant, rsLagerfuehrendeArtikel.GetString("Artikelnummer"), rsLagerfuehrendeArtikel.GetInt32("AuspraegungID"), objChargenEintrag.Charge)

                           .Item("BestandLager") = objChargenEintrag.Menge
                           .Item("BestandBasis") = ArtikelHelperOL.GetMengeBasis(objChargenEintrag.Menge, ArtikelMengenart.Lagermenge)

                           .Update()
                        End With
                     Next
                  End If
               End If
            End If

            ' MoveNext comes before MeterUpdate, so the meter advances once per row, including
            ' rows for non-stocked articles.
            rsLagerfuehrendeArtikel.MoveNext()
            RaiseEvent MeterUpdate(Me, New TaskMeterUpdateEventArgs)
         End While

         rsLagerfuehrendeArtikel.Close()
         rsLagerfuehrendeArtikel = Nothing

         rsArtikelLagerbestand.Close()
         rsArtikelLagerbestand = Nothing

         RaiseEvent MeterRemove(Me, New EventArgs)

      Catch ex As Exception
         'hier braucht nichts gemacht zu werden, da die aufrufende Funktion diesen Fehler abfängt
         Throw
      Finally

         ' The normal path sets rsLagerfuehrendeArtikel to Nothing after closing it. This block
         ' therefore acts only after an exception, and does not close twice.
         If rsLagerfuehrendeArtikel IsNot Nothing Then
            rsLagerfuehrendeArtikel.Close()
            rsArtikelLagerbestand.Close()

            RaiseEvent MeterRemove(Me, New EventArgs)

         End If

         If rsArtikelLagerbestandChargen IsNot Nothing Then
            rsArtikelLagerbestandChargen.Close()
         End If
      End Try


   End Sub

   ''' <summary>
   ''' Entfernt aus den ermittelten Umlagerungsmengen die vorhandenen Bestände im Ziellager/LagerPlatz
   ''' </summary>
   ''' <remarks>
   ''' </remarks>
   Private Sub RecalcMengenByLagerbestand()
      Dim intRecordCount As Integer
      Dim rsLagerfuehrendeArtikel As IGenericRecordset = Nothing
      Dim blnErrorCancelByUser As Boolean

      Dim decArtikelPosMengeBasisReduziert As Decimal
      Dim decArtikelPosMengeLagerReduziert As Decimal
      Dim decArtikelPosMengeBasisReduziertRestBasis As Decimal
      Dim decArtikelPosMengeLagerReduziertRestLager As Decimal
      Dim decLagerUmlagerungsMenge As Decimal
      Dim decBasisUmlagerungsMenge As Decimal
      'nur die Funktion nutzen wenn man muss
      blnErrorCancelByUser = False

      Try
         If _mrsArtikelLagerMengen IsNot Nothing Then
            OpenArtikelLagerMengenRecordset("")
         End If

         '-------------------------------------------------
         'Lagerbestand ermitteln
         '-------------------------------------------------
         'cursor kann nur lesen und ist nur vorwärts scrollbar
         ' und es wird explizit ermittelte Datensätze geholpt aktualisiert
         rsLagerfuehrendeArtikel = MdeKommLagerFuellenDataProvider.OpenKommLagerFuellenBestandRecordset(Me.Mandant, Me.ConnID, True)

         intRecordCount = 0


         If Not rsLagerfuehrendeArtikel.BOF And Not rsLagerfuehrendeArtikel.EOF Then
            rsLagerfuehrendeArtikel.MoveLast()
            rsLagerfuehrendeArtikel.MoveFirst()

            intRecordCount = rsLagerfuehrendeArtikel.RecordCount

         End If

         RaiseEvent MeterInit(Me, New TaskMeterInitEventArgs(My.Resources.UmzulagerndeMengenWerdenErmittelt, intRecordCount))

         While Not rsLagerfuehrendeArtikel.EOF
            If blnErrorCancelByUser Then

               Errors.AppendWarning(5405, My.Resources.ErrorCanceledByUser)
               Exit While
            End If


            '------------------------------------------------------------------------------------
            ' Hinweis: Wenn der Artikel nur im Ziel-Kommissionierlager frei verfügbar ist, so
            ' liegen auch keine Daten im Lagerbestand vor, da beim Lagerbestand zum Bezugsdatum
            ' alle Kommissionierlager mit dem entsprechenden Nicht-Kommissionierlager aufgelöst werden!
            ' d.h. wenn ein Artikel nur im Kommissionierlager Lager verfügbar ist, wird er
            ' keinem Frei verfügbaren Lagerplatz zugeordnet!
            '
            ' hier wird rsLagerfuehrendeArtikel ohne Lot ermittelt damit wird nur die Gesamtmenge einer Lagerfühhrenden Position ermittelt
            '-------------------------------------------------------------------------------------

            'Von den Bestand
            'Basis-Mengen abziehen, die in der vorherigen
            'Umlagerungsberechnung für andere Salden im gleichen
            'Ziellager bereits berücksichtigt sind
            Dim strFilterArtikelPosLagerMengen As String = String.Empty
            Dim blnQuellagerChargenTrue As Boolean = False


            Dim decLagerbestandGesamtSaldo As Decimal
            Dim decBasisBestandGesamtSaldo As Decimal


            decBasisBestandGesamtSaldo = 0
            decLagerbestandGesamtSaldo = 0

            Dim ArtikelHelperOL As ArtikelHelperOL = GetArtikelHelperOl(rsLagerfuehrendeArtikel.GetString("Artikelnummer"), rsLagerfuehrendeArtikel.GetInt32("AuspraegungID"))

            If (ArtikelHelperOL.Errors.NumberOfErrors > 0) Then
               Throw New OfficeLineException(ArtikelHelperOL.Errors.GetDescriptionSummary())
            End If


            ' Batch rows are summed only for batch-managed articles outside Bestand mode. The sums
            ' start at 0 for each stock row.
            If BitOperations.IsTrue(ArtikelHelperOL.Chargenpflicht, 2) And Not Me._modeMengenBerechnung = MdeKommLagerCalcMode.MdeKommLagerCalcModeBestand Then
               blnQuellagerChargenTrue = True

               Dim rsArtLagerMengenChargen As IGenericRecordset = Nothing
               rsArtLagerMengenChargen = MdeKommLagerFuellenDataProvider.OpenKommLagerFuellenBestandChargenRecordset(Me.Mandant, Me.ConnID, ArtikelHelperOL.Artikelnummer, ArtikelHelperOL.AuspraegungId, rsLagerfuehrendeArtikel.GetInt32("PlatzID"))

               Do While Not rsArtLagerMengenChargen.EOF

                  decBasisBestandGesamtSaldo = decBasisBestandGesamtSaldo + rsArtLagerMengenChargen.GetDecimal("BestandBasis")
                  decLagerbestandGesamtSaldo = decLagerbestandGesamtSaldo + rsArtLagerMengenChargen.GetDecimal("BestandLager")
                  rsArtLagerMengenChargen.MoveNext()
               Loop
               rsArtLagerMengenChargen.Close()
            End If

            decArtikelPosMengeBasisReduziert = rsLagerfuehrendeArtikel.GetDecimal("BestandBasis")
            decArtikelPosMengeLagerReduziert = rsLagerfuehrendeArtikel.GetDecimal("BestandLager")

            ' For batch-managed articles, the target stock is capped at the sum of the article's
            ' batch rows. Example: BestandBasis 50 with a batch sum of 30 gives 30.
            If blnQuellagerChargenTrue Then
               decArtikelPosMengeBasisReduziert = Math.Min(decArtikelPosMengeBasisReduziert, decBasisBestandGesamtSaldo)
               decArtikelPosMengeLagerReduziert = Math.Min(decArtikelPosMengeLagerReduziert, decLagerbestandGesamtSaldo)
            End If

            ' Rest stock outside the target is the total stock minus the amount just taken as
            ' target stock. Example: total 80 with target stock 50 capped by batches at 30 gives
            ' 80 - 30 = 50. The second pass below uses this rest as its cap.
            decArtikelPosMengeBasisReduziertRestBasis = rsLagerfuehrendeArtikel.GetDecimal("GesamtBestandBasis") - decArtikelPosMengeBasisReduziert
            decArtikelPosMengeLagerReduziertRestLager = rsLagerfuehrendeArtikel.GetDecimal("GesamtBestandLager") - decArtikelPosMengeLagerReduziert

            If ArtikelTestAktiv AndAlso String.Equals(rsLagerfuehrendeArtikel.GetString("Artikelnummer"), ArtikelnummerTest, StringComparison.InvariantCultureIgnoreCase) Then
               Debug.Assert(Not ArtikelTestAktiv, "Test aktiv.", "Methode: '{0}' " &
                            " (Artikelnummer: '{1}') " & Environment.NewLine &
                            " --- Lagerbestand im Ziellager ---" & Environment.NewLine &
                            " BestandLager: {2}" & Environment.NewLine &
                            " GesamtBestandLager: {3}",
                            System.Reflection.MethodBase.GetCurrentMethod.Name,
                            ArtikelnummerTest,
                            decArtikelPosMengeLagerReduziert,
                            decArtikelPosMengeLagerReduziertRestLager)

            End If

            ' The filter picks the planned rows that share this stock row's target: the same site,
            ' zone, storage key or bin. Outside kumulated positions, the bin always decides.
            If Me.MdeSollbelegLagerposMode = MdeKommLagerSollbelegLagerposMode.LagerposModeKumuliert Then

               Select Case Me.GetZielLagerMode

                  Case MdeLagerMode.LagerModeStandort
                     ' The site is taken from the bin first. A blank result falls back to the
                     ' storage key.
                     Dim strZielStandort As String = LagerData.GetStandort(_mandant, rsLagerfuehrendeArtikel.GetInt32("PlatzID"))
                     If String.IsNullOrWhiteSpace(strZielStandort) Then
                        strZielStandort = LagerData.GetStandort(_mandant, rsLagerfuehrendeArtikel.GetString("LagerKennung"))
                     End If
                     strFilterArtikelPosLagerMengen = "ZielLagerkennung in (select lo.Lagerkennung from ELBELORLagerorte lo with (readuncommitted)" & _
                                                      " where lo.Mandant = " & _mandant.Id
                     strFilterArtikelPosLagerMengen = strFilterArtikelPosLagerMengen & _
                                                      " and USER_Standort = " & SqlStrings.ToSqlString(strZielStandort) & ")"
                  Case MdeLagerMode.LagerModeKommissionierzone
                     ' The zone is taken from the bin first. A blank result falls back to the
                     ' storage key.
                     Dim strZielKomm As String = LagerData.GetKommissionierzone(_mandant, rsLagerfuehrendeArtikel.GetInt32("PlatzID"))
                     If String.IsNullOrWhiteSpace(strZielKomm) Then
                        strZielKomm = LagerData.GetKommissionierzone(_mandant, rsLagerfuehrendeArtikel.GetString("LagerKennung"))
                     End If
                     ' A bin belongs to the zone set on the bin itself, or to its storage key's
                     ' zone when the bin has none.
                     strFilterArtikelPosLagerMengen = "ZiellagerplatzID in (select lp.PlatzID from ELBELORLagerplaetze lp with (readuncommitted)"
                     strFilterArtikelPosLagerMengen = strFilterArtikelPosLagerMengen & _
                                                      "          inner join ELBELORLagerorte lo with (readuncommitted) on lo.Mandant = lp.Mandant And lo.Lagerkennung = lp.Lagerkennung"

                     strFilterArtikelPosLagerMengen = strFilterArtikelPosLagerMengen & _
                                                      "          where lp.Mandant = " & _mandant.Id
                     strFilterArtikelPosLagerMengen = strFilterArtikelPosLagerMengen & _
                                                      "           and isnull(lp.USER_Kommissionierzone, lo.USER_Kommissionierzone) = " & SqlStrings.ToSqlString(strZielKomm) & ")"

                  Case MdeLagerMode.LagerModeLager
                     strFilterArtikelPosLagerMengen = "ZielLagerkennung=" & SqlStrings.ToSqlString(rsLagerfuehrendeArtikel.GetString("LagerKennung"))

                  Case MdeLagerMode.LagerModeLagerplatz
                     strFilterArtikelPosLagerMengen = "ZiellagerplatzID=" & rsLagerfuehrendeArtikel.GetInt32("PlatzID")

               End Select
            Else
               strFilterArtikelPosLagerMengen = "ZiellagerplatzID=" & rsLagerfuehrendeArtikel.GetInt32("PlatzID")
            End If

            ' Article and variant are always added, so only this article's planned rows are
            ' changed.
            strFilterArtikelPosLagerMengen = strFilterArtikelPosLagerMengen & " AND Artikelnummer=" & SqlStrings.ToSqlString(rsLagerfuehrendeArtikel.GetString("Artikelnummer"))
            strFilterArtikelPosLagerMengen = strFilterArtikelPosLagerMengen & " AND AuspraegungID=" & rsLagerfuehrendeArtikel.GetInt32("AuspraegungID")

            ' The shared work recordset is reopened with this filter for every stock row, and both
            ' passes below work on that subset.
            OpenArtikelLagerMengenRecordset(strFilterArtikelPosLagerMengen)

            If Not (_mrsArtikelLagerMengen.BOF And _mrsArtikelLagerMengen.EOF) Then
               _mrsArtikelLagerMengen.MoveFirst()
            End If

            'Von den Bestand
            'Basis-Mengen abziehen, die in der vorherigen
            'Umlagerungsberechnung für andere Salden im gleichen
            'Ziellager bereits berücksichtigt sind
            'Zeilen aufsteigend nach Saldo löschen,
            'weil eine Lösung angestrebt wird, die für
            'Rücknahme der Zeilen mit kleinsten Salden
            'toleranter ist als die Rücknahme der Zeilen
            'mit größten Salden. Je nach Tuningbedarf ist jedoch
            'auch die Verwendung eines fallenden Index bei Saldo
            'denkbar.

            'von den Beständen der Artikellagerpositionszeile abziehen
            'da nur solange wie Artikellagerpositionsbestand noch
            'zu kürzen ist

            ' Berechnung: 12.09.2010
            '-------------------------------------------------------------
            ' Siehe: ED-4865 Problem bei MDE Fahrauftrag mit VK-Rechnung
            '-------------------------------------------------------------
            '-------------------------------------------------------------
            ' Begründung: 
            ' Es gibt in OL fälle, wo es in der Position Lagerumbuchungen gibt, d.h. der gleiche Artikel wurde #
            ' von einem Platz auf denn anderen umgebucht. Von Lagerplatzid 1 (Bestand 20) nach Lagerplatzid 2 (Bestand 20). #
            ' Es bleibt hierbei in der Summe bei 20, aber wir haben in der Position zwei Einträge # à 20. Dh wenn hier der Lagerbestand #
            ' prüfen möchten werden wir feststellen, dass die Ziel-Menge soweit abgebaut wurde, #
            ' das der Lagerumbuchungs-Bestand noch vorhanden ist obwohl er bereits umgelagert wurde. #
            ' *************************************
            ' Änderung: Vorgehensweise hier eine neue Überlegung die Einschätzung wie viel vom Saldo angefordert wird ist folgendes: 
            ' Welche Menge bewegt sich vom Quellagerplatz zu den Zielplätzen, die Spielen in Ziellager nicht mehr rein, d.h. #
            ' Welche Menge kann nicht umgebucht werden, obwohl wir diese prüfen wollen 
            ' die Prüfung zu vergleichen ist nur der Lagerbestand (Quellager) und die gesamt angeforderte Menge 
            ' und den Rest zum Lagerbestand (Ziellager)
            ' Dazu ist Rest(Pos Sollmengen) aus Quellager anforderung - (LagerbestandQuelllager - Rest Sollpositionsmengen der Quellager)
            ' Fragt je nachdem ob Lagerbestand aber nicht Quellagerbestandsrüfung gewünscht ist den Zielbestand ab oder in beiden
            ' alle überhaupt prüfen kann man die 4 prüfungsart machen wie vorher 

            '-------------------------------------------------------------
            '==>
            While (Not _mrsArtikelLagerMengen.EOF And
                   decArtikelPosMengeLagerReduziert > 0 AndAlso
                   _mrsArtikelLagerMengen.GetDecimal("MengeLager") > 0) _
                   And decArtikelPosMengeBasisReduziert > 0 AndAlso
                   _mrsArtikelLagerMengen.GetDecimal("MengeBasis") > 0

               'Kleinste Menge ermitteln und alle abzüglichen Felder aktualisieren
               decLagerUmlagerungsMenge = Math.Min(_mrsArtikelLagerMengen.GetDecimal("MengeBasis"), decArtikelPosMengeBasisReduziert)
               ' Despite their names, decLagerUmlagerungsMenge (set just above) is taken from
               ' MengeBasis and decBasisUmlagerungsMenge from MengeLager. Each is only ever
               ' subtracted from the matching base or stock-unit column below, so the arithmetic
               ' stays within one unit.
               decBasisUmlagerungsMenge = Math.Min(_mrsArtikelLagerMengen.GetDecimal("MengeLager"), decArtikelPosMengeLagerReduziert)

               If ArtikelTestAktiv AndAlso String.Equals(rsLagerfuehrendeArtikel.GetString("Artikelnummer"), ArtikelnummerTest, StringComparison.InvariantCultureIgnoreCase) Then
                  Debug.Assert(Not ArtikelTestAktiv, "Test aktiv.", "Methode: '{0}' " &
                                 " (Artikelnummer: '{1}') " & Environment.NewLine &
                                 " --- Pos.-Mengen abziehen bis Lagerbestand im Ziellager alle " &
                                 "oder umzulagernde Menge<=0 ---" & Environment.NewLine &
                                 " rs!ID: {2}" & Environment.NewLine &
                                 " rs!MengeLager: {3}" & Environment.NewLine &
                                 " BestandLager: {4}" & Environment.NewLine &
                                 " max. mögliche abziehbare Menge: {5}" & Environment.NewLine &
                                 " rs!MengeLager NEU: {6}",
                                 System.Reflection.MethodBase.GetCurrentMethod.Name,
                                 ArtikelnummerTest,
                                 _mrsArtikelLagerMengen.GetInt32("ID"),
                                 _mrsArtikelLagerMengen.GetDecimal("MengeLager"),
                                 decArtikelPosMengeLagerReduziert,
                                 decBasisUmlagerungsMenge,
                                 _mrsArtikelLagerMengen.GetDecimal("MengeLager") - decBasisUmlagerungsMenge)
               End If

               ' The loop runs only while this row and the remaining target stock are both above
               ' 0, in both units. The first row already at 0 ends the pass, so later rows keep
               ' their full amounts. AndAlso skips the field reads once EOF is reached, so the
               ' conditions must not all become plain And.
               _mrsArtikelLagerMengen.Item("MengeBasis") = _mrsArtikelLagerMengen.GetDecimal("MengeBasis") - decLagerUmlagerungsMenge
               _mrsArtikelLagerMengen.Item("MengeLager") = _mrsArtikelLagerMengen.GetDecimal("MengeLager") - decBasisUmlagerungsMenge
               ' Example: a row with MengeLager 12 against target stock 8 drops to 4, the stock
               ' goes to 0 and the loop ends. Rows 5 and 7 against stock 8 become 0 and 4.
               decArtikelPosMengeBasisReduziert = decArtikelPosMengeBasisReduziert - decLagerUmlagerungsMenge
               decArtikelPosMengeLagerReduziert = decArtikelPosMengeLagerReduziert - decBasisUmlagerungsMenge

               decBasisBestandGesamtSaldo = decBasisBestandGesamtSaldo - decLagerUmlagerungsMenge
               decLagerbestandGesamtSaldo = decLagerbestandGesamtSaldo - decBasisUmlagerungsMenge
               _mrsArtikelLagerMengen.Update()

               _mrsArtikelLagerMengen.MoveNext()
            End While '<==


            'Bestand muss fortan nicht mehr geschmälert werden,
            'da bereits mit dem Zubuchungssaldo verrechnet.
            'Zuvor jedoch noch in der Lage sein die Sollbelegpositionen
            'insbesondere LagerSaldoDifferenz zu set3en

            ' Berechnung: 12.09.2010
            '-------------------------------------------------------------
            ' Siehe: LagerbestandQuellagerPruefen - Lagerumbuchungspositionen 
            ' Siehe: ED-4865 Problem bei MDE Fahrauftrag mit VK-Rechnung
            '-------------------------------------------------------------
            ' Begründung: 
            ' Es gibt in OL fälle wo es in der Position Lagerumbuchungen gibt, d.h. der gleiche Artikel wurde #
            ' von einem Platz auf denn anderen umgebucht. Von Lagerplatzid 1 (Bestand 20) nach Lagerplatzid 2 (Bestand 20). #
            ' Es bleibt hierbei in der Summe bei 20, aber wir haben in der Position zwei Einträge # à 20. Dh wenn hier der Lagerbestand #
            ' prüfen möchten und im Zielplatz brauchen wollen werden wir feststellen, dass die Ziel-Menge soweit abgebaut wurde, #
            ' das der Lagerumbuchungs-Bestand noch vorhanden ist obwohl er bereits umgelagert wurde. #
            ' Es kommt wieder vor, dass mehr umgelagert wurde als tatsächlich vorhadnen #
            '-------------------------------------------------------------

            If Not (_mrsArtikelLagerMengen.BOF And _mrsArtikelLagerMengen.EOF) Then
               ' The first pass can stop partway through, so the cursor returns to the first row.
               _mrsArtikelLagerMengen.MoveFirst()
            End If

            ' This second pass starts from the top again. With _lagerbestandQuellagerPruefen, each
            ' row is cut to what is still left of the rest stock outside the target, in row order.
            ' A rest of 10 with rows 6 and 7 gives 6 and 4. A rest of 0 or below sets every row to
            ' 0. Without the flag, each row is written back unchanged.
            While Not _mrsArtikelLagerMengen.EOF
               decLagerUmlagerungsMenge = 0
               decBasisUmlagerungsMenge = 0

               If Me._lagerbestandQuellagerPruefen Then
                  If decArtikelPosMengeBasisReduziertRestBasis > 0 Then
                     decLagerUmlagerungsMenge = Math.Min(_mrsArtikelLagerMengen.GetDecimal("MengeBasis"), decArtikelPosMengeBasisReduziertRestBasis)
                  End If

                  If decArtikelPosMengeLagerReduziertRestLager > 0 Then
                     decBasisUmlagerungsMenge = Math.Min(_mrsArtikelLagerMengen.GetDecimal("MengeLager"), decArtikelPosMengeLagerReduziertRestLager)
                  End If
               Else
                  decLagerUmlagerungsMenge = _mrsArtikelLagerMengen.GetDecimal("MengeBasis")
                  decBasisUmlagerungsMenge = _mrsArtikelLagerMengen.GetDecimal("MengeLager")
               End If

               _mrsArtikelLagerMengen.Item("MengeBasis") = decLagerUmlagerungsMenge
               _mrsArtikelLagerMengen.Item("MengeLager") = decBasisUmlagerungsMenge

               decArtikelPosMengeBasisReduziertRestBasis = decArtikelPosMengeBasisReduziertRestBasis - decLagerUmlagerungsMenge
               decArtikelPosMengeLagerReduziertRestLager = decArtikelPosMengeLagerReduziertRestLager - decBasisUmlagerungsMenge

               _mrsArtikelLagerMengen.Update()

               _mrsArtikelLagerMengen.MoveNext()
            End While

            rsLagerfuehrendeArtikel.MoveNext()
            RaiseEvent MeterUpdate(Me, New TaskMeterUpdateEventArgs)

         End While

         ' After the last article, the work recordset is reopened unfiltered and set to its first
         ' row, so it no longer holds the last article's subset.
         OpenArtikelLagerMengenRecordset("")
         If Not (_mrsArtikelLagerMengen.BOF And _mrsArtikelLagerMengen.EOF) Then
            _mrsArtikelLagerMengen.MoveFirst()
         End If

         rsLagerfuehrendeArtikel.Close()
         rsLagerfuehrendeArtikel = Nothing

         RaiseEvent MeterRemove(Me, New EventArgs)

      Catch ex As Exception
         ' Any failure is rethrown as OfficeLineException carrying the resource text followed by
         ' the original message.
         Throw New OfficeLineException(String.Format("{0} {1}", My.Resources.SollbelegeLoeschenFehlgeschlagen, ex.Message))
      Finally

         ' The normal path clears rsLagerfuehrendeArtikel, so this block closes it and removes the
         ' meter only after an exception.
         If rsLagerfuehrendeArtikel IsNot Nothing Then
            rsLagerfuehrendeArtikel.Close()

            RaiseEvent MeterRemove(Me, New EventArgs)

         End If

      End Try


   End Sub

#End Region

End Class
