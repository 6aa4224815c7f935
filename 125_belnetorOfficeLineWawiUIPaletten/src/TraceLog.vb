' Provides one shared logger for the assembly, plus thin wrappers that format a message and
' forward it at a given level. The logger is created lazily on first use, under a lock. It is
' named from the executing assembly's name, split at the first dot into a project part and a
' module part.
Imports Renlarex.Core.Logging
Imports belnetor.OfficeLine.Shared
Imports System.Reflection

Public Class TraceLog
    Private Shared _logger As ILogger
    Private Shared ReadOnly LockObject As New Object

    Private Shared Function GetApplicationTitle() As String
        Return If(DirectCast(System.Attribute.GetCustomAttribute(Assembly.GetExecutingAssembly,
                              GetType(System.Reflection.AssemblyTitleAttribute), False),
                          System.Reflection.AssemblyTitleAttribute)?.Title, "Unknown Title")
    End Function

    Private Shared Function GetAssemblyName() As String
        Return Assembly.GetExecutingAssembly().GetName().Name
    End Function

    Public Shared ReadOnly Property Logger() As ILogger
        Get
            ' The lock is taken on every access, not only at creation, so two threads cannot both
            ' create a logger.
            SyncLock LockObject
                If _logger Is Nothing Then
                    Dim applicationName As String = GetApplicationTitle()
                    Dim assemblyName As String = GetAssemblyName()
                    Dim assemblyParts As String() = assemblyName.Split(New [Char]() {"."c})

                    If assemblyParts.Any() Then
                        Dim projectName As String = assemblyParts(0)
                        ' For an assembly named "A.B.C", projectName is "A" and moduleName is
                        ' "B.C".
                        Dim moduleName As String = assemblyName.Substring(projectName.Length + 1)
                        _logger = LogManager.GetLogger(projectName, moduleName)
                    Else
                        _logger = LogManager.GetLogger(assemblyName, "")
                    End If
                End If
                Return _logger
            End SyncLock
        End Get
    End Property

    Public Shared Sub LogVerbose(ByVal message As String, ByVal ParamArray args As Object())
        ' message is always treated as a composite format string, even with no args, so literal
        ' braces must be doubled.
        Logger.Verbose(String.Format(message, args))
    End Sub

    Public Shared Sub LogInformation(ByVal message As String, ByVal ParamArray args As Object())
        Logger.Information(String.Format(message, args))
    End Sub

    Public Shared Sub LogWarning(ByVal message As String, ByVal ParamArray args As Object())
        Logger.Warning(String.Format(message, args))
    End Sub

    Public Shared Sub LogError(ByVal message As String, ByVal ParamArray args As Object())
        Logger.Error(String.Format(message, args))
    End Sub

    Public Shared Sub LogException(ByVal ex As Exception)
        ' The message, a newline and the stack trace are joined with commas into one Error entry.
        Logger.Error(String.Format("{0},{1},{2}", ex.Message, Environment.NewLine, ex.StackTrace))
    End Sub

    Public Shared Sub LogTime(ByVal measurement As String, ByVal start As Long)
        Logger.LogTime(measurement, start)
    End Sub
End Class
