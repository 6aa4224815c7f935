''' <summary>
''' Keeps a list of EDI_SR120 records, in which Add stores a new instance built from the argument
''' rather than the argument itself. Each scalar property is copied one by one, so later changes to
''' the source, or clearing it, leave the stored entry untouched. UserProperties is copied by
''' reference, however, so the entry and the source share one field collection until the source's
''' Clear replaces its own. Because List(Of T).Add is not overridable, a call made through a List(Of
''' EDI_SR120) variable reaches the base method and stores the caller's object itself.
''' </summary>
<System.Runtime.InteropServices.ComVisible(FALSE)> Public Class EDI_SR120col
    Inherits System.Collections.Generic.List(Of EDI_SR120)

    Overloads Sub Add(ByRef bestx As EDI_SR120)
        Dim bestxRef As New EDI_SR120
        With bestxRef
            .ABLADESTELLE = bestx.ABLADESTELLE
            .ABTEILUNG = bestx.ABTEILUNG
            .ADR_CODE = bestx.ADR_CODE
            .BANK_NAME = bestx.BANK_NAME
            .BANK_ORT = bestx.BANK_ORT
            .BEAR_EMAIL = bestx.BEAR_EMAIL
            .BEAR_FAX = bestx.BEAR_FAX
            .BEAR_TELEFON = bestx.BEAR_TELEFON
            .BEAR_X400 = bestx.BEAR_X400
            .BEARB_FUNKTION = bestx.BEARB_FUNKTION
            .BEARB_TELEX = bestx.BEARB_TELEX
            .BEARBEITER = bestx.BEARBEITER
            .BLZ = bestx.BLZ
            .DUNS_CODE = bestx.DUNS_CODE
            .FISKAL_NUMMER = bestx.FISKAL_NUMMER
            .ILN = bestx.ILN
            .INTERNE_KD_ID = bestx.INTERNE_KD_ID
            .INTERNE_LF_ID = bestx.INTERNE_LF_ID
            .KONTO_NR = bestx.KONTO_NR
            .KONTOINHABER = bestx.KONTOINHABER
            .LAND = bestx.LAND
            .NAME_1 = bestx.NAME_1
            .NAME_2 = bestx.NAME_2
            .NAME_3 = bestx.NAME_3
            .ORT = bestx.ORT
            .PARTY_QUALIF = bestx.PARTY_QUALIF
            .PLZ = bestx.PLZ
            .REGION = bestx.REGION
            .STR_1 = bestx.STR_1
            .STR_2 = bestx.STR_2
            .STR_3 = bestx.STR_3
            .UID_NUMMER = bestx.UID_NUMMER
            .WERK = bestx.WERK
            .ZUS_PARTNER_ID = bestx.ZUS_PARTNER_ID

            .Fehlernummer = bestx.Fehlernummer
            .FehlerText = bestx.FehlerText

            .ELBELORKonto = bestx.ELBELORKonto
            .UserProperties = bestx.UserProperties

            .Belegezaehler = bestx.Belegezaehler

        End With
        MyBase.Add(bestxRef)
    End Sub
End Class
