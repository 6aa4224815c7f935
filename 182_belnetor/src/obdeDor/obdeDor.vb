' The interfaces, events and enumerations of the COM type library obdeDor (the old batch DLL) that the classes of
' belnetor.OfficeLine.Wawi.RENROZO.Chargen.Interop implement and that the folder obdeDor/ does not declare: each coclass
' interface (abaSollCharge, ...) inherits its default interface (_abaSollCharge, ...), members as the classes implement them.
Imports OLSysIInterop90

Namespace obdeDor

    ''' <summary>
    ''' Items are reached by integer position through Item and removed by position or, with
    ''' RemoveByItem, by reference. Exists checks a string key, but no member here fetches an item
    ''' by that key. Inheriting IEnumerable lets callers walk the items with For Each.
    ''' </summary>
    Public Interface _abaSollChargen
        Inherits System.Collections.IEnumerable
        ReadOnly Property Item(ByVal Index As Integer) As obdeDor.abaSollCharge
        Sub Add(ByVal oItem As obdeDor.abaSollCharge)
        ReadOnly Property Count() As Integer
        Sub Remove(ByVal index As Integer)
        Function Exists(ByVal key As String) As Boolean
        Sub RemoveByItem(ByVal oItem As obdeDor.abaSollCharge)
        Sub Clear()
        ReadOnly Property Gesamtmenge() As Decimal
    End Interface
    ''' <summary>
    ''' Unlike Dirty on _abaSollCharge, bDirty here is writable, so callers can set or reset the
    ''' flag themselves.
    ''' </summary>
    Public Interface _abaWiederholungsTyp
        Property sWiederholungsTyp() As String
        Property bDirty() As Boolean
    End Interface
    ''' <summary>
    ''' Item and Remove each have an Integer and a String overload. Visual Basic picks one from the
    ''' argument's static type at compile time, so Item(1) reaches the index member and Item("1")
    ''' the key member. Count is a Function here, not a property as in _abaSollChargen.
    ''' </summary>
    Public Interface _abaWiederholungsTypen
        Inherits System.Collections.IEnumerable
        Sub Add(ByVal oWiederholungsTyp As obdeDor.abaWiederholungsTyp)
        Property bDirty() As Boolean
        Sub Clear()
        Function Count() As Integer
        Sub Dispose()
        ReadOnly Property Item(ByVal index As Integer) As obdeDor.abaWiederholungsTyp
        ReadOnly Property Item(ByVal sKey As String) As obdeDor.abaWiederholungsTyp
        Sub Remove(ByVal sKey As String)
        Sub Remove(ByVal lIndex As Integer)
        ''' <summary>
        ''' This GetEnumerator is declared in addition to the one inherited from IEnumerable. An
        ''' implementing class must cover both, for example with one method that names both in its
        ''' Implements clause.
        ''' </summary>
        Function GetEnumerator() As System.Collections.IEnumerator
    End Interface
    ''' <summary>
    ''' Both members return Boolean and take a company and an ErrorCollection, written unqualified
    ''' here, unlike the OLSysIInterop90-qualified names of the other interfaces.
    ''' </summary>
    Public Interface _abaPpsAuftraege
        Function bInitFAWareneinsatz(man As Mandant, faid As Integer, mitUnterbaugruppen As Boolean, errors As ErrorCollection) As Boolean
        Function bAdd2WareneinsatzCharge(man As Mandant, artikel As String, auspraegungId As Integer, charge As String, arbeitsplatz As String, herstellungsdatum As Date, chargenpflichtEK As Boolean, errors As ErrorCollection) As Boolean
    End Interface
    ''' <summary>
    ''' Unlike abaPpsAuftraege, workplace, production date and chargenpflichtEK go into bInit here.
    ''' Add2WareneinsatzCharge takes only company, article, variant id and batch, returns nothing
    ''' and has no ErrorCollection.
    ''' </summary>
    Public Interface _abaIFAuftrag
        Function bInit(man As Mandant, faBelID As Integer, mitStuecklisten As Boolean, mitUnterbaugruppen As Boolean, chargenpflichtEK As Boolean, arbeitsplatz As String, herstellungsdatum As Date, errors As ErrorCollection) As Boolean
        Sub Add2WareneinsatzCharge(man As OLSysIInterop90.Mandant, artikel As String, auspraegungId As Integer, charge As String)
        Property moMsg() As OLAbfIBasic90.AbfMessage
    End Interface
    ''' <summary>
    ''' bLoad and bDelete take the analysis id, bSave and bDelete an ErrorCollection, and
    ''' bInitialize only the company. lAnalysenID is read-only, so through this interface an
    ''' analysis is chosen by passing its id to bLoad, not by assignment.
    ''' </summary>
    Public Interface _dalnoViaAnalyse
        Function bDelete(ByVal lAnalysenID As Integer, ByVal oErrors As OLSysIInterop90.ErrorCollection) As Boolean
        Function bInitialize(ByVal oMan As OLSysIInterop90.Mandant) As Boolean
        Function bLoad(ByVal lAnalysenID As Integer, ByVal oErrors As OLSysIInterop90.ErrorCollection) As Boolean
        Function bSave(ByVal oErrors As OLSysIInterop90.ErrorCollection) As Boolean
        Sub Clear()
        Sub CopyValues(ByVal oSource As obdeDor.dalnoViaAnalyse, ByVal bOnlyInfos As Boolean)
        Sub RecalcBewertung()
        Sub RefreshMerkmalSollwerte(ByVal lMerkmalID As Integer)
        Sub Dispose()
        ReadOnly Property lAnalysenID() As Integer
        Property lMerkmalGruppe() As Integer
        Property lMerkmalID() As Integer
        ReadOnly Property oAnalysenMerkmal() As obdeDor.abaAnalysenMerkmal
        Property sAnalysenReferenz() As String
        Property sAnalysenReferenzBezeichnung() As String
        Property sArtikelnummer() As String
        Property lAuspraegungId() As Integer
        Property sBearbeiter() As String
        Property sBemerkungen() As String
        Property sBezeichnung() As String
        Property sCharge() As String
        Property dtDatum() As Date
        Property sProbenPalette() As String
        Property sProbenQuelle() As String
        Property dtStatusDatum() As Date
        Property sStatusBearbeiter() As String
        Property lWiederholungsID() As Integer
        Property sWiederholungsTyp() As String
        Property bDirty() As Boolean
        ''' <summary>
        ''' Actual value, target value and tolerance bounds each appear as text, as a nullable
        ''' number (abaNullableCur or abaNullableVar) and as a nullable date (abaNullableDate). All
        ''' of these are writable. The evaluation results oNcBewertung and oNvIstAusserToleranz
        ''' further down are read-only. RecalcBewertung returns nothing, so what it computes is only
        ''' visible through those properties.
        ''' </summary>
        Property sIstwertText() As String
        Property sSollwertText() As String
        Property sToleranzAbsolutMaxText() As String
        Property sToleranzAbsolutMinText() As String
        Property sIstwertOperator() As String
        Property oNcIstwertNum() As draroRel.abaNullableCur
        Property oNcSollwertNum() As draroRel.abaNullableCur
        Property oNdtIstwertDate() As draroRel.abaNullableDate
        ''' <summary>
        ''' A separate Sub beside the read-write property oNvIstwertNum of the same type. An
        ''' implementing class must provide both, and a caller may assign the value either way.
        ''' </summary>
        Sub let_oNvIstwertNum(ByVal Param As draroRel.abaNullableVar)
        Property oNvIstwertNum() As draroRel.abaNullableVar
        Property oNcToleranzAbsolutMaxNum() As draroRel.abaNullableCur
        Property oNcToleranzAbsolutMinNum() As draroRel.abaNullableCur
        Property oNdtSollwertDate() As draroRel.abaNullableDate
        Property oNdtToleranzAbsolutMaxDate() As draroRel.abaNullableDate
        Property oNdtToleranzAbsolutMinDate() As draroRel.abaNullableDate
        ReadOnly Property oNcBewertung() As draroRel.abaNullableCur
        ReadOnly Property oNvIstAusserToleranz() As draroRel.abaNullableVar
    End Interface
    ''' <summary>
    ''' FaBelegPosition and Dirty are read-only. On this interface, the production order position of
    ''' a target batch therefore comes only from Initialize, together with the company.
    ''' FreigabeStatus, its colour as an Integer and its text are read-only as well.
    ''' </summary>
    Public Interface _abaSollCharge
        ReadOnly Property Dirty() As Boolean
        Property Charge() As String
        ReadOnly Property FaBelegPosition() As OLPpsIFa90.FaBelegPosition
        Sub Initialize(ByVal man As OLSysIInterop90.Mandant, ByVal faPos As OLPpsIFa90.FaBelegPosition)
        Property Menge() As Decimal
        ReadOnly Property FreigabeStatus() As draroRel.abaFREIGABE_STATUS
        ReadOnly Property FreigabeStatusFarbe() As Integer
        ReadOnly Property FreigabeStatusText() As String
        ReadOnly Property Mengeneinheit() As String
        ReadOnly Property Verfallsdatum() As Date
        ReadOnly Property PosType() As Integer
    End Interface
    ''' <summary>
    ''' Several read-only values here have setter methods instead. lID is set through SetId;
    ''' lBelPosID and lStID are set together through SetBelPosID(belPosID, stID); lAbfBereich
    ''' through Initialize or SetAbfBereich. oAnalysenMerkmal has no setter; the members that take a
    ''' characteristic id or description are SetMerkmalId and SetMerkmalIdByBezeichnung.
    ''' </summary>
    Public Interface _abaAnalysenMerkmalKto
        Property sKto() As String
        Property sKtoGruppe() As String
        Property sArtikelnummer() As String
        Property sArtikelGruppe() As String
        Property lAuspraegungId() As Integer
        ReadOnly Property lBelPosID() As Integer
        ReadOnly Property lAbfBereich() As obdeDor.AnalysenMerkmaleAbfBereich
        ReadOnly Property oAnalysenMerkmal() As obdeDor.abaAnalysenMerkmal
        Property sSollwertText() As String
        Property sToleranzAbsolutMaxText() As String
        Property sToleranzAbsolutMinText() As String
        Property oNcSollwertNum() As draroRel.abaNullableCur
        Property oNcToleranzAbsolutMaxNum() As draroRel.abaNullableCur
        Property oNcToleranzAbsolutMinNum() As draroRel.abaNullableCur
        Property oNdtSollwertDate() As draroRel.abaNullableDate
        Property oNdtToleranzAbsolutMaxDate() As draroRel.abaNullableDate
        Property oNdtToleranzAbsolutMinDate() As draroRel.abaNullableDate
        Property bDruckMerkmal() As Boolean
        Sub Initialize(ByVal man As OLSysIInterop90.Mandant, ByVal lAbfBereich As obdeDor.AnalysenMerkmaleAbfBereich)
        Sub SetMerkmalId(ByVal lMerkmalId As Integer)
        Sub SetMerkmalIdByBezeichnung(ByVal s As String)
        Sub SetId(ByVal lNewId As Integer)
        Sub SetBelPosID(ByVal belPosID As Integer, ByVal stID As Integer)
        Sub SetAbfBereich(ByVal lAbfBereich As obdeDor.AnalysenMerkmaleAbfBereich)
        Sub Clear()
        Sub CopyValues(ByVal man As OLSysIInterop90.Mandant, ByVal sourceObject As obdeDor.abaAnalysenMerkmalKto)
        ReadOnly Property lID() As Integer
        ReadOnly Property lStID() As Integer
        ''' <summary>
        ''' The interval mode and the mandatory-value mode each appear twice, as an enum property
        ''' (AnalyseIntervallModus, PflichtwertModus below) and as a string property. Both forms are
        ''' writable.
        ''' </summary>
        Property nAnalyseIntervall() As Short
        Property nAnalyseIntervallCounter() As Short
        Property lAnalyseIntervallModus() As obdeDor.AnalyseIntervallModus
        Property sAnalyseIntervallModus() As String
        Property lPflichtwertModus() As obdeDor.PflichtwertModus
        Property sPflichtwertModus() As String
        ReadOnly Property sCollectionKey() As String
    End Interface
    ''' <summary>
    ''' Saving and deleting come in single forms, taking abaAnalysenMerkmalKto, and collection
    ''' forms, taking abaAnalysenMerkmaleKto. LoadKontoMerkmal returns a single item by lID.
    ''' </summary>
    Public Interface _abaAnalysenMerkmalKtoDtPr
        Sub DeleteKtoMerkmal(ByVal oMan As OLSysIInterop90.Mandant, ByVal oKtoMerkmal As obdeDor.abaAnalysenMerkmalKto)
        Sub DeleteKtoMerkmale(ByVal oMan As OLSysIInterop90.Mandant, ByVal oKtoMerkmale As obdeDor.abaAnalysenMerkmaleKto)
        Sub SaveKtoMerkmal(ByVal oMan As OLSysIInterop90.Mandant, ByVal oKtoMerkmal As obdeDor.abaAnalysenMerkmalKto)
        Sub SaveKtoMerkmale(ByVal oMan As OLSysIInterop90.Mandant, ByVal oKtoMerkmale As obdeDor.abaAnalysenMerkmaleKto)
        Function LoadKontoMerkmal(ByVal man As OLSysIInterop90.Mandant, ByVal lID As Integer) As obdeDor.abaAnalysenMerkmalKto
        ''' <summary>
        ''' Returns a String built from account group, account, article group, article and variant
        ''' id, plus the bOhnePlatzhalter flag. sTableName is optional; a call that omits it passes
        ''' "", because the default is compiled into the call through this declaration.
        ''' </summary>
        Function gsKtoMerkmaleClause(ByVal oMan As OLSysIInterop90.Mandant, ByVal sKtoGruppe As String, ByVal sKto As String, ByVal sArtikelGruppe As String, ByVal sArtikel As String, ByVal lAuspraegungId As Integer, ByVal bOhnePlatzhalter As Boolean, Optional ByVal sTableName As String = "") As String
    End Interface
    ''' <summary>
    ''' bLoad and bDelete key an item by article number, variant id and characteristic id together,
    ''' where dalnoViaAnalyse uses a single id. oWiederholungsTypen is read-only and returns the
    ''' abaWiederholungsTypen collection declared above.
    ''' </summary>
    Public Interface _abaArtikelAnalysenMerkmal
        Function bDelete(sArtikelnummer As String, lAuspraegungID As Integer, lMerkmalID As Integer, oErrors As OLSysIInterop90.ErrorCollection) As Boolean
        Function bInitialize(oMan As OLSysIInterop90.Mandant) As Boolean
        Function bLoad(sArtikelnummer As String, lAuspraegungID As Integer, lMerkmalID As Integer, oErrors As OLSysIInterop90.ErrorCollection) As Boolean
        Function bSave(oErrors As OLSysIInterop90.ErrorCollection) As Boolean
        Sub Clear()
        Sub CopyValues(oSource As obdeDor.abaArtikelAnalysenMerkmal, bOnlyInfos As Boolean)
        Sub Dispose()
        Property sArtikelnummer() As String
        Property lAuspraegungId() As Integer
        Property lMerkmalID() As Integer
        Property bAktiv() As Boolean
        Property nAnalyseIntervall() As Short
        Property nAnalyseIntervallCounter() As Short
        ReadOnly Property oAnalysenMerkmal() As obdeDor.abaAnalysenMerkmal
        ReadOnly Property oWiederholungsTypen() As obdeDor.abaWiederholungsTypen
        Property bDirty() As Boolean
        Property sSollwertText() As String
        Property sToleranzAbsolutMaxText() As String
        Property sToleranzAbsolutMinText() As String
        Property oNcSollwertNum() As draroRel.abaNullableCur
        Property oNcToleranzAbsolutMaxNum() As draroRel.abaNullableCur
        Property oNcToleranzAbsolutMinNum() As draroRel.abaNullableCur
        Property oNdtSollwertDate() As draroRel.abaNullableDate
        Property oNdtToleranzAbsolutMaxDate() As draroRel.abaNullableDate
        Property oNdtToleranzAbsolutMinDate() As draroRel.abaNullableDate
        Property sMde() As String
        Property sVeerbbar() As String
        Property bMitBelegdruck() As Boolean
        Property lAnalyseIntervallModus() As obdeDor.AnalyseIntervallModus
        Property sAnalyseIntervallModus() As String
        Property lPflichtwertModus() As obdeDor.PflichtwertModus
        Property sPflichtwertModus() As String
        Property nAnzeigeIndex() As Short
    End Interface
    ''' <summary>
    ''' Keyed by a single lID, declared as Int32 in bLoad and bDelete, which is the same type as the
    ''' Integer of the lID property. oArtAnalysenMerkmal links to abaArtikelAnalysenMerkmal.
    ''' cBewertung is a plain writable Decimal, whereas oNcBewertung on dalnoViaAnalyse is a
    ''' read-only nullable.
    ''' </summary>
    Public Interface _abaArtAnalysenMerkmalBew
        Function bDelete(lID As Int32, ByVal oErrors As OLSysIInterop90.ErrorCollection) As Boolean
        Function bInitialize(ByVal oMan As OLSysIInterop90.Mandant) As Boolean
        Function bLoad(lID As Int32, ByVal oErrors As OLSysIInterop90.ErrorCollection) As Boolean
        Function bSave(ByVal oErrors As OLSysIInterop90.ErrorCollection) As Boolean
        Sub Clear()
        Sub CopyValues(oSource As obdeDor.abaArtAnalysenMerkmalBew, ByVal bOnlyInfos As Boolean)
        Sub Dispose()
        ReadOnly Property lID() As Integer
        Property sArtikelnummer() As String
        Property lAuspraegungId() As Integer
        Property lMerkmalID() As Integer
        ReadOnly Property oArtAnalysenMerkmal() As obdeDor.abaArtikelAnalysenMerkmal
        Property bDirty() As Boolean
        Property sOperator() As String
        Property sWertText() As String
        Property oNcWertNum() As draroRel.abaNullableCur
        Property oNdtWertDate() As draroRel.abaNullableDate
        Property cBewertung() As Decimal
    End Interface
    ''' <summary>
    ''' Batch items pass in and out as abaIChargenErw90.ChargenItem. Any object implementing that
    ''' interface, such as the Interop.ChargenItem wrapper, can be handed in.
    ''' </summary>
    Public Interface _ChargenFunctions
        Sub gAnalysenMerkmaleCopyDefaults(ByVal oMan As OLSysIInterop90.Mandant, ByVal sArtikel As String, ByVal lAuspraegungID As Integer, ByVal sCharge As String, ByVal sKto As String, ByVal lMode As obdeDor.ANALYSEN_COPY_MODES)
        Sub gAnalysenMerkmaleCopyDefaults2(ByVal oMan As OLSysIInterop90.Mandant, ByVal sArtikel As String, ByVal lAuspraegungID As Integer, ByVal sCharge As String, ByVal sKto As String, ByVal lWiederholungsID As Integer, ByVal oWiederholungsTyp As obdeDor.abaWiederholungsTyp, ByVal sProbenPalette As String, ByVal sProbenQuelle As String, ByVal lMode As obdeDor.ANALYSEN_COPY_MODES)
        Sub gAnalysenMerkmaleCopyIntervallDefaults(ByVal oMan As OLSysIInterop90.Mandant, ByVal sArtikel As String, ByVal lAuspraegungID As Integer, ByVal sCharge As String, ByVal sKto As String, ByVal lMode As obdeDor.ANALYSEN_COPY_MODES)
        ''' <summary>
        ''' The optional defaults are compiled into calls made through this interface. Omitting them
        ''' passes 0@ as target quantity, False for bForceNewCharge and Nothing as the error
        ''' collection.
        ''' </summary>
        Function gbArtikelSetCharge(ByVal oMan As OLSysIInterop90.Mandant, ByVal oChargenItem As abaIChargenErw90.ChargenItem, Optional ByVal cSollmengeFA As Decimal = 0@, Optional ByVal bForceNewCharge As Boolean = False, Optional ByVal oErrors As OLSysIInterop90.ErrorCollection = Nothing) As Boolean
        Function goCurrentCharge(ByVal oMan As OLSysIInterop90.Mandant, ByVal sArtikel As String, ByVal lAuspraegungID As Integer, Optional ByVal sMaschinennummer As String = "", Optional ByVal lFAID As Integer = 0, Optional ByVal lSchichtID As Integer = 0) As abaIChargenErw90.ChargenItem
        Function gsCreateChargeExample(ByVal oMan As OLSysIInterop90.Mandant, ByVal oChargenItem As abaIChargenErw90.ChargenItem, ByVal oErrors As OLSysIInterop90.ErrorCollection) As String
        Function goCreateCharge(ByVal oMan As OLSysIInterop90.Mandant, ByVal oChargenItem As abaIChargenErw90.ChargenItem, ByVal sChargeDefault As String, ByVal bNoRecalc As Boolean, ByVal oErrors As OLSysIInterop90.ErrorCollection, Optional ByVal bEtikettSpool As Boolean = True) As abaIChargenErw90.ChargenItem
        Function gbInsertCharge(ByVal oMan As OLSysIInterop90.Mandant, ByVal oChargenItem As abaIChargenErw90.ChargenItem, ByVal oErrors As OLSysIInterop90.ErrorCollection) As Boolean
        ''' <summary>
        ''' Each 2-suffixed variant, here and for goGenerateCharge, differs from its plain form only
        ''' by the draroRel.SECURITY_APPS parameter placed before the batch item.
        ''' </summary>
        Function gbInsertCharge2(ByVal oMan As OLSysIInterop90.Mandant, ByVal lSecurityApp As draroRel.SECURITY_APPS, ByVal oChargenItem As abaIChargenErw90.ChargenItem, ByVal oErrors As OLSysIInterop90.ErrorCollection) As Boolean
        Function goGenerateCharge(ByVal oMan As OLSysIInterop90.Mandant, ByVal oChargenItem As abaIChargenErw90.ChargenItem, ByVal oErrors As OLSysIInterop90.ErrorCollection) As abaIChargenErw90.ChargenItem
        Function goGenerateCharge2(ByVal oMan As OLSysIInterop90.Mandant, ByVal lSecurityApp As draroRel.SECURITY_APPS, ByVal oChargenItem As abaIChargenErw90.ChargenItem, ByVal oErrors As OLSysIInterop90.ErrorCollection) As abaIChargenErw90.ChargenItem
        ''' <summary>
        ''' A call that omits the optional arguments passes #1/1/1900# as expiry date, 0 as faid and
        ''' Nothing as errors.
        ''' </summary>
        Function gdtChargeCalcMHD(ByVal man As OLSysIInterop90.Mandant, ByVal artikel As String, ByVal produktionsdatum As Date, Optional ByVal verfallsdatum As Date = #1/1/1900#, Optional ByVal faid As Integer = 0, Optional ByVal errors As OLSysIInterop90.ErrorCollection = Nothing) As Date
        ''' <summary>
        ''' Each Rekursiv member has exactly the same parameter list as its plain counterpart.
        ''' lCountUpdated is ByRef, so the count written by the implementation lands in the caller's
        ''' variable.
        ''' </summary>
        Sub gChargeFreigeben(ByVal oMan As OLSysIInterop90.Mandant, ByVal sArtikel As String, ByVal lAuspraegungID As Integer, ByVal sCharge As String, ByVal bMitPaletten As Boolean, ByRef lCountUpdated As Integer, ByVal oErrors As OLSysIInterop90.ErrorCollection)
        Sub gChargeFreigebenRekursiv(ByVal oMan As OLSysIInterop90.Mandant, ByVal sArtikel As String, ByVal lAuspraegungID As Integer, ByVal sCharge As String, ByVal bMitPaletten As Boolean, ByRef lCountUpdated As Integer, ByVal oErrors As OLSysIInterop90.ErrorCollection)
        Sub gChargeSperrgrundAendern(ByVal oMan As OLSysIInterop90.Mandant, ByVal sArtikel As String, ByVal lAuspraegungID As Integer, ByVal sCharge As String, ByVal bFreigabe As Boolean, ByVal lSperrgrund As Integer, ByVal sMassnahme As String, ByVal sKommentar As String, ByVal sBezeichnung As String, ByVal bMitPaletten As Boolean, ByRef lCountUpdated As Integer, ByVal oErrors As OLSysIInterop90.ErrorCollection)
        Sub gChargeSperrgrundAendernRekursiv(ByVal oMan As OLSysIInterop90.Mandant, ByVal sArtikel As String, ByVal lAuspraegungID As Integer, ByVal sCharge As String, ByVal bFreigabe As Boolean, ByVal lSperrgrund As Integer, ByVal sMassnahme As String, ByVal sKommentar As String, ByVal sBezeichnung As String, ByVal bMitPaletten As Boolean, ByRef lCountUpdated As Integer, ByVal oErrors As OLSysIInterop90.ErrorCollection)
        Function gbChargeInaktivSetzen(ByVal oMan As OLSysIInterop90.Mandant, ByVal sArtikel As String, ByVal lAuspraegungID As Integer, ByVal sCharge As String, ByVal oErrors As OLSysIInterop90.ErrorCollection, ByVal bMitPaletten As Boolean, ByRef lCountUpdated As Integer) As Boolean
        Sub gChargenwechsel(ByVal man As OLSysIInterop90.Mandant, ByVal artikel As String, ByVal lAuspraegungID As Integer, ByVal maschinennummer As String, ByVal faid As Integer, ByVal langtext As String, ByVal errors As OLSysIInterop90.ErrorCollection)
        ''' <summary>
        ''' The pallet is given by the optional sNVE, nBelegjahr and sGUID, and bUseOwnTrans
        ''' defaults to True. lCountUpdated is Optional ByRef: when a caller omits it, Visual Basic
        ''' passes a temporary and the count is discarded.
        ''' </summary>
        Sub gPaletteSperrgrundAendern(ByVal oMan As OLSysIInterop90.Mandant, ByVal bFreigabe As Boolean, ByVal lSperrgrund As Integer, ByVal sBezeichnung As String, ByVal sMassnahme As String, ByVal sKommentar As String, ByVal oErrors As OLSysIInterop90.ErrorCollection, Optional ByVal sNVE As String = "", Optional ByVal nBelegjahr As Short = 0, Optional ByVal sGUID As String = "", Optional ByVal bUseOwnTrans As Boolean = True, Optional ByRef lCountUpdated As Integer = 0)
        Sub gPaletteFreigeben(ByVal oMan As OLSysIInterop90.Mandant, ByVal oErrors As OLSysIInterop90.ErrorCollection, Optional ByVal sNVE As String = "", Optional ByVal nBelegjahr As Short = 0, Optional ByVal sGUID As String = "", Optional ByVal bUseOwnTrans As Boolean = True, Optional ByRef lCountUpdated As Integer = 0)
        ''' <summary>
        ''' Here errors comes last and is optional. gPaletteFreigeben and gPaletteSperrgrundAendern
        ''' instead require oErrors before the optional pallet keys.
        ''' </summary>
        Function gbPaletteInaktivSetzen(ByVal man As OLSysIInterop90.Mandant, Optional ByVal nve As String = "", Optional ByVal belegjahr As Short = 0, Optional ByVal guid As String = "", Optional ByVal useOwnTrans As Boolean = True, Optional ByRef countUpdated As Integer = 0, Optional ByVal errors As OLSysIInterop90.ErrorCollection = Nothing) As Boolean
        Sub gChargeSonderfreigabeAendern(ByVal oMan As OLSysIInterop90.Mandant, ByVal sArtikel As String, ByVal lAuspraegungID As Integer, ByVal sCharge As String, ByVal bAktiv As Boolean, ByVal lSonderfreigabe As Integer, ByVal sBezeichnung As String, ByVal bMitPaletten As Boolean, ByRef lCountUpdated As Integer, ByVal oErrors As OLSysIInterop90.ErrorCollection)
        Sub gChargeSonderfreigabeAendernRekursiv(ByVal oMan As OLSysIInterop90.Mandant, ByVal sArtikel As String, ByVal lAuspraegungID As Integer, ByVal sCharge As String, ByVal bAktiv As Boolean, ByVal lSonderfreigabe As Integer, ByVal sBezeichnung As String, ByVal bMitPaletten As Boolean, ByRef lCountUpdated As Integer, ByVal oErrors As OLSysIInterop90.ErrorCollection)
        Sub gPaletteSonderfreigabeAendern(ByVal oMan As OLSysIInterop90.Mandant, ByVal bAktiv As Boolean, ByVal lSonderfreigabe As Integer, ByVal sBezeichnung As String, ByVal oErrors As OLSysIInterop90.ErrorCollection, Optional ByVal sNVE As String = "", Optional ByVal nBelegjahr As Short = 0, Optional ByVal sGUID As String = "", Optional ByVal bUseOwnTrans As Boolean = True, Optional ByRef lCountUpdated As Integer = 0)
        Function glChargeCountPaletten(ByVal oMan As OLSysIInterop90.Mandant, ByVal sArtikel As String, ByVal lAuspraegungID As Integer, ByVal sCharge As String, ByVal bFreigabeStatusPruefen As Boolean, ByVal lFreigabeStatus As draroRel.abaFREIGABE_STATUS) As Integer
        ''' <summary>
        ''' Differs from glChargeCountPaletten by the extra bRekursiv parameter, typed Object. A
        ''' Boolean passed there is boxed, and a COM client sees a Variant.
        ''' </summary>
        Function glChargeCountWEPaletten(ByVal oMan As OLSysIInterop90.Mandant, ByVal sArtikel As String, ByVal lAuspraegungID As Integer, ByVal sCharge As String, ByVal bFreigabeStatusPruefen As Boolean, ByVal lFreigabeStatus As draroRel.abaFREIGABE_STATUS, ByVal bRekursiv As Object) As Integer
        Function gbChargeAddArbeitsplatz(ByVal oMan As OLSysIInterop90.Mandant, ByVal sArtikel As String, ByVal lAuspraegungID As Integer, ByVal sCharge As String, ByVal sMaschinennummer As String) As Boolean
        ''' <summary>
        ''' Takes one batch, a printer, a report, a label count and the preview flags, and returns
        ''' one abaChargeDruck. gProbenEtiketten takes only the company and errors, and returns an
        ''' abaChargeDruckCol.
        ''' </summary>
        Function gProbenEtikett(ByVal oMan As OLSysIInterop90.Mandant, ByVal sArtikel As String, ByVal lAuspraegungID As Integer, ByVal sCharge As String, ByVal sDrucker As String, ByVal sBericht As String, ByVal nAnzahlEtiketten As Short, ByVal bPreview As Boolean, ByVal bPreviewManuellGesetzt As Boolean, ByVal oErrors As OLSysIInterop90.ErrorCollection) As obdeDor.abaChargeDruck
        Function gProbenEtiketten(oMan As OLSysIInterop90.Mandant, oErrors As OLSysIInterop90.ErrorCollection) As obdeDor.abaChargeDruckCol
    End Interface
    Public Interface BasicFunctions
        Inherits _BasicFunctions
        ''' <summary>
        ''' A read-only property with four parameters. Visual Basic callers write gbChargeExist(man,
        ''' artikel, auspraegungId, charge) as if calling a function, and it cannot be assigned.
        ''' </summary>
        ReadOnly Property gbChargeExist(man As Mandant, artikel As String, auspraegungId As Integer, charge As String) As Boolean
    End Interface
    ''' <summary>
    ''' Each coclass interface from here on adds nothing to its underscored default interface. A
    ''' variable of either type therefore offers the same members.
    ''' </summary>
    Public Interface abaSollCharge
        Inherits _abaSollCharge
    End Interface
    Public Interface abaSollChargen
        Inherits _abaSollChargen
    End Interface
    Public Interface abaWiederholungsTyp
        Inherits _abaWiederholungsTyp
    End Interface
    Public Interface abaWiederholungsTypen
        Inherits _abaWiederholungsTypen
    End Interface
    Public Interface abaPpsAuftraege
        Inherits _abaPpsAuftraege
    End Interface
    Public Interface abaIFAuftrag
        Inherits _abaIFAuftrag
    End Interface
    Public Interface dalnoViaAnalyse
        Inherits _dalnoViaAnalyse
    End Interface
    Public Interface abaAnalysenMerkmalKto
        Inherits _abaAnalysenMerkmalKto
    End Interface
    Public Interface abaAnalysenMerkmalKtoDtPr
        Inherits _abaAnalysenMerkmalKtoDtPr
    End Interface
    Public Interface abaArtikelAnalysenMerkmal
        Inherits _abaArtikelAnalysenMerkmal
    End Interface
    Public Interface abaArtAnalysenMerkmalBew
        Inherits _abaArtAnalysenMerkmalBew
    End Interface
    ''' <summary>
    ''' Combines the methods of _ChargenFunctions with the events of __ChargenFunctions_Event. A
    ''' WithEvents variable of this type can therefore call the functions and handle MeterInit,
    ''' MeterUpdate, MeterRemove, StatusInit and StatusRemove.
    ''' </summary>
    Public Interface ChargenFunctions
        Inherits _ChargenFunctions, __ChargenFunctions_Event
    End Interface
    Public Interface ChargenDataProvider
        Inherits _ChargenDataProvider
    End Interface
    Public Interface ChargenAnalysenDataProv
        Inherits _ChargenAnalysenDataProv
    End Interface
    Public Interface abaChargeDruck
        Inherits _abaChargeDruck
    End Interface
    Public Interface abaChargeDruckCol
        Inherits _abaChargeDruckCol
    End Interface
    Public Interface _abaEnum
    End Interface
    Public Interface abaEnum
        Inherits _abaEnum
    End Interface
    ''' <summary>
    ''' abaAnalysenMerkmal and abaAnalysenMerkmaleKto declare no members and have no default
    ''' interface, as do _abaEnum and abaEnum above. Implementing them gives the Interop classes
    ''' their COM type and nothing more, for instance as the result type of oAnalysenMerkmal.
    ''' </summary>
    Public Interface abaAnalysenMerkmal
    End Interface
    Public Interface abaAnalysenMerkmaleKto
    End Interface

    ' the events of ChargenFunctions (source interface __ChargenFunctions)
    Public Delegate Sub __ChargenFunctions_MeterInitEventHandler(ByVal sText As String, ByVal lCount As Integer)
    ''' <summary>
    ''' These delegates match the Subs of __ChargenFunctions one for one. Only MeterInit carries a
    ''' text and a count, and only StatusInit a text; the other three have no arguments.
    ''' </summary>
    Public Delegate Sub __ChargenFunctions_MeterUpdateEventHandler()
    Public Delegate Sub __ChargenFunctions_MeterRemoveEventHandler()
    Public Delegate Sub __ChargenFunctions_StatusInitEventHandler(ByVal sText As String)
    Public Delegate Sub __ChargenFunctions_StatusRemoveEventHandler()
    ''' <summary>
    ''' The same five members as plain Subs, in the sink form a client implements.
    ''' __ChargenFunctions_Event below declares them as events, and that is the form
    ''' ChargenFunctions inherits.
    ''' </summary>
    Public Interface __ChargenFunctions
        Sub MeterInit(ByVal sText As String, ByVal lCount As Integer)
        Sub MeterUpdate()
        Sub MeterRemove()
        Sub StatusInit(ByVal sText As String)
        Sub StatusRemove()
    End Interface
    Public Interface __ChargenFunctions_Event
        Event MeterInit As __ChargenFunctions_MeterInitEventHandler
        Event MeterUpdate As __ChargenFunctions_MeterUpdateEventHandler
        Event MeterRemove As __ChargenFunctions_MeterRemoveEventHandler
        Event StatusInit As __ChargenFunctions_StatusInitEventHandler
        Event StatusRemove As __ChargenFunctions_StatusRemoveEventHandler
    End Interface

    ' enumerations of the type library, numbered as 173's enumerations of the same meaning
    Public Enum AnalyseIntervallModus
        ''' <summary>
        ''' The type of lAnalyseIntervallModus on both abaAnalysenMerkmalKto and
        ''' abaArtikelAnalysenMerkmal.
        ''' </summary>
        modusAnzahl = 0
        modusTage = 1
        modusStunden = 2
    End Enum
    Public Enum PflichtwertModus
        ''' <summary>
        ''' The type of lPflichtwertModus on the same two interfaces.
        ''' </summary>
        modusKeinPflichtwert = 0
        modusPflichtwert = 1
        modusInToleranz = 2
    End Enum
    Public Enum ANALYSEN_COPY_MODES
        ''' <summary>
        ''' The lMode of gAnalysenMerkmaleCopyDefaults, gAnalysenMerkmaleCopyDefaults2 and
        ''' gAnalysenMerkmaleCopyIntervallDefaults.
        ''' </summary>
        AnalysenCopyModeArtikel = 0
        AnalysenCopyModeCharge = 1
        AnalysenCopyModeKonto = 2
    End Enum
    Public Enum AnalysenMerkmaleAbfBereich
        ''' <summary>
        ''' Passed to Initialize and SetAbfBereich of abaAnalysenMerkmalKto, and read back through
        ''' its lAbfBereich.
        ''' </summary>
        AnaMerkmAbfBereichStamm = 0
        AnaMerkmAbfBereichEinkauf = 1
        AnaMerkmAbfBereichVerkauf = 2
    End Enum
    Public Enum ChargeAnalyseAbfrage
        ''' <summary>
        ''' The only enumeration here with a negative member. A test such as value &gt; keineAnzeige
        ''' holds for ArtikelbezogeneAnzeige (1) but not for ImmerAnzeige (-1). No member of the
        ''' interfaces in this file takes this type.
        ''' </summary>
        ImmerAnzeige = -1
        keineAnzeige = 0
        ArtikelbezogeneAnzeige = 1
    End Enum

End Namespace
