' Provides one shared logger for the assembly and wrappers that format a message and pass it at a
' chosen level. The logger is created on first use under a lock and is named after the assembly.
Imports System.Reflection
Imports Renlarex.Core.Logging

Namespace Helper
Public Class TraceLog
    Private Shared _logger As ILogger
    Private Shared ReadOnly LockObject As New Object()

    Private Shared Function GetApplicationTitle() As String
        Dim titleAttribute As AssemblyTitleAttribute

        titleAttribute = DirectCast(Attribute.GetCustomAttribute(Assembly.GetExecutingAssembly(), GetType(AssemblyTitleAttribute), False), AssemblyTitleAttribute)
        Return If(titleAttribute?.Title, "Unknown Title")
    End Function

    Private Shared Function GetAssemblyName() As String
        Dim assemblyName As AssemblyName

        assemblyName = Assembly.GetExecutingAssembly().GetName()
        Return assemblyName.Name
    End Function

    ''' <summary>
    ''' The lock makes the null check and the creation one step, so concurrent first calls create
    ''' only one logger. Every later call still takes the lock.
    ''' </summary>
    Public Shared ReadOnly Property Logger As ILogger
        Get
            SyncLock LockObject
                If _logger Is Nothing Then
                    Dim logName As String
                    Dim fullAssemblyName As String

                    logName = GetApplicationTitle()
                    fullAssemblyName = GetAssemblyName()

                    ' The assembly name is split at its first dot into product and component.
                    ' Example: "A.B.C" gives product "A" and component "B.C".
                    Dim parts() As String = fullAssemblyName.Split("."c)
                    If parts.Any() Then
                        Dim product As String = parts(0)
                        Dim component As String = fullAssemblyName.Substring(product.Length + 1)
                        _logger = LogManager.GetLogger(product, component)
                    Else
                        _logger = LogManager.GetLogger(fullAssemblyName, "")
                    End If
                End If
                Return _logger
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' The message goes through String.Format with args, so braces in it are placeholders and
    ''' literal braces must be doubled; the same holds for the other level wrappers.
    ''' </summary>
    Public Shared Sub LogVerbose(message As String, ParamArray args() As Object)
        Logger.Verbose(String.Format(message, args))
    End Sub

    Public Shared Sub LogInformation(message As String, ParamArray args() As Object)
        Logger.Information(String.Format(message, args))
    End Sub

    Public Shared Sub LogWarning(message As String, ParamArray args() As Object)
        Logger.Warning(String.Format(message, args))
    End Sub

    Public Shared Sub LogError(message As String, ParamArray args() As Object)
        Logger.Error(String.Format(message, args))
    End Sub

    Public Shared Sub LogException(ex As Exception)
        ' Message, a line break and the stack trace are joined with commas into one error entry.
        Logger.Error(String.Format("{0},{1},{2}", ex.Message, Environment.NewLine, ex.StackTrace))
    End Sub

    Public Shared Sub LogTime(measurement As String, start As Long)
        Logger.LogTime(measurement, start)
    End Sub

End Class
End Namespace
