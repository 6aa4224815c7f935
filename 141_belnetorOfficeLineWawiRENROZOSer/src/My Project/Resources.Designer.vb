' The strongly typed resources of the folder (My.Resources) for My Project/Resources.resx: the texts the code names
' (str<id> are the texts basNLSConst.LoadResString reads). The folder had the calls but neither the .resx nor this file.
Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("belnetor.OfficeLine.Wawi.RENROZO.Seriennummern.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ErrAbbruchAusCommonMethod() As String
            Get
                Return ResourceManager.GetString("ErrAbbruchAusCommonMethod", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrCreateSeriennummerExample() As String
            Get
                Return ResourceManager.GetString("ErrCreateSeriennummerExample", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrCreateSeriennummerFailedX0() As String
            Get
                Return ResourceManager.GetString("ErrCreateSeriennummerFailedX0", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrKeineSeriennummernnummerRegel() As String
            Get
                Return ResourceManager.GetString("ErrKeineSeriennummernnummerRegel", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrMaxLengthSeriennummer() As String
            Get
                Return ResourceManager.GetString("ErrMaxLengthSeriennummer", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrSeriennummerEmpty() As String
            Get
                Return ResourceManager.GetString("ErrSeriennummerEmpty", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrSeriennummerExist() As String
            Get
                Return ResourceManager.GetString("ErrSeriennummerExist", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrSetSeriennummer_X0() As String
            Get
                Return ResourceManager.GetString("ErrSetSeriennummer_X0", Culture)
            End Get
        End Property

        Friend ReadOnly Property NLS_Err_SeriennummernSonderfreigabeAktiveSperrgruende() As String
            Get
                Return ResourceManager.GetString("NLS_Err_SeriennummernSonderfreigabeAktiveSperrgruende", Culture)
            End Get
        End Property

        Friend ReadOnly Property SeriennummerKennzeichen() As String
            Get
                Return ResourceManager.GetString("SeriennummerKennzeichen", Culture)
            End Get
        End Property

        Friend ReadOnly Property TraceLogSeriennummerDruckDetails() As String
            Get
                Return ResourceManager.GetString("TraceLogSeriennummerDruckDetails", Culture)
            End Get
        End Property

        Friend ReadOnly Property TraceLogSeriennummerDruckSaveEnde() As String
            Get
                Return ResourceManager.GetString("TraceLogSeriennummerDruckSaveEnde", Culture)
            End Get
        End Property

        Friend ReadOnly Property TraceLogSeriennummerDruckSaveStart() As String
            Get
                Return ResourceManager.GetString("TraceLogSeriennummerDruckSaveStart", Culture)
            End Get
        End Property

    End Module

End Namespace
