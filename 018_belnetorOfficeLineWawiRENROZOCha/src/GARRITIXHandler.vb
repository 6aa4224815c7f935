' Two callback handlers for batch handling in document processing. GARRITIXHandler branches on
' context.ListId and hands position, production-order position, financial-transfer, feedback and
' production-order save events to routines that take the context cast to the concrete type that
' list supplies. GARRITIXSonder branches on the list name of a batch context and applies a
' batch-number rule or an expiry rule stored in an article user field. A CType cast to the wrong
' context type throws InvalidCastException rather than returning Nothing. List ids with no handled
' case make GARRITIXHandler return False, while GARRITIXSonder returns True on every path that
' does not throw.
Imports System
Imports System.Collections.Generic
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Wawi.RENROZO.Chargen
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Shared.Customizing
Imports Renlarex.Core.Tools
Imports belnetor.OfficeLine.Integration.Translations
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine
Imports belnetor.OfficeLine.Erweiterungen.Chargen

''' <summary>
''' Stateless handler: every routine works only on the context passed into Entry, so one instance
''' can serve any list id.
''' </summary>
Public Class GARRITIXHandler
    Implements IGarritixCallback

    ''' <summary>
    ''' bResult starts as False, so any case that does not assign it, and any list id outside this
    ''' Select, reports False to the caller.
    ''' </summary>
    Public Function Entry(context As IGarritixContext) As Boolean Implements IGarritixCallback.Entry

        Dim bResult As Boolean

        Select Case context.ListId

            ' The transfer routine has no return value, so this list always reports True once it
            ' finishes without throwing.
            Case GarritixDefinitionManager.GarritixListId.AfterFibuUebergabe
                AfterFibuUebergabe(context)
                bResult = True

            ' Normal positions and production-order positions share one routine, because both
            ' arrive as GarritixContextBelegPosition.
            Case GarritixDefinitionManager.GarritixListId.PositionDeleteAfter,
                 GarritixDefinitionManager.GarritixListId.ProduktionsauftragPositionDeleteAfter
                bResult = PositionDelete(CType(context, GarritixContextBelegPosition))

            Case GarritixDefinitionManager.GarritixListId.PositionLoadAfter,
                 GarritixDefinitionManager.GarritixListId.ProduktionsauftragPositionLoadAfter
                ' A whole-document context on a load list is left alone, and bResult keeps its
                ' initial False; only position-level contexts reach PositionLoad.
                If TypeOf context Is Renlarex.OfficeLine.Wawi.BelegEngine.GarritixContextBeleg Then
                Else
                    bResult = PositionLoad(CType(context, GarritixContextBelegPosition))
                End If

            Case GarritixDefinitionManager.GarritixListId.PositionSaveAfter,
                 GarritixDefinitionManager.GarritixListId.ProduktionsauftragPositionSaveAfter
                ' The result of PositionSave is discarded; this case reports True after the two
                ' steps below, whatever PositionSave returned.
                PositionSave(CType(context, GarritixContextBelegPosition))

            Dim garritixContext As GarritixContextBelegPosition = TryCast(context, GarritixContextBelegPosition)

            ' User fields are copied to the batch before the quality check runs, so the check sees
            ' the position's batch data as just saved.
            ChargenFunctions.SaveUserFieldsToCharge(garritixContext.Mandant, garritixContext.BelegPosition)

            'Qualitätsprüfung auslösen
            BasicFunctions.CheckBelegPositionMitQSPruefung(garritixContext.Mandant, garritixContext.BelegPosition)

            bResult = True

            Case GarritixDefinitionManager.GarritixListId.PositionCopyValuesAfter,
                 GarritixDefinitionManager.GarritixListId.ProduktionsauftragPositionCopyValuesAfter
                bResult = PositionCopyValues(CType(context, GarritixContextBelegPositionCopy))

            Case GarritixDefinitionManager.GarritixListId.PositionSetArtikelAfter,
                 GarritixDefinitionManager.GarritixListId.ProduktionsauftragPositionSetArtikelAfter
                bResult = PositionSetArtikel(CType(context, GarritixContextBelegPosition))

            ' These three lists are matched but do no work, so they report False.
            Case GarritixDefinitionManager.GarritixListId.AuftragPositionDropBefore

            Case GarritixDefinitionManager.GarritixListId.BestellvorschlagPositionCopyValuesAfter

            Case GarritixDefinitionManager.GarritixListId.LieferavisPositionCopyValuesAfter

            Case GarritixDefinitionManager.GarritixListId.RueckmeldungSaveBefore
            Dim garritixContext As Renlarex.OfficeLine.Pps.RueckmeldungEngine.GarritixContextParameterBag = CType(context, Renlarex.OfficeLine.Pps.RueckmeldungEngine.GarritixContextParameterBag)
            ' The feedback object is fetched from the parameter bag by the key "Rueckmeldung" and
            ' cast implicitly to Rueckmeldung; RueckmeldungTyp then picks the expiry routine.
            Dim rmObject As Rueckmeldung = garritixContext.Bag.ObjectValues.Item("Rueckmeldung")

            Select Case rmObject.RueckmeldungTyp
                ' Type 2 goes to the material-withdrawal routine and type 6 to the completion
                ' routine; every other type passes with True and no change.
                Case 2
                    bResult = SonderFunctions.CreateVerfallsdatumOnMaterialentnahme(garritixContext)

                Case 6
                    bResult = SonderFunctions.CreateVerfallsdatumOnFertigmeldung(garritixContext)

                Case Else
                    bResult = True

            End Select

            Case GarritixDefinitionManager.GarritixListId.ReservierungsMengeMaterialjournalSaveBefore

                bResult = True

            Case GarritixDefinitionManager.GarritixListId.FertigungsauftragSaveBefore
                Dim garritixContext As GarritixContextSave = CType(context, GarritixContextSave)

                ' Target batches are written while the production order is still being saved,
                ' before the save completes.
                ChargenDataProvider.SaveSollChargen(garritixContext.Mandant, garritixContext.Beleg)

                bResult = True

        End Select

        Return bResult

    End Function

    Private Sub AfterFibuUebergabe(ctx As IGarritixContext)
        ' GetChargenBeleg loads the document through the batch helpers, so its positions expose
        ' storage places and their batch collections.
        Dim garritixContext As GarritixContextPelriroUebergabe = CType(ctx, GarritixContextPelriroUebergabe)
        Dim oBeleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg = BasicFunctions.GetChargenBeleg(garritixContext.Mandant, garritixContext.Beleg)


        ' Collects one key per distinct article, variant handle and batch across the whole
        ' document; Contains keeps duplicates out.
        Dim oldStatus As List(Of String) = New List(Of String)

        ' Only article positions that require a batch are scanned; And evaluates both conditions
        ' for each position.
        For Each pos In oBeleg.Positionen.Where(Function(x) (x.Positionstyp = Renlarex.OfficeLine.Wawi.Tools.Positionstyp.abaEnumPositionsTypArtikel) And x.ChargenPflicht)
            For Each lagerposition In pos.Lagerplatz
                ' Storage entries without a batch collection add no keys.
                If lagerposition.ChargenCollection Is Nothing Then
                    Continue For
                End If
                For Each chargenEintrag In lagerposition.ChargenCollection
                    ' For example, article "A1" with variant handle 3 and batch "B7" gives
                    ' "A1::3::B7"; the same batch on another storage place of that position yields
                    ' the same key and is skipped.
                    Dim tmpKey As String = String.Format("{0}::{1}::{2}", pos.Artikelnummer, pos.AuspraegungsHandle, chargenEintrag.Charge)
                    If Not oldStatus.Contains(tmpKey) Then
                        oldStatus.Add(tmpKey)
                    End If
                Next
            Next
        Next

        ' The key list is handed over with the document's FibuHandle and A0Konto, so the open-item
        ' status is set per batch key for that booking.
        BasicFunctions.SetStatusOffenerPosten(garritixContext.Mandant, oldStatus, garritixContext.Beleg.FibuHandle, garritixContext.Beleg.A0Konto)

    End Sub

    ''' <summary>
    ''' Does nothing for document types without a batch analysis account; for those with one, it
    ''' writes an error-level trace naming the list. It returns True in both cases, so it never
    ''' blocks the event.
    ''' </summary>
    Private Function PositionDelete(garritixContext As GarritixContextBelegPosition) As Boolean

        If Not BasicFunctions.BelegartMitChargenAnalysenKonto(garritixContext.Mandant, garritixContext.Beleg.Kennzeichen, garritixContext.Beleg.Erfassungsart) Then Return True

        belnetor.OfficeLine.Integration.Tools.TraceLog().[Error](String.Format("GARRITIX wird derzeit für Konto-Analysenmerkmale nicht verwendet. ({0})", garritixContext.Listname))
        Return True
    End Function

    ''' <summary>
    ''' Same check and trace as PositionDelete, applied to the load event.
    ''' </summary>
    Private Function PositionLoad(garritixContext As GarritixContextBelegPosition) As Boolean

        If Not BasicFunctions.BelegartMitChargenAnalysenKonto(garritixContext.Mandant, garritixContext.Beleg.Kennzeichen, garritixContext.Beleg.Erfassungsart) Then Return True

        belnetor.OfficeLine.Integration.Tools.TraceLog().[Error](String.Format("GARRITIX wird derzeit für Konto-Analysenmerkmale nicht verwendet. ({0})", garritixContext.Listname))
        Return True
    End Function

    ''' <summary>
    ''' Same check and trace as PositionDelete, applied to the save event.
    ''' </summary>
    Private Function PositionSave(garritixContext As GarritixContextBelegPosition) As Boolean

        If Not BasicFunctions.BelegartMitChargenAnalysenKonto(garritixContext.Mandant, garritixContext.Beleg.Kennzeichen, garritixContext.Beleg.Erfassungsart) Then Return True

        belnetor.OfficeLine.Integration.Tools.TraceLog().[Error](String.Format("GARRITIX wird derzeit für Konto-Analysenmerkmale nicht verwendet. ({0})", garritixContext.Listname))
        Return True
    End Function

    ''' <summary>
    ''' Same check and trace, on the copy context, which carries Beleg and Mandant as well.
    ''' </summary>
    Private Function PositionCopyValues(garritixContext As GarritixContextBelegPositionCopy) As Boolean

        If Not BasicFunctions.BelegartMitChargenAnalysenKonto(garritixContext.Mandant, garritixContext.Beleg.Kennzeichen, garritixContext.Beleg.Erfassungsart) Then Return True

        belnetor.OfficeLine.Integration.Tools.TraceLog().[Error](String.Format("GARRITIX wird derzeit für Konto-Analysenmerkmale nicht verwendet. ({0})", garritixContext.Listname))
        Return True
    End Function

    ''' <summary>
    ''' Setting the article runs the same path as loading a position, so its result is the load
    ''' check's result.
    ''' </summary>
    Private Function PositionSetArtikel(garritixContext As GarritixContextBelegPosition) As Boolean

        Dim result As Boolean = PositionLoad(garritixContext)

        Return result

    End Function



End Class

''' <summary>
''' Handler for batch-record lists; its choice depends on the list name rather than on a ListId.
''' </summary>
Public Class GARRITIXSonder
    Implements IGarritixCallback

    Public Function Entry(context As IGarritixContext) As Boolean Implements IGarritixCallback.Entry
        ' Every list routed here must supply a GarritixContextChargen, or the cast throws.
        Dim garritixContextCharge As GarritixContextChargen = CType(context, GarritixContextChargen)
        If garritixContextCharge.Listname = Basic.RueckverfolgbarkeitGarritixHelper.GetDefinitionListname(Integration.abaEnum.abaGarritixListId.garritixRueckverfolgbarkeitChargenpositionSaveBefore) Then
            CreateChargeLogic(garritixContextCharge)
        ElseIf garritixContextCharge.Listname = Basic.RueckverfolgbarkeitGarritixHelper.GetDefinitionListname(Integration.abaEnum.abaGarritixListId.garritixRueckverfolgbarkeitAnalyseWareneingangsmenge) Then
            ' The filter limits the lookup to the current client and the context's article number,
            ' which SqlStrings.ToSqlString turns into an SQL string literal.
            Dim strWhereanzeige As String = $"Mandant = {garritixContextCharge.Mandant.Id} AND Artikelnummer = {SqlStrings.ToSqlString(garritixContextCharge.ChargenItem.Artikelnummer)}"
            Dim Sonderregel As String = garritixContextCharge.Mandant.MainDevice.Lookup.GetString("USER_MHDSonderregel", "ELBELORArtikel", strWhereanzeige, "")
            ' The rule text is compared with the invariant culture and without regard to case; a
            ' value matching neither text leaves the batch unchanged.
            If String.Equals(Sonderregel, "Verfallsdatum (Monatsende, Stichtag=15)", StringComparison.InvariantCultureIgnoreCase) Then
                SonderFunctions.CreateVerfallsdatumMonatsendeStichtag15(garritixContextCharge)
            ElseIf String.Equals(Sonderregel, "Verfallsdatum (ältestes MHD aus Materialentnahmen)", StringComparison.InvariantCultureIgnoreCase) Then
                SonderFunctions.CreateVerfallsdatumMHDausMaterialentnahmen(garritixContextCharge)
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Picks a batch-number rule and applies it to the context's ChargenItem, or for the MHD rule
    ''' rewrites the expiry date and the batch number together.
    ''' </summary>
    Private Sub CreateChargeLogic(garritixContextCharge As GarritixContextChargen)
        ' A method set by the caller is kept; the article's user field is read only when none is
        ' set and the article rule is not Platzhalter.
        If String.IsNullOrEmpty(garritixContextCharge.Method) And garritixContextCharge.ChargenRegel <> Basic.abaEnumChargen.ChargennummerRegelnArtikel.Platzhalter Then
            Dim strWhereanzeige As String = $"Mandant = {garritixContextCharge.Mandant.Id} AND Artikelnummer = {SqlStrings.ToSqlString(garritixContextCharge.ChargenItem.Artikelnummer)}"
            garritixContextCharge.Method = garritixContextCharge.Mandant.MainDevice.Lookup.GetString("USER_ChargenSonderregel", "ELBELORArtikel", strWhereanzeige, "")
        End If

        ' When no method is found and the rule is not Platzhalter, nothing is generated. With a
        ' Platzhalter rule, execution goes on even with an empty method and reaches Case Else.
        If String.IsNullOrEmpty(garritixContextCharge.Method) And garritixContextCharge.ChargenRegel <> Basic.abaEnumChargen.ChargennummerRegelnArtikel.Platzhalter Then
            Exit Sub
        End If

        ' Both sides of each comparison are uppercased, so matching ignores letter case; a Nothing
        ' method is treated as an empty string.
        Select Case If(garritixContextCharge.Method, String.Empty).ToUpper()
            Case "Chargennummer (Linie, Jahr, lfd. Tag, Uhrzeit)".ToUpper()
                SonderFunctions.gCreateChargennummerLJTU(garritixContextCharge)
            Case "Chargennummer (L + jul. Tag + Jahr + AP)".ToUpper()
                ' The three TA variants differ only in the prefix placed on the context before the
                ' shared generator runs.
                garritixContextCharge.Praefix = "L"
                SonderFunctions.gCreateChargennummerTA(garritixContextCharge)
            Case "Chargennummer (LJ + jul. Tag + Jahr + AP)".ToUpper()
                garritixContextCharge.Praefix = "LJ"
                SonderFunctions.gCreateChargennummerTA(garritixContextCharge)
            Case "Chargennummer (LS + jul. Tag + Jahr + AP)".ToUpper()
                garritixContextCharge.Praefix = "LS"
                SonderFunctions.gCreateChargennummerTA(garritixContextCharge)
            Case "Chargennummer (MHD)".ToUpper()
                ' When the batch text already equals the expiry date as text, nothing is
                ' recalculated, so saving again leaves a date-based batch unchanged.
                If Not String.Equals(ConversionHelper.ToString(garritixContextCharge.ChargenItem.Charge), ConversionHelper.ToString(garritixContextCharge.ChargenItem.Verfallsdatum)) Then
                    Dim MHD As DateTime = ChargenFunctions.ChargeCalcMHD(garritixContextCharge.Mandant, garritixContextCharge.ChargenItem.Artikelnummer, garritixContextCharge.ChargenItem.ErstelltDatum, garritixContextCharge.ChargenItem.Verfallsdatum, garritixContextCharge.ChargenItem.FaBelID, garritixContextCharge.Errors)
                    garritixContextCharge.ChargenItem.Verfallsdatum = MHD
                    ' The batch number becomes the calculated date as day.month.four-digit year,
                    ' which matches the comparison above on later calls when ConversionHelper
                    ' renders the date in that form.
                    garritixContextCharge.ChargenItem.Charge = MHD.ToString("dd.MM.yyyy")
                End If
            Case Else
                ' Any other method text, including the empty one left by a Platzhalter rule, is
                ' passed as-is to the placeholder generator.
                SonderFunctions.gCreateChargennummerPlatzhalter(garritixContextCharge, If(garritixContextCharge.Method, String.Empty))
        End Select

    End Sub

End Class
