' The texts of the traceability basics (Resources.resx).
Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("belnetor.OfficeLine.Wawi.RENROZO.Basic.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ErrPALETTENETTIKETT_PRINTER_NOTDEFINED() As String
            Get
                Return ResourceManager.GetString("ErrPALETTENETTIKETT_PRINTER_NOTDEFINED", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrPALETTENETTIKETT_REPORT_NOTDEFINED() As String
            Get
                Return ResourceManager.GetString("ErrPALETTENETTIKETT_REPORT_NOTDEFINED", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrPALETTENETTIKETT_ANZAHL_NOTDEFINED() As String
            Get
                Return ResourceManager.GetString("ErrPALETTENETTIKETT_ANZAHL_NOTDEFINED", Culture)
            End Get
        End Property

        Friend ReadOnly Property PrintFollowUpProcessStart() As String
            Get
                Return ResourceManager.GetString("PrintFollowUpProcessStart", Culture)
            End Get
        End Property

        Friend ReadOnly Property PrintFollowUpProcessStartCommand() As String
            Get
                Return ResourceManager.GetString("PrintFollowUpProcessStartCommand", Culture)
            End Get
        End Property

        Friend ReadOnly Property PrintFollowUpProcessEndeCommand() As String
            Get
                Return ResourceManager.GetString("PrintFollowUpProcessEndeCommand", Culture)
            End Get
        End Property

        Friend ReadOnly Property PrintFollowUpProcessCritical() As String
            Get
                Return ResourceManager.GetString("PrintFollowUpProcessCritical", Culture)
            End Get
        End Property

        Friend ReadOnly Property PrintFollowUpProcessEnde() As String
            Get
                Return ResourceManager.GetString("PrintFollowUpProcessEnde", Culture)
            End Get
        End Property

    End Module

End Namespace
