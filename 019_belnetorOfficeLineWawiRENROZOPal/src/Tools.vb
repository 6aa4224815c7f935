' Shared helpers that substitute a default for null or empty values, resolve a document type,
' acquire multi-user semaphores with optional retrying, and release recordsets, readers and
' semaphores. LockSemaphore returns the semaphore through its ByRef argument even when locking
' fails. DisposeSemaphore accepts Nothing, so it can release that semaphore in either case.
Imports Renlarex.Core.MultiUser
Imports Renlarex.OfficeLine.Data

Module Tools
    Private Const _modulname As String = "basTools"

    Private Const _appPropertyDate = "ELBELORDate"
    Private _date As Date

    ''' <summary>
    ''' Returns Default_Renamed (0 unless given) whenever IsNullOrEmpty reports the value as null or
    ''' empty; otherwise returns the value unchanged.
    ''' </summary>
    Public Function vntNullDefault(ByVal vntValue As Object,
        Optional ByVal Default_Renamed As Object = 0) As Object

        If Renlarex.Core.Tools.Info.IsNullOrEmpty((vntValue)) = True Then
            vntNullDefault = Default_Renamed
        Else
            vntNullDefault = vntValue
        End If

    End Function

    Function BelegArt(ByVal man As Renlarex.OfficeLine.Engine.Mandant,
        ByVal lErfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart,
        ByVal sBelegKennzeichen As String) As Renlarex.OfficeLine.Wawi.BelegBasic.Belegart

        ' A new Belegarten lookup is created on every call to resolve the type from client, entry
        ' mode and document flag.
        With New Renlarex.OfficeLine.Wawi.BelegBasic.Belegarten
            BelegArt = .Belegart(man, lErfassungsart, sBelegKennzeichen)
        End With

    End Function

    Public Function LockSemaphore(ByVal man As Renlarex.OfficeLine.Engine.Mandant,
                                  ByRef semaphore As Semaphore, ByVal name As String, ByVal atom As String,
                                  Optional ByVal nMode As SemaphoreLockMode = CType(0, SemaphoreLockMode), Optional ByVal retry As Boolean = True) As Boolean

        ' The object from the first attempt is kept and reused by Retry, so the caller gets it
        ' back even if locking fails.
        semaphore = man.MultiUserServiceMain.AquireSemaphore(name, atom, nMode)

        If retry = True Then
            ' retry waits up to 2 seconds for the semaphore, trying again every 100 ms.
            Dim bis As Date = Date.Now.AddSeconds(2)
            ' The deadline is checked before each sleep, so the last Retry can run slightly after
            ' two seconds; the result is still read from Failed.
            While semaphore.Failed AndAlso Date.Now < bis
                Threading.Thread.Sleep(100)
                semaphore.Retry()
            End While
            Return Not semaphore.Failed
        Else
            Return Not semaphore.Failed
        End If

    End Function


    Public Sub DisposeRecordset(ByVal rs As IGenericRecordset)
        If rs IsNot Nothing Then
            ' Only an open recordset is closed before disposal; a closed one is just disposed.
            If rs.State = GenericRecordsetState.Open Then rs.Close()
            rs.Dispose()
        End If
    End Sub

    Public Sub DisposeReader(ByVal reader As IGenericReader)
        If reader IsNot Nothing Then
            ' Because Dispose sits in Finally, it runs even when Close throws.
            Try
                reader.Close()
            Catch ex As Exception

            Finally
                reader.Dispose()
            End Try
        End If
    End Sub

    Public Sub DisposeSemaphore(ByVal sema As Semaphore)
        If sema IsNot Nothing Then sema.Dispose()
    End Sub

End Module
