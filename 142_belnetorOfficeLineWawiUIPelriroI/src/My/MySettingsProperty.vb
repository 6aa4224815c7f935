' The My.Settings property of the settings class in MySettings.Designer.vb (the part of the generated file that the
' first commit lacks).
Option Strict On
Option Explicit On

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.belnetor.OfficeLine.Wawi.UI.PelriroImport.My.MySettings
            Get
                Return Global.belnetor.OfficeLine.Wawi.UI.PelriroImport.My.MySettings.Default
            End Get
        End Property

    End Module

End Namespace
