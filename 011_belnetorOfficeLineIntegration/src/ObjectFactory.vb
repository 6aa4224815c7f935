Imports System.Reflection

''' <summary>
''' contains static methods for type resolving and object creation
''' </summary>
Public NotInheritable Class ObjectFactory

    Private Sub New()
    End Sub

    ''' <summary>
    ''' create an instance of the named type respecting the passed constructor parameters
    ''' </summary>
    ''' <param name="typeName">a string of the form 'Assemblyname, Namespace.Classname' like 'Renlarex.OfficeLine.Data.Entities.Main, Renlarex.OfficeLine.Data.Main.Mandant'</param>
    ''' <param name="parameters">corresponding constructor parameters of the named type</param>
    ''' <returns>instance of indicated type respecting parameters</returns>
    Public Shared Function Create(ByVal typeName As String, ByVal ParamArray parameters() As Object) As Object
        Dim resolvedType As Type = ResolveType(typeName)
        If resolvedType Is Nothing Then Throw New ArgumentException("Can't load type " & typeName)
        ' Activator picks the constructor whose parameter types match the passed arguments. If no
        ' constructor matches, it throws MissingMethodException.
        Dim result As Object = Activator.CreateInstance(resolvedType, parameters)
        Return result
    End Function

    ''' <summary>
    ''' loads the named assembly and resolves a string of the form 'Assemblyname, Namespace.Classname' like 'Renlarex.OfficeLine.Data.Entities.Main, Renlarex.OfficeLine.Data.Main.Mandant' to a .net system type
    ''' </summary>
    ''' <param name="typeString">a string of the form 'Assemblyname, Namespace.Classname' like 'Renlarex.OfficeLine.Data.Entities.Main, Renlarex.OfficeLine.Data.Main.Mandant'</param>
    Public Shared Function ResolveType(ByVal typeString As String) As Type
        ' The string is split at the first comma only: "MyAsm, My.Ns.Cls" gives assembly "MyAsm"
        ' and type "My.Ns.Cls". Without a comma, Substring throws ArgumentOutOfRangeException.
        Dim commaPosition As Integer = typeString.IndexOf(",")
        Dim assemblyName As String = typeString.Substring(0, commaPosition).Trim
        Dim typeName As String = typeString.Substring(commaPosition + 1).Trim
        Dim assembly As System.Reflection.Assembly = Nothing
        Try
            ' The loader must be able to resolve the assembly by name. A missing file surfaces as
            ' FileNotFoundException, and any other load failure as ArgumentException.
            assembly = System.Reflection.Assembly.Load(assemblyName)
        Catch ex As System.IO.FileNotFoundException
            Throw New System.IO.FileNotFoundException(ex.Message)
        Catch ex As Exception
            Throw New ArgumentException(String.Format("Can't load assembly '{0}' ({1})", assemblyName, ex.Message))
        End Try

        Try
            ' The type name must match exactly, including case, and a missing type raises
            ' TypeLoadException instead of returning Nothing.
            Return assembly.GetType(typeName, True, False)
        Catch ex As System.TypeLoadException
            Throw ex
        Catch ex As Exception
            Throw New ArgumentException(String.Format("GetType failed '{0}' ({1})", typeName, ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' executes a named static method with a respectively count, sequence and type of parameters
    ''' </summary>
    ''' <param name="typeString">a string of the form 'Assemblyname, Namespace.Classname' like 'Renlarex.OfficeLine.Data.Entities.Main, Renlarex.OfficeLine.Data.Main.Mandant'</param>
    ''' <param name="targetMethod">must be a public static method of the given targettype</param>
    ''' <param name="parameters"> a variant list of method parameters</param>
    Public Shared Function ExecuteStaticMethod(ByVal typeString As String, ByVal targetMethod As String, ByVal ParamArray parameters() As Object) As Object

        Try


            Dim resolvedType As Type = ResolveType(typeString)

            ' Only public static methods are found. If the name is overloaded, GetMethod throws
            ' AmbiguousMatchException; the overload taking types selects one instead.
            Dim resultTypeMethod As MethodInfo = resolvedType.GetMethod(targetMethod, BindingFlags.Static Or BindingFlags.Public)
            Return resultTypeMethod.Invoke(Nothing, parameters)

        Catch ex As System.IO.FileNotFoundException
            ' A missing assembly yields Nothing here rather than an exception, unlike a missing
            ' type.
            Debug.Print(ex.Message)
            Return Nothing
        Catch ex As TypeLoadException
            Debug.Print(ex.Message)
            Throw New TypeLoadException(String.Format("GetType failed '{0}' ({1})", "", ex.Message))
        Catch ex As Exception
            Throw ex
        End Try

    End Function


    Public Shared Function ExecuteStaticMethod(ByVal typeString As String, ByVal targetMethod As String, ByVal types() As System.Type, ByVal ParamArray parameters() As Object) As Object

        Try
            Dim resolvedType As Type = ResolveType(typeString)

            ' The overload is chosen by its exact parameter types. Any failure, including a
            ' missing method, is passed on to the caller.
            Dim resultTypeMethod As MethodInfo = resolvedType.GetMethod(targetMethod, types)
            Return resultTypeMethod.Invoke(Nothing, parameters)
        Catch ex As Exception
            Throw
        End Try

    End Function

End Class
