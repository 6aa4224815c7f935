' Enforces period locks for the host's customizing callbacks. Entry reads the list id of the
' incoming context, converts the context to the matching context type and checks whether the
' affected period is locked for purchase and sales documents and positions, stock documents, stock
' postings and production feedback. After order or delivery-note transforms it sets remaining
' quantities in the positions instead. A lock found before a document save stops the save through
' DoNotSave. Other locks are appended to the object's errors and raised, and the catch block
' either logs them into an ApplicationStateInfo passed under "Errors" or rethrows them.
Imports belnetor.OfficeLine.Wawi.Extension.GARRITIX.basConst
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Shared.Customizing
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Services
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.Settings.OfficeLine
Imports belnetor.OfficeLine.Integration.BasicFunctions

Public Class GARRITIXHandler
    Implements IGarritixCallback

    ''' <summary>
    ''' Returns True when the callback finished normally. It returns False when a document save is
    ''' blocked, or when an exception was logged and swallowed, because aTreffer starts as False and
    ''' is set True only after the Select.
    ''' </summary>
    Public Function Entry(ByVal context As Renlarex.OfficeLine.Shared.Customizing.IGarritixContext) As Boolean Implements Renlarex.OfficeLine.Shared.Customizing.IGarritixCallback.Entry

        Dim aTreffer As Boolean

        Dim aApplicationState As New ApplicationStateInfo

        Try

            ' Each Case converts the context implicitly to its concrete type, so the list id must
            ' match the runtime context type; a mismatch throws an InvalidCastException that ends
            ' up in the catch block.
            Select Case context.ListId
                Case GarritixDefinitionManager.GarritixListId.WawiEk, GarritixDefinitionManager.GarritixListId.WawiVk
                    ' Bei EK/VK-Belegen vor dem Speichern prüfen, ob Periode gesperrt ist
                    Dim aContext As GarritixContextEngine = context
                    Dim aWawiContext As GarritixContextBelegBeforeSave = context
                    ' The storage positions and the forwarder are refreshed on every EK/VK save,
                    ' before and regardless of the lock check.
                    Call RefreshLagerPosInBeleg(aContext.Mandant, aWawiContext.Beleg)
                    Call RefreshSpeditionAusVersandartInBeleg(aContext.Mandant, aWawiContext.Beleg)
                    ' Here the error is only appended, not raised: setting DoNotSave lets the host
                    ' skip the save, and Entry returns False without passing through the catch
                    ' block.
                    If IstGesperrtWawiPeriode(aContext.Mandant, aWawiContext.Beleg.Periode, velveNexBereich.WawiBereichEkVk, aWawiContext.Beleg.Erfassungsart, aWawiContext.Beleg.Kennzeichen) Then
                        aWawiContext.Beleg.Errors.AppendError(ApplicationError.ErrPeriodeGesperrt, My.Resources.Resources.ErrPeriodeGesperrtEKVK, aWawiContext.Beleg.Periode, aWawiContext.Beleg.Belegart.Bezeichnung)
                        aWawiContext.DoNotSave = True
                        aTreffer = False
                        Return aTreffer
                    End If
                Case GarritixDefinitionManager.GarritixListId.WawiEkPos, GarritixDefinitionManager.GarritixListId.WawiVkPos
                    ' Bei EK/VK-Belegpositionen prüfen, ob eine neue Position zugewiesen werden kann
                    Dim aContext As GarritixContextEngine = context
                    Dim aWawiContext As GarritixContextBelegPosition = context
                    ' For positions the error is both appended to the document and raised, so
                    ' control jumps to the catch block and Entry returns False if the error gets
                    ' logged.
                    If IstGesperrtWawiPeriode(aContext.Mandant, aWawiContext.Beleg.Periode, velveNexBereich.WawiBereichEkVk, aWawiContext.Beleg.Erfassungsart, aWawiContext.Beleg.Kennzeichen) Then
                        aWawiContext.Beleg.Errors.AppendError(ApplicationError.ErrPeriodeGesperrt, My.Resources.Resources.ErrPeriodeGesperrtEKVK, aWawiContext.Beleg.Periode, aWawiContext.Beleg.Belegart.Bezeichnung)
                        Call Renlarex.OfficeLine.Shared.ErrorHelper.RaiseError(ApplicationError.ErrPeriodeGesperrt, My.Resources.Resources.ErrPeriodeGesperrtEKVK, aWawiContext.Beleg.Periode, aWawiContext.Beleg.Belegart.Bezeichnung)
                    End If
                Case GarritixDefinitionManager.GarritixListId.WawiLagerKopf, GarritixDefinitionManager.GarritixListId.WawiTransferKopf
                    ' Bei Lagerbelegen prüfen, ob Periode gesperrt ist
                    Dim aContext As GarritixContextEngine = context
                    Dim aWawiContext As GarritixContextBeleg = context
                    If IstGesperrtWawiPeriode(aContext.Mandant, aWawiContext.Beleg.Periode, velveNexBereich.WawiBereichEkVk, aWawiContext.Beleg.Erfassungsart, aWawiContext.Beleg.Kennzeichen) Then
                        aWawiContext.Beleg.Errors.AppendError(ApplicationError.ErrPeriodeGesperrt, My.Resources.Resources.ErrPeriodeGesperrtEKVK, aWawiContext.Beleg.Periode, aWawiContext.Beleg.Belegart.Bezeichnung)
                        Call Renlarex.OfficeLine.Shared.ErrorHelper.RaiseError(ApplicationError.ErrPeriodeGesperrt, My.Resources.Resources.ErrPeriodeGesperrtEKVK, aWawiContext.Beleg.Periode, aWawiContext.Beleg.Belegart.Bezeichnung)
                    End If
                Case GarritixDefinitionManager.GarritixListId.WawiLagerbuchung
                    ' Bei Lagerbuchungen prüfen, ob Periode gesperrt ist
                    Dim aContext As GarritixContextEngine = context
                    Dim aWawiContext As GarritixContextLagerbuchung = context

                    ' A posting with no movement type, neither on itself nor on its
                    ' Lagerbewegungsart, is accepted without any lock check.
                    If String.IsNullOrWhiteSpace(aWawiContext.LagerplatzBuchung.Bewegungsart) AndAlso (aWawiContext.LagerplatzBuchung.Lagerbewegungsart Is Nothing OrElse String.IsNullOrWhiteSpace(aWawiContext.LagerplatzBuchung.Lagerbewegungsart.Bewegungsart)) Then
                        aTreffer = True

                        Return aTreffer
                    End If

                    ' The movement date is used first and the application date is the fallback. If
                    ' neither converts to a valid date, the posting is accepted unchecked.
                    Dim aBewegungsdatum As Date = ConversionHelper.ToDateTime(aWawiContext.LagerplatzBuchung.Bewegungsdatum)

                    If DateTimeHelper.IsValidDate(aBewegungsdatum) = False Then aBewegungsdatum = ConversionHelper.ToDateTime(aWawiContext.LagerplatzBuchung.ApplikationsDatum)

                    If DateTimeHelper.IsValidDate(aBewegungsdatum) = False Then
                        aTreffer = True

                        Return aTreffer
                    End If

                    ' The lock is checked against the period that contains the movement date, not
                    ' a period stored on the posting.
                    Dim aBewegungsperiode As Integer = GetWawiPeriode(aContext.Mandant, aBewegungsdatum)
                    Dim aBewegungsart As String = aWawiContext.LagerplatzBuchung.Bewegungsart

                    ' The posting's own movement type wins over the one on its Lagerbewegungsart.
                    ' The guard above ensures that at least one of them is non-blank here.
                    If String.IsNullOrWhiteSpace(aBewegungsart) AndAlso aWawiContext.LagerplatzBuchung.Lagerbewegungsart IsNot Nothing Then

                        aBewegungsart = aWawiContext.LagerplatzBuchung.Lagerbewegungsart.Bewegungsart
                    End If

                    ' The entry type is given as none, so only the stock area, the period
                    ' and the movement type decide the lock.
                    If IstGesperrtWawiPeriode(aContext.Mandant, aBewegungsperiode, velveNexBereich.WawiBereichLager, Erfassungsart.Keine, aBewegungsart) Then
                        aWawiContext.LagerplatzBuchung.Errors.AppendError(ApplicationError.ErrPeriodeGesperrt, My.Resources.Resources.ErrPeriodeGesperrtLager, aBewegungsperiode)
                        Call Renlarex.OfficeLine.Shared.ErrorHelper.RaiseError(ApplicationError.ErrPeriodeGesperrt, My.Resources.Resources.ErrPeriodeGesperrtLager, aBewegungsperiode)
                    End If
                Case GarritixDefinitionManager.GarritixListId.WawiPPSRueckmelden, GarritixDefinitionManager.GarritixListId.WawiPPSVorgangAbschliessen
                    ' Rückmeldung in Default-Periode?
                    Dim aContext As GarritixContextEngine = context
                    Dim aWawiContext As GarritixContextParameterBag = context
                    ' Without a "Rueckmeldung" object in the bag there is nothing to check, so the
                    ' call counts as successful.
                    If aWawiContext.Bag.ExistParameter("Rueckmeldung") = False Then
                        aTreffer = True

                        Return aTreffer
                    End If

                    Dim aRueckmeldung As Rueckmeldung = aWawiContext.Bag.ObjectValues.Item("Rueckmeldung")
                    Dim aPeriode As Integer = 0
                    ' Defaultperiode anhand Mandant und Erstelldatum
                    aPeriode = GetWawiPeriode(aContext.Mandant, aRueckmeldung.DatumErstellt)
                    ' A result of 0 means no period matches the date. Raising here skips the lock
                    ' check below.
                    If aPeriode = 0 Then
                        ' Periode kann für angegebenes Datum nicht ermittelt werden
                        aRueckmeldung.Errors.AppendError(ApplicationError.ErrPeriodeGesperrt, My.Resources.Resources.ErrPeriodeInitFailed)
                        Call Renlarex.OfficeLine.Shared.ErrorHelper.RaiseError(ApplicationError.ErrPeriodeGesperrt, My.Resources.Resources.ErrPeriodeInitFailed)
                    End If
                    ' Rückmeldung in gesperrter Periode?
                    If IstGesperrtWawiPeriode(aWawiContext.Mandant, aPeriode, velveNexBereich.WawiBereichPps) Then
                        aRueckmeldung.Errors.AppendError(ApplicationError.ErrPeriodeGesperrt, My.Resources.Resources.ErrPeriodeGesperrtPPS, aPeriode)
                        Call Renlarex.OfficeLine.Shared.ErrorHelper.RaiseError(ApplicationError.ErrPeriodeGesperrt, My.Resources.Resources.ErrPeriodeGesperrtPPS, aPeriode)
                    End If
                Case GarritixDefinitionManager.GarritixListId.WawiBestellungTransformieren, GarritixDefinitionManager.GarritixListId.WawiLieferscheinTransformieren
                    Dim aWawiContext As GarritixContextBelegProxyAfterTransform = context
                    ' After the transform, the remaining quantities of the resulting document's
                    ' positions are recalculated.
                    Call SetRestMengeInPositionen(aWawiContext.Mandant, aWawiContext.Beleg)
                Case GarritixDefinitionManager.GarritixListId.WawiBestellungTransformierenVorgang, GarritixDefinitionManager.GarritixListId.WawiLieferscheinTransformierenVorgang
                    Dim aWawiContext As GarritixContextBelegProxyAfterTransformVorgang = context
                    Call SetRestMengeInPositionen(aWawiContext.Mandant, aWawiContext.Beleg)
            End Select
            ' Reached when no Case returned early or raised. List ids not handled by any Case also
            ' fall through to here and return True.
            aTreffer = True
        Catch ex As Exception

            ' Exceptions are swallowed only when the context's parameter bag carries a non-null
            ' "Errors" object. In that case the exception is logged there and Entry returns False;
            ' otherwise it propagates to the host.
            If CType(context, GarritixContextEngine).ParameterBag.ExistParameter("Errors") Then
                aApplicationState = CType(context, GarritixContextEngine).ParameterBag.ObjectValues.Item("Errors")

                If aApplicationState IsNot Nothing Then
                    Call LogError(ex, aApplicationState)
                Else
                    Throw ex
                End If
            Else
                Throw ex
            End If

        Finally

            ' Finally also runs on the early Returns and on rethrow, so in debug mode every exit
            ' prints the list id and the current result.
            If ConfigurationService.CommonSettings.IsDebugMode = True Then Debug.Print(My.Application.Info.Title & String.Format(" (GARRITIX-Handler '{0}: {1}' beendet.)", context.ListId.ToString, aTreffer.ToString))

        End Try

        Return aTreffer

    End Function

End Class
