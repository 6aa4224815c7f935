''' <summary>
''' Describes one picking position: its document and position IDs, the article with its variant, the
''' quantity in the entered unit and in the base unit with their decimal-place counts, the batch,
''' serial number and colli lists, the source and destination storage places, and the destination
''' pallet position. Chargen, Seriennummern, Collis and Errors are read-only, so callers cannot
''' replace those objects through this interface; IKomBelegManager.AddPosition returns instances of
''' it.
''' </summary>
Public Interface IKomBelegPosition

    ''' <summary>
    ''' Ziel-Palettenposition
    ''' </summary>
    Property ZielPalettePosition() As IPalettePosition

    ' The rest of a picking position as 019's KomBelegPosition implements it (defined by no folder).
    Property BelID As Integer
    Property BelPosID As Integer
    Property LagerplatzBuchung As Renlarex.OfficeLine.Wawi.LagerEngine.LagerplatzBuchung
    ReadOnly Property Chargen As belnetor.OfficeLine.Integration.ChargenCollection
    ReadOnly Property Seriennummern As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection
    ReadOnly Property Collis As belnetor.OfficeLine.Integration.ColliCollection
    ReadOnly Property Errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo
    Property Artikelnummer As String
    Property AuspraegungID As Integer
    Property Bezeichnung1 As String
    Property Bezeichnung2 As String
    Property Menge As Decimal
    Property Mengeneinheit As String
    Property Mengeart As Renlarex.OfficeLine.Engine.ArtikelMengenart
    Property MengeBasis As Decimal
    Property MengeBasisEinheit As String
    Property Lagermengeneinheit As String
    Property MengeBasisNKS As Short
    Property MengeLagerNks As Short
    Property Nachweispflicht As Short
    Property Chargenpflicht As Short
    Property LangText As String
    Property PosIndex As Integer
    Property HerkunftsLagerplatzID As Integer
    Property ZielLagerplatzID As Integer
    Property Versandeinheit As String
    Property Belegjahr As Short
    Property StID As Integer

End Interface
