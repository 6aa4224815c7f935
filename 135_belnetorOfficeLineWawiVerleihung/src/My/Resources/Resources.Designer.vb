' The texts of the rental engine (Resources.resx): LoadResString(id) reads "str" & id; err_FalscheAnzahlPartie is
' filled with the article number.
Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("belnetor.OfficeLine.Wawi.Verleihung.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property err_FalscheAnzahlPartie() As String
            Get
                Return ResourceManager.GetString("err_FalscheAnzahlPartie", Culture)
            End Get
        End Property

    End Module

End Namespace
