' Helpers that close and dispose database recordsets and readers and dispose semaphores, all
' ignoring a Nothing argument, plus a comparison that tells whether two ApplicationStateInfo
' collections hold the same messages.
Option Strict On
Option Explicit On
Imports Renlarex.OfficeLine.Data
Imports Renlarex.Core.MultiUser

Module ToolsErrors

    Public Sub DisposeRecordset(ByVal rs As IGenericRecordset)
        If rs Is Nothing Then Exit Sub
        ' Only an open recordset is closed before disposal; the cast expects the recordset to
        ' implement IDisposable.
        If rs.State = GenericRecordsetState.Open Then rs.Close()
        DirectCast(rs, IDisposable).Dispose()
    End Sub

    Public Sub DisposeReader(ByVal reader As IGenericReader)
        If reader Is Nothing Then Exit Sub
        ' Errors from Close are swallowed, and Finally disposes the reader either way.
        Try
            reader.Close()
        Catch ex As Exception
        Finally
            DirectCast(reader, IDisposable).Dispose()
        End Try
    End Sub

    Public Sub DisposeSemaphore(ByVal sema As Semaphore)
        If sema Is Nothing Then Exit Sub
        sema.Dispose()
    End Sub


    ''' <summary>
    ''' Exit Function returns the default False. After the count checks, each item in errors1 is
    ''' compared with the first item in errors2 that has the same Number, on severity, description
    ''' and source; further items with that number in errors2 are never compared.
    ''' </summary>
    Public Function ErrorsEqual(ByRef errors1 As Renlarex.OfficeLine.Shared.ApplicationStateInfo, ByRef errors2 As Renlarex.OfficeLine.Shared.ApplicationStateInfo) As Boolean

        Dim error2 As Renlarex.OfficeLine.Shared.ApplicationStateInfoItem = Nothing

        If errors1 Is errors2 Then Return True
        If errors1.Count <> errors2.Count Then Exit Function
        If errors1.NumberOfWarnings <> errors2.NumberOfWarnings Then Exit Function
        If errors1.NumberOfErrors <> errors2.NumberOfErrors Then Exit Function

        For Each error1 As Renlarex.OfficeLine.Shared.ApplicationStateInfoItem In errors1
            Dim found, match1 As Boolean
            found = False
            match1 = False

            ' The loop reuses the outer error2, so after Exit For it still holds the matched item
            ' for the comparisons below.
            For Each error2 In errors2
                If error1.Number = error2.Number Then
                    found = True
                    Exit For
                End If
            Next
            If found Then
                match1 = error1.Number = error2.Number
                ' Both items must have the same severity.
                match1 = match1 And error1.Severity = error2.Severity
                match1 = match1 And error1.Description = error2.Description
                match1 = match1 And error1.Source = error2.Source
            Else
                match1 = False
            End If
            If Not match1 Then Exit Function
        Next

        Return True

    End Function
End Module
