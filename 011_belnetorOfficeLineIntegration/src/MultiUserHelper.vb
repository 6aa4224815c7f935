' Coordinates multi-user access for a mandant through named semaphores from its
' MultiUserServiceMain service. The wait methods acquire a named semaphore ("Beleg" or
' "Lagerbuchung", key "1"), retry every 500 ms while the result reports Failed, and then release
' it at once, so they only block until other holders finish. GetLockedHandleBelnetor runs the
' stock-posting wait before it takes the "belnetor" lock. The DisposeHandle overloads release
' handles or semaphores and accept Nothing. Exceptions while waiting are caught and dropped, so
' callers carry on either way.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.Core.MultiUser

Public Class MultiUserHelper

    ''' <summary>
    ''' Always returns Nothing, so callers get no semaphore from it; DisposeHandle accepts that
    ''' Nothing.
    ''' </summary>
    Public Shared Function AquirePalManagerSema(ByVal mandant As Mandant) As Semaphore
        Return Nothing
    End Function

    Public Shared Sub WaitOLBuchungen(ByVal mandant As Mandant)
        Using olsema As Renlarex.Core.MultiUser.SerializationWaitHandle = Nothing
            Using abacussema As Renlarex.Core.MultiUser.SerializationWaitHandle = Nothing
                Try
                Catch ex As Exception
                    ' MultiuserFehler
                End Try
            End Using
        End Using
    End Sub


    Public Shared Function GetLockedHandleBelnetor(ByVal mandant As Mandant) As Renlarex.Core.MultiUser.SerializationWaitHandle
        Dim abacussema As Renlarex.Core.MultiUser.SerializationWaitHandle = Nothing
        Try
            WaitOLLagerbuchungen(mandant)
            ' Waits for running stock postings to finish, then takes the shared "belnetor" lock.
            ' The caller owns the returned handle and releases it with DisposeHandle. If acquiring
            ' throws, Nothing is returned.
            abacussema = Renlarex.Core.MultiUser.SerializationWaitHandle.GetLockedHandle(DirectCast(mandant.MultiUserServiceMain, ISemaphoreService), "belnetor")
        Catch ex As Exception
        Finally
        End Try
        Return abacussema
    End Function

    Public Shared Sub DisposeHandle(ByVal semaHandle As Renlarex.Core.MultiUser.SerializationWaitHandle)
        ' Accepting Nothing lets callers pass the result of GetLockedHandleBelnetor even when
        ' acquiring failed and it returned Nothing.
        If semaHandle IsNot Nothing Then
            semaHandle.Dispose()
            semaHandle = Nothing
        End If

    End Sub

    Public Shared Sub DisposeHandle(ByVal sema As Renlarex.Core.MultiUser.Semaphore)
        If sema IsNot Nothing Then
            sema.Dispose()
            sema = Nothing
        End If
    End Sub

    Public Shared Sub WaitOLBelege(ByVal mandant As Mandant)
        Dim olBuchungSema As Semaphore = Nothing
        Try
            olBuchungSema = DirectCast(mandant.MultiUserServiceMain, ISemaphoreService).AquireSemaphore("Beleg", "1", SemaphoreLockMode.LockWait)
            ' There is no retry limit, so this keeps polling until another holder releases "Beleg"
            ' or the service throws.
            Do While olBuchungSema.Failed
                System.Threading.Thread.Sleep(500)
                olBuchungSema = DirectCast(mandant.MultiUserServiceMain, ISemaphoreService).AquireSemaphore("Beleg", "1", SemaphoreLockMode.LockWait)
            Loop
        Catch ex As Exception

        Finally
            ' The semaphore is released at once, because it is taken only to wait out current
            ' holders, not to guard later work.
            DisposeHandle(olBuchungSema)
        End Try

    End Sub

    Public Shared Sub WaitOLLagerbuchungen(ByVal mandant As Mandant)
        Dim olBuchungSema As Semaphore = Nothing
        Dim belnetorSema As Semaphore = Nothing

        Try
            olBuchungSema = DirectCast(mandant.MultiUserServiceMain, ISemaphoreService).AquireSemaphore("Lagerbuchung", "1", SemaphoreLockMode.LockWait)
            ' Same polling as WaitOLBelege, but on "Lagerbuchung", so GetLockedHandleBelnetor
            ' waits for running stock postings to finish.
            Do While olBuchungSema.Failed
                System.Threading.Thread.Sleep(500)
                olBuchungSema = DirectCast(mandant.MultiUserServiceMain, ISemaphoreService).AquireSemaphore("Lagerbuchung", "1", SemaphoreLockMode.LockWait)
            Loop

        Catch ex As Exception
            'command timeout für semaphores ist erreicht
        Finally
            ' Both calls tolerate Nothing, so this cleanup also runs safely when acquisition threw
            ' before any assignment.
            DisposeHandle(olBuchungSema)
            DisposeHandle(belnetorSema)
        End Try
    End Sub

End Class
