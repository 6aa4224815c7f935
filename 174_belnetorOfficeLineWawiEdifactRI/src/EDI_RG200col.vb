''' <summary>
''' Keeps EDI_RG200 records in a list, and through its own Add stores a fresh copy of each record
''' instead of the caller's instance. Because the copy is a separate object, a caller can fill one
''' EDI_RG200, add it, call Clear and refill it for the next record without changing what is already
''' stored. Scalar properties are copied one by one, while the UserProperties collection object is
''' shared between source and copy. Indexing, removal and enumeration come unchanged from List(Of
''' EDI_RG200).
''' </summary>
Public Class EDI_RG200col
    Inherits List(Of EDI_RG200)
    ''' <summary>
    ''' A property not assigned below keeps its field initializer value in the stored copy. A
    ''' property added to EDI_RG200 therefore reaches the list only if it is also copied here. The
    ''' parameter is ByRef but is never reassigned, so the caller's variable still points at its own
    ''' object.
    ''' </summary>
    Public Sub Add(ByRef RGImport200 As EDI_RG200)
        Dim objRGImport As New EDI_RG200
        objRGImport.Positionsnummer = RGImport200.Positionsnummer
        objRGImport.Unterpositionsnummer = RGImport200.Unterpositionsnummer
        objRGImport.EAN_Fakturiereinheit = RGImport200.EAN_Fakturiereinheit
        objRGImport.UPC_Fakturiereinheit = RGImport200.UPC_Fakturiereinheit
        objRGImport.ArtikelnummerdesKunden = RGImport200.ArtikelnummerdesKunden
        objRGImport.ArtikelnummerdesLieferanten = RGImport200.ArtikelnummerdesLieferanten
        objRGImport.ProduktWarengruppe = RGImport200.ProduktWarengruppe
        objRGImport.Artikelbezeichnung1 = RGImport200.Artikelbezeichnung1
        objRGImport.Artikelbezeichnung2 = RGImport200.Artikelbezeichnung2
        objRGImport.Artikelgroesse = RGImport200.Artikelgroesse
        objRGImport.Artikelfarbe = RGImport200.Artikelfarbe
        objRGImport.Artikelsorte = RGImport200.Artikelsorte
        objRGImport.ArtikelHandelsklasse = RGImport200.ArtikelHandelsklasse

        objRGImport.BerechneteMenge = RGImport200.BerechneteMenge
        objRGImport.Mengeneinheit = RGImport200.Mengeneinheit
        objRGImport.Mengenart = RGImport200.Mengenart
        objRGImport.gelieferteMenge = RGImport200.gelieferteMenge

        objRGImport.GratisMenge = RGImport200.GratisMenge
        objRGImport.MengejeGebinde = RGImport200.MengejeGebinde
        objRGImport.Waehrung = RGImport200.Waehrung
        objRGImport.MWStSatzdesArtikels = RGImport200.MWStSatzdesArtikels
        objRGImport.NettoStueckpreis = RGImport200.NettoStueckpreis
        objRGImport.BruttoStueckpreis = RGImport200.BruttoStueckpreis
        objRGImport.VerkaufspreisjeEinheit = RGImport200.VerkaufspreisjeEinheit
        objRGImport.AktionspreisjeEinheit = RGImport200.AktionspreisjeEinheit
        objRGImport.KatalogListenpreisjeEinheit = RGImport200.KatalogListenpreisjeEinheit
        objRGImport.Preisbasis = RGImport200.Preisbasis
        objRGImport.NettoWarenwert = RGImport200.NettoWarenwert
        objRGImport.BruttoWarenwert = RGImport200.BruttoWarenwert
        objRGImport.Verkaufswert = RGImport200.Verkaufswert
        objRGImport.Schwundbetrag = RGImport200.Schwundbetrag
        objRGImport.SummeArtikelzuUndAbschlaege = RGImport200.SummeArtikelzuUndAbschlaege
        objRGImport.GesamtsteuerbetragjePosition = RGImport200.GesamtsteuerbetragjePosition
        objRGImport.KennzeichenLeergut = RGImport200.KennzeichenLeergut
        objRGImport.AnzahlVerpackungen = RGImport200.AnzahlVerpackungen
        objRGImport.KennzeichenGebinde = RGImport200.KennzeichenGebinde
        objRGImport.ELBELORArtikelnummer = RGImport200.ELBELORArtikelnummer
        objRGImport.Fehlernummer = RGImport200.Fehlernummer
        objRGImport.FehlerText = RGImport200.FehlerText

        ' Reading the source's UserProperties creates its collection if it was Nothing. The
        ' reference itself is then shared, so user-field edits made on the source before a Clear
        ' also show on the stored copy.
        objRGImport.UserProperties = RGImport200.UserProperties
        MyBase.Add(objRGImport)
    End Sub
    Public Sub New()

    End Sub

End Class
