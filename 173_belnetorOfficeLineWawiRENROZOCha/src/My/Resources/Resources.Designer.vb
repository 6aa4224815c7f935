' The texts of the RENROZO batches (Resources.resx), which the first commit names and lacks.
Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("belnetor.OfficeLine.Wawi.RENROZO.Chargen.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ChargeKennzeichen() As String
            Get
                Return ResourceManager.GetString("ChargeKennzeichen", Culture)
            End Get
        End Property

        Friend ReadOnly Property ChargennummerFuerArtikelX0Eingeben() As String
            Get
                Return ResourceManager.GetString("ChargennummerFuerArtikelX0Eingeben", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrAbbruchAusCommonMethod() As String
            Get
                Return ResourceManager.GetString("ErrAbbruchAusCommonMethod", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrBeispielFuerChargensonderregelFehlgeschlagen() As String
            Get
                Return ResourceManager.GetString("ErrBeispielFuerChargensonderregelFehlgeschlagen", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrCalcVerfallsdatum() As String
            Get
                Return ResourceManager.GetString("ErrCalcVerfallsdatum", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrCalcVerfallsdatumX0() As String
            Get
                Return ResourceManager.GetString("ErrCalcVerfallsdatumX0", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrCancelByUser() As String
            Get
                Return ResourceManager.GetString("ErrCancelByUser", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrChargeEmpty() As String
            Get
                Return ResourceManager.GetString("ErrChargeEmpty", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrChargeX0Exists() As String
            Get
                Return ResourceManager.GetString("ErrChargeX0Exists", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrCreateChargeFailedX0() As String
            Get
                Return ResourceManager.GetString("ErrCreateChargeFailedX0", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrKeineChargennummerRegel() As String
            Get
                Return ResourceManager.GetString("ErrKeineChargennummerRegel", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrMaxLengthCharge() As String
            Get
                Return ResourceManager.GetString("ErrMaxLengthCharge", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrMhdGroesserHaltbarkeitsdauerMaxMhdX0() As String
            Get
                Return ResourceManager.GetString("ErrMhdGroesserHaltbarkeitsdauerMaxMhdX0", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrSetCharge_X0() As String
            Get
                Return ResourceManager.GetString("ErrSetCharge_X0", Culture)
            End Get
        End Property

        Friend ReadOnly Property NLS_DeleteFailed() As String
            Get
                Return ResourceManager.GetString("NLS_DeleteFailed", Culture)
            End Get
        End Property

        Friend ReadOnly Property NLS_Err_ChargenSonderfreigabeAktiveSperrgruende() As String
            Get
                Return ResourceManager.GetString("NLS_Err_ChargenSonderfreigabeAktiveSperrgruende", Culture)
            End Get
        End Property

        Friend ReadOnly Property NLS_Err_PalListeFreigebenAllePaletten() As String
            Get
                Return ResourceManager.GetString("NLS_Err_PalListeFreigebenAllePaletten", Culture)
            End Get
        End Property

        Friend ReadOnly Property NLS_Err_PalListeSonderfreigabeAendern() As String
            Get
                Return ResourceManager.GetString("NLS_Err_PalListeSonderfreigabeAendern", Culture)
            End Get
        End Property

        Friend ReadOnly Property NLS_Err_PalListeSperrungAendern() As String
            Get
                Return ResourceManager.GetString("NLS_Err_PalListeSperrungAendern", Culture)
            End Get
        End Property

        Friend ReadOnly Property NLS_Err_PalSonderfreigabeAktiveSperrgruende() As String
            Get
                Return ResourceManager.GetString("NLS_Err_PalSonderfreigabeAktiveSperrgruende", Culture)
            End Get
        End Property

        Friend ReadOnly Property NLS_LoadFailed() As String
            Get
                Return ResourceManager.GetString("NLS_LoadFailed", Culture)
            End Get
        End Property

        Friend ReadOnly Property NLS_MaxFieldLength() As String
            Get
                Return ResourceManager.GetString("NLS_MaxFieldLength", Culture)
            End Get
        End Property

        Friend ReadOnly Property saveFailed() As String
            Get
                Return ResourceManager.GetString("saveFailed", Culture)
            End Get
        End Property

        Friend ReadOnly Property str1016() As String
            Get
                Return ResourceManager.GetString("str1016", Culture)
            End Get
        End Property

        Friend ReadOnly Property TraceLogChargenDruckDetails() As String
            Get
                Return ResourceManager.GetString("TraceLogChargenDruckDetails", Culture)
            End Get
        End Property

        Friend ReadOnly Property TraceLogChargenDruckSaveEnde() As String
            Get
                Return ResourceManager.GetString("TraceLogChargenDruckSaveEnde", Culture)
            End Get
        End Property

        Friend ReadOnly Property TraceLogChargenDruckSaveStart() As String
            Get
                Return ResourceManager.GetString("TraceLogChargenDruckSaveStart", Culture)
            End Get
        End Property

    End Module

End Namespace
