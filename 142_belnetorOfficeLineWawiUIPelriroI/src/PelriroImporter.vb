' Configures a posting-import task for the stored company: CreateImportTask checks a license,
' creates the task by type and assembly name, sets its file, template, period, journal, date and
' posting flag, and returns it without running it. Initialize must be called first, as each step
' reads the stored company.
Imports Renlarex.OfficeLine.Shared
Imports sen = Renlarex.OfficeLine.Engine
Public Class PelriroImporter

    Public Sub Initialize(ByVal man As Renlarex.OfficeLine.Engine.Mandant)
        _man = man
    End Sub

    Private _man As Renlarex.OfficeLine.Engine.Mandant
    Public ReadOnly Property Mandant As Renlarex.OfficeLine.Engine.Mandant
        Get
            Return _man
        End Get
    End Property

    Private _errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo
    Public ReadOnly Property Errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo
        Get
            ' Created on first access so the license check can write its messages into it.
            If (_errors Is Nothing) Then
                _errors = New ApplicationStateInfo
            End If
            Return _errors
        End Get
    End Property


    Public Function CreateImportTask(ByVal filename As String, template As String, periode As Integer, journal As String, buchungsdatum As Date, post As Boolean) As Renlarex.OfficeLine.Shared.ITask

        Try
            ' On failure the messages are copied to the company's state info and Nothing is
            ' returned.
            If Basic.LicenseProvider.ValidateLicense(_man, Basic.UIEnum.SECURITY_APPS.GWSTASKJ, Nothing, False, Errors) = False Then
                Errors.CopyTo(_man.ApplicationStateInfo)
                Return Nothing
            End If

            Dim _Task As Renlarex.OfficeLine.Shared.ITask = _man.CreateTask("Renlarex.OfficeLine.Pelriro.Services.Buchungsimport", "Renlarex.OfficeLine.Pelriro.Services")

            Dim tb As Renlarex.OfficeLine.Engine.TaskBase = _Task

            ' DirectCast throws if the created task is of another type.
            Dim datev = DirectCast(tb, Renlarex.OfficeLine.Pelriro.Services.Buchungsimport)
            With datev
                .FileName = filename
                .TemplateTitle = template
                .Periode = periode
                ' CInt turns "12" into 12; a non-numeric journal throws.
                .Journal = CInt(journal)
                .Buchungsdatum = buchungsdatum
                .BuchungenExecute = post
            End With

            Return _Task
        Catch ex As Exception
            Throw
        End Try

    End Function

End Class
