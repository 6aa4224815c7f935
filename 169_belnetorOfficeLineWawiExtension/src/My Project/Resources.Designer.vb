' The strongly typed resources of the folder (My.Resources) for My Project/Resources.resx: the texts the code names.
' The folder had the calls but neither the .resx nor this designer file.
Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("belnetor.OfficeLine.Wawi.Extension.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        ''' <summary>Looks up a localized string similar to USER_Spedition.</summary>
        Friend ReadOnly Property USER_Spedition() As String
            Get
                Return ResourceManager.GetString("USER_Spedition", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Schlüssel für Versandart nicht angegeben..</summary>
        Friend ReadOnly Property err_Schluessel_fuer_Versandart_nicht_angegeben() As String
            Get
                Return ResourceManager.GetString("err_Schluessel_fuer_Versandart_nicht_angegeben", resourceCulture)
            End Get
        End Property

    End Module

End Namespace
