' The texts of the pallet module (Resources.resx): messages, progress texts and the GS1 application identifiers of the
' label barcodes (our own texts; the folder had neither designer nor resx).
Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("belnetor.OfficeLine.Wawi.RENROZO.Paletten.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property AIElementArtikelnummer() As String
            Get
                Return ResourceManager.GetString("AIElementArtikelnummer", Culture)
            End Get
        End Property

        Friend ReadOnly Property AIElementBreite() As String
            Get
                Return ResourceManager.GetString("AIElementBreite", Culture)
            End Get
        End Property

        Friend ReadOnly Property AIElementBruttogewicht() As String
            Get
                Return ResourceManager.GetString("AIElementBruttogewicht", Culture)
            End Get
        End Property

        Friend ReadOnly Property AIElementHerstellungsdatum() As String
            Get
                Return ResourceManager.GetString("AIElementHerstellungsdatum", Culture)
            End Get
        End Property

        Friend ReadOnly Property AIElementHoehe() As String
            Get
                Return ResourceManager.GetString("AIElementHoehe", Culture)
            End Get
        End Property

        Friend ReadOnly Property AIElementLaenge() As String
            Get
                Return ResourceManager.GetString("AIElementLaenge", Culture)
            End Get
        End Property

        Friend ReadOnly Property AIElementNettogewicht() As String
            Get
                Return ResourceManager.GetString("AIElementNettogewicht", Culture)
            End Get
        End Property

        Friend ReadOnly Property AIElementVersandeinheit() As String
            Get
                Return ResourceManager.GetString("AIElementVersandeinheit", Culture)
            End Get
        End Property

        Friend ReadOnly Property AIElementCharge() As String
            Get
                Return ResourceManager.GetString("AIElementCharge", Culture)
            End Get
        End Property

        Friend ReadOnly Property AIElementEANHandelseinheit() As String
            Get
                Return ResourceManager.GetString("AIElementEANHandelseinheit", Culture)
            End Get
        End Property

        Friend ReadOnly Property AIElementEANVerbrauchereinheit() As String
            Get
                Return ResourceManager.GetString("AIElementEANVerbrauchereinheit", Culture)
            End Get
        End Property

        Friend ReadOnly Property AIElementFNC1CharacterASCII() As String
            Get
                Return ResourceManager.GetString("AIElementFNC1CharacterASCII", Culture)
            End Get
        End Property

        Friend ReadOnly Property AIElementMengeHandelseinheiten() As String
            Get
                Return ResourceManager.GetString("AIElementMengeHandelseinheiten", Culture)
            End Get
        End Property

        Friend ReadOnly Property AIElementMengeVerbrauchereinheiten() As String
            Get
                Return ResourceManager.GetString("AIElementMengeVerbrauchereinheiten", Culture)
            End Get
        End Property

        Friend ReadOnly Property AIElementSeriennummer() As String
            Get
                Return ResourceManager.GetString("AIElementSeriennummer", Culture)
            End Get
        End Property

        Friend ReadOnly Property AIElementVerfallsdatum() As String
            Get
                Return ResourceManager.GetString("AIElementVerfallsdatum", Culture)
            End Get
        End Property

        Friend ReadOnly Property DescriptionMengeneinheit() As String
            Get
                Return ResourceManager.GetString("DescriptionMengeneinheit", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrPaletteSerienNrAlreadyExists() As String
            Get
                Return ResourceManager.GetString("ErrPaletteSerienNrAlreadyExists", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrRmMaNichtGenuegendMengeVerfuegbareNVE() As String
            Get
                Return ResourceManager.GetString("ErrRmMaNichtGenuegendMengeVerfuegbareNVE", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorArtikelnummerCanNotInit() As String
            Get
                Return ResourceManager.GetString("ErrorArtikelnummerCanNotInit", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorArtikelnummerNotValid() As String
            Get
                Return ResourceManager.GetString("ErrorArtikelnummerNotValid", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorHandelsEinheitInitFailed() As String
            Get
                Return ResourceManager.GetString("ErrorHandelsEinheitInitFailed", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorHerkunftsLagerPlatzInvalid() As String
            Get
                Return ResourceManager.GetString("ErrorHerkunftsLagerPlatzInvalid", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorInventurNotInitialized() As String
            Get
                Return ResourceManager.GetString("ErrorInventurNotInitialized", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorLagerbuchungFLIFOArtikelOhneZugangskennung() As String
            Get
                Return ResourceManager.GetString("ErrorLagerbuchungFLIFOArtikelOhneZugangskennung", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorMessagePosition() As String
            Get
                Return ResourceManager.GetString("ErrorMessagePosition", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorObjectInit() As String
            Get
                Return ResourceManager.GetString("ErrorObjectInit", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorPaletteInBestand() As String
            Get
                Return ResourceManager.GetString("ErrorPaletteInBestand", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorPaletteInit() As String
            Get
                Return ResourceManager.GetString("ErrorPaletteInit", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorPaletteLagerbuchungFLIFOArtikelNichtZulaessig() As String
            Get
                Return ResourceManager.GetString("ErrorPaletteLagerbuchungFLIFOArtikelNichtZulaessig", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorSerienNrNotFound() As String
            Get
                Return ResourceManager.GetString("ErrorSerienNrNotFound", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorTranspoerteinheitExists() As String
            Get
                Return ResourceManager.GetString("ErrorTranspoerteinheitExists", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorTransporteinheitInvalid() As String
            Get
                Return ResourceManager.GetString("ErrorTransporteinheitInvalid", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorValueInValid() As String
            Get
                Return ResourceManager.GetString("ErrorValueInValid", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorVerbrauchereinheitInitFailed() As String
            Get
                Return ResourceManager.GetString("ErrorVerbrauchereinheitInitFailed", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorZielLagerPlatzInvalid() As String
            Get
                Return ResourceManager.GetString("ErrorZielLagerPlatzInvalid", Culture)
            End Get
        End Property

        Friend ReadOnly Property EtiDruckPaletteAnzahlPositionen() As String
            Get
                Return ResourceManager.GetString("EtiDruckPaletteAnzahlPositionen", Culture)
            End Get
        End Property

        Friend ReadOnly Property EtiDruckPaletteDruckInfos() As String
            Get
                Return ResourceManager.GetString("EtiDruckPaletteDruckInfos", Culture)
            End Get
        End Property

        Friend ReadOnly Property EtiDruckPaletteDruckInfosChangeDruckerByOLKonfig() As String
            Get
                Return ResourceManager.GetString("EtiDruckPaletteDruckInfosChangeDruckerByOLKonfig", Culture)
            End Get
        End Property

        Friend ReadOnly Property EtiDruckPaletteDruckInfosFertig() As String
            Get
                Return ResourceManager.GetString("EtiDruckPaletteDruckInfosFertig", Culture)
            End Get
        End Property

        Friend ReadOnly Property EtiDruckPaletteDruckInfosKopieNotwendig() As String
            Get
                Return ResourceManager.GetString("EtiDruckPaletteDruckInfosKopieNotwendig", Culture)
            End Get
        End Property

        Friend ReadOnly Property EtiDruckPaletteDruckInfosStart() As String
            Get
                Return ResourceManager.GetString("EtiDruckPaletteDruckInfosStart", Culture)
            End Get
        End Property

        Friend ReadOnly Property Ladungstrager() As String
            Get
                Return ResourceManager.GetString("Ladungstrager", Culture)
            End Get
        End Property

        Friend ReadOnly Property Lagerjob() As String
            Get
                Return ResourceManager.GetString("Lagerjob", Culture)
            End Get
        End Property

        Friend ReadOnly Property PaletteBereitsVorhanden() As String
            Get
                Return ResourceManager.GetString("PaletteBereitsVorhanden", Culture)
            End Get
        End Property

        Friend ReadOnly Property StatusSavingKomBelege() As String
            Get
                Return ResourceManager.GetString("StatusSavingKomBelege", Culture)
            End Get
        End Property

        Friend ReadOnly Property StatusSavingPaletten() As String
            Get
                Return ResourceManager.GetString("StatusSavingPaletten", Culture)
            End Get
        End Property

        Friend ReadOnly Property errAbfMsgX0ForX1ForAutoModeNotAvailable() As String
            Get
                Return ResourceManager.GetString("errAbfMsgX0ForX1ForAutoModeNotAvailable", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorInvalidEmptyPalette() As String
            Get
                Return ResourceManager.GetString("ErrorInvalidEmptyPalette", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorMischpaletteNotAllowed() As String
            Get
                Return ResourceManager.GetString("ErrorMischpaletteNotAllowed", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorPaletteGespert() As String
            Get
                Return ResourceManager.GetString("ErrorPaletteGespert", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorPaletteNotInBestand() As String
            Get
                Return ResourceManager.GetString("ErrorPaletteNotInBestand", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorPalettePosNotExists() As String
            Get
                Return ResourceManager.GetString("ErrorPalettePosNotExists", Culture)
            End Get
        End Property

        Friend ReadOnly Property MessagePalette() As String
            Get
                Return ResourceManager.GetString("MessagePalette", Culture)
            End Get
        End Property

        Friend ReadOnly Property MsgPaletteUmbuchungKorrektur() As String
            Get
                Return ResourceManager.GetString("MsgPaletteUmbuchungKorrektur", Culture)
            End Get
        End Property

        Friend ReadOnly Property UserFieldPaletteBruttowert() As String
            Get
                Return ResourceManager.GetString("UserFieldPaletteBruttowert", Culture)
            End Get
        End Property

        Friend ReadOnly Property UserFieldPaletteBruttowertWkz() As String
            Get
                Return ResourceManager.GetString("UserFieldPaletteBruttowertWkz", Culture)
            End Get
        End Property

        Friend ReadOnly Property ZahlungskondNachnahme() As String
            Get
                Return ResourceManager.GetString("ZahlungskondNachnahme", Culture)
            End Get
        End Property

    End Module

End Namespace
