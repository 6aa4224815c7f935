''' <summary>
''' Keeps a list of EDI_SR200 records, in which Add stores a new instance filled from the argument
''' rather than the argument itself. Each scalar property, MENGEN_ART included, is copied one by
''' one, so later edits to the source, or clearing it, do not reach the stored entry. UserProperties
''' is assigned by reference, so entry and source share one field collection until the source's
''' Clear replaces its own. List(Of T).Add is not overridable, so a call through a List(Of
''' EDI_SR200) variable stores the caller's object itself.
''' </summary>
<System.Runtime.InteropServices.ComVisible(FALSE)> Public Class EDI_SR200col
    Inherits System.Collections.Generic.List(Of EDI_SR200)

    Overloads Sub Add(ByRef bestx As EDI_SR200)
        Dim bestxRef As New EDI_SR200
        With bestxRef
            .ART_BEZ_TYP = bestx.ART_BEZ_TYP
            .ART_EIGENSCH = bestx.ART_EIGENSCH
            .ARTIKEL_BEZ_1 = bestx.ARTIKEL_BEZ_1
            .ARTIKEL_BEZ_2 = bestx.ARTIKEL_BEZ_2
            .BY_ARTIKEL_NR = bestx.BY_ARTIKEL_NR
            .EAN_NR = bestx.EAN_NR
            .EINHEIT_TYP = bestx.EINHEIT_TYP
            .Fehlernummer = bestx.Fehlernummer
            .FehlerText = bestx.FehlerText
            .HANDLUNGSAUF = bestx.HANDLUNGSAUF
            .ISBN_NR = bestx.ISBN_NR
            .ELBELORArtikelnummer = bestx.ELBELORArtikelnummer
            .LAGERFAEHIGKEIT = bestx.LAGERFAEHIGKEIT
            .LERRGUT = bestx.LERRGUT
            .MENGE_BESTELL = bestx.MENGE_BESTELL
            .MENGE_GELIEF = bestx.MENGE_GELIEF
            .MENGE_GRATIS = bestx.MENGE_GRATIS
            .MENGE_QUALIF = bestx.MENGE_QUALIF
            .MENGEN_EINHEIT = bestx.MENGEN_EINHEIT
            .MENGEN_ART = bestx.MENGEN_ART
            .PFANDARTIKEL = bestx.PFANDARTIKEL
            .POS_BRUTTO_BETR = bestx.POS_BRUTTO_BETR
            .POS_NETTO_BETR = bestx.POS_NETTO_BETR
            .POS_NR = bestx.POS_NR
            .POS_NR_AUFTRAG = bestx.POS_NR_AUFTRAG
            .POS_STEUER_BETR = bestx.POS_STEUER_BETR
            .POS_ZU_AB_GES = bestx.POS_ZU_AB_GES
            .STRUKTUR = bestx.STRUKTUR
            .SU_ARTIKEL_NR = bestx.SU_ARTIKEL_NR
            .U_POS_ANZEIGER = bestx.U_POS_ANZEIGER
            .U_POS_NR = bestx.U_POS_NR
            .U_POS_ZUORDNUNG = bestx.U_POS_ZUORDNUNG
            .UPC_NR = bestx.UPC_NR

            .Belegezaehler = bestx.Belegezaehler

            .UserProperties = bestx.UserProperties
        End With
        MyBase.Add(bestxRef)
    End Sub
End Class
