' Creates and initializes the build engine whose type is named by the command configured for the
' document's type.
Imports Renlarex.OfficeLine.Engine

Public Class MdeBuildEngineFactory
    Public Shared Function CreateBuildEngine( _
                            ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
                            ByVal belegjahr As Short, _
                            ByVal mdeBeleg As MdeBeleg, _
                            ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo, _
                            ByVal autoVerarbeiten As Boolean) As IMdeBuildEngine
        Try
            Dim def As String = MdeBelegarten.MdeBelegArt(man, mdeBeleg.MdeBelegKennzeichen).Command
            ' The "type" parameter of that command names the class, which is created with no
            ' constructor arguments.
            Dim buildEnigne As IMdeBuildEngine = belnetor.OfficeLine.Integration.ObjectFactory.Create(Renlarex.Core.Tools.Expression.GetParameter(def, "type"), New Object() {})

            buildEnigne.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten)
            Return buildEnigne
        Catch ex As Exception
            ' Rethrows unchanged, keeping the original stack trace.
            Throw
        End Try
    End Function
End Class
