Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Public Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("belnetor.OfficeLine.Wawi.MDE.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die  abaPalettenverwaltung  ähnelt.
        '''</summary>
        Public ReadOnly Property abaPalettenverwaltung() As String
            Get
                Return ResourceManager.GetString("abaPalettenverwaltung", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die workingDataSource.GetString(&quot;appSetting_Freigab&quot; &amp; _
        '''&quot;eProtokoll_Dateiname&quot;) ähnelt.
        '''</summary>
        Public ReadOnly Property appSetting_FreigabeProtokoll_Dateiname() As String
            Get
                Return ResourceManager.GetString("appSetting_FreigabeProtokoll_Dateiname", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die workingDataSource.GetBoolean(&quot;appSetting_Freigabe&quot; &amp; _
        '''&quot;Protokoll_Ein&quot;) ähnelt.
        '''</summary>
        Public ReadOnly Property appSetting_FreigabeProtokoll_Ein() As String
            Get
                Return ResourceManager.GetString("appSetting_FreigabeProtokoll_Ein", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die workingDataSource.GetString(&quot;appSetting_Freigab&quot; &amp; _
        '''&quot;eProtokoll_Speicherort&quot;) ähnelt.
        '''</summary>
        Public ReadOnly Property appSetting_FreigabeProtokoll_Speicherort() As String
            Get
                Return ResourceManager.GetString("appSetting_FreigabeProtokoll_Speicherort", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Ersatzartikel  ähnelt.
        '''</summary>
        Public ReadOnly Property AustauschArtikelText() As String
            Get
                Return ResourceManager.GetString("AustauschArtikelText", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Belegfreigabe abgebrochen ähnelt.
        '''</summary>
        Public ReadOnly Property BelegfreigabeAbgebrochen() As String
            Get
                Return ResourceManager.GetString("BelegfreigabeAbgebrochen", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Standarddrucker des Benutzers ähnelt.
        '''</summary>
        Public ReadOnly Property BezeichnungStandarddrucker() As String
            Get
                Return ResourceManager.GetString("BezeichnungStandarddrucker", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die MP01 ähnelt.
        '''</summary>
        Public ReadOnly Property DefaultMischPaletteKurz() As String
            Get
                Return ResourceManager.GetString("DefaultMischPaletteKurz", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Mischpalette01 ähnelt.
        '''</summary>
        Public ReadOnly Property DefaultMischPaletteLang() As String
            Get
                Return ResourceManager.GetString("DefaultMischPaletteLang", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Palette  ähnelt.
        '''</summary>
        Public ReadOnly Property DefaultPaletteKurz() As String
            Get
                Return ResourceManager.GetString("DefaultPaletteKurz", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Palette001  ähnelt.
        '''</summary>
        Public ReadOnly Property DefaultPaletteLang() As String
            Get
                Return ResourceManager.GetString("DefaultPaletteLang", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die PAL ähnelt.
        '''</summary>
        Public ReadOnly Property DefaultPalettenKurz() As String
            Get
                Return ResourceManager.GetString("DefaultPalettenKurz", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Palette001 ähnelt.
        '''</summary>
        Public ReadOnly Property DefaultPalettenLang() As String
            Get
                Return ResourceManager.GetString("DefaultPalettenLang", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Der Wert in &quot;{0}&quot; ist nicht zulässig  ähnelt.
        '''</summary>
        Public ReadOnly Property DerWertInX0IstNichtZulaessig() As String
            Get
                Return ResourceManager.GetString("DerWertInX0IstNichtZulaessig", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Der Wert &quot;{0}&quot; in &quot;{1}&quot; ist nicht zulässig.  ähnelt.
        '''</summary>
        Public ReadOnly Property DerWertX0InX1IstNichtZulaessig() As String
            Get
                Return ResourceManager.GetString("DerWertX0InX1IstNichtZulaessig", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Diverse ähnelt.
        '''</summary>
        Public ReadOnly Property Diverse() As String
            Get
                Return ResourceManager.GetString("Diverse", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Geloeschte Fertigungsauftraege ähnelt.
        '''</summary>
        Public ReadOnly Property DruckFieldBerichtMisch() As String
            Get
                Return ResourceManager.GetString("DruckFieldBerichtMisch", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Verarbeitung erfuellter PPS-Prod.-Buchungen ähnelt.
        '''</summary>
        Public ReadOnly Property DruckFieldBerichtPps() As String
            Get
                Return ResourceManager.GetString("DruckFieldBerichtPps", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Verarbeitung erfuellter Fertigungsauftraege ähnelt.
        '''</summary>
        Public ReadOnly Property DruckFieldBerichtSortenrein() As String
            Get
                Return ResourceManager.GetString("DruckFieldBerichtSortenrein", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Geloeschte erfuellte Fertigungsauftraege ähnelt.
        '''</summary>
        Public ReadOnly Property DruckFieldBerichtVater() As String
            Get
                Return ResourceManager.GetString("DruckFieldBerichtVater", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Druckername ähnelt.
        '''</summary>
        Public ReadOnly Property DruckFieldDruckerMisch() As String
            Get
                Return ResourceManager.GetString("DruckFieldDruckerMisch", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Druckername ähnelt.
        '''</summary>
        Public ReadOnly Property DruckFieldDruckerPps() As String
            Get
                Return ResourceManager.GetString("DruckFieldDruckerPps", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Druckername ähnelt.
        '''</summary>
        Public ReadOnly Property DruckFieldDruckerSortenrein() As String
            Get
                Return ResourceManager.GetString("DruckFieldDruckerSortenrein", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Druckername ähnelt.
        '''</summary>
        Public ReadOnly Property DruckFieldDruckerVater() As String
            Get
                Return ResourceManager.GetString("DruckFieldDruckerVater", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Erfuellter Vorgang geoeffnet ähnelt.
        '''</summary>
        Public ReadOnly Property ErfuellterVorgangGeoeffnet() As String
            Get
                Return ResourceManager.GetString("ErfuellterVorgangGeoeffnet", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fertigungsauftragsnummer ist nicht angegeben.  ähnelt.
        '''</summary>
        Public ReadOnly Property err_Fertigungsauftrag_nicht_angegeben() As String
            Get
                Return ResourceManager.GetString("err_Fertigungsauftrag_nicht_angegeben", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Für den Fertigungsauftrag &quot;{0}&quot; gibt es keine Fremdfertigungsbestellungen  ähnelt.
        '''</summary>
        Public ReadOnly Property Err_FuerDenFertigungsauftrag_X0_GibtEsKeineFremdfertigungsbestellungen() As String
            Get
                Return ResourceManager.GetString("Err_FuerDenFertigungsauftrag_X0_GibtEsKeineFremdfertigungsbestellungen", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Für den Fertigungsauftrag &quot;{0}&quot; ist kein aktives Beistellteil vorhanden  ähnelt.
        '''</summary>
        Public ReadOnly Property Err_FuerDenFertigungsauftrag_X0_IstKeinAktivesBeistellteilVorhanden() As String
            Get
                Return ResourceManager.GetString("Err_FuerDenFertigungsauftrag_X0_IstKeinAktivesBeistellteilVorhanden", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Es wurde keinen Materialpositionen eingef&apos;fügt, da der Stücklistenmodus keine Stücklisten zuläßt  ähnelt.
        '''</summary>
        Public ReadOnly Property Err_keine_Materialpositionen_eingefuegt__da_der_Stuecklistenmodus_keine_Stuecklisten_zulaesst() As String
            Get
                Return ResourceManager.GetString("Err_keine_Materialpositionen_eingefuegt__da_der_Stuecklistenmodus_keine_Stuecklisten_z" &
                         "ulaesst", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Belegart wurde nicht angegeben.  ähnelt.
        '''</summary>
        Public ReadOnly Property err_MDE_Belegart_nicht_angegeben() As String
            Get
                Return ResourceManager.GetString("err_MDE_Belegart_nicht_angegeben", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Colli kann nur in der Belegposition erfasst werden.  ähnelt.
        '''</summary>
        Public ReadOnly Property errAddColli() As String
            Get
                Return ResourceManager.GetString("errAddColli", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Eine Palette kann nur in der Belegargumentenliste erfasst werden.  ähnelt.
        '''</summary>
        Public ReadOnly Property errAddPalette() As String
            Get
                Return ResourceManager.GetString("errAddPalette", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Die Erfassung mehreren Paletten ist in dieser Belegposition nicht zulässig.  ähnelt.
        '''</summary>
        Public ReadOnly Property errAddPaletteMultiVorbidden() As String
            Get
                Return ResourceManager.GetString("errAddPaletteMultiVorbidden", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Ein Stueck kann nur in einem parent container erfasst werden.  ähnelt.
        '''</summary>
        Public ReadOnly Property errAddStueck() As String
            Get
                Return ResourceManager.GetString("errAddStueck", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Neues Stueck erzeugen ist nur ohne geöffneten parent container möglich.  ähnelt.
        '''</summary>
        Public ReadOnly Property errAddStueck_NoParent() As String
            Get
                Return ResourceManager.GetString("errAddStueck_NoParent", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Die Auslagerungsmethode ist ungueltig.  ähnelt.
        '''</summary>
        Public ReadOnly Property ErrAuslagerungsmethode() As String
            Get
                Return ResourceManager.GetString("ErrAuslagerungsmethode", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Der Beleg ist bereits freigegeben.  ähnelt.
        '''</summary>
        Public ReadOnly Property errBelegBereitsFreigegeben() As String
            Get
                Return ResourceManager.GetString("errBelegBereitsFreigegeben", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die  Der Beleg wurde bereits abgeschlossen.  ähnelt.
        '''</summary>
        Public ReadOnly Property ErrBelegBereitsVerarbeitet() As String
            Get
                Return ResourceManager.GetString("ErrBelegBereitsVerarbeitet", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Der Beleg darf nicht mehr verändert werden.  ähnelt.
        '''</summary>
        Public ReadOnly Property errBelegDarfNichtMehrVeraendertWerden() As String
            Get
                Return ResourceManager.GetString("errBelegDarfNichtMehrVeraendertWerden", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Das Belegdatum {0} ist außerhalb des Geschäftsjahrbereiches {1}.  ähnelt.
        '''</summary>
        Public ReadOnly Property errBelegdatumX0AusserhalbGeschaeftsjahrX1() As String
            Get
                Return ResourceManager.GetString("errBelegdatumX0AusserhalbGeschaeftsjahrX1", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Empfängeradressnummer fehlt.  ähnelt.
        '''</summary>
        Public ReadOnly Property errBelegEmpfaengerFehlt() As String
            Get
                Return ResourceManager.GetString("errBelegEmpfaengerFehlt", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler beim Freigeben des Belegs: {0}  ähnelt.
        '''</summary>
        Public ReadOnly Property errBelegFreigabeFailedX0() As String
            Get
                Return ResourceManager.GetString("errBelegFreigabeFailedX0", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Der Belegkopf wurde bei der letzten Bearbeitung durch einen anderen Benutzer gesperrt.  ähnelt.
        '''</summary>
        Public ReadOnly Property ErrBelegGespert() As String
            Get
                Return ResourceManager.GetString("ErrBelegGespert", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Das Belegkennzeichen ist für den Beleg nicht angegeben.  ähnelt.
        '''</summary>
        Public ReadOnly Property errBelegKennzeichenFehlt() As String
            Get
                Return ResourceManager.GetString("errBelegKennzeichenFehlt", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Der Beleg konnte nicht geladen werden.  ähnelt.
        '''</summary>
        Public ReadOnly Property errBelegLoadFailed() As String
            Get
                Return ResourceManager.GetString("errBelegLoadFailed", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Die Position ist bereits freigegeben.  ähnelt.
        '''</summary>
        Public ReadOnly Property errBelegPosBereitsFreigegeben() As String
            Get
                Return ResourceManager.GetString("errBelegPosBereitsFreigegeben", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Diese Position kann in der Beleg MDE nicht freigegeben werden  ähnelt.
        '''</summary>
        Public ReadOnly Property errBelegpositionFreigebenFailed() As String
            Get
                Return ResourceManager.GetString("errBelegpositionFreigebenFailed", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Beleg wurde noch nicht ermittelt  ähnelt.
        '''</summary>
        Public ReadOnly Property errBelegtransformFailedX0() As String
            Get
                Return ResourceManager.GetString("errBelegtransformFailedX0", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die  Beleg {0} ist bereits freigegeben.  ähnelt.
        '''</summary>
        Public ReadOnly Property errBelegX0BereitsFreigegeben() As String
            Get
                Return ResourceManager.GetString("errBelegX0BereitsFreigegeben", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Aufruf der Methode X0 fehlgeschlagen.  ähnelt.
        '''</summary>
        Public ReadOnly Property ErrCallMethodFailed() As String
            Get
                Return ResourceManager.GetString("ErrCallMethodFailed", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler beim Prüfen der Gerätelizenz.  ähnelt.
        '''</summary>
        Public ReadOnly Property errCheckDeviceLicenseFailed() As String
            Get
                Return ResourceManager.GetString("errCheckDeviceLicenseFailed", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler beim Prüfen der ApplicationProvider license X0  ähnelt.
        '''</summary>
        Public ReadOnly Property errCheckLicenseFailed() As String
            Get
                Return ResourceManager.GetString("errCheckLicenseFailed", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler beim Prüfen der ApplicationProvider license {0}  ähnelt.
        '''</summary>
        Public ReadOnly Property errCheckLicenseFailedX1() As String
            Get
                Return ResourceManager.GetString("errCheckLicenseFailedX1", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Ein EK-Beleg kann keine Debitoren aufnehmen.  ähnelt.
        '''</summary>
        Public ReadOnly Property errDebitorInEkBeleg() As String
            Get
                Return ResourceManager.GetString("errDebitorInEkBeleg", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Der Beleg wurde bereits im Rechnungswesen in Periode {0} verbucht  ähnelt.
        '''</summary>
        Public ReadOnly Property ErrDerBelegWurdeBereitsImRechnungswesenInPeriodeX0Verbucht() As String
            Get
                Return ResourceManager.GetString("ErrDerBelegWurdeBereitsImRechnungswesenInPeriodeX0Verbucht", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Der Beleg wurde bereits im Rechnungswesen in Periode {0} verbucht.
        '''Belegperiode ist gesperrt  ähnelt.
        '''</summary>
        Public ReadOnly Property ErrDerBelegWurdeBereitsImRechnungswesenInPeriodeX0VerbuchtBelegPeriodeX1Gesperrt() As String
            Get
                Return ResourceManager.GetString("ErrDerBelegWurdeBereitsImRechnungswesenInPeriodeX0VerbuchtBelegPeriodeX1Gesperrt", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Der ausgewählte Druckprozess existiert nicht mehr.  ähnelt.
        '''</summary>
        Public ReadOnly Property ErrDruckprozessNotExists() As String
            Get
                Return ResourceManager.GetString("ErrDruckprozessNotExists", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Der Druckprozess kann nicht automatisch verarbeitet werden.  ähnelt.
        '''</summary>
        Public ReadOnly Property ErrDruckprozessNotForAutoverarbeiten() As String
            Get
                Return ResourceManager.GetString("ErrDruckprozessNotForAutoverarbeiten", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Die aktuellen Druckprozessnummer kann nicht automatisch verarbeitet werden.  ähnelt.
        '''</summary>
        Public ReadOnly Property ErrDruckprozessNotForAutoverarbeitenAll() As String
            Get
                Return ResourceManager.GetString("ErrDruckprozessNotForAutoverarbeitenAll", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Die Einlagerungsmethode ist ungueltig.  ähnelt.
        '''</summary>
        Public ReadOnly Property ErrEinlagerungsmethode() As String
            Get
                Return ResourceManager.GetString("ErrEinlagerungsmethode", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Es ist bereits ein Vorgang für die gleiche Adresse geöffnet.  ähnelt.
        '''</summary>
        Public ReadOnly Property errEmpfaengerAndVorgangExist() As String
            Get
                Return ResourceManager.GetString("errEmpfaengerAndVorgangExist", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Adresse {0} wurde nicht gefunden.  ähnelt.
        '''</summary>
        Public ReadOnly Property errEmpfaengerNotFound() As String
            Get
                Return ResourceManager.GetString("errEmpfaengerNotFound", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler beim Holen des Hauptartikel für Ersatzartikel  ähnelt.
        '''</summary>
        Public ReadOnly Property ErrFailed2RetrieveMainArtikel4ErsatzArtikel() As String
            Get
                Return ResourceManager.GetString("ErrFailed2RetrieveMainArtikel4ErsatzArtikel", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Die Fertigungsauftragsnummer ist leider ungültig.  ähnelt.
        '''</summary>
        Public ReadOnly Property errFAUngueltig() As String
            Get
                Return ResourceManager.GetString("errFAUngueltig", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die  Fehler beim Freigeben von Vorgaengen zum Beleg {0}: {1}  ähnelt.
        '''</summary>
        Public ReadOnly Property errFreigabeForBelegX0FailedX1() As String
            Get
                Return ResourceManager.GetString("errFreigabeForBelegX0FailedX1", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Auswahl beinhaltet {0} Belege. Sie können aber nur {1} Farben verarbeiten.  ähnelt.
        '''</summary>
        Public ReadOnly Property errFreigabeX0BelegeNurX1Farben() As String
            Get
                Return ResourceManager.GetString("errFreigabeX0BelegeNurX1Farben", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler beim Initialisieren des Standardbelegs.  ähnelt.
        '''</summary>
        Public ReadOnly Property ErrInitAbfBelegFailed() As String
            Get
                Return ResourceManager.GetString("ErrInitAbfBelegFailed", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler beim Initialisieren der Ressourcenliste fuer die Stlp {0}.  ähnelt.
        '''</summary>
        Public ReadOnly Property errInitRessourcenlisteArtikelX0Failed() As String
            Get
                Return ResourceManager.GetString("errInitRessourcenlisteArtikelX0Failed", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Die Funktion ist veraltet.  ähnelt.
        '''</summary>
        Public ReadOnly Property errInvalidFunctionForBelegart() As String
            Get
                Return ResourceManager.GetString("errInvalidFunctionForBelegart", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Ungültiger Rückmeldungstyp.  ähnelt.
        '''</summary>
        Public ReadOnly Property errInvalidRueckmeldungstyp() As String
            Get
                Return ResourceManager.GetString("errInvalidRueckmeldungstyp", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die  Diese Zählliste gehört nicht zur Bereich  ähnelt.
        '''</summary>
        Public ReadOnly Property errInventurInvalidZaehllisteId() As String
            Get
                Return ResourceManager.GetString("errInventurInvalidZaehllisteId", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Der Lagerplatz ist bereits für den Artikel definiert und kann nicht noch einmal erfasst werden.
        '''</summary>
        Public ReadOnly Property errInventurMultidefinitionArtikelLagerplatz() As String
            Get
                Return ResourceManager.GetString("errInventurMultidefinitionArtikelLagerplatz", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Kombination Lagerplatz / Artikel ist bereits in einer anderen Zählliste erfasst worden.
        '''Die Inventur kann nur einmal erfasst werden.  ähnelt.
        '''</summary>
        Public ReadOnly Property errInventurMultidefinitionArtikelLagerplatzAndereZaehlliste() As String
            Get
                Return ResourceManager.GetString("errInventurMultidefinitionArtikelLagerplatzAndereZaehlliste", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Die Inventur wurde bereits korrekt für diesen Artikel, Lagerplatz und Zählliste erfasst.  ähnelt.
        '''</summary>
        Public ReadOnly Property errInventurMultidefinitionArtikelLagerplatzZaehlliste() As String
            Get
                Return ResourceManager.GetString("errInventurMultidefinitionArtikelLagerplatzZaehlliste", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Die Bestand ist mit Seriennummern geführt. Es ist keine Inventur der Gesamtmenge möglich.  ähnelt.
        '''</summary>
        Public ReadOnly Property errInventurSerienNrVorhanden() As String
            Get
                Return ResourceManager.GetString("errInventurSerienNrVorhanden", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Die Versandeinheit ist bereits in einer anderen aktuellen Zählliste vorhanden.  ähnelt.
        '''</summary>
        Public ReadOnly Property ErrInventurVersandeinheitInAndererZaehlliste() As String
            Get
                Return ResourceManager.GetString("ErrInventurVersandeinheitInAndererZaehlliste", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Keine Positionen zur Freigabe.  ähnelt.
        '''</summary>
        Public ReadOnly Property errKeineFreizugebenenPositionen() As String
            Get
                Return ResourceManager.GetString("errKeineFreizugebenenPositionen", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Ein VK-Beleg kann keine Kreditoren aufnehmen.  ähnelt.
        '''</summary>
        Public ReadOnly Property errKreditorInVkBeleg() As String
            Get
                Return ResourceManager.GetString("errKreditorInVkBeleg", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die  Der Kunde {0} hat eine Kreditlimitsperre.  ähnelt.
        '''</summary>
        Public ReadOnly Property errKundeX0Kreditlimit() As String
            Get
                Return ResourceManager.GetString("errKundeX0Kreditlimit", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die  Der Kunde {0} hat eine Liefersperre.  ähnelt.
        '''</summary>
        Public ReadOnly Property errKundeX0Liefersperre() As String
            Get
                Return ResourceManager.GetString("errKundeX0Liefersperre", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Die Lagerplatzzuordnung in Position {0} ist ungültig.
        '''Bitte prüfen sie der festgelegten Lagerplatz und den Verantwortungsbereich des Lagerplatzes  ähnelt.
        '''</summary>
        Public ReadOnly Property errLagerplatzzuordnungPosX0Invalid() As String
            Get
                Return ResourceManager.GetString("errLagerplatzzuordnungPosX0Invalid", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Sie verwenden Light-Version, die sich nicht aus einer lizensierten MDE-Vollversion registriert hat.  ähnelt.
        '''</summary>
        Public ReadOnly Property errLightversionDontSupportsMergeReplication() As String
            Get
                Return ResourceManager.GetString("errLightversionDontSupportsMergeReplication", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler beim Laden des EK-Belegs.  ähnelt.
        '''</summary>
        Public ReadOnly Property ErrLoadEkBeleg() As String
            Get
                Return ResourceManager.GetString("ErrLoadEkBeleg", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler beim Laden des Fertigungsauftrags.  ähnelt.
        '''</summary>
        Public ReadOnly Property ErrLoadFa() As String
            Get
                Return ResourceManager.GetString("ErrLoadFa", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler beim Laden des Fertigungsauftrags: {0}  ähnelt.
        '''</summary>
        Public ReadOnly Property errLoadFaFailed() As String
            Get
                Return ResourceManager.GetString("errLoadFaFailed", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler beim Laden des MDE Belegs.  ähnelt.
        '''</summary>
        Public ReadOnly Property ErrLoadMdeBeleg() As String
            Get
                Return ResourceManager.GetString("ErrLoadMdeBeleg", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler beim Laden der Belegeigenschaften.  ähnelt.
        '''</summary>
        Public ReadOnly Property ErrLoadMdeBelegEigenschaften() As String
            Get
                Return ResourceManager.GetString("ErrLoadMdeBelegEigenschaften", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler beim laden der Ladungstraeger.  ähnelt.
        '''</summary>
        Public ReadOnly Property errLoadMdeLadungstraeger() As String
            Get
                Return ResourceManager.GetString("errLoadMdeLadungstraeger", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler beim Laden der Positionseigenschaften.  ähnelt.
        '''</summary>
        Public ReadOnly Property ErrLoadMdePosEigenschaften() As String
            Get
                Return ResourceManager.GetString("ErrLoadMdePosEigenschaften", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler beim laden der Positionsreferenzen.  ähnelt.
        '''</summary>
        Public ReadOnly Property errLoadMdePosRef() As String
            Get
                Return ResourceManager.GetString("errLoadMdePosRef", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler beim Laden des Verkaufsbelegs.  ähnelt.
        '''</summary>
        Public ReadOnly Property ErrLoadVkBeleg() As String
            Get
                Return ResourceManager.GetString("ErrLoadVkBeleg", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler beim Initialisieren der Belegart. Fehlermeldung: {0}  ähnelt.
        '''</summary>
        Public ReadOnly Property errMdeBelegartInitialisierenFehlgeschlagenX0() As String
            Get
                Return ResourceManager.GetString("errMdeBelegartInitialisierenFehlgeschlagenX0", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Ungueltige Belegart eingestellt.  ähnelt.
        '''</summary>
        Public ReadOnly Property errMdeBelegartNotValid() As String
            Get
                Return ResourceManager.GetString("errMdeBelegartNotValid", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler beim Belegkennzeichen.  ähnelt.
        '''</summary>
        Public ReadOnly Property errMdeBelegKennzeichenFehlt() As String
            Get
                Return ResourceManager.GetString("errMdeBelegKennzeichenFehlt", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Der MDE-Beleg wurde nicht gefunden.  ähnelt.
        '''</summary>
        Public ReadOnly Property ErrMdeBelegNotFound() As String
            Get
                Return ResourceManager.GetString("ErrMdeBelegNotFound", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Es ist kein Sammellieferant für die Versandart {0} festgelegt.  ähnelt.
        '''</summary>
        Public ReadOnly Property errMdeLieferantFuerVersandartX0Notdefined() As String
            Get
                Return ResourceManager.GetString("errMdeLieferantFuerVersandartX0Notdefined", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Es ist kein Sammelkunde festgelegt.  ähnelt.
        '''</summary>
        Public ReadOnly Property errMdeSammelkundeNotdefined() As String
            Get
                Return ResourceManager.GetString("errMdeSammelkundeNotdefined", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Es ist kein Sammellieferant festgelegt.  ähnelt.
        '''</summary>
        Public ReadOnly Property errMdeSammellieferantNotdefined() As String
            Get
                Return ResourceManager.GetString("errMdeSammellieferantNotdefined", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Die Menge für die Stücklistenartikel {0} ist ungültig.  ähnelt.
        '''</summary>
        Public ReadOnly Property errMengeFuerStuecklistenartikelX0Ungueltig() As String
            Get
                Return ResourceManager.GetString("errMengeFuerStuecklistenartikelX0Ungueltig", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Der Mengenfaktor für die Stücklistenartikel {0} ist ungültig.  ähnelt.
        '''</summary>
        Public ReadOnly Property errMengenfaktorFuerStuecklistenartikelX0Ungueltig() As String
            Get
                Return ResourceManager.GetString("errMengenfaktorFuerStuecklistenartikelX0Ungueltig", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Es ist nicht der richtige Beleg zur Farbe vorhanden.  ähnelt.
        '''</summary>
        Public ReadOnly Property errNoBelegForFreigabe() As String
            Get
                Return ResourceManager.GetString("errNoBelegForFreigabe", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Abgebrochen durch den Benutzer.  ähnelt.
        '''</summary>
        Public ReadOnly Property ErrorCanceledByUser() As String
            Get
                Return ResourceManager.GetString("ErrorCanceledByUser", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Die Palette {0} ist bereits für diesen Beleg erfasst worden.  ähnelt.
        '''</summary>
        Public ReadOnly Property ErrPaletteContainsMoreOrEqual() As String
            Get
                Return ResourceManager.GetString("ErrPaletteContainsMoreOrEqual", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Die Palette {0} ist nicht im Bestand.  ähnelt.
        '''</summary>
        Public ReadOnly Property ErrPaletteInBestand() As String
            Get
                Return ResourceManager.GetString("ErrPaletteInBestand", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Position {0}, Menge gebucht: {1}, einbuchbare Menge: {2}  ähnelt.
        '''</summary>
        Public ReadOnly Property errPosMeldung() As String
            Get
                Return ResourceManager.GetString("errPosMeldung", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Ein Fertigungsauftrag kann nicht mit der Produktion UND einer Ressourcenliste auftreten.  ähnelt.
        '''</summary>
        Public ReadOnly Property errPpsRessAndProdStuecklisteVorbidden() As String
            Get
                Return ResourceManager.GetString("errPpsRessAndProdStuecklisteVorbidden", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Das Referenzbelegkennzeichen fehlt.  ähnelt.
        '''</summary>
        Public ReadOnly Property errReferenzbelegFehlt() As String
            Get
                Return ResourceManager.GetString("errReferenzbelegFehlt", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler beim laden der Ladungstraeger.  ähnelt.
        '''</summary>
        Public ReadOnly Property errSaveMdeLadungstraeger() As String
            Get
                Return ResourceManager.GetString("errSaveMdeLadungstraeger", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Es sind bereits Buchungen zur Seriennummer für eine Stichtagsmenge nach dem Inventurdatum vorhanden. Das aktuelle Bestandsdatum kann nicht gesetzt werden.  ähnelt.
        '''</summary>
        Public ReadOnly Property ErrSerienNrKorrekturBuchungVorInventur() As String
            Get
                Return ResourceManager.GetString("ErrSerienNrKorrekturBuchungVorInventur", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Der mobile Sollbeleg konnte nicht gefunden werden.  ähnelt.
        '''</summary>
        Public ReadOnly Property errSollbelegNichtGefunden() As String
            Get
                Return ResourceManager.GetString("errSollbelegNichtGefunden", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler beim Löschen der Belegfreigabe für den mobilen Sollbeleg {0}  ähnelt.
        '''</summary>
        Public ReadOnly Property errSollbelegX0DeleteFailed() As String
            Get
                Return ResourceManager.GetString("errSollbelegX0DeleteFailed", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Sonderfreigabe: Die aktiven Sperrgründe können überschrieben werden ähnelt.
        '''</summary>
        Public ReadOnly Property ErrSonderfreigabeAktiveSperrgruende() As String
            Get
                Return ResourceManager.GetString("ErrSonderfreigabeAktiveSperrgruende", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Es ist kein Standardartikel für Versandbelege festgelegt.
        '''
        '''Bitte zuerst die Fehlermeldungen überprüfen.
        '''
        '''Achtung: Es ist kein Standardartikel für Versandbelege festgelegt!  ähnelt.
        '''</summary>
        Public ReadOnly Property errStandardartikelFuerVersandbelegeNichtFestgelegt() As String
            Get
                Return ResourceManager.GetString("errStandardartikelFuerVersandbelegeNichtFestgelegt", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler Stücklistenhauptelement und Stücklistenartikel liegen im Zirkelbezug.  ähnelt.
        '''</summary>
        Public ReadOnly Property errStuecklistenHauptelementZirkelbezug() As String
            Get
                Return ResourceManager.GetString("errStuecklistenHauptelementZirkelbezug", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Die Menge der Stückliste {0} {1}: {2} ist ungültig.  ähnelt.
        '''</summary>
        Public ReadOnly Property errStuecklistenmengeX0IstUngueltigX1X2X3() As String
            Get
                Return ResourceManager.GetString("errStuecklistenmengeX0IstUngueltigX1X2X3", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler beim Anlegen eines Tagesauftrages.  ähnelt.
        '''</summary>
        Public ReadOnly Property ErrTagesauftragCreate() As String
            Get
                Return ResourceManager.GetString("ErrTagesauftragCreate", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler beim Einlasten eines Tagesauftrages.  ähnelt.
        '''</summary>
        Public ReadOnly Property ErrTagesauftragEinlasten() As String
            Get
                Return ResourceManager.GetString("ErrTagesauftragEinlasten", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler beim Sperren des Tagesauftrages.  ähnelt.
        '''</summary>
        Public ReadOnly Property ErrTagesauftragLocked() As String
            Get
                Return ResourceManager.GetString("ErrTagesauftragLocked", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler beim Ermitteln des Tagesauftrages.  ähnelt.
        '''</summary>
        Public ReadOnly Property ErrTagesauftragNoFound() As String
            Get
                Return ResourceManager.GetString("ErrTagesauftragNoFound", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler beim Überliefern der Informationen.  ähnelt.
        '''</summary>
        Public ReadOnly Property ErrUeberlieferung() As String
            Get
                Return ResourceManager.GetString("ErrUeberlieferung", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die  Es sind noch Belege zum Referenzbeleg vorhanden die noch nicht verarbeitet wurden.  ähnelt.
        '''</summary>
        Public ReadOnly Property errUnverarbeiteteMDEBelegeZumReferenzbelegVorhanden() As String
            Get
                Return ResourceManager.GetString("errUnverarbeiteteMDEBelegeZumReferenzbelegVorhanden", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Sie verwenden Light-Version, die sich nicht aus einer lizensierten MDE-Vollversion registriert hat.
        '''Um alle Funktionen zu nutzen ist eine Vollversion nötig.  ähnelt.
        '''</summary>
        Public ReadOnly Property errUpdateSollbelegFailed() As String
            Get
                Return ResourceManager.GetString("errUpdateSollbelegFailed", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die  Die Verarbeitung wurde abgebrochen. Transaktion wird zurückgerollt.  ähnelt.
        '''</summary>
        Public ReadOnly Property errVerarbeitungAbgebrochenTransaktionRollback() As String
            Get
                Return ResourceManager.GetString("errVerarbeitungAbgebrochenTransaktionRollback", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Der verfügbare Bestand zum Artikel {0} reicht nicht aus.  ähnelt.
        '''</summary>
        Public ReadOnly Property errVerfuegbareLagerbestandArtikelX0() As String
            Get
                Return ResourceManager.GetString("errVerfuegbareLagerbestandArtikelX0", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die  Die Versandeinheit der Position konnte nicht ermittelt werden.
        '''_VE: {0}  ähnelt.
        '''</summary>
        Public ReadOnly Property errVersandeinheitenPosKonnteNichtErmitteltWerden_VE_X0() As String
            Get
                Return ResourceManager.GetString("errVersandeinheitenPosKonnteNichtErmitteltWerden_VE_X0", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Der Adressnummer ist noch kein  Vorgangsempfänger definiert.  ähnelt.
        '''</summary>
        Public ReadOnly Property errVorgangEmpfaengerNotFound() As String
            Get
                Return ResourceManager.GetString("errVorgangEmpfaengerNotFound", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Die Information zur zweiten Adresse des Vorganges fehlen.  ähnelt.
        '''</summary>
        Public ReadOnly Property errVorgangMismach() As String
            Get
                Return ResourceManager.GetString("errVorgangMismach", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler {0} bei der Initialisierung  ähnelt.
        '''</summary>
        Public ReadOnly Property errX0InitFailed() As String
            Get
                Return ResourceManager.GetString("errX0InitFailed", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Es konnte kein freigegebene MDE-Sollbelege ermittelt werden.  ähnelt.
        '''</summary>
        Public ReadOnly Property KeineFreigegebenenMDESollbelegeErmittelt() As String
            Get
                Return ResourceManager.GetString("KeineFreigegebenenMDESollbelegeErmittelt", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Es konnte kein Lagerbestandsgrenzen ermittelt werden.  ähnelt.
        '''</summary>
        Public ReadOnly Property KeineLagerbestandsgrenzenErmittelt() As String
            Get
                Return ResourceManager.GetString("KeineLagerbestandsgrenzenErmittelt", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Es ist für den Kommissionierbereich &apos;{0}&apos; kein Lager eingestellt.  ähnelt.
        '''</summary>
        Public ReadOnly Property KeineLagerFuerKommissionierbereichX0konfiguriert() As String
            Get
                Return ResourceManager.GetString("KeineLagerFuerKommissionierbereichX0konfiguriert", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Es konnte kein nachzufüllender Lagerplätze ermittelt werden.  ähnelt.
        '''</summary>
        Public ReadOnly Property KeineNachzufuellendenLagerplaetzeErmittelt() As String
            Get
                Return ResourceManager.GetString("KeineNachzufuellendenLagerplaetzeErmittelt", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Es sind keinen zum umzulagernden Bestände vorhanden.  ähnelt.
        '''</summary>
        Public ReadOnly Property KeineUmzulagerndenBestaendeVorhanden() As String
            Get
                Return ResourceManager.GetString("KeineUmzulagerndenBestaendeVorhanden", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Kommissionierbeleg speichern  ähnelt.
        '''</summary>
        Public ReadOnly Property KommBelegSave() As String
            Get
                Return ResourceManager.GetString("KommBelegSave", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Korrekturbuchung für Palette/Position: {0} wurde ausgeführt.  ähnelt.
        '''</summary>
        Public ReadOnly Property Korrekturbuchung_Mde_Toleranzeinstellungen() As String
            Get
                Return ResourceManager.GetString("Korrekturbuchung_Mde_Toleranzeinstellungen", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Lagerbestände werden ermittels.  ähnelt.
        '''</summary>
        Public ReadOnly Property LagerbestaendeWerdenErmittelt() As String
            Get
                Return ResourceManager.GetString("LagerbestaendeWerdenErmittelt", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler beim Ermitteln der Lagerbestandsgrenzen.  ähnelt.
        '''</summary>
        Public ReadOnly Property LagerbestandsgrenzenErmittelnFehlgeschlagen() As String
            Get
                Return ResourceManager.GetString("LagerbestandsgrenzenErmittelnFehlgeschlagen", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge.
        '''</summary>
        Public ReadOnly Property LagerbestandsgrenzenWerdenErmittelt() As String
            Get
                Return ResourceManager.GetString("LagerbestandsgrenzenWerdenErmittelt", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Die Anzahl der Lagerbuchungen entspricht nicht der Anzahl der Lagerbewegungen..  ähnelt.
        '''</summary>
        Public ReadOnly Property LagerbuchungenAnzOkFehler() As String
            Get
                Return ResourceManager.GetString("LagerbuchungenAnzOkFehler", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Für den Fertigungsauftrag &quot;{0}&quot; gibt es keine Fremdfertigungsbestellungen  ähnelt.
        '''</summary>
        Public ReadOnly Property MdeBelegConverter_SetzeEmpfaengerVerursacherInfoFremdfertigung_Für_den_Fertigungsauftrag__0__gibt_es_keine_Fremdfertigungsbestellungen_() As String
            Get
                Return ResourceManager.GetString("MdeBelegConverter_SetzeEmpfaengerVerursacherInfoFremdfertigung_Für_den_Fertigungsauft" &
                         "rag__0__gibt_es_keine_Fremdfertigungsbestellungen_", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Drucker  ähnelt.
        '''</summary>
        Public ReadOnly Property MdeBelegEigenschaftDrucker() As String
            Get
                Return ResourceManager.GetString("MdeBelegEigenschaftDrucker", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die PrintPreview  ähnelt.
        '''</summary>
        Public ReadOnly Property MdeBelegEigenschaftDruckerVorschau() As String
            Get
                Return ResourceManager.GetString("MdeBelegEigenschaftDruckerVorschau", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Die Zählliste beim Inventurbeleg ist nicht vorgegeben!  ähnelt.
        '''</summary>
        Public ReadOnly Property MDEBelegInventurZiellisteInvalid() As String
            Get
                Return ResourceManager.GetString("MDEBelegInventurZiellisteInvalid", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die {0} wird importiert  ähnelt.
        '''</summary>
        Public ReadOnly Property MDEBelegWirdImportiert() As String
            Get
                Return ResourceManager.GetString("MDEBelegWirdImportiert", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Erfasser  ähnelt.
        '''</summary>
        Public ReadOnly Property MemoMdeErfasser() As String
            Get
                Return ResourceManager.GetString("MemoMdeErfasser", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Trotzdem fortsetzen  ähnelt.
        '''</summary>
        Public ReadOnly Property messageProceedAnyway() As String
            Get
                Return ResourceManager.GetString("messageProceedAnyway", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Achtung: {0} Beleg(e) freigeben?  ähnelt.
        '''</summary>
        Public ReadOnly Property msgAchtungX0BelegTrotzdemFreigeben() As String
            Get
                Return ResourceManager.GetString("msgAchtungX0BelegTrotzdemFreigeben", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Belegfreigabe rückgängig machen?  ähnelt.
        '''</summary>
        Public ReadOnly Property msgBelegBearbeitetBelegfreigabeUndo() As String
            Get
                Return ResourceManager.GetString("msgBelegBearbeitetBelegfreigabeUndo", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Der Beleg ist bereits freigegeben.
        '''Erneut freigeben?  ähnelt.
        '''</summary>
        Public ReadOnly Property msgBelegBereitsFreigegebenErneutFreigeben() As String
            Get
                Return ResourceManager.GetString("msgBelegBereitsFreigegebenErneutFreigeben", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Die Freigabe zurücknehmen?  ähnelt.
        '''</summary>
        Public ReadOnly Property msgBelegfreigabeSammelbelegUndo() As String
            Get
                Return ResourceManager.GetString("msgBelegfreigabeSammelbelegUndo", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Es wurden bereits {0} Position(en) dieses Beleges freigegeben.
        '''Dieser Beleg wurde doch geändert.  ähnelt.
        '''</summary>
        Public ReadOnly Property msgBereitsX0PositionenFreigegebenErneutFreigeben() As String
            Get
                Return ResourceManager.GetString("msgBereitsX0PositionenFreigegebenErneutFreigeben", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Die erfasste Palettennummer ist bereits im Bestand.
        '''Bitte verwenden sie für Anbruchsmengen die Funktion MDE-Palettenposition anlegen
        '''Geben Sie bitte eine neue Palettennummer ein.  ähnelt.
        '''</summary>
        Public ReadOnly Property msgBuildPpsKorrMessagePaletteInBestand() As String
            Get
                Return ResourceManager.GetString("msgBuildPpsKorrMessagePaletteInBestand", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die %0 Belegfreigabe(n) gelöscht.  ähnelt.
        '''</summary>
        Public ReadOnly Property msgX0BelegfreigabenGeloescht() As String
            Get
                Return ResourceManager.GetString("msgX0BelegfreigabenGeloescht", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die %0 Operation nicht durchführbar. 
        '''
        '''Trotzdem fortsetzen?  ähnelt.
        '''</summary>
        Public ReadOnly Property msgX0NTrotzdemFortsetzen() As String
            Get
                Return ResourceManager.GetString("msgX0NTrotzdemFortsetzen", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Nachzufüllende Lagerplätze werden ermittels.  ähnelt.
        '''</summary>
        Public ReadOnly Property NachzufuellendeLagerplaetzeWerdenErmittelt() As String
            Get
                Return ResourceManager.GetString("NachzufuellendeLagerplaetzeWerdenErmittelt", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Immer  ähnelt.
        '''</summary>
        Public ReadOnly Property PalEtikettDruckVkImmer() As String
            Get
                Return ResourceManager.GetString("PalEtikettDruckVkImmer", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Nie  ähnelt.
        '''</summary>
        Public ReadOnly Property PalEtikettDruckVkNie() As String
            Get
                Return ResourceManager.GetString("PalEtikettDruckVkNie", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Nur bei Anbruch  ähnelt.
        '''</summary>
        Public ReadOnly Property PalEtikettDruckVkNurAnbruch() As String
            Get
                Return ResourceManager.GetString("PalEtikettDruckVkNurAnbruch", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Die Palette {0} wurde bereits für den Fertigungsauftrag {1} reserviert  ähnelt.
        '''</summary>
        Public ReadOnly Property PaletteLangX0BereitsFuerFAX1Reserviert() As String
            Get
                Return ResourceManager.GetString("PaletteLangX0BereitsFuerFAX1Reserviert", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Palettenposition bereits vorhanden.  ähnelt.
        '''</summary>
        Public ReadOnly Property PalettePosAlreadyExists() As String
            Get
                Return ResourceManager.GetString("PalettePosAlreadyExists", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die EK-Beleg speichern  ähnelt.
        '''</summary>
        Public ReadOnly Property SaveEKBeleg() As String
            Get
                Return ResourceManager.GetString("SaveEKBeleg", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Lager speichern  ähnelt.
        '''</summary>
        Public ReadOnly Property SaveLager() As String
            Get
                Return ResourceManager.GetString("SaveLager", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Paletten speichern  ähnelt.
        '''</summary>
        Public ReadOnly Property SavePaletten() As String
            Get
                Return ResourceManager.GetString("SavePaletten", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die PPS-Prod.-Buchungen speichern  ähnelt.
        '''</summary>
        Public ReadOnly Property SavePpsRueck() As String
            Get
                Return ResourceManager.GetString("SavePpsRueck", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die VK-Beleg speichern  ähnelt.
        '''</summary>
        Public ReadOnly Property SaveVKBeleg() As String
            Get
                Return ResourceManager.GetString("SaveVKBeleg", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die  Löschen des mobilen Sollbeleges fehlgeschlagens<br />.  ähnelt.
        '''</summary>
        Public ReadOnly Property SollbelegeLoeschenFehlgeschlagen() As String
            Get
                Return ResourceManager.GetString("SollbelegeLoeschenFehlgeschlagen", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die  Erstellen der mobilen Sollbelege fehlgeschlagens<br />.  ähnelt.
        '''</summary>
        Public ReadOnly Property SollbelegErstellenFehlgeschlagen() As String
            Get
                Return ResourceManager.GetString("SollbelegErstellenFehlgeschlagen", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Sollbelege werden ermittels.  ähnelt.
        '''</summary>
        Public ReadOnly Property SollbelegeWerdenErmittelt() As String
            Get
                Return ResourceManager.GetString("SollbelegeWerdenErmittelt", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Die Sollbelege werden erstellt.  ähnelt.
        '''</summary>
        Public ReadOnly Property SollbelegeWerdenErstellt() As String
            Get
                Return ResourceManager.GetString("SollbelegeWerdenErstellt", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Die mobilen Sollbelege werden gelöscht.  ähnelt.
        '''</summary>
        Public ReadOnly Property SollbelegeWerdenGeloescht() As String
            Get
                Return ResourceManager.GetString("SollbelegeWerdenGeloescht", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Beleg wird geprüft.  ähnelt.
        '''</summary>
        Public ReadOnly Property statusBelegPruefen() As String
            Get
                Return ResourceManager.GetString("statusBelegPruefen", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Der Beleg wird gespeichert  ähnelt.
        '''</summary>
        Public ReadOnly Property StatusBelegWirdGespeichert() As String
            Get
                Return ResourceManager.GetString("StatusBelegWirdGespeichert", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Der Beleg wird initialisiert  ähnelt.
        '''</summary>
        Public ReadOnly Property StatusBelegWirdInitialisiert() As String
            Get
                Return ResourceManager.GetString("StatusBelegWirdInitialisiert", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Positionen werden mit Nullwerte aufgefüllt werden  ähnelt.
        '''</summary>
        Public ReadOnly Property statusInventurNullwerte() As String
            Get
                Return ResourceManager.GetString("statusInventurNullwerte", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Positionen werden eingfügt  ähnelt.
        '''</summary>
        Public ReadOnly Property StatusPositionenWerdenEingfuegt() As String
            Get
                Return ResourceManager.GetString("StatusPositionenWerdenEingfuegt", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Der zu übertragende Artikel bezieht sich nicht auf einen Hauptartikel.  ähnelt.
        '''</summary>
        Public ReadOnly Property str100() As String
            Get
                Return ResourceManager.GetString("str100", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Positionen fehlen.  ähnelt.
        '''</summary>
        Public ReadOnly Property str101() As String
            Get
                Return ResourceManager.GetString("str101", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler beim Erstellen des Sollbelegs.  ähnelt.
        '''</summary>
        Public ReadOnly Property str102() As String
            Get
                Return ResourceManager.GetString("str102", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler beim Erstellen des Zähllisteneinträgen.  ähnelt.
        '''</summary>
        Public ReadOnly Property str103() As String
            Get
                Return ResourceManager.GetString("str103", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler beim Übertragen des Inventurbelegs.  ähnelt.
        '''</summary>
        Public ReadOnly Property str104() As String
            Get
                Return ResourceManager.GetString("str104", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehler beim Übertragen des Zählergebnisses.  ähnelt.
        '''</summary>
        Public ReadOnly Property str105() As String
            Get
                Return ResourceManager.GetString("str105", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Es ist ein Fehler aufgetreten.  ähnelt.
        '''</summary>
        Public ReadOnly Property str106() As String
            Get
                Return ResourceManager.GetString("str106", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Diesen Fehler beachten und weiter?  ähnelt.
        '''</summary>
        Public ReadOnly Property str107() As String
            Get
                Return ResourceManager.GetString("str107", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Fehlermeldung: Der Beleg konnte nicht geladen werden.  ähnelt.
        '''</summary>
        Public ReadOnly Property str108() As String
            Get
                Return ResourceManager.GetString("str108", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Position und Menge sind bereits erfasst worden.  ähnelt.
        '''</summary>
        Public ReadOnly Property str1106() As String
            Get
                Return ResourceManager.GetString("str1106", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Die Position {0} kann nicht erfasst werden: Lager {1} ist noch nicht vorhanden.  ähnelt.
        '''</summary>
        Public ReadOnly Property str1107() As String
            Get
                Return ResourceManager.GetString("str1107", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Bei erfüllte Reservierungen kann nur der Lagerplätzen und der Printerauswahl geändert werden  ähnelt.
        '''</summary>
        Public ReadOnly Property str1108() As String
            Get
                Return ResourceManager.GetString("str1108", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Für erfüllte Reservierungen ist die angebotene Zahl der entnehmbaren Exemplarer immer 1  ähnelt.
        '''</summary>
        Public ReadOnly Property str1109() As String
            Get
                Return ResourceManager.GetString("str1109", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Kommissionierung erfüllter Reservierungen ist nur durch Auflösung möglich  ähnelt.
        '''</summary>
        Public ReadOnly Property str1111() As String
            Get
                Return ResourceManager.GetString("str1111", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Um Vorgänge eines Resevierungsbelegtes zu verbuchen muss die Kombination ReservierungsBelegNR / Resevierungsbelegungsposition eingesannt werden (ALW_31)  ähnelt.
        '''</summary>
        Public ReadOnly Property str1112() As String
            Get
                Return ResourceManager.GetString("str1112", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Bestand  ähnelt.
        '''</summary>
        Public ReadOnly Property str199() As String
            Get
                Return ResourceManager.GetString("str199", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Bestand verkleinern  ähnelt.
        '''</summary>
        Public ReadOnly Property str200() As String
            Get
                Return ResourceManager.GetString("str200", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die &lt;vorhandener Bestand&gt;  ähnelt.
        '''</summary>
        Public ReadOnly Property str204() As String
            Get
                Return ResourceManager.GetString("str204", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Restmenge  ähnelt.
        '''</summary>
        Public ReadOnly Property str205() As String
            Get
                Return ResourceManager.GetString("str205", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Bestand wird gelöscht  ähnelt.
        '''</summary>
        Public ReadOnly Property str206() As String
            Get
                Return ResourceManager.GetString("str206", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Bestand verkleinern  ähnelt.
        '''</summary>
        Public ReadOnly Property str301() As String
            Get
                Return ResourceManager.GetString("str301", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Bestand ist kleiner als der festgesetzter Betrag Wollen sie trotzdem runter buchen?  ähnelt.
        '''</summary>
        Public ReadOnly Property str310() As String
            Get
                Return ResourceManager.GetString("str310", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Bestand ist bereits auf Null  ähnelt.
        '''</summary>
        Public ReadOnly Property str311() As String
            Get
                Return ResourceManager.GetString("str311", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Möchten Sie den Bestand verkleinern?  ähnelt.
        '''</summary>
        Public ReadOnly Property str312() As String
            Get
                Return ResourceManager.GetString("str312", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Der Bestand wurde nicht verändert.  ähnelt.
        '''</summary>
        Public ReadOnly Property str313() As String
            Get
                Return ResourceManager.GetString("str313", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Lagerplatz / Artikel ist bereits erfasst worden  ähnelt.
        '''</summary>
        Public ReadOnly Property str410() As String
            Get
                Return ResourceManager.GetString("str410", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Umlagerung nur in einen Lagerplatz möglich. Bitte korrekten LAplaKenn und LApaListe ausfüllen.  ähnelt.
        '''</summary>
        Public ReadOnly Property str500() As String
            Get
                Return ResourceManager.GetString("str500", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Die Verwendung der vorhandenen Seriennummer, ist nicht zulässig  ähnelt.
        '''</summary>
        Public ReadOnly Property str510() As String
            Get
                Return ResourceManager.GetString("str510", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Lager: {0}
        '''Kombination Lagerplatz {1} / Artikel {2} Charge {3} existiert bereits.
        '''Die Bestandsmenge wird überschrieben und nicht addiert.  ähnelt.
        '''</summary>
        Public ReadOnly Property str511() As String
            Get
                Return ResourceManager.GetString("str511", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Der Artikel ist nicht chargenpflichtig.
        '''Bitte löschen Sie die angegebenen Chargen.  ähnelt.
        '''</summary>
        Public ReadOnly Property str512() As String
            Get
                Return ResourceManager.GetString("str512", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Der Artikel ist chargenpflichtig.
        '''Die Charge wird neu angelegt.  ähnelt.
        '''</summary>
        Public ReadOnly Property str513() As String
            Get
                Return ResourceManager.GetString("str513", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Der Artikel ist chargenpflichtig.
        '''Bitte geben Sie eine Charge an.  ähnelt.
        '''</summary>
        Public ReadOnly Property str514() As String
            Get
                Return ResourceManager.GetString("str514", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Seriennummer kann nur einmal Erfasst werden.
        '''Bitte löschen Sie die doppelt Seriennummer.  ähnelt.
        '''</summary>
        Public ReadOnly Property str515() As String
            Get
                Return ResourceManager.GetString("str515", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Lager: {0}
        '''Kombination Lagerplatz {1} / Artikel {2} existiert bereits.^
        '''Die Bestandsmenge wird überschrieben und nicht addiert.  ähnelt.
        '''</summary>
        Public ReadOnly Property str516() As String
            Get
                Return ResourceManager.GetString("str516", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Kombination Lagerplatz / Artikel ist bereits in einer anderen Umlagerung reserviert worden.  ähnelt.
        '''</summary>
        Public ReadOnly Property str517() As String
            Get
                Return ResourceManager.GetString("str517", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Der Lagerplatz ist bereits definiert und kann nicht erfasst werden.  ähnelt.
        '''</summary>
        Public ReadOnly Property str518() As String
            Get
                Return ResourceManager.GetString("str518", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die ändere Seriennummer  ähnelt.
        '''</summary>
        Public ReadOnly Property str601() As String
            Get
                Return ResourceManager.GetString("str601", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die ändere Charge Artikelbezeichnung  ähnelt.
        '''</summary>
        Public ReadOnly Property str602() As String
            Get
                Return ResourceManager.GetString("str602", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die ändere Yps Charge  ähnelt.
        '''</summary>
        Public ReadOnly Property str603() As String
            Get
                Return ResourceManager.GetString("str603", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die ändere Yps Seriennummer  ähnelt.
        '''</summary>
        Public ReadOnly Property str604() As String
            Get
                Return ResourceManager.GetString("str604", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die ändere Yps Menge  ähnelt.
        '''</summary>
        Public ReadOnly Property str605() As String
            Get
                Return ResourceManager.GetString("str605", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die ändere Yps Palle  ähnelt.
        '''</summary>
        Public ReadOnly Property str606() As String
            Get
                Return ResourceManager.GetString("str606", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die ändere Yps Masse  ähnelt.
        '''</summary>
        Public ReadOnly Property str607() As String
            Get
                Return ResourceManager.GetString("str607", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die ändere Yps Producktionsdatum  ähnelt.
        '''</summary>
        Public ReadOnly Property str608() As String
            Get
                Return ResourceManager.GetString("str608", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die ändere Yps Ablaufdatum  ähnelt.
        '''</summary>
        Public ReadOnly Property str609() As String
            Get
                Return ResourceManager.GetString("str609", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die ändere Yps Netgewicht  ähnelt.
        '''</summary>
        Public ReadOnly Property str610() As String
            Get
                Return ResourceManager.GetString("str610", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die ändere Yps Innenmasse  ähnelt.
        '''</summary>
        Public ReadOnly Property str611() As String
            Get
                Return ResourceManager.GetString("str611", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die ändere Yps Aussenmasse  ähnelt.
        '''</summary>
        Public ReadOnly Property str612() As String
            Get
                Return ResourceManager.GetString("str612", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die ändere Yps Mindesthaltbarkeit  ähnelt.
        '''</summary>
        Public ReadOnly Property str613() As String
            Get
                Return ResourceManager.GetString("str613", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die ändere Eigenschaft Abnahmedaten  ähnelt.
        '''</summary>
        Public ReadOnly Property str614() As String
            Get
                Return ResourceManager.GetString("str614", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die ändere Eigenschaft Abnahmedaten  ähnelt.
        '''</summary>
        Public ReadOnly Property str615() As String
            Get
                Return ResourceManager.GetString("str615", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die ändere Eigenschaft Kundechargennr Wareneingang Küche  ähnelt.
        '''</summary>
        Public ReadOnly Property str616() As String
            Get
                Return ResourceManager.GetString("str616", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die ändere Eigenschaft Ok Datum Lieferant  ähnelt.
        '''</summary>
        Public ReadOnly Property str617() As String
            Get
                Return ResourceManager.GetString("str617", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die ändere Eigenschaft OK Datum Warenein  ähnelt.
        '''</summary>
        Public ReadOnly Property str618() As String
            Get
                Return ResourceManager.GetString("str618", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die ändere Eigenschaft Temperatur WE Küche  ähnelt.
        '''</summary>
        Public ReadOnly Property str619() As String
            Get
                Return ResourceManager.GetString("str619", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Position löschen  ähnelt.
        '''</summary>
        Public ReadOnly Property str620() As String
            Get
                Return ResourceManager.GetString("str620", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Position löschen d  ähnelt.
        '''</summary>
        Public ReadOnly Property str621() As String
            Get
                Return ResourceManager.GetString("str621", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Umlagerung in Lagerplatz / Artikel nicht zulässig  ähnelt.
        '''</summary>
        Public ReadOnly Property str622() As String
            Get
                Return ResourceManager.GetString("str622", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Lagerzugänge  ähnelt.
        '''</summary>
        Public ReadOnly Property str701() As String
            Get
                Return ResourceManager.GetString("str701", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Chargenzugang  ähnelt.
        '''</summary>
        Public ReadOnly Property str702() As String
            Get
                Return ResourceManager.GetString("str702", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Chargenbestand  ähnelt.
        '''</summary>
        Public ReadOnly Property str703() As String
            Get
                Return ResourceManager.GetString("str703", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Chargenauswahl  ähnelt.
        '''</summary>
        Public ReadOnly Property str704() As String
            Get
                Return ResourceManager.GetString("str704", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Chargenbestand  ähnelt.
        '''</summary>
        Public ReadOnly Property str705() As String
            Get
                Return ResourceManager.GetString("str705", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Die aufgeführten Chargen sind nicht Mergefähig  ähnelt.
        '''</summary>
        Public ReadOnly Property str706() As String
            Get
                Return ResourceManager.GetString("str706", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Chargenzugang  ähnelt.
        '''</summary>
        Public ReadOnly Property str707() As String
            Get
                Return ResourceManager.GetString("str707", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Chargenbestand  ähnelt.
        '''</summary>
        Public ReadOnly Property str708() As String
            Get
                Return ResourceManager.GetString("str708", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Mobile Packband  ähnelt.
        '''</summary>
        Public ReadOnly Property str99() As String
            Get
                Return ResourceManager.GetString("str99", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Beleg  ähnelt.
        '''</summary>
        Public ReadOnly Property strBelegMeldung() As String
            Get
                Return ResourceManager.GetString("strBelegMeldung", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Beleg {0} wurde freigegeben  ähnelt.
        '''</summary>
        Public ReadOnly Property strBelegX0WurdeFreigegeben() As String
            Get
                Return ResourceManager.GetString("strBelegX0WurdeFreigegeben", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Positionen  ähnelt.
        '''</summary>
        Public ReadOnly Property strPosMeldung() As String
            Get
                Return ResourceManager.GetString("strPosMeldung", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Umzulagernde Mengen werden ermittels.  ähnelt.
        '''</summary>
        Public ReadOnly Property UmzulagerndeMengenWerdenErmittelt() As String
            Get
                Return ResourceManager.GetString("UmzulagerndeMengenWerdenErmittelt", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Umzulagernder Bestand wird ermittels.  ähnelt.
        '''</summary>
        Public ReadOnly Property UmzulagernderBestandWirdErmittelt() As String
            Get
                Return ResourceManager.GetString("UmzulagernderBestandWirdErmittelt", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die MDE: Palette wurde versendet  ähnelt.
        '''</summary>
        Public ReadOnly Property USERFIELD_PALETTE_IST_VERSENDET() As String
            Get
                Return ResourceManager.GetString("USERFIELD_PALETTE_IST_VERSENDET", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die MDE: Palette freigegeben für Versand  ähnelt.
        '''</summary>
        Public ReadOnly Property USERFIELD_PALETTE_MDE_VERSAND_FREIGABE() As String
            Get
                Return ResourceManager.GetString("USERFIELD_PALETTE_MDE_VERSAND_FREIGABE", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Die eingestellte Leergut-FA soll nach Verarbeitung beendet werden.  ähnelt.
        '''</summary>
        Public ReadOnly Property UserFieldMdeBelegFaBeenden() As String
            Get
                Return ResourceManager.GetString("UserFieldMdeBelegFaBeenden", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Palettenetikett ähnelt.
        '''</summary>
        Public ReadOnly Property UserFieldVkBelegPalEtikettDrucken() As String
            Get
                Return ResourceManager.GetString("UserFieldVkBelegPalEtikettDrucken", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Der Richtrabatt ist zu groß.  ähnelt.
        '''</summary>
        Public ReadOnly Property WarningAbsolutrabatt() As String
            Get
                Return ResourceManager.GetString("WarningAbsolutrabatt", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Der Beleg {0} kann nicht bearbeitet werden, da er von einer anderen Arbeitsstation gesperrt ist.  ähnelt.
        '''</summary>
        Public ReadOnly Property X0DurchAndereArbeitsstationGesperrt() As String
            Get
                Return ResourceManager.GetString("X0DurchAndereArbeitsstationGesperrt", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Freigegebene MDE-Sollbelege ähnelt.
        '''</summary>
        Public ReadOnly Property X0FreigegebeneSollbelege() As String
            Get
                Return ResourceManager.GetString("X0FreigegebeneSollbelege", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Lager {0} im {1}.  ähnelt.
        '''</summary>
        Public ReadOnly Property X0LagerImX1() As String
            Get
                Return ResourceManager.GetString("X0LagerImX1", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
