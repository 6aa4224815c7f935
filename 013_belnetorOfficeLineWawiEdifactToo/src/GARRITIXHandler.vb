' Handles a GARRITIX callback and, for the document transform list only, writes the USER_EDIFACTR
' user property of the target document when the target's balance-statistic effect is negative and
' its source document's effect is positive. Entry casts the context, dispatches on ListId and
' calls BelegTransform, and it either logs a failure or rethrows it.
Imports Renlarex.OfficeLine.Shared.Customizing
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.Tools

Public Class GARRITIXHandler
    Implements IGarritixCallback

    Public Function Entry(ByVal context As Renlarex.OfficeLine.Shared.Customizing.IGarritixContext) As Boolean Implements Renlarex.OfficeLine.Shared.Customizing.IGarritixCallback.Entry

        Dim result As Boolean
        ' The cast runs before Try so that the catch block can read ParameterBag, which means a
        ' context that is not a GarritixContextEngine throws here, outside the handler.
        Dim ctxEngine As GarritixContextEngine = CType(context, GarritixContextEngine)

        Try

            ' Only the transform list is handled. Every other GARRITIX list returns True without
            ' changes.
            Select Case context.ListId
                Case GarritixDefinitionManager.GarritixListId.belCustomizingTransform
                    Dim ctx As GarritixContextBelegTransform = CType(context, GarritixContextBelegTransform)
                    BelegTransform(ctx)
                    result = True
                Case Else
                    result = True
            End Select

        Catch ex As Exception

            ' An exception is logged and swallowed only when the bag holds a non-null "Errors"
            ' entry, in which case result keeps its default False; in every other case it is
            ' rethrown.
            If ctxEngine.ParameterBag.ExistParameter("Errors") Then
                Dim errInfos As ApplicationStateInfo = CType(ctxEngine.ParameterBag.ObjectValues("Errors"), ApplicationStateInfo)
                If errInfos IsNot Nothing Then
                    belnetor.Sage100.Integration.Logging.TraceLog.LogException(ex)
                Else
                    Throw
                End If
            Else
                Throw
            End If

        Finally

            ' The debug line runs on every exit, including rethrown exceptions.
            If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then
                Debug.Print(My.Application.Info.Title & String.Format(" (GARRITIX-Handler '{0}: {1}' beendet.)", context.ListId.ToString(), result.ToString))
            End If

        End Try

        Return result

    End Function


    '*********************************************************************************************************
    ' Funktion:    BelegTransform 
    '
    ' Beschreibung:
    '       Wenn die Gleichgewichtbelegart gleich Bestellung ist
    '       beide (Quelle und Ziel) setzen USER Feld "EDIFACTR" als Vorschlagswert
    '*********************************************************************************************************
    Private Sub BelegTransform(ctx As GarritixContextBelegTransform)

        If Not ctx.Beleg.Belegart.GleichgewichtsStatistikBerechnet Then Exit Sub

        'Zielbeleg
        If ctx.Beleg.Belegart.GleichgewichtsStatistikBerechnetWirkung >= 0 Then
            ' The target effect must be negative: -1 continues, while 0 or 1 exits.
            Exit Sub
        End If

        'Quellbeleg
        Dim QBeleg As New Renlarex.OfficeLine.Wawi.BelegEngine.Beleg(ctx.Mandant, ctx.Beleg.Erfassungsart)
        If Not QBeleg.Load(ctx.QuellbelegHandle) Then Exit Sub

        If Not QBeleg.Belegart.GleichgewichtsStatistikBerechnet Then Exit Sub

        ' For example, a target effect of -1 with a source effect of 1 reaches the assignment,
        ' while a source effect of 0 exits.
        If QBeleg.Belegart.GleichgewichtsStatistikBerechnetWirkung <= 0 Then
            Exit Sub
        End If

        ' Only the target document is written to, and the loaded source stays unchanged.
        ctx.Beleg.UserProperty("USER_EDIFACTR") = ""

    End Sub

End Class
