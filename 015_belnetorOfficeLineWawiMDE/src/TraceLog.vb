' Supplies one lazily created, shared ILogger named after the executing assembly. Thin static
' helpers format a message and forward it at verbose, information, warning or error level, or pass
' a timing measurement through. The logger is created on first use of Logger under a lock, and
' every helper goes through that property.
Imports Renlarex.Core.Logging
Imports System.Reflection

Public Class TraceLog
    ''' <summary>
    ''' Stays Nothing until the first Logger access and is then reused by every later call.
    ''' </summary>
    Private Shared _logger As ILogger
    Private Shared ReadOnly LockObject As New Object()

    ''' <summary>
    ''' Falls back to "Unknown Title" through the null-conditional ?. and If when the executing
    ''' assembly carries no AssemblyTitleAttribute.
    ''' </summary>
    Private Shared Function GetApplicationTitle() As String
        Return If(CType(Attribute.GetCustomAttribute(Assembly.GetExecutingAssembly(), GetType(AssemblyTitleAttribute), False), AssemblyTitleAttribute)?.Title, "Unknown Title")
    End Function

    Private Shared Function GetAssemblyName() As String
        Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Name
    End Function

    Public Shared ReadOnly Property Logger As ILogger
        Get
            ' Locking on every access, not just the first, keeps two threads that arrive together
            ' from each creating a logger; after that, the lock only guards the read.
            SyncLock LockObject
                If _logger Is Nothing Then
                    Dim appTitle As String = GetApplicationTitle()
                    Dim assemblyName As String = GetAssemblyName()
                    ' For example, an assembly named belnetor.OfficeLine.Wawi.MDE gives
                    ' category belnetor and subcategory OfficeLine.Wawi.MDE.
                    Dim parts As String() = assemblyName.Split("."c)
                    If parts.Any() Then
                        Dim category As String = parts(0)
                        Dim subCategory As String = assemblyName.Substring(category.Length + 1)
                        _logger = LogManager.GetLogger(category, subCategory)
                    Else
                        _logger = LogManager.GetLogger(assemblyName, "")
                    End If
                End If

                Return _logger
            End SyncLock
        End Get
    End Property

    Public Shared Sub LogVerbose(message As String, ParamArray args() As Object)
        ' message is a composite format string, so literal braces must be doubled even when no
        ' args are given, or String.Format throws FormatException; the same holds for the other
        ' Log helpers.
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
        ' Writes the message, a line break and the stack trace at Error level, separated by
        ' commas; the exception type and any inner exceptions are not included.
        Logger.Error(String.Format("{0},{1},{2}", ex.Message, Environment.NewLine, ex.StackTrace))
    End Sub

    ''' <summary>
    ''' start is passed through untouched; its unit and meaning are whatever ILogger.LogTime
    ''' expects.
    ''' </summary>
    Public Shared Sub LogTime(measurement As String, start As Long)
        Logger.LogTime(measurement, start)
    End Sub
End Class
