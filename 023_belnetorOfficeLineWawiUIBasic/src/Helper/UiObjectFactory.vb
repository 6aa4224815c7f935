' Creates interop wrappers around business objects and unwraps them again, all through late
' binding. The type-name overload maps a known business type name to a wrapper type and assembly.
' The second overload then builds the combined name and passes it with the real object to
' Integration.ObjectFactory.Create. GetRealObjectFromInteropObject goes the other way by calling
' the wrapper's parameterless GetRealObject method through reflection.
Imports System.IO
Imports System.Reflection
Imports Renlarex.OfficeLine.Shared

Namespace Helper
Public Class UiObjectFactory

#Region "Create/Destroy methods for SAGE objects"
    Public Shared Function CreateUiCollectionInteropItem(ByVal typeName As String, realObject As Object) As Object
        Dim interopObject As Object = Nothing
        Dim interopTypeName As String
        Dim interopAssemblyName As String

        Try
            ' Both palette type names share one wrapper; any other name throws
            ' OfficeLineException, so a new business type needs its own case here.
            Select Case typeName
                Case "belnetor.OfficeLine.Integration.Paletten.IPalette", "belnetor.OfficeLine.Wawi.RENROZO.Paletten.Palette"
                    interopTypeName = "belnetor.OfficeLine.Wawi.RVB.Paletten.Interop.abaPalette"
                    interopAssemblyName = "belnetor.OfficeLine.Wawi.RVB.Paletten.Interop"
                Case "belnetor.OfficeLine.Wawi.MDE.MdeBeleg"
                    interopTypeName = "belnetor.OfficeLine.Wawi.MDE.Interop.MdeBeleg"
                    interopAssemblyName = "belnetor.OfficeLine.Wawi.MDE.Interop.MdeBeleg"
                Case Else
                    Throw New OfficeLineException(UIEnum.UI_ERROR_CODES.Err_Default, String.Format("ObjectFactory für Typ '{0}' ist derzeit nicht unterstützt", typeName))
            End Select

            If String.IsNullOrWhiteSpace(interopTypeName) Then
                Return Nothing
            Else
                interopObject = CreateUiCollectionInteropItem(interopTypeName, interopAssemblyName, realObject)
                If (interopObject Is Nothing) Then
                    Throw New OfficeLineException("Interop-Object initialisieren fehlgeschlagen.")
                End If
            End If
            Return interopObject
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Shared Function CreateUiCollectionInteropItem(ByVal targetType As String, ByVal targetAssemblyName As String, ByVal realObject As Object) As Object

        If (String.IsNullOrWhiteSpace(targetType)) Then
            Throw New ArgumentNullException("targetType")
        End If
        If (String.IsNullOrWhiteSpace(targetAssemblyName)) Then
            Throw New ArgumentNullException("targetAssemblyName")
        End If

        Try
            Dim interopObject As Object
            ' The string is the assembly name, a comma and a space, then the type name. Both parts
            ' were checked above as non-blank, with ArgumentNullException thrown otherwise.
            Dim interopTypeName As String = String.Format("{0}, {1}", targetAssemblyName, targetType)

            interopObject = Integration.ObjectFactory.Create(interopTypeName, realObject)
            If (interopObject Is Nothing) Then
                Throw New OfficeLineException("Interop-Object initialisieren fehlgeschlagen.")
            End If

            Return interopObject
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Shared Function GetRealObjectFromInteropObject(ByVal comInteropObject As Object) As Object
        If (comInteropObject Is Nothing) Then
            Return Nothing
        End If

        Try
            ' Type.EmptyTypes selects the GetRealObject overload with no parameters. Because
            ' ExecuteInstanceMethod absorbs failures, a wrapper without that method yields Nothing
            ' rather than an exception.
            Dim result As Object = ExecuteInstanceMethod(comInteropObject, "GetRealObject", Type.EmptyTypes)
            Return result
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Helper functions for executing generic methods"
    ''' <summary>
    ''' Looks the method up on the object's runtime type by name and exact parameter types, then
    ''' invokes it with the given arguments. Any failure returns Nothing: a null obj, no matching
    ''' method, or an exception thrown inside the method. Callers therefore cannot tell a failure
    ''' from a method that itself returned Nothing.
    ''' </summary>
    Public Shared Function ExecuteInstanceMethod(ByVal obj As Object, ByVal targetMethod As String, ByVal types As Type(), ByVal ParamArray parameters As Object()) As Object
        Dim objInfo As Type
        Dim mthInfo As MethodInfo
        Dim funcResult As Object = Nothing

        Try
            objInfo = obj.GetType()
            mthInfo = objInfo.GetMethod(targetMethod, types)
            funcResult = mthInfo.Invoke(obj, parameters)
        Catch
            funcResult = Nothing
        End Try

        Return funcResult
    End Function
#End Region

End Class
End Namespace
