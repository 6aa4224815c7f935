' Declares a COM interface, identified by a fixed GUID, through which .NET code calls an external
' component. It has three kinds of members. Output functions return strings built from a document
' object. Typed record functions take one record object each and return Boolean. Many read/write
' properties carry settings and intermediate values, so callers set them on the same object
' instead of passing them as arguments. Every call is a COM call: strings travel as BSTR, Object
' as VARIANT, Array as SAFEARRAY, and Decimal marked Currency as COM CURRENCY.
Imports System.Runtime.InteropServices

Namespace abaIEdifactTools90
''' <summary>
''' ComImport with TypeIdentifier lets the runtime treat this interface as equivalent to any other
''' declaration with the same GUID, so a cast from the COM object succeeds without a shared interop
''' assembly. Calls bind by vtable slot in declaration order. Inserting, removing or reordering a
''' member below therefore sends every later call to the wrong slot, and changing the GUID breaks
''' the cast.
''' </summary>
<ComImport(), Guid("50B9DA96-3EB5-43D2-BB76-9F9916C369B9"), TypeIdentifier()>
Public Interface _clsMain
    ''' <summary>
    ''' Indexed properties take a by-value 16-bit index, used as obj.ReliSteuercode(i). Any range
    ''' check on i is the implementation's job, and an index above 32767 fails in the caller's
    ''' conversion to Int16 before the call is made.
    ''' </summary>
    Property ReliSteuercode(nindex As Int16) As Int16
    Property ReliMwBetrag(nindex As Int16) As Double
    Property ReliMwPflichtBetrag(nindex As Int16) As Double
    Property Warenbetragswert(nindex As Int16) As Double
    Property RGSteuercode(nindex As Int16) As Int16
    Property RGRabattBetrag(nindex As Int16) As Double
    Property RGRabattBasis(nindex As Int16) As Double

    ''' <summary>
    ''' Every parameter is ByRef, so COM receives pointers and the implementation may overwrite the
    ''' caller's variables, including the beleg reference itself. Pass a copy in a local if the
    ''' original value must survive the call.
    ''' </summary>
    Function AusgabeSatzEDI1(ByRef beleg As OLAbfIBeleg90.AbfBeleg, ByRef nVersion As Int16, ByRef Tabellenname As String, ByRef Satzlaenge As Int16, ByRef EDIBelegart As String) As String
    Function AusgabeSatzEDI2(ByRef beleg As OLAbfIBeleg90.AbfBeleg, ByRef nVersion As Int16, ByRef Tabellenname As String, ByRef Satzlaenge As Int16, ByRef EDIBelegart As String) As String
    ''' <summary>
    ''' ELBELORWertx and the result are Object and travel as VARIANT. The returned subtype is chosen by
    ''' the implementation, so check it before converting.
    ''' </summary>
    Function KonvertierterWert(ByRef Uebersetzung As String, ByRef art As Int16, ByRef ELBELORWertx As Object, ByRef beleg As OLAbfIBeleg90.AbfBeleg, ByRef nLaenge As Int16) As Object
    ''' <summary>
    ''' These lookups also take their arguments ByRef. A literal, constant or property passed here
    ''' is copied into a temporary by VB, so any value the callee writes back is silently dropped.
    ''' </summary>
    Function eigeneAdresse(ByRef Param As Int16) As String
    Function AdresseAusKto(ByRef ktox As String, ByRef Param As Int16) As String
    Function AdresseAusNummer(ByRef adresse As Integer, ByRef Param As Int16) As String
    Function AdresseFW(ByRef Param As Int16) As String
    Function Referenz_Adresse(ByRef Kto_nr As String) As String
    Function Referenz_Kontokorrent(ByRef Kto_nr As String) As String
    Function Anschrift1(ByRef Kto_nr As String) As String
    Function Anschrift2(ByRef Kto_nr As String) As String
    Function AnschriftNeu(ByRef Kto_nr As String, ByRef Protokollart As String) As String
    Function KundenNr1(ByRef Kto_nr As String, ByRef Protokollart As String) As String
    Function Kundennr2(ByRef Kto_nr As String, ByRef Protokollart As String) As String
    Function ILNKunde(ByRef Kto_nr As String, ByRef Protokollart As String) As String
    ''' <summary>
    ''' Integer is 32-bit here and maps to a COM long, whereas the Int16 parameters elsewhere map to
    ''' a COM short.
    ''' </summary>
    Function Vorgangsnummer(ByRef Belegnummer As Integer) As Integer
    Function FKTILN(ByRef ILN As String) As String
    ''' <summary>
    ''' Decimal marked Currency travels as COM CURRENCY, a 64-bit integer scaled by 10,000. Only
    ''' four decimal places survive, so 12.34567 arrives as 12.3457, and a value outside about ±922
    ''' trillion raises an overflow before the call. cRate is ByRef, so a rate written back by the
    ''' implementation reaches the caller in the same format.
    ''' </summary>
    Function dUmrechnungCalcEW(ByRef sWkz As String, <MarshalAs(UnmanagedType.Currency)> ByRef dBetrag As Decimal, ByRef dtDatum As Date, <MarshalAs(UnmanagedType.Currency)> ByRef cRate As Decimal) As <MarshalAs(UnmanagedType.Currency)> Decimal
    ''' <summary>
    ''' Same Currency and ByRef rules as dUmrechnungCalcEW; both currency codes are passed ByRef as
    ''' well.
    ''' </summary>
    Function dUmrechnungCalcFW(ByRef sWKZFW As String, ByRef saktWKz As String, <MarshalAs(UnmanagedType.Currency)> ByRef dBetrag As Decimal, ByRef dtDatum As Date, <MarshalAs(UnmanagedType.Currency)> ByRef cRate As Decimal) As <MarshalAs(UnmanagedType.Currency)> Decimal
    Function USER_FeldnameInTabelleErmitteln(ByRef BezeichnungProgramm As String) As String
    Function FeldnamefuerSchlusselInTabelleErmitteln(ByRef SchluesselProgramm As String) As String
    Function sWertUserFeldArtikelstamm(ByRef sArtikelnummer As String, ByRef FeldnameInTabelle As String) As String
    Function dWertUserFeldArtikelstamm(ByRef sArtikelnummer As String, ByRef FeldnameInTabelle As String) As Double
    Function sWert_ELBELORChargen(ByRef sArtikelnummer As String, ByRef sCharge As String, ByRef FeldnameInTabelle As String) As String
    ''' <summary>
    ''' Both subs take no arguments and return nothing. Their effect can only show up in this
    ''' object's properties or in state outside it.
    ''' </summary>
    Sub EDIFehlerLoeschenAlle()
    Sub EDIFehlerZuweisen()

    ''' <summary>
    ''' Plain get/set properties from here on. Int16 members hold only -32768 to 32767 and Integer
    ''' members are 32-bit, so a wider .NET value must be narrowed before assignment or the
    ''' conversion throws.
    ''' </summary>
    Property nGlobalVersion As Int16
    Property nProgrammversion As Int16
    Property sProtokollName As String
    Property sGlobalVersandeinheit As String
    Property NameUserEDIEANEinzel As String
    Property testID As Integer
    Property nDateinummerTestreport As Int16
    Property sDateinameTestreport As String
    Property EDIFehler As Integer
    Property EDIFehlerSumme As Integer
    ''' <summary>
    ''' These properties hold references to objects of the OLAbfIBeleg90 library. They are exchanged
    ''' as interface pointers, not as values.
    ''' </summary>
    Property oBeleg As OLAbfIBeleg90.AbfBeleg
    Property oZKD As OLAbfIBeleg90.AbfBelegZKD
    Property opos As OLAbfIBeleg90.AbfBelegPosition
    Property oSteuer As OLAbfIBeleg90.AbfBelegSteuer
    Property oZuschlag As OLAbfIBeleg90.AbfBelegZuschlag
    Property oStck As OLAbfIBeleg90.AbfBelegStueckliste
    Property UPOSKennzeichen As Int16
    Property PosIndex As Integer
    Property eigeneILN As String
    Property eigeneAPI As String
    Property Relirabatt As Double
    Property ILNZahlungsleistender As String
    Property UIDPartner As String
    Property SteuernummerPartner As String
    Property ILNRgEmpfaenger As String
    Property Abkommensnummer As Int16
    Property Abkommensdatum As String
    Property ReliNr As String
    Property ReliEndbetrag As Double
    Property LieferantenNR As String
    Property LieferantenNRADR As String
    Property Belegkennzeichen As String
    Property DateiPfad As String
    Property Dateiname As String
    Property Protokollkopf1 As String
    Property ReliZKD As String
    Property RechnungsempfaengerKTO As String
    Property KTO_FW As String
    Property NameRest1 As String
    Property LiefListGesamtPaletten As Double
    Property LiefListGesamtmenge As Double
    Property LiefAnzPositionen As Int16
    Property LiefAnzTextPositionen As Int16
    Property LangtextRest1 As String
    Property LangtextRest2 As String
    Property LangtextRest3 As String
    Property LangtextRest4 As String
    Property PartnerName As String
    Property ProtokollName1 As String
    Property WKZRgListe As String
    Property Belegezaehler As Int16
    Property nRabattstufe As Int16
    Property sSatzartergaenzung As String
    Property ILNReliEmpfaenger As String
    Property sAdressgruppe As String
    Property RGRabattSatz As Double
    Property RGRabatttext As String
    Property USER_FeldnameInTabelle As String
    Property AnzahlPalettenfuerArtikel As Integer
    Property GesamtAnzahlPalettenListe As Integer
    Property GesamtAnzahlPalettenLieferschein As Integer
    Property PositionsnummerTeilcharge As Integer
    Property lPalIDGlobal As Integer
    Property sMerkenArtikelnummerFuerDLL As String
    Property sKundennummer1 As String
    Property sEntgeltMinderungUstStammdaten As String
    Property sEntgeltMinderungUst As String
    Property sEntgeltMinderungUst1 As String
    Property sEntgeltMinderungUst2 As String
    Property sEntgeltMinderungUst3 As String
    Property sEntgeltMinderungUst4 As String
    Property sEntgeltMinderungUst5 As String
    Property sarb As String
    Property nTestkennzeichen As Int16
    Property sBelegkennzeichenAuftrag As String
    Property sBelegkennzeichenAuftragSQL As String
    Property LiefNR100 As String
    Property KondEbene As Integer
    ''' <summary>
    ''' Currency properties follow the same four-decimal, fixed-range rule as the conversion
    ''' functions. Sums accumulated in them lose any fifth decimal place on each assignment.
    ''' </summary>
    Property KondBasis As <MarshalAs(UnmanagedType.Currency)> Decimal
    Property KondBetrag As <MarshalAs(UnmanagedType.Currency)> Decimal
    Property KonditionSatz As <MarshalAs(UnmanagedType.Currency)> Decimal
    Property KonditionGruppe As String
    Property KondBezeichnungListe As String
    Property KondBezeichnungGruppe As String
    Property bKonditionenExistMerken As Boolean
    Property iKonditionenStufe As Int16
    Property nAnzahlArtikelpositionen As Int16
    Property cSummeKonditionenJePosition As <MarshalAs(UnmanagedType.Currency)> Decimal
    Property cSummeKonditionenJeBeleg As <MarshalAs(UnmanagedType.Currency)> Decimal
    Property iRabatt As Int16
    Property Steuersatzcur As <MarshalAs(UnmanagedType.Currency)> Decimal
    Property bTestreportSchreiben As Boolean
    Property EDIFehlerIndex As Int16
    Property sCrossdocking As String
    Property ddBestellmenge As Double
    Property sKennzeichenTeillieferung As String
    Property sReferenzBelegnummer As String
    Property sBelegkennzeichenLieferschein As String
    Property sBelegkennzeichenLieferscheinSQL As String
    Property sReferenzNummerAuftrag As String
    Property sLieferantenNRPartnerGrundlagen As String
    Property sTourPartnerGrundlagen As String
    Property sVersandartPartnerGrundlagen As String
    Property aktuellePos As Int16
    Property aktuelleStk As Int16
    Property aktuellerZuschlag As Int16
    Property mUSERGewichte As Boolean
    Property MitarbeiterName As String
    Property MitarbeiterTel As String
    Property MitarbeiterFax As String
    Property MitarbeiterEmail As String

    Function sWertPalette(ByRef lPalID As Integer, ByRef FeldnameInTabelle As String) As String
    Function sWertabaVKPalettenPos(ByRef sVersandeinheit As String, ByRef FeldnameInTabelle As String, ByRef pos As OLAbfIBeleg90.AbfBelegPosition) As String
    Function dWertabaVKPalettenPos(ByRef sVersandeinheit As String, ByRef FeldnameInTabelle As String, ByRef pos As OLAbfIBeleg90.AbfBelegPosition) As Double
    Function dWertPalette(ByRef lPalID As Integer, ByRef FeldnameInTabelle As String) As Double
    ''' <summary>
    ''' oAddIn is marshalled as IDispatch, so whatever is passed must be exposed to COM with a
    ''' dispatch interface. Being ByRef, the reference can come back replaced.
    ''' </summary>
    Function gsOpenParameters(ByRef nMode As Int16, ByRef oMandant As OLSysIInterop90.Mandant, <MarshalAs(UnmanagedType.IDispatch)> ByRef oAddIn As Object) As String
    ''' <summary>
    ''' vlngFunction has no ByRef and is passed by value. rvntParams travels as a SAFEARRAY by
    ''' reference, so the implementation can change its elements or return a different array. The
    ''' Object result is a VARIANT whose subtype depends on the implementation and must be checked
    ''' before conversion.
    ''' </summary>
    Function vntUniversal(vlngFunction As Integer, ByRef rvntParams As Array) As Object

    Property Wert1Integer As Int16
    Property Wert2Integer As Int16
    Property Wert3Integer As Int16
    Property Wert1Decimal As Double
    Property Wert2Decimal As Double
    Property Wert3Decimal As Double
    Property Wert1String As String
    Property Wert2String As String
    Property Wert3String As String
    Property Wert4String As String
    Property Wert5String As String
    Property Wert6String As String
    Property Wert7String As String
    Property Wert8String As String
    Property Wert9String As String
    Property Wert10String As String

    ''' <summary>
    ''' The input record string is passed ByRef like the other arguments. The Boolean result crosses
    ''' COM as VARIANT_BOOL, where true is -1, and interop converts it back to a .NET Boolean.
    ''' </summary>
    Function eingabesatzEDI2(ByRef eingabesatz As String, ByRef Tabellenname As String, ByRef nVersion As Int16, ByRef EDIBelegart As String) As Boolean

    ''' <summary>
    ''' Each record function takes one typed record from its own interop library, ByRef, and returns
    ''' a Boolean. Because the record is ByRef, the implementation may replace the caller's record
    ''' variable, not only read it.
    ''' </summary>
    Function SatzBE050(ByRef be050 As abaIEdifactBE90.EDI_BE050) As Boolean
    Function SatzBE100(ByRef be100 As abaIEdifactBE90.EDI_BE100) As Boolean
    Function SatzBE105(ByRef be105 As abaIEdifactBE90.EDI_BE105) As Boolean
    Function SatzBE120(ByRef be120 As abaIEdifactBE90.EDI_BE120) As Boolean
    Function SatzBE200(ByRef be200 As abaIEdifactBE90.EDI_BE200) As Boolean
    Function SatzBE205(ByRef be205 As abaIEdifactBE90.EDI_BE205) As Boolean
    Function SatzBE280(ByRef be280 As abaIEdifactBE90.EDI_BE280) As Boolean
    Function eingabesatzEDI1(ByRef eingabesatz As String, ByRef Tabellenname As String, ByRef nVersion As Int16, ByRef EDIBelegart As String) As Boolean

    'BEST Satzarten
    Function Satzbest0(ByRef best0 As abaIEdifactBest90.EDI_Best0) As Boolean
    ''' <summary>
    ''' The BEST record functions use the same pattern with types from abaIEdifactBest90.
    ''' </summary>
    Function Satzbest120(ByRef best120 As abaIEdifactBest90.EDI_Best120) As Boolean
    Function Satzbest50(ByRef best50 As abaIEdifactBest90.EDI_Best50) As Boolean
    Function SatzbestPos(ByRef bestPos As abaIEdifactBest90.EDI_BestPos) As Boolean
    Function SatzbestPosText(ByRef bestPosText As abaIEdifactBest90.EDI_BestPosText) As Boolean
    Function Satzbest110(ByRef best110 As abaIEdifactBest90.EDI_Best110) As Boolean
    Function Satzbest115(ByRef best115 As abaIEdifactBest90.EDI_Best115) As Boolean
    Function Satzbest130(ByRef best130 As abaIEdifactBest90.EDI_Best130) As Boolean
    Function Satzbest190(ByRef best190 As abaIEdifactBest90.EDI_Best190) As Boolean
    Function Satzbest290(ByRef best290 As abaIEdifactBest90.EDI_Best290) As Boolean

    'ENDE BEST Satzarten

    Property BE_FehlerSumme As Integer

    ''' <summary>
    ''' These error properties are separate from EDIFehler and EDIFehlerSumme above, so code that
    ''' checks one set does not see the other.
    ''' </summary>
    Property BE_Fehler As Integer
    Property BE_Fehlertext As String
    Property bWarenempfIstAuftraggeber As Boolean

    ''' <summary>
    ''' IO record functions follow the same ByRef-record, Boolean-result pattern.
    ''' </summary>
    Function SatzIO050(ByRef IO050 As abaIEdifactIO90.EDI_IO050) As Boolean
    Function SatzIO100(ByRef IO100 As abaIEdifactIO90.EDI_IO100) As Boolean
    Function SatzIO110(ByRef IO110 As abaIEdifactIO90.EDI_IO110) As Boolean
    Function SatzIO115(ByRef IO115 As abaIEdifactIO90.EDI_IO115) As Boolean
    Function SatzIO120(ByRef IO120 As abaIEdifactIO90.EDI_IO120) As Boolean
    Function SatzIO200(ByRef IO200 As abaIEdifactIO90.EDI_IO200) As Boolean
    Function SatzIO210(ByRef IO210 As abaIEdifactIO90.EDI_IO210) As Boolean
    Function SatzIO220(ByRef IO220 As abaIEdifactIO90.EDI_IO220) As Boolean
    Function SatzIO300(ByRef IO300 As abaIEdifactIO90.EDI_IO300) As Boolean


    'IN/INL
    Function SatzIl050(ByRef IOl50 As abaIEdifactIL90.EDI_IL050) As Boolean
    ''' <summary>
    ''' VB identifiers are case-insensitive, so SatzIl050 above and this SatzIL group share one
    ''' namespace. A second member named SatzIL050 would clash with it.
    ''' </summary>
    Function SatzIL100(ByRef IL100 As abaIEdifactIL90.EDI_IL100) As Boolean
    Function SatzIL110(ByRef IL110 As abaIEdifactIL90.EDI_IL110) As Boolean
    Function SatzIL120(ByRef IL120 As abaIEdifactIL90.EDI_IL120) As Boolean
    Function SatzIL140(ByRef IL140 As abaIEdifactIL90.EDI_IL140) As Boolean
    Function SatzIL145(ByRef IL145 As abaIEdifactIL90.EDI_IL145) As Boolean
    Function SatzIL150(ByRef IL150 As abaIEdifactIL90.EDI_IL150) As Boolean
    Function SatzIL190(ByRef IL190 As abaIEdifactIL90.EDI_IL190) As Boolean
    Function SatzIL200(ByRef IL200 As abaIEdifactIL90.EDI_IL200) As Boolean
    Function SatzIL210(ByRef IL210 As abaIEdifactIL90.EDI_IL210) As Boolean
    Function SatzIL220(ByRef IL220 As abaIEdifactIL90.EDI_IL220) As Boolean
    Function SatzIL240(ByRef IL240 As abaIEdifactIL90.EDI_IL240) As Boolean
    Function SatzIL300(ByRef IL300 As abaIEdifactIL90.EDI_IL300) As Boolean

    'IN/INV
    Function SatzIV050(ByRef IV050 As abaIEdifactIV90.EDI_IV050) As Boolean
    ''' <summary>
    ''' IV record functions follow the same pattern.
    ''' </summary>
    Function SatzIV100(ByRef IV100 As abaIEdifactIV90.EDI_IV100) As Boolean
    Function SatzIV105(ByRef IV105 As abaIEdifactIV90.EDI_IV105) As Boolean
    Function SatzIV120(ByRef IV120 As abaIEdifactIV90.EDI_IV120) As Boolean
    Function SatzIV200(ByRef IV200 As abaIEdifactIV90.EDI_IV200) As Boolean
    Function SatzIV225(ByRef IV225 As abaIEdifactIV90.EDI_IV225) As Boolean

    'EDI SR
    Function SatzSR050(ByRef SR050 As abaIEdifactSR90.EDI_SR050) As Boolean
    ''' <summary>
    ''' SR record functions follow the same pattern.
    ''' </summary>
    Function SatzSR100(ByRef SR100 As abaIEdifactSR90.EDI_SR100) As Boolean
    Function SatzSR105(ByRef SR105 As abaIEdifactSR90.EDI_SR105) As Boolean
    Function SatzSR120(ByRef SR120 As abaIEdifactSR90.EDI_SR120) As Boolean
    Function SatzSR200(ByRef SR200 As abaIEdifactSR90.EDI_SR200) As Boolean

    'EDI PR
    Property PRArtikelnummer As String
    ''' <summary>
    ''' The PR properties below are get/set values with no parameters, so a caller can fill them one
    ''' by one before using them.
    ''' </summary>
    Property PRMatchcode As String
    Property PRArtikelgruppe As String
    Property PREANNummer As String
    Property PRAuspraegung1 As String
    Property PRAuspraegung2 As String
    Property PRBezeichnung1 As String
    Property PRBezeichnung2 As String
    Property PRHArtikelnummer As String
    Property PRSteuerklasse As Int16
    Property PRPreiseinheitVK As Int16
    Property PRVerkaufsmengeneinheit As String
    Property PRMengenart As Int16
    Property PRDezimalstellenVK As Int16
    Property PRArtikelgruppenBezeichnung As String
    ''' <summary>
    ''' Price properties marked Currency keep four decimal places; the Double properties elsewhere
    ''' carry no such limit.
    ''' </summary>
    Property cPREinzelpreisVK As <MarshalAs(UnmanagedType.Currency)> Decimal
    Property iPRListeIDVK As Int16
    Property sPRWkzVK As String
    ''' <summary>
    ''' Date properties travel as COM DATE, a double whose fractional part holds the time of day.
    ''' </summary>
    Property dPreislisteVonVK As Date
    Property dPreislisteBisVK As Date
    Property bPreislisteBisVK As Boolean
    Property cSteuersatzcurVK As <MarshalAs(UnmanagedType.Currency)> Decimal
    Property cPREinzelpreisENDV As <MarshalAs(UnmanagedType.Currency)> Decimal
    Property iPRListeIDENDV As Int16
    Property sPRWkzENDV As String
    Property bPRBruttopreisENDV As Boolean
    Property bPRRabattfaehigENDV As Boolean
    Property nPRNachkommastellenENDV As Int16
    Property dPreislisteVonENDV As Date
    Property dPreislisteBisENDV As Date
    Property bPreislisteBisENDV As Boolean
    Property cSteuersatzcurENDV As <MarshalAs(UnmanagedType.Currency)> Decimal
    Property PRURSPRUNGLAND As String
    Property cPRWert1 As <MarshalAs(UnmanagedType.Currency)> Decimal
    Property cPRWert2 As <MarshalAs(UnmanagedType.Currency)> Decimal
    Property PRText1 As String
    Property PRText2 As String
    Property PRText3 As String

    ''' <summary>
    ''' Unlike AusgabeSatzEDI1 and AusgabeSatzEDI2, this function receives no document object; only
    ''' the version, table name, record length and record type are passed, all ByRef.
    ''' </summary>
    Function AusgabeSatzPR(ByRef nVersion As Int16, ByRef Tabellenname As String, ByRef Satzlaenge As Int16, ByRef EDIBelegart As String) As String

    ''' <summary>
    ''' The Mandant reference is passed ByRef, so the implementation can replace the caller's
    ''' variable.
    ''' </summary>
    Function gReset(ByRef oMan As OLSysIInterop90.Mandant) As Boolean
    Property AddInRevision As String
    'EDI ZA
    Function SatzZA050(ByRef ZA050 As abaIEdifactZA90.EDI_ZA050) As Boolean
    ''' <summary>
    ''' ZA record functions follow the same ByRef-record, Boolean-result pattern.
    ''' </summary>
    Function SatzZA100(ByRef ZA100 As abaIEdifactZA90.EDI_ZA100) As Boolean
    Function SatzZA120(ByRef ZA120 As abaIEdifactZA90.EDI_ZA120) As Boolean
    Function SatzZA200(ByRef ZA200 As abaIEdifactZA90.EDI_ZA200) As Boolean
    Function SatzZA250(ByRef ZA250 As abaIEdifactZA90.EDI_ZA250) As Boolean
    Function SatzZA300(ByRef ZA300 As abaIEdifactZA90.EDI_ZA300) As Boolean
    ''' <summary>
    ''' The document is both received ByRef and returned, so after the call the caller's variable
    ''' and the result may point to different objects. Code that keeps an older copy of the
    ''' reference will not see a replacement.
    ''' </summary>
    Function BelegpositionenLoeschen(ByRef beleg As OLAbfIBeleg90.AbfBeleg) As OLAbfIBeleg90.AbfBeleg
    ''' <summary>
    ''' These subs take their arguments ByVal, so the implementation cannot replace the caller's
    ''' references. It can still change the objects those references point to.
    ''' </summary>
    Sub SetMengeart(ByVal belegPosition As OLAbfIBeleg90.AbfBelegPosition, ByVal mengenart As Int16)
    Sub CopyUserFieldsEdifactToBelegPosition(ByVal oMan As OLSysIInterop90.Mandant, ByVal belegPosition As OLAbfIBeleg90.AbfBelegPosition, ByVal userfieldsEDI As OLSysIInterop90.UserPropertyCollection)
    Sub CopyUserFieldsEdifactToBeleg(ByVal oMan As OLSysIInterop90.Mandant, ByVal beleg As OLAbfIBeleg90.AbfBeleg, ByVal userfieldsEDI As OLSysIInterop90.UserPropertyCollection)
    Sub RahmenvertragZuordnungAutomatisch(ByVal oMan As OLSysIInterop90.Mandant, ByVal beleg As OLAbfIBeleg90.AbfBeleg, ByVal belegPosition As OLAbfIBeleg90.AbfBelegPosition)
    ''' <summary>
    ''' erfassungsart is passed by value as its enum value. isDataService is ByRef, so its value
    ''' after the call may differ from the one passed in.
    ''' </summary>
    Function GetNewAbfBeleg(ByVal erfassungsart As OLAbfITool90.AbfErfassungsart, ByRef isDataService As Boolean) As OLAbfIBeleg90.AbfBeleg
End Interface
End Namespace
