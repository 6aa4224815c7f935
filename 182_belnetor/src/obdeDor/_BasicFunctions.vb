Imports System.Runtime.InteropServices
Imports abaIChargenGeneral90
Namespace obdeDor
''' <summary>
''' COM imports this interface by the Guid, and each member takes a vtable slot in declaration
''' order. Reordering, inserting or removing members, or changing a signature, breaks calls into the
''' existing COM implementation.
''' </summary>
<ComImport()> _
<Guid("90D95408-7F5E-453D-834E-320B74EC499E")> _
Public Interface _BasicFunctions
  ''' <summary>
  ''' Each licence check comes in a plain and a Dlg variant with the same signature. Keep both
  ''' adjacent, because their slots are fixed.
  ''' </summary>
  Function gbHatLizenzPalettenverwaltung(ByVal oMan As OLSysIInterop90.Mandant) As Boolean
  Function gbHatLizenzPalettenverwaltungDlg(ByVal oMan As OLSysIInterop90.Mandant) As Boolean
  Function gbHatLizenzChargenverwaltung(ByVal oMan As OLSysIInterop90.Mandant) As Boolean
  Function gbHatLizenzChargenverwaltungDlg(ByVal oMan As OLSysIInterop90.Mandant) As Boolean
  Function gbHatLizenzPalettenetikettierung(ByVal oMan As OLSysIInterop90.Mandant) As Boolean
  Function gbHatLizenzPalettenetikettierungDlg(ByVal oMan As OLSysIInterop90.Mandant) As Boolean
  ''' <summary>
  ''' Unlike the licence checks, this takes no Mandant argument.
  ''' </summary>
  Function gbHatPalettenverwaltung() As Boolean
  ''' <summary>
  ''' This is a parameterized read-only property, not a function, so callers read it with arguments.
  ''' </summary>
  ReadOnly Property gbArtikelOhneMHDBerechnung(ByVal oMan As OLSysIInterop90.Mandant, ByVal sArtikel As String) As Boolean
  ''' <summary>
  ''' Takes the same seven key values as gbInsertWareneinsatzCharge, so a caller can test for an
  ''' existing usage record before writing one.
  ''' </summary>
  Function gbChargenWareneinsatzVorhanden(ByVal oMan As OLSysIInterop90.Mandant, ByVal sArtikel As String, ByVal lAuspraegungId As Integer, ByVal sCharge As String, ByVal sWEArtikel As String, ByVal lWEAuspraegungID As Integer, ByVal sWECharge As String) As Boolean
  Function gbChargenProbenJePalette(ByVal oMan As OLSysIInterop90.Mandant, ByVal sArtikel As String, ByVal lErfassungsart As OLAbfITool90.AbfErfassungsart) As Boolean
  Function gsGetAktiveCharge(ByVal oMan As OLSysIInterop90.Mandant, ByVal sArtikelnummer As String, ByVal lAuspraegungId As Integer, ByVal sArbeitsplatz As String, ByVal dtBeginnDatum As Date) As String
  ''' <summary>
  ''' Hiermit erzeugen Sie einen Chargeneinsatz für die Chargengenaue Produktion.
  ''' </summary>
  ''' <param name="oMan">Das Mandantenobjekt, mit dem Sie die Funktionen ausführen</param>
  ''' <param name="sArtikel">Artikelnummer, von der Sie einen Chargeneinsatz erzeugen. </param>
  ''' <param name="lAuspraegungId">Ausprägung, in die Sie einen Chargeneinsatz zuordnen.</param>
  ''' <param name="sCharge">Charge der Ware, von der Sie einen Chargeneinsatz erzeugen. </param>
  ''' <param name="sWEArtikel">Wareneinsatz-Artikelnummer, die die Charge enthält. </param>
  ''' <param name="lWEAuspraegungID">Wareneinsatz-Ausprägung, die die Charge enthält.</param>
  ''' <param name="sWECharge">Charge des Wareneinsatzes, in dem sich die entsprechende Ware mit der Charge von sArtikel befindet</param>
  ''' <returns>Wahr, wenn der Eintrag erfolgreich geschrieben wurde, sonst Falsch.</returns>
  ''' <remarks>Prüfen Sie vorher, ob die Charge vorhanden ist, falls unbedingt notwendig, pflegen Sie diese erst mit der Methode gsPflegeCharge.</remarks>
  Function gbInsertWareneinsatzCharge(ByVal oMan As OLSysIInterop90.Mandant, ByVal sArtikel As String, ByVal lAuspraegungId As Integer, ByVal sCharge As String, ByVal sWEArtikel As String, ByVal lWEAuspraegungID As Integer, ByVal sWECharge As String, ByVal dtDatum As Date, ByVal sBemerkungen As String) As Boolean
  Function gbBelegartMitQSPruefungProtokoll(ByVal oMan As OLSysIInterop90.Mandant, ByVal sKennzeichen As String, ByVal lAbfErfassungsart As OLAbfITool90.AbfErfassungsart) As Boolean
  Function gnBelegartChargenAnalysenAbfrage(ByVal man As OLSysIInterop90.Mandant, ByVal kennzeichen As String, ByVal erfassungsart As OLAbfITool90.AbfErfassungsart) As ChargeAnalyseAbfrage
  ''' <summary>
  ''' erfassungsart is ByRef, so the implementation can overwrite the caller's variable. Do not pass
  ''' a value you need unchanged afterwards.
  ''' </summary>
  Function gbArtikelMitChargenAnalysen(ByVal man As OLSysIInterop90.Mandant, ByVal artikelnummer As String, ByRef erfassungsart As OLAbfITool90.AbfErfassungsart) As Boolean
  Function gbBelegartMitChargenAnalysenKto(ByVal oMan As OLSysIInterop90.Mandant, ByVal sKennzeichen As String, ByVal lAbfErfassungsart As OLAbfITool90.AbfErfassungsart) As Boolean
  Function gbBelegartMitChargenDialog(ByVal oMan As OLSysIInterop90.Mandant, ByVal sKennzeichen As String, ByVal lAbfErfassungsart As OLAbfITool90.AbfErfassungsart) As Boolean
  ''' <summary>
  ''' The return type is Short (16 bit). Widening it would not match the COM slot.
  ''' </summary>
  Function gnAnalysenMerkmalGetNks(ByVal oMan As OLSysIInterop90.Mandant, ByVal lMerkmalID As Integer) As Short
  Function gsAnalysenMerkmalGetBezeichnung(ByVal oMan As OLSysIInterop90.Mandant, ByVal lMerkmalID As Integer) As String
  ReadOnly Property goGetAnalysenMerkmaleKto(ByVal oBelegPosition As OLAbfIBeleg90.AbfBelegPosition) As abaAnalysenMerkmaleKto
  Function gsFreigabeStatusBezeichnung(ByVal oMan As OLSysIInterop90.Mandant, ByVal nFreigabeStatus As draroRel.abaFREIGABE_STATUS, ByVal bShortValue As Boolean) As String
  Function gnFreigabeStatusCharge(ByVal oMan As OLSysIInterop90.Mandant, ByVal sArtikel As String, ByVal lAuspraegungId As Integer, ByVal sCharge As String) As draroRel.abaFREIGABE_STATUS
  Function glAnalyseGetMaxFieldSize(ByVal oMan As OLSysIInterop90.Mandant) As Integer
  ''' <summary>
  ''' This is the inverse of gsArtikelCharge2ArtCharge. The three ByRef arguments receive the parts
  ''' split from sArtCharge.
  ''' </summary>
  Sub gArtCharge2ArtikelCharge(ByVal sArtCharge As String, ByRef sArtikel As String, ByRef lAuspraegungId As Integer, ByRef sCharge As String)
  Function gsArtikelCharge2ArtCharge(ByVal sArtikel As String, ByVal lAuspraegungId As Integer, ByVal sCharge As String) As String
  ''' <summary>
  ''' Omitting lAuspraegungId passes 0.
  ''' </summary>
  Function gsArtChargeFillUpAuspraegungID(ByVal sArtChargeOld As String, Optional ByVal lAuspraegungId As Integer = 0) As String
End Interface
End Namespace
