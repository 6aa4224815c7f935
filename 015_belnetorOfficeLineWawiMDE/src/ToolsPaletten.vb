' Forwards pallet, shift and TAN requests to RENROZO assemblies, which ObjectFactory finds by type
' name at run time. Each call except CreatePaletten depends on MdeBasicFunctions.HatRVB; without
' it callers get the input back or 0. Warnungen and Fehler join the descriptions of an
' ApplicationStateInfo's warnings or errors into one string.
Option Strict On
Option Explicit On 
Option Infer Off

Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.Core.Tools
Imports System.Text

Friend Module ToolsPaletten

    Private Const _modulname As String = "basToolsPaletten"
    Public Function CreatePaletten(ByVal man As Mandant, ByVal errors As ApplicationStateInfo) As PalettenCollectionBase

        Dim obj As [Object] = Nothing

        Dim sName As String = "belnetor.OfficeLine.Wawi.RENROZO.Paletten, belnetor.OfficeLine.Wawi.RENROZO.Paletten.PalettenCollection"

        Try
            ' Any failure to create the collection is swallowed, and the caller receives Nothing.
            obj = ObjectFactory.Create(sName, New [Object]() {man, Nothing, errors})
        Catch ex As Exception
            obj = Nothing
        End Try

        Return CType(obj, PalettenCollectionBase)

    End Function

    Public Function FormatVersandeinheit(ByRef man As Mandant, ByVal nve As String) As String
        Try
            FormatVersandeinheit = nve
            Dim s As String = nve
            ' Without RVB the NVE string is returned unchanged; with RVB the reflected formatter's
            ' result replaces it.
            If MdeBasicFunctions.HatRVB Then
                s = ObjectFactory.ExecuteStaticMethod("belnetor.OfficeLine.Wawi.RENROZO.Paletten, belnetor.OfficeLine.Wawi.RENROZO.Paletten.BasicFunctions", "FormatVersandeinheit", New Object() {man, nve}).ToString
            End If
            FormatVersandeinheit = s
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public ReadOnly Property CurrentSchichtID(ByVal man As Mandant) As Integer
        Get
            Try
                Dim nId As Integer = 0
                If MdeBasicFunctions.HatRVB Then
                    Try
                        ' The shift is first read from property 250203900, and any error in that
                        ' read is ignored; a result of 0 falls back to the reflected
                        ' CurrentSchichtID.
                        nId = ConversionHelper.ToInt32(man.PropertyManager.GetValue(250203900, String.Empty))
                    Catch ex As Exception

                    End Try
                End If
                If nId = 0 Then
                    If MdeBasicFunctions.HatRVB Then
                        nId = ConversionHelper.ToInt32(ObjectFactory.ExecuteStaticMethod("belnetor.OfficeLine.Wawi.RENROZO.Basic, belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions", "CurrentSchichtID", New Object() {man}))
                    End If
                End If
                Return nId
            Catch ex As Exception
                Throw
            End Try
        End Get
    End Property

    Public ReadOnly Property GetPalettenTan(ByVal man As Mandant, ByVal key As String, Optional increment As Integer = 1) As Integer
        Get
            Dim Tan As Integer = 0
            Try
                ' Without RVB the TAN is 0; otherwise key and increment go unchanged to the
                ' RENROZO GetPalettenTan.
                If MdeBasicFunctions.HatRVB Then
                    Tan = ConversionHelper.ToInt32(ObjectFactory.ExecuteStaticMethod("belnetor.OfficeLine.Wawi.RENROZO.Basic, belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions", "GetPalettenTan", New Object() {man, key, increment}))
                End If
                Return Tan
            Catch ex As Exception
                Throw
            End Try
        End Get
    End Property

    Public ReadOnly Property GetChargenTan(ByVal man As Mandant, ByVal key As String, Optional increment As Integer = 1) As Integer
        Get
            Dim Tan As Integer = 0
            Try
                ' Same pattern as GetPalettenTan, but calls GetChargenTan; without RVB the result
                ' is 0.
                If MdeBasicFunctions.HatRVB Then
                    Tan = ConversionHelper.ToInt32(ObjectFactory.ExecuteStaticMethod("belnetor.OfficeLine.Wawi.RENROZO.Basic, belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions", "GetChargenTan", New Object() {man, key, increment}))
                End If
                Return Tan
            Catch ex As Exception
                Throw
            End Try
        End Get
    End Property

    Public ReadOnly Property Warnungen(ByVal errors As ApplicationStateInfo, Optional ByVal del As String = vbCrLf) As String
        Get
            Dim sb As New StringBuilder
            For Each item As ApplicationStateInfoItem In errors.Warnings
                ' A delimiter goes only between entries, so "A" and "B" give "A" & vbCrLf & "B",
                ' and a collection without warnings gives an empty string.
                If sb.Length > 0 Then sb.Append(del)
                sb.Append(item.Description)
            Next
            Return sb.ToString
        End Get
    End Property

    Public ReadOnly Property Fehler(ByVal errors As ApplicationStateInfo, Optional ByVal del As String = vbCrLf) As String
        Get
            Dim sb As New StringBuilder
            For Each item As ApplicationStateInfoItem In errors.Errors
                ' Joins the error descriptions the same way Warnungen joins warnings, with no
                ' leading or trailing delimiter.
                If sb.Length > 0 Then sb.Append(del)
                sb.Append(item.Description)
            Next
            Return sb.ToString
        End Get
    End Property


End Module
