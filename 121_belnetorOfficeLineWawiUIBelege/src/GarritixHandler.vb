' Entry point for GARRITIX callbacks. Entry picks a path by list id and then by list name. Only
' the MDE "after init document" and "after add position" lists run work: each builds a
' PostImporter for the context's client and document and imports header or position properties.
' Importer errors are copied into the MDE document's Errors. Any other list returns True.
' Exceptions are logged and then either stored in an "Errors" parameter or rethrown.
Imports belnetor.OfficeLine.Wawi.MDE
Imports belnetor.OfficeLine.Wawi.UI.Basic
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared.Customizing
Imports Renlarex.OfficeLine.Shared
Imports belnetor.OfficeLine.Wawi.UI.Belege.Helper
Imports TraceLog = belnetor.OfficeLine.Wawi.UI.Belege.Helper.TraceLog

''' <summary>
''' GARRITIX callback. Real work happens only for the MDE header and position build lists, matched by
''' list name. Every other list returns True.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class GarritixHandler
    Implements IGarritixCallback

    Public Function Entry(context As IGarritixContext) As Boolean Implements IGarritixCallback.Entry
        ' The cast runs before the Try, so a context that is not a GarritixContextEngine throws
        ' without reaching the error handling below.
        Dim ctext = CType(context, GarritixContextEngine)

        ' ok starts False, so the trace in Finally shows False whenever an exception left the Try.
        Dim ok = False
        Try
            Select Case context.ListId
                ' The MDE build and MDE header/position lists are accepted with no work.
                Case GarritixDefinitionManager.GarritixListId.MdeBuildAbfBelege,
                     GarritixDefinitionManager.GarritixListId.MdeBuildAbfPos
                    ok = True

                Case GarritixDefinitionManager.GarritixListId._MDE_Belegkopf,
                     GarritixDefinitionManager.GarritixListId._MDE_Positionen
                    ok = True

                Case Else
                    ' Both names are upper-cased before comparing, so the list-name match ignores
                    ' case.
                    Dim listName = context.Listname.ToUpper()
                    If listName = MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBuildAbfAfterInitBeleg).ToUpper() Then
                        ' A context of another type throws InvalidCastException here, and the
                        ' Catch below handles it like any other failure.
                        Dim mdeContext = CType(context, GarritixContextMdeBuildAbf)
                        ok = EntryAfterInitBeleg(mdeContext)

                    ElseIf listName = MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBuildAbfAfterAddPosition).ToUpper() Then
                        Dim mdeContext = CType(context, GarritixContextMdeBuildAbf)
                        ok = EntryAfterAddPosition(mdeContext)

                    Else
                        ok = True
                    End If
            End Select

        Catch ex As Exception
            TraceLog.LogException(ex)
            ' The exception is swallowed only when the parameter bag holds a non-Nothing "Errors"
            ' ApplicationStateInfo; the error is then logged there and Entry returns False. In all
            ' other cases it is rethrown.
            If ctext.ParameterBag.ExistParameter("Errors") Then
                Dim errors = DirectCast(ctext.ParameterBag.ObjectValues("Errors"), ApplicationStateInfo)
                If errors IsNot Nothing Then
                    ToolsErrors.LogError(ex, errors)
                Else
                    Throw
                End If
            Else
                Throw
            End If
        Finally
            Debug.Print($"{My.Application.Info.Title} (GARRITIX-Handler '{context.ListId.ToString()}: {ok.ToString()}')")
        End Try
        Return ok
    End Function

    ''' <summary>
    ''' Initialize failure cancels and returns False without copying errors. Import failure cancels
    ''' and copies the importer's errors. On success, any collected errors are still copied. The
    ''' importer is disposed on each of these paths.
    ''' </summary>
    Private Shared Function EntryAfterInitBeleg(mdeContext As GarritixContextMdeBuildAbf) As Boolean
        If mdeContext.MdeBuildAbfBelege Is Nothing Then Throw New OfficeLineException("MDE-Context ist nicht initialisiert")
        Dim mde = mdeContext.MdeBuildAbfBelege
        Dim importer As New BusinessLogic.PostImporter()

        If Not importer.Initialize(mdeContext.Mandant, mde) Then
            mdeContext.Cancel = True
            importer.Dispose()
            Return False
        End If

        If Not importer.ImportBelegProperties() Then
            mdeContext.Cancel = True
            importer.Errors.CopyTo(mde.Errors)
            importer.Dispose()
            Return False
        End If
        If importer.Errors.Count > 0 Then
            importer.Errors.CopyTo(mde.Errors)
        End If
        importer.Dispose()
        mdeContext = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Unlike the header path, a failed Initialize throws here. A context without Pos returns True
    ''' with no import, while missing MdeBuildAbfBelege or MdePos throws.
    ''' </summary>
    Private Shared Function EntryAfterAddPosition(mdeContext As GarritixContextMdeBuildAbf) As Boolean
        If mdeContext.MdeBuildAbfBelege Is Nothing Then Throw New OfficeLineException("MDE-Context ist nicht initialisiert")
        If mdeContext.MdePos Is Nothing Then Throw New OfficeLineException("MDE-Belegposition ist im MDE-Context nicht initialisiert")
        If mdeContext.Pos Is Nothing Then
            Return True
        End If
        Dim mde = mdeContext.MdeBuildAbfBelege
        Dim importer As New BusinessLogic.PostImporter()

        If Not importer.Initialize(mdeContext.Mandant, mde) Then
            mdeContext.Cancel = True
            importer.Dispose()
            Throw New OfficeLineException("PostImporter initialisieren fehlgeschlagen.")
        End If

        If Not importer.ImportBelegPositionProperties(mdeContext.MdePos, mdeContext.Pos) Then
            mdeContext.Cancel = True
            importer.Errors.CopyTo(mde.Errors)
            importer.Dispose()
            Return False
        End If
        If importer.Errors.Count > 0 Then
            importer.Errors.CopyTo(mde.Errors)
        End If
        importer.Dispose()
        mdeContext = Nothing
        Return True
    End Function

End Class
