' Exposes Charge and Palette license checks, Charge lookups, analysis settings and release-status
' queries to COM clients under the ProgId obdeDor.BasicFunctions. Each COM call becomes a call to
' a shared function of the .NET Basic.BasicFunctions or Chargen.BasicFunctions class. Every
' Mandant (and Beleg position) argument is unwrapped first: it is cast to its Renlarex Interop90
' wrapper, and GetRealObject hands the inner .NET object to the shared function. Most String
' arguments pass through COMInteropHelper.HandleString before they are forwarded. .NET results
' that are objects are wrapped again in Interop classes so that COM receives an obdeDor interface.
Imports System
Imports System.Runtime.InteropServices
Imports OLSysIInterop90
Imports OLAbfITool90
Imports draroRel
Imports obdeDor
Imports Renlarex.Core.Tools

Namespace belnetor.OfficeLine.Wawi.RENROZO.Chargen.Interop
    ''' <summary>
    ''' With ClassInterfaceType.None and ComDefaultInterface, COM clients see only the members of
    ''' obdeDor._BasicFunctions. The fixed Guid gives the class the same COM identity every time it
    ''' is registered.
    ''' </summary>
    <ProgId("obdeDor.BasicFunctions")>
    <ComDefaultInterface(GetType(obdeDor._BasicFunctions))>
    <Guid("73a3d408-3321-4ae4-abd1-8544220a5558")>
    <ClassInterface(ClassInterfaceType.None)>
    Public Class BasicFunctions
        Implements obdeDor.BasicFunctions

        ''' <summary>
        ''' The wrapped .NET instance. Either constructor sets it, and no shown member reassigns it
        ''' afterwards.
        ''' </summary>
        Private _realObject As belnetor.OfficeLine.Wawi.RENROZO.Chargen.BasicFunctions

        ''' <summary>
        ''' COM activation through the ProgId needs this public parameterless constructor. It
        ''' creates a new inner instance for the wrapper.
        ''' </summary>
        Public Sub New()
            _realObject = New belnetor.OfficeLine.Wawi.RENROZO.Chargen.BasicFunctions
        End Sub

        ''' <summary>
        ''' Lets .NET code wrap an instance it already holds instead of creating a new one. A
        ''' Nothing argument is stored without a check.
        ''' </summary>
        Public Sub New(realObject As belnetor.OfficeLine.Wawi.RENROZO.Chargen.BasicFunctions)
            _realObject = realObject
        End Sub

        ''' <summary>
        ''' Other .NET wrappers use this to unwrap, the same way the methods below unwrap their
        ''' Mandant by casting it and calling GetRealObject.
        ''' </summary>
        Public Function GetRealObject() As belnetor.OfficeLine.Wawi.RENROZO.Chargen.BasicFunctions
            Return _realObject
        End Function

        ''' <summary>
        ''' Every Mandant argument in this class must be the Renlarex Interop90 Mandant wrapper.
        ''' DirectCast throws InvalidCastException for other implementations, and Nothing fails when
        ''' GetRealObject is called.
        ''' </summary>
        Public Function gbHatLizenzPalettenverwaltung(man As Mandant) As Boolean Implements obdeDor.BasicFunctions.gbHatLizenzPalettenverwaltung
            ' The license checks forward to Basic.BasicFunctions, not Chargen.BasicFunctions, and
            ' pass only the unwrapped Mandant.
            Return belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.HatLizenzPalettenverwaltung(DirectCast(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject)
        End Function

        ''' <summary>
        ''' Uses the same unwrapping as the non-Dlg check. The result comes only from the separate
        ''' HatLizenzPalettenverwaltungDlg function.
        ''' </summary>
        Public Function gbHatLizenzPalettenverwaltungDlg(man As Mandant) As Boolean Implements obdeDor.BasicFunctions.gbHatLizenzPalettenverwaltungDlg
            Return belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.HatLizenzPalettenverwaltungDlg(DirectCast(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject)
        End Function

        Public Function gbHatLizenzChargenverwaltung(man As Mandant) As Boolean Implements obdeDor.BasicFunctions.gbHatLizenzChargenverwaltung
            Return belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.HatLizenzChargenverwaltung(DirectCast(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject)
        End Function

        Public Function gbHatLizenzChargenverwaltungDlg(man As Mandant) As Boolean Implements obdeDor.BasicFunctions.gbHatLizenzChargenverwaltungDlg
            Return belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.HatLizenzChargenverwaltungDlg(DirectCast(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject)
        End Function


        Public Function gbHatLizenzPalettenetikettierung(man As Mandant) As Boolean Implements obdeDor.BasicFunctions.gbHatLizenzPalettenetikettierung
            Return belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.HatLizenzPalettenetikettierung(DirectCast(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject)
        End Function

        Public Function gbHatLizenzPalettenetikettierungDlg(man As Mandant) As Boolean Implements obdeDor.BasicFunctions.gbHatLizenzPalettenetikettierungDlg
            Return belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.HatLizenzPalettenetikettierungDlg(DirectCast(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject)

        End Function

        Public Function gbHatPalettenverwaltung() As Boolean Implements obdeDor.BasicFunctions.gbHatPalettenverwaltung
            Return True
        End Function

        ''' <summary>
        ''' This is a VB property with parameters, so COM clients read it like a function with four
        ''' arguments. Here artikel and charge are forwarded without HandleString.
        ''' </summary>
        Public ReadOnly Property gbChargeExist(man As Mandant, artikel As String, auspraegungId As Integer, charge As String) As Boolean Implements obdeDor.BasicFunctions.gbChargeExist
            Get
                Return belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.ChargeExist(DirectCast(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, artikel, auspraegungId, charge)
            End Get
        End Property


        Public ReadOnly Property gbArtikelOhneMHDBerechnung(man As Mandant, artikel As String) As Boolean Implements obdeDor.BasicFunctions.gbArtikelOhneMHDBerechnung
            Get
                Return belnetor.OfficeLine.Wawi.RENROZO.Chargen.BasicFunctions.ArtikelOhneMHDBerechnung(DirectCast(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, artikel)
            End Get
        End Property

        ''' <summary>
        ''' belegPosition must be the Renlarex BelegEngine Interop90 AbfBelegPosition, or DirectCast
        ''' throws. Each read creates a new abaAnalysenMerkmaleKto wrapper, so two reads give two
        ''' distinct COM objects.
        ''' </summary>
        Public ReadOnly Property goGetAnalysenMerkmaleKto(belegPosition As OLAbfIBeleg90.AbfBelegPosition) As obdeDor.abaAnalysenMerkmaleKto Implements obdeDor.BasicFunctions.goGetAnalysenMerkmaleKto
            Get
                Return New Interop.abaAnalysenMerkmaleKto(belnetor.OfficeLine.Wawi.RENROZO.Chargen.BasicFunctions.GetAnalysenMerkmaleKonto(DirectCast(belegPosition, Renlarex.OfficeLine.Wawi.BelegEngine.Interop90.AbfBelegPosition).GetRealObject))
            End Get
        End Property

        ''' <summary>
        ''' Only the four String arguments go through HandleString. The two Integer Auspraegung ids
        ''' and the Mandant are forwarded as they arrive.
        ''' </summary>
        Public Function gbChargenWareneinsatzVorhanden(man As Mandant, artikel As String, auspraegungId As Integer, charge As String, weArtikel As String, weAuspraegungId As Integer, weCharge As String) As Boolean Implements obdeDor.BasicFunctions.gbChargenWareneinsatzVorhanden
            COMInteropHelper.HandleString(artikel)
            COMInteropHelper.HandleString(charge)
            COMInteropHelper.HandleString(weArtikel)
            COMInteropHelper.HandleString(weCharge)
            Return belnetor.OfficeLine.Wawi.RENROZO.Chargen.BasicFunctions.ChargenWareneinsatzVorhanden(DirectCast(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, artikel, auspraegungId, charge, weArtikel, weAuspraegungId, weCharge)
        End Function

        Public Function gbChargenProbenJePalette(man As Mandant, artikel As String, erfassungsart As AbfErfassungsart) As Boolean Implements obdeDor.BasicFunctions.gbChargenProbenJePalette
            COMInteropHelper.HandleString(artikel)
            Return belnetor.OfficeLine.Wawi.RENROZO.Chargen.BasicFunctions.ChargenProbenJePalette(DirectCast(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, artikel, erfassungsart)
        End Function

        Public Function gsGetAktiveCharge(man As Mandant, artikelnummer As String, auspraegungId As Integer, arbeitsplatz As String, beginnDatum As Date) As String Implements obdeDor.BasicFunctions.gsGetAktiveCharge
            COMInteropHelper.HandleString(artikelnummer)
            COMInteropHelper.HandleString(arbeitsplatz)
            ' The inner function takes one more Date than the COM signature offers. It is always
            ' given Date.FromOADate(0), the OLE Automation zero date, so COM callers cannot set
            ' it.
            Dim res = belnetor.OfficeLine.Wawi.RENROZO.Chargen.BasicFunctions.GetAktiveCharge(DirectCast(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, artikelnummer, auspraegungId, arbeitsplatz, beginnDatum, Date.FromOADate(0))
            Return res
        End Function

        Public Function gbInsertWareneinsatzCharge(man As Mandant, artikel As String, auspraegungId As Integer, charge As String, weArtikel As String, weAuspraegungId As Integer, weCharge As String, datum As Date, bemerkungen As String) As Boolean Implements obdeDor.BasicFunctions.gbInsertWareneinsatzCharge
            Return True
        End Function

        ''' <summary>
        ''' The kennzeichen-based checks below share one pattern: HandleString on the Kennzeichen,
        ''' then the unwrapped Mandant, the Kennzeichen and the AbfErfassungsart are forwarded
        ''' unchanged.
        ''' </summary>
        Public Function gbBelegartMitQSPruefungProtokoll(oMan As Mandant, sKennzeichen As String, lAbfErfassungsart As AbfErfassungsart) As Boolean Implements obdeDor.BasicFunctions.gbBelegartMitQSPruefungProtokoll
            COMInteropHelper.HandleString(sKennzeichen)
            Return belnetor.OfficeLine.Wawi.RENROZO.Chargen.BasicFunctions.BelegartMitQSPruefungProtokoll(DirectCast(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, sKennzeichen, lAbfErfassungsart)
        End Function

        Public Function gbBelegartMitChargenAnalysenKto(man As Mandant, kennzeichen As String, lAbfErfassungsart As AbfErfassungsart) As Boolean Implements obdeDor.BasicFunctions.gbBelegartMitChargenAnalysenKto
            COMInteropHelper.HandleString(kennzeichen)
            Return belnetor.OfficeLine.Wawi.RENROZO.Chargen.BasicFunctions.BelegartMitChargenAnalysenKonto(DirectCast(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, kennzeichen, lAbfErfassungsart)
        End Function

        Public Function gbBelegartMitChargenDialog(man As Mandant, kennzeichen As String, lAbfErfassungsart As AbfErfassungsart) As Boolean Implements obdeDor.BasicFunctions.gbBelegartMitChargenDialog
            COMInteropHelper.HandleString(kennzeichen)
            Return belnetor.OfficeLine.Wawi.RENROZO.Chargen.BasicFunctions.BelegartMitChargenDialog(DirectCast(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, kennzeichen, lAbfErfassungsart)
        End Function


        ''' <summary>
        ''' The return type is Short, so the COM signature carries a 16-bit value for the Nks count.
        ''' </summary>
        Public Function gnAnalysenMerkmalGetNks(man As Mandant, merkmalID As Integer) As Short Implements obdeDor.BasicFunctions.gnAnalysenMerkmalGetNks
            Return belnetor.OfficeLine.Wawi.RENROZO.Chargen.BasicFunctions.AnalysenMerkmalGetNks(DirectCast(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, merkmalID)

        End Function
        Public Function gsAnalysenMerkmalGetBezeichnung(man As Mandant, merkmalID As Integer) As String Implements obdeDor.BasicFunctions.gsAnalysenMerkmalGetBezeichnung
            Return belnetor.OfficeLine.Wawi.RENROZO.Chargen.BasicFunctions.AnalysenMerkmalGetBezeichnung(DirectCast(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, merkmalID)
        End Function

        Public Function gsFreigabeStatusBezeichnung(oMan As Mandant, nFreigabeStatus As abaFREIGABE_STATUS, bShortValue As Boolean) As String Implements obdeDor.BasicFunctions.gsFreigabeStatusBezeichnung
            Return belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.FreigabeStatusBezeichnung(DirectCast(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, nFreigabeStatus, bShortValue)
        End Function

        Public Function gnFreigabeStatusCharge(oMan As Mandant, sArtikel As String, lAuspraegungID As Integer, sCharge As String) As abaFREIGABE_STATUS Implements obdeDor.BasicFunctions.gnFreigabeStatusCharge
            COMInteropHelper.HandleString(sArtikel)
            COMInteropHelper.HandleString(sCharge)
            Return belnetor.OfficeLine.Wawi.RENROZO.Chargen.BasicFunctions.GetFreigabeStatusCharge(DirectCast(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, sArtikel, lAuspraegungID, sCharge)
        End Function
        ''' <summary>
        ''' The Mandant type is fully qualified here, but it is the same OLSysIInterop90 interface,
        ''' and it needs the same Renlarex wrapper as the other methods.
        ''' </summary>
        Public Function glAnalyseGetMaxFieldSize(oMan As OLSysIInterop90.Mandant) As Integer Implements obdeDor.BasicFunctions.glAnalyseGetMaxFieldSize
            Return belnetor.OfficeLine.Wawi.RENROZO.Chargen.BasicFunctions.AnalyseGetMaxFieldSize(DirectCast(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject)
        End Function
        ''' <summary>
        ''' erfassungsart is passed straight on by reference. If the inner function assigns it, the
        ''' COM caller sees the new value.
        ''' </summary>
        Public Function gbArtikelMitChargenAnalysen(man As Mandant, artikelnummer As String, ByRef erfassungsart As OLAbfITool90.AbfErfassungsart) As Boolean Implements obdeDor.BasicFunctions.gbArtikelMitChargenAnalysen
            COMInteropHelper.HandleString(artikelnummer)
            Return belnetor.OfficeLine.Wawi.RENROZO.Chargen.BasicFunctions.ArtikelMitChargenAnalysen(DirectCast(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, artikelnummer, erfassungsart)
        End Function
        ''' <summary>
        ''' The result goes back without an Interop wrapper, so the inner function's return value is
        ''' already the obdeDor.ChargeAnalyseAbfrage type.
        ''' </summary>
        Public Function gnBelegartChargenAnalysenAbfrage(man As Mandant, kennzeichen As String, erfassungsart As AbfErfassungsart) As obdeDor.ChargeAnalyseAbfrage Implements obdeDor.BasicFunctions.gnBelegartChargenAnalysenAbfrage
            COMInteropHelper.HandleString(kennzeichen)
            Return belnetor.OfficeLine.Wawi.RENROZO.Chargen.BasicFunctions.BelegartChargenAnalysenAbfrage(DirectCast(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, kennzeichen, erfassungsart)

        End Function
        ''' <summary>
        ''' This is a pure string conversion with no Mandant. The three ByRef parameters are handed
        ''' to the inner Sub, so whatever it writes into sArtikel, lAuspraegungID and sCharge
        ''' reaches the COM caller.
        ''' </summary>
        Public Sub gArtCharge2ArtikelCharge(sArtCharge As String, ByRef sArtikel As String, ByRef lAuspraegungID As Integer, ByRef sCharge As String) Implements obdeDor.BasicFunctions.gArtCharge2ArtikelCharge
            COMInteropHelper.HandleString(sArtCharge)
            COMInteropHelper.HandleString(sArtikel)
            COMInteropHelper.HandleString(sCharge)
            belnetor.OfficeLine.Wawi.RENROZO.Chargen.BasicFunctions.ArtCharge2ArtikelCharge(sArtCharge, sArtikel, lAuspraegungID, sCharge)
        End Sub
        ''' <summary>
        ''' This is the reverse of gArtCharge2ArtikelCharge. It builds one combined string from the
        ''' Artikel, Auspraegung id and Charge.
        ''' </summary>
        Public Function gsArtikelCharge2ArtCharge(sArtikel As String, lAuspraegungID As Integer, sCharge As String) As String Implements obdeDor.BasicFunctions.gsArtikelCharge2ArtCharge
            COMInteropHelper.HandleString(sArtikel)
            COMInteropHelper.HandleString(sCharge)
            Return belnetor.OfficeLine.Wawi.RENROZO.Chargen.BasicFunctions.ArtikelCharge2ArtCharge(sArtikel, lAuspraegungID, sCharge)
        End Function

        ''' <summary>
        ''' A COM caller that omits lAuspraegungID gets 0, and that 0 is passed to
        ''' ArtChargeFillUpAuspraegungId.
        ''' </summary>
        Public Function gsArtChargeFillUpAuspraegungID(sArtChargeOld As String, Optional lAuspraegungID As Integer = 0) As String Implements obdeDor.BasicFunctions.gsArtChargeFillUpAuspraegungID
            COMInteropHelper.HandleString(sArtChargeOld)
            Return belnetor.OfficeLine.Wawi.RENROZO.Chargen.BasicFunctions.ArtChargeFillUpAuspraegungId(sArtChargeOld, lAuspraegungID)
        End Function
    End Class
End Namespace
