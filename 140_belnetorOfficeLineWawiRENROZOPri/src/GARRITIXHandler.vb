' Handles the host's print-event callbacks by branching on the context's ListId. Each handled list
' builds a print engine from either the whole document (ctxp.Beleg) or a single position
' (ctxp.Position). Depending on the list, that engine clears the temp print tables, fills them
' with pallet, load-carrier or batch data, or refreshes them. Any exception is logged first. It is
' then either recorded in an ApplicationStateInfo stored under the "Errors" parameter or rethrown
' to the host.
Imports belnetor.OfficeLine.Integration
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Engine
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten.TraceLog
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Shared.Customizing
Imports Renlarex.OfficeLine.Wawi.PrintEngine

''' <summary>
''' This is the GARRITIX callback for the document print events. Entry returns True for every handled
''' path and for contexts that are not engine contexts.
''' </summary>
Public Class GARRITIXHandler
    Implements Renlarex.OfficeLine.Shared.Customizing.IGarritixCallback

    Public Function Entry(ByVal context As Renlarex.OfficeLine.Shared.Customizing.IGarritixContext) As Boolean Implements Renlarex.OfficeLine.Shared.Customizing.IGarritixCallback.Entry
        Try
            ' TryCast yields Nothing instead of throwing, so a context of any other type takes the
            ' early Return True without doing any work.
            Dim ctx As Renlarex.OfficeLine.Engine.GarritixContextEngine = TryCast(context, Renlarex.OfficeLine.Engine.GarritixContextEngine)

            If (ctx Is Nothing) Then
                Return True
            End If
            ' A ListId not matched by any Case does nothing and still reaches Return True.
            Select Case context.ListId
                ' CType throws when the context is not a GarritixContextBelegdruck, and the
                ' exception is handled in the Catch below.
                Case 133, 134
                    ' Belegdruck - Anfang 
                    Dim ctxp As GarritixContextBelegdruck = CType(context, GarritixContextBelegdruck)

                    ' Vorbereitung aller Druckfelder für den Info-Druck
                    Dim pe As New Integration.Print.PrintEngineBelegAbf(ctx.Mandant, ctxp.InfodruckHandle, ctxp.InfodruckDatumDelete, ctxp.CurrentTableItemIndex, ctxp.IstPrepareInfoDruck, ctxp.UsedSubDataSources, ctxp.Beleg)
                    ' Löschen der Werte aus den Druck/Historientabellen
                    PrintEngine.PrintHelper.InitializeTempTables(pe)
                ' Pallets are prepared before the load-carrier container, and both go into the
                ' same engine instance pe.
                Case 128, 129
                    ' Rechnungsdruck - Anfang 
                    Dim ctxp As GarritixContextBelegdruck = CType(context, GarritixContextBelegdruck)

                    ' Vorbereitung aller Druckfelder für den Info-Druck
                    Dim pe As New PrintEngine.PrintPalettenBelegAbf(ctx.Mandant, ctxp.InfodruckHandle, ctxp.InfodruckDatum, ctxp.CurrentTableItemIndex, ctxp.IstPrepareInfoDruck, ctxp.UsedSubDataSources, ctxp.Beleg)
                    ' aktuelle Paletten lesen
                    If Not ctxp.IstUebersetzung Then
                        ' For translation prints (IstUebersetzung) the engine is still built but
                        ' receives neither pallets nor load carriers.
                        pe.Prepare(Paletten.PalettenDataProvider.GetPaletten(ctx.Mandant, ctxp.Beleg, False))
                        ' The container is obtained for the document and must be loaded before it
                        ' is passed to Prepare.
                        Dim c As Paletten.LadungstraegerContainer = Paletten.BasicFunctions.GetLadungstraegerContainer(ctxp.Beleg)
                        c.Load(ctx.Mandant, ctxp.Beleg)
                        pe.Prepare(c)
                    End If
                Case 46, 49
                    ' Belegdruck POS
                    Dim ctxp As GarritixContextBelegdruck = CType(context, GarritixContextBelegdruck)
                    ' Vorbereitung aller Druckfelder für den Info-Druck
                    Dim pe As New PrintEngine.PrintPalettenBelegAbf(ctx.Mandant, ctxp.InfodruckHandle, ctxp.InfodruckDatum, ctxp.CurrentTableItemIndex, ctxp.IstPrepareInfoDruck, ctxp.UsedSubDataSources, ctxp.Position)
                    ' aktuelle Paletten lesen
                    pe.Prepare(Paletten.PalettenDataProvider.GetPaletten(ctx.Mandant, ctxp.Position))
                    ' The position list runs two engines on the same position: pallet data first,
                    ' then batch data. The batch engine's Prepare applies its own checks and may
                    ' queue nothing.
                    Dim c As New PrintEngine.PrintChargenBelegAbf(ctx.Mandant, ctxp.InfodruckHandle, ctxp.InfodruckDatum, ctxp.CurrentTableItemIndex, ctxp.IstPrepareInfoDruck, ctxp.UsedSubDataSources, ctxp.Position)
                    c.Prepare()

                Case 151, 152  'Berichte: 1601 - 1800
                    Dim ctxp As GarritixContextBelegdruck = CType(context, GarritixContextBelegdruck)

                    ' Vorbereitung aller Druckfelder für den Info-Druck
                    Dim pe As New Integration.Print.PrintEngineBelegAbf(ctx.Mandant, ctxp.InfodruckHandle, ctxp.InfodruckDatum, ctxp.CurrentTableItemIndex, ctxp.IstPrepareInfoDruck, ctxp.UsedSubDataSources, ctxp.Beleg)
                    ' Unlike the document-start lists, this list refreshes the temp tables instead
                    ' of clearing them.
                    PrintEngine.PrintHelper.UpdateTempTables(pe)
            End Select
            Return True
        Catch ex As Exception
            LogException(ex)
            ' The ctx declared inside Try is out of scope in Catch, so the context is cast again
            ' here.
            Dim ctx As Renlarex.OfficeLine.Engine.GarritixContextEngine = TryCast(context, Renlarex.OfficeLine.Engine.GarritixContextEngine)

            If ctx IsNot Nothing Then
                ' When a non-null ApplicationStateInfo is stored under "Errors", the error is
                ' recorded there and not rethrown. Control then reaches End Function without a
                ' Return, so Entry yields the Boolean default False.
                If ctx.ParameterBag.ExistParameter("Errors") Then
                    Dim appState As ApplicationStateInfo = CType(ctx.ParameterBag.ObjectValues.Item("Errors"), ApplicationStateInfo)
                    If appState IsNot Nothing Then
                        BasicFunctions.LogError(ex, appState)
                    Else
                        ' Throw without an argument rethrows ex with its original stack trace.
                        Throw
                    End If
                Else
                    Throw
                End If
            Else
                Throw
            End If
        End Try
    End Function
End Class
