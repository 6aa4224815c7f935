' The texts of the pallet label jobs (Resources.resx): messages and progress texts; LoadResString reads the "str<id>"
' entries (our own texts; the folder had neither designer nor resx).
Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("belnetor.OfficeLine.Wawi.RENROZO.Paletten.Jobs.Resources", GetType(Resources).Assembly)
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

        Friend ReadOnly Property ErrorChargeNichtAngegeben() As String
            Get
                Return ResourceManager.GetString("ErrorChargeNichtAngegeben", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorFaNichtGefunden() As String
            Get
                Return ResourceManager.GetString("ErrorFaNichtGefunden", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorGetDruckJob() As String
            Get
                Return ResourceManager.GetString("ErrorGetDruckJob", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorInitFailed() As String
            Get
                Return ResourceManager.GetString("ErrorInitFailed", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorPaletteApplikatorImportFehlgeschlagen() As String
            Get
                Return ResourceManager.GetString("ErrorPaletteApplikatorImportFehlgeschlagen", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorPaletteBereitsVorhanden() As String
            Get
                Return ResourceManager.GetString("ErrorPaletteBereitsVorhanden", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorVaterNotFound() As String
            Get
                Return ResourceManager.GetString("ErrorVaterNotFound", Culture)
            End Get
        End Property

        Friend ReadOnly Property MessagePalettenCreate() As String
            Get
                Return ResourceManager.GetString("MessagePalettenCreate", Culture)
            End Get
        End Property

        Friend ReadOnly Property StatusPalettenVerarbeiten() As String
            Get
                Return ResourceManager.GetString("StatusPalettenVerarbeiten", Culture)
            End Get
        End Property

        Friend ReadOnly Property VerarbeitungVersandeinheitenExecute() As String
            Get
                Return ResourceManager.GetString("VerarbeitungVersandeinheitenExecute", Culture)
            End Get
        End Property

    End Module

End Namespace
