' The strongly typed resources of the folder (My.Resources) for My/Resources.resx: the texts the code names.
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
                    resourceMan = New Global.System.Resources.ResourceManager("belnetor.OfficeLine.Wawi.RENROZO.Print.Resources", GetType(Resources).Assembly)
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

        Friend ReadOnly Property CaptionLTAuto() As String
            Get
                Return ResourceManager.GetString("CaptionLTAuto", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CaptionLTLief() As String
            Get
                Return ResourceManager.GetString("CaptionLTLief", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CaptionLTRueck() As String
            Get
                Return ResourceManager.GetString("CaptionLTRueck", resourceCulture)
            End Get
        End Property

    End Module

End Namespace
