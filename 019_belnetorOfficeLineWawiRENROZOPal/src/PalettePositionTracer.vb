Public Class PalettePositionTracer


    ''' <summary>
    ''' Speichert einen Trace mit dem Level Error
    ''' </summary>
    Public Shared Sub TraceError(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palettePos As PalettePosition, eventTyp As String)
        saveTraceIntern(man, palettePos, eventTyp, TraceLevel.Error)
    End Sub

    ''' <summary>
    ''' Speichert einen Trace mit dem Level Warning
    ''' </summary>
    Public Shared Sub TraceWarning(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palettePos As PalettePosition, eventTyp As String)
        saveTraceIntern(man, palettePos, eventTyp, TraceLevel.Warning)
    End Sub

    ''' <summary>
    ''' Speichert einen Trace mit dem Level Info
    ''' </summary>
    Public Shared Sub TraceInfo(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palettePos As PalettePosition, eventTyp As String)
        saveTraceIntern(man, palettePos, eventTyp, TraceLevel.Info)
    End Sub

    ''' <summary>
    ''' Speichert einen Trace mit dem Level Verbose
    ''' </summary>
    Public Shared Sub TraceVerbose(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palettePos As PalettePosition, eventTyp As String)
        saveTraceIntern(man, palettePos, eventTyp, TraceLevel.Verbose)
    End Sub

    ''' <summary>
    ''' Speichert einen Trace
    ''' </summary>
    Private Shared Sub saveTraceIntern(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palettePos As PalettePosition, eventTyp As String, eventLevel As TraceLevel)

        ' Checked first so no command is built for levels the client does not log.
        If Not (validateProcess(man, eventLevel)) Then
            Return
        End If

        ' A failing insert is caught and dropped, so tracing never raises into the calling
        ' process.
        Try
            SqlPaletten.PalettePositionTracerSaveCommand(man, palettePos, eventTyp, eventLevel).ExecuteNonQuery()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Prüft, ob die Anwendung ausgeführt darf (> Mandant, Property Protokollierungslevel)
    ''' </summary>
    Private Shared Function validateProcess(ByVal man As Renlarex.OfficeLine.Engine.Mandant, eventLevel As TraceLevel) As Boolean
        Try
            ' Traces only when the client's configured level is at least the event's TraceLevel
            ' value (Off 0, Error 1, Warning 2, Info 3, Verbose 4). A setting of 2 writes Error
            ' and Warning, and a setting of 0 writes nothing.
            Return belnetor.OfficeLine.Shared.PropertyManager.Instance(man).PropertyItem(belnetor.OfficeLine.Shared.PropertyTypeEnum.PlatzManagement, 3702, "").GetInt16() >= CShort(eventLevel) '>= siehe Doku System_Trace_PPS_BoxEvent
        Catch ex As Exception
        End Try
        ' Reached when the property cannot be read, so nothing is traced in that case.
        Return False
    End Function

End Class
