' Dispatches host callbacks by their list id to the MDE release (Freigabe) operations for
' production orders, inventory and sales and purchase documents. GARRITIXHandler.Entry casts the
' context to the concrete type each id delivers, and passes the document-proxy ids on to
' GarritixProxyHandler. Production orders are released only when their Fertigungsart is "EF" and
' no position has RessourceTyp "FF". Branches 116 and 111 share a flag in the Mandant parameter
' bag, so a save made by 116 is skipped by 111.
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports belnetor.Sage100.Wawi.Mde
Imports belnetor.Sage100.Wawi.Mde.Freigabe
Imports belnetor.Mde
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Shared.Customizing
Imports Renlarex.OfficeLine.Wawi.ValidationEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Wawi.BelegProxyEngine

Public Class GARRITIXHandler
    Implements IGarritixCallback


    ''' <summary>
    ''' Returns True for ids that are accepted outright and for the document-proxy ids. Every other
    ''' path, including an error that is logged instead of rethrown, ends with False.
    ''' </summary>
    Public Function Entry(context As IGarritixContext) As Boolean _
         Implements IGarritixCallback.Entry


        ' TryCast yields Nothing for any other context type, so only a GarritixContextEngine can
        ' have its errors collected in the Catch block.
        Dim contextEngine = TryCast(context, GarritixContextEngine)

        ' Set before the debug output, so the start message always prints False.
        Entry = False

        Try

            Dim stateInfo = New ApplicationStateInfo

            If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode _
                Then Debug.Print(My.Application.Info.Title &
                       String.Format(" (GARRITIX-Handler '{0}: {1}' Start...)", context.ListId.ToString, Entry.ToString()))

            Select Case context.ListId

                'ParameterdefinitionView
                Case 59

                ' Case 59 has an empty body and falls through to Entry = False, while 186 and 187
                ' return True.
                Case 186, 187
                    Return True


                'BelegdefinitionView
                Case 361
                    Return True


                'BelegProxyAfterload
                Case 166, 167
                    Return GarritixProxyHandler.BelegProxyAfterLoad(context)


                'BelegProxyAfterDelete
                Case 172, 173
                    Return GarritixProxyHandler.BelegProxyAfterDelete(context)


                'BelegdefinitionView
                Case 13, 61
                    Return GarritixProxyHandler.BelegDelete(context)


                Case 202, 203
                    Return True


                Case 204, 205
                    Return True


                Case 116
                    Dim ctx = CType(context, Renlarex.OfficeLine.Pps.RueckmeldungEngine.GarritixContextParameterBag)

                    Dim fa = CType(ctx.Bag.ObjectValues("FABeleg"), Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg)
                    ' An order with handle 0 is saved first, so that the release below works on a
                    ' stored order. The flag stops the list-111 branch from releasing during this
                    ' save.
                    If fa.BelegHandle = 0 Then
                        ctx.Mandant.ParameterBag.ShortValues("abaMdeFreigabeIgnoreGARRITIX") = -1
                        Try
                            fa.Save()
                        Finally
                            ' Finally removes the flag even when Save throws, so it cannot
                            ' suppress later saves for the same Mandant.
                            ctx.Mandant.ParameterBag.RemoveParameter("abaMdeFreigabeIgnoreGARRITIX")
                        End Try
                    End If

                    If fa.Fertigungsart <> "EF" Then
                        Return True
                    End If

                    ' With no "FF" position the order is auto-released and the branch falls
                    ' through to False. Otherwise it returns True without releasing.
                    If fa.Positionen.FirstOrDefault(Function(x) x.RessourceTyp = "FF") Is Nothing Then
                        Dim bf = New MdeBuildFreigabe(ctx.Mandant)
                        bf.AutoFreigabePps(fa, False)
                        bf = Nothing
                    Else
                        Return True
                    End If


                Case 111
                    Dim ctx = CType(context, Renlarex.OfficeLine.Pps.Fertigungsauftrag.GarritixContextSave)

                    Dim FaBeleg = ctx.Beleg

                    ' ExistParameter is checked first because the flag exists only during the save
                    ' made in case 116.
                    If ctx.Mandant.ParameterBag.ExistParameter("abaMdeFreigabeIgnoreGARRITIX") AndAlso
                        ConversionHelper.ToBoolean(ctx.Mandant.ParameterBag.ShortValues("abaMdeFreigabeIgnoreGARRITIX")) Then
                        Return True
                    End If
                    
                    ' Each early return here leaves the release untouched: an unsaved order, one
                    ' not yet eingelastet, a Fertigungsart other than "EF", or any "FF" position.
                    If FaBeleg.BelegHandle = 0 Then
                        Return True
                    End If
                    
                    If Not FaBeleg.IstEingelastet Then
                        Return True
                    End If

                    If FaBeleg.Fertigungsart <> "EF" Then
                        Return True
                    End If

                    If Not FaBeleg.Positionen.FirstOrDefault(Function(x) x.RessourceTyp = "FF") Is Nothing Then
                        Return True
                    End If

                    Dim bf As MdeBuildFreigabe = Nothing

                    bf = New MdeBuildFreigabe(ctx.Mandant)
                    ' The update runs before the auto-release, each on its own MdeBuildFreigabe
                    ' instance over the same Mandant.
                    bf.FreigabePpsUpdate(FaBeleg, True)
                    bf = Nothing

                    bf = New MdeBuildFreigabe(ctx.Mandant)
                    bf.AutoFreigabePps(FaBeleg, False)
                    bf = Nothing


                Case 112
                    Dim ctx = CType(context, Renlarex.OfficeLine.Pps.Fertigungsauftrag.GarritixContextBeleg)
                    Dim fa = ctx.Beleg
                    Dim bf = New MdeBuildFreigabe(ctx.Mandant)

                    ' Removes the order's release. The branch then falls through to False.
                    bf.FreigabeDelete(fa)

                Case 144
                    Dim ctx = CType(context, Renlarex.OfficeLine.Pps.Fertigungsauftrag.GarritixContextBeleg)
                    ' Deactivates the target documents by the order's handle only.
                    SqlMde.SollbelegDeaktivieren(ctx.Mandant, ctx.Beleg.BelegHandle)
                    Return True


                Case 140
                    Dim ctx = CType(context, Renlarex.OfficeLine.Wawi.Inventur.GarritixContextBeforeInventurUebernahme)
                    Try
                        MdeBuildInventur.ProcessSerienNrEntnahme(ctx.Mandant, ctx.ZaehlisteId)

                    Catch ex As Exception
                        ' Cancel is set before rethrowing, so the host can stop the takeover of
                        ' the count list.
                        ctx.Cancel = True
                        Throw
                    End Try

            End Select

            ' Every branch that does not return reaches this line, and so does an id that matches
            ' no Case.
            Entry = False

        Catch ex As Exception
            ' Errors are collected in the host's state info only when the context is a
            ' GarritixContextEngine carrying a non-null "Errors" entry. In every other case the
            ' exception goes back to the host.
            If contextEngine IsNot Nothing AndAlso contextEngine.ParameterBag.ExistParameter("Errors") Then
                Dim errors As ApplicationStateInfo = CType(contextEngine.ParameterBag.ObjectValues("Errors"), ApplicationStateInfo)
                If errors IsNot Nothing Then
                    belnetor.OfficeLine.Integration.Tools.LogError(ex, errors)
                Else
                    Throw
                End If
            Else
                Throw
            End If

        Finally
            If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode _
                Then Debug.Print(My.Application.Info.Title &
                       String.Format(" (GARRITIX-Handler '{0}: {1}' beendet.)", context.ListId.ToString, Entry.ToString()))
        End Try
    End Function

End Class

''' <summary>
''' Runs the release checks and clean-up for sales and purchase documents on behalf of Entry. Each
''' method casts the context to the type its list id delivers.
''' </summary>
Public Class GarritixProxyHandler

    ''' <summary>
    ''' Decides whether a loaded document may be edited, judged by its existing MDE releases. It
    ''' sets IstBearbeitbar and adds an error or a warning, and it always returns True unless an
    ''' exception occurs.
    ''' </summary>
    Friend Shared Function BelegProxyAfterLoad(context As IGarritixContext) As Boolean

        Try
            Dim ctx = CType(context, Renlarex.OfficeLine.Wawi.BelegProxyEngine.GarritixContextBelegProxyAfterLoad)
            Dim beleg = ctx.Beleg

            ' Handle 0 skips every check and leaves IstBearbeitbar as the host set it.
            If beleg.Handle = 0 Then Return True

            Dim mandant = ctx.Mandant
            'Zuerst sehen ob es bereits freigegeben wurde und aktuell bereits in Bearbeitung ist!
            Dim belegart = "VK"
            Dim propIdent = 250200495
            ' Example: Erfassungsart 4100 queries "EK" releases and reads property 250200494. Any
            ' other value uses "VK" and 250200495.
            If CInt(beleg.Erfassungsart) = 4100 Then
                belegart = "EK"
                propIdent = 250200494
            End If

            Dim query = BelegFreigabeData.GetAbfBelIdsWithMdeSollbelege(
                mandant, {beleg.Handle}, belegart, Nothing, False)

            ' A release row with a non-blank MachineID blocks editing outright, whatever the
            ' property says.
            If query.Any(Function(m) Not String.IsNullOrWhiteSpace(m.MachineID)) Then
                ctx.IstBearbeitbar = False
                ctx.Errors.AppendError(25020, "Der Beleg ist bereits freigegeben und in Bearbeitung. Der Beleg kann aktuell nicht bearbeitet werden.")

            Else
                ' Achtung - Problem 000001: wird unbearbeitets aber schon freigegebens Beleg (oder Einkaufsbeleg) auch zu einem Einkaufsbeleg bzw. Verkaufsbeleg konvertiert wird, so bleibt der Erfassungsart des Belegs aber unverändert (vk) so dass es hier gelich true liefert somit kommt es zu keinen Warnung und es wird auch nicht auf nicht bearbeitbar gesetzt.
                Dim sollbeleg = New MdeBelegKey With {.ReferenzBelId = beleg.Handle}
                ' Or evaluates both sides, so the existence query always runs. When the property
                ' converts to true the document becomes read-only, otherwise it stays editable
                ' with a warning.
                If BelegFreigabeData.MdeBelegIstExists(mandant, sollbeleg, belegart, True) _
                    Or query.Any(Function(x) x.IstBearbeitet Or x.IstVerarbeitet) Then
                    ctx.IstBearbeitbar = Not ConversionHelper.ToBoolean(mandant.PropertyManager.GetValue(propIdent))
                    ctx.Errors.AppendWarning(25020, "Der Beleg wurde bereits freigegeben und bearbeitet.")

                ElseIf query.Any() Then
                    ctx.IstBearbeitbar = Not ConversionHelper.ToBoolean(mandant.PropertyManager.GetValue(propIdent))
                    ctx.Errors.AppendWarning(25020, "Der Beleg wurde bereits freigegeben.")
                End If
            End If

            Return True

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Removes the releases of a deleted document proxy and copies any release errors into the
    ''' context's Errors. It still returns True when errors were copied.
    ''' </summary>
    Friend Shared Function BelegProxyAfterDelete(context As IGarritixContext) As Boolean
        Try
            Dim ctx = CType(context, Renlarex.OfficeLine.Wawi.BelegEngine.GarritixContextBelegProxyAfterDelete)
            Dim mde = New MdeBuildFreigabe(ctx.Mandant)
            mde.FreigabeDelete(ctx.Beleg)

            If mde.Errors.Any() Then
                mde.Errors.CopyTo(ctx.Errors)
            End If
            Return True

        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Works like BelegProxyAfterDelete, but the errors go to the document's own Errors collection.
    ''' </summary>
    Friend Shared Function BelegDelete(context As IGarritixContext) As Boolean
        Try
            Dim ctx = CType(context, Renlarex.OfficeLine.Wawi.BelegEngine.GarritixContextBeleg)
            Dim mde = New MdeBuildFreigabe(ctx.Mandant)
            mde.FreigabeDelete(ctx.Beleg)

            If mde.Errors.Any() Then
                mde.Errors.CopyTo(ctx.Beleg.Errors)
            End If
            Return True

        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
