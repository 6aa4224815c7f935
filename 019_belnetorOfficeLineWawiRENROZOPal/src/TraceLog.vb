' Gives the whole process one shared logger, created lazily under a lock and named after the
' executing assembly, plus a helper that writes an exception's message and stack trace as an
' error.
Imports System.Reflection
Imports Renlarex.Core.Logging

Public Class TraceLog
  Private Shared _logger As ILogger
  Private Shared ReadOnly LockObject As New Object()
  Public Shared ReadOnly Property Logger As ILogger
    Get
      SyncLock LockObject
        If _logger Is Nothing Then
          Dim applicationTitle As String = GetApplicationTitle()
          Dim assemblyName As String = GetAssemblyName()

          ' For an assembly "Foo.Bar.Baz", the first name is "Foo" and the second is "Bar.Baz"; a
          ' name without a dot gets an empty second name.
          Dim assemblyParts As String() = assemblyName.Split("."c)
          If assemblyParts.Length > 1 Then
            Dim firstName As String = assemblyParts(0)
            Dim secondName As String = assemblyName.Substring(firstName.Length + 1)

            _logger = LogManager.GetLogger(firstName, secondName)
          Else
            _logger = LogManager.GetLogger(assemblyName, "")
          End If
        End If

        Return _logger
      End SyncLock
    End Get
  End Property

  Public Shared Sub LogException(ex As System.Exception)
    ' Message, newline and stack trace are joined by commas into a single error entry.
    Logger.[Error]($"{ex.Message},{Environment.NewLine},{ex.StackTrace}")
  End Sub

  Private Shared Function GetApplicationTitle() As String
    Return If(DirectCast(Attribute.GetCustomAttribute(Assembly.GetExecutingAssembly(),
      GetType(AssemblyTitleAttribute), False), AssemblyTitleAttribute)?.Title, "Unknown Title")
  End Function

  Private Shared Function GetAssemblyName() As String
    Return Assembly.GetExecutingAssembly().GetName().Name
  End Function
End Class
