' The fields of PalettePosition that its properties and methods keep their values in; the piece of the class that declared
' them is not in the repository (types as the properties that return them).
Partial Public Class PalettePosition

    Private _anzahlLagen As Integer
    Private _artikelnummer As String
    Private _auspraegungID As Integer
    Private _belegJahr As Short
    Private _bezeichnung1 As String
    Private _bezeichnung2 As String
    Private _bruttogewicht As Decimal
    Private _collectionKey As String
    ''' <summary>
    ''' The string fields below start as Nothing. VB's = operator treats Nothing as equal to "", but
    ''' calling .Length or a String method on an unset field throws.
    ''' </summary>
    Private _errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo
    Private _gewichtBasisBrutto As Decimal
    Private _gewichtBasisNetto As Decimal
    Private _gewichtLMEBrutto As Decimal
    Private _gewichtLMENetto As Decimal
    Private _gewichtVKBrutto As Decimal
    Private _gewichtVKNetto As Decimal
    Private _gewichtVPBrutto As Decimal
    Private _guid As String
    Private _gewichtVPNetto As Decimal
    Private _man As Renlarex.OfficeLine.Engine.Mandant
    Private _mehAndelseinheit As String
    Private _menge As Decimal
    ''' <summary>
    ''' GARRITIXContextPalettePosition.MengeBasisOld carries the value this base quantity had before
    ''' a SetMenge change, so both are compared on the same scale.
    ''' </summary>
    Private _mengeBasis As Decimal
    Private _mengeBasisEinheit As String
    Private _mengeBasisNKS As Short
    Private _mengeCalculator As Integration.MengeCalculator
    Private _mengeEKEinheit As String
    Private _mengeEKNKS As Short
    Private _mengeEKUmrechnung As Decimal
    Private _mengeHandelseinheitUmrechnung As Decimal
    Private _mengeHandelseinheiten As Decimal
    Private _mengeLagerEinheit As String
    Private _mengeLagerNKS As Short
    Private _mengeLagerUmrechnung As Decimal
    Private _mengeVKEinheit As String
    Private _mengeVKNKS As Short
    Private _mengeVKUmrechnung As Decimal
    Private _mengeVPEinheit As String
    Private _mengeVPNKS As Short
    Private _mengeVPUmrechnung As Decimal
    ''' <summary>
    ''' Unlike the other conversion factors this is a Double. Arithmetic with the Decimal quantities
    ''' therefore yields a Double, which must be converted (CDec) before it is stored in a Decimal
    ''' field.
    ''' </summary>
    Private _mengeVerbrauchereinheitUmrechnung As Double
    Private _mengeVerbrauchereinheiten As Decimal
    Private _mengeVerbrauchereinheitenJeHandelseinheit As Decimal
    ''' <summary>
    ''' These three are Shorts with the numbering of VersandEinheiten.Art (1 VE, 2 VPE, 3 ME). Their
    ''' default 0 matches no Art member until set.
    ''' </summary>
    Private _mengeart As Short
    Private _mengeartHandelseinheit As Short
    Private _mengeartVerbrauchereinheit As Short
    Private _mengeneinheit As String
    Private _mevErbrauchereinheit As String
    Private _nettogewicht As Decimal
    ''' <summary>
    ''' A PalettePositionenCollection built from a position takes its Parent from that position's
    ''' ParentPalette. The sub-position collection therefore reports the pallet as Parent and keeps
    ''' no link to this position.
    ''' </summary>
    Private _palettenPosSub As PalettePositionenCollection
    Private _parentPalette As Palette
    Private _parentPos As PalettePosition
    Private _referenzBelPosStID As Integer
    Private _referenzStID As Integer
    ''' <summary>
    ''' This stays 0 until set. PalettePositionenCollection.MaxStID takes the highest StID, so
    ''' positions with 3, 7 and 0 give 7, and an empty collection also gives 0.
    ''' </summary>
    Private _stID As Integer
    Private _stuecklistenTyp As Short
    Private _ursprungsBelegJahr As Short
    Private _ursprungsME As String
    Private _ursprungsMenge As Decimal
    Private _ursprungsVersandeinheit As String
    Private _userProperties As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
    Private _versandeinheit As String
    Private _zielFaBelID As Integer
    Private _zielFaBelPosID As Integer
    Private _chargenpflicht As Boolean
    Private _seriennummernpflicht As Boolean

    ' plain data of the position (columns of abaPalettenPos) that 019 reads and sets
    Public Property AnzahlIEKartonProLage As Integer
    Public Property EANHandelseinheit As String
    Public Property EANHandelseinheitIndustrie As String
    Public Property EANVerbrauchereinheit As String
    Public Property LageHoehe As Decimal
    Public Property Langtext As String
    Public Property ReferenzArtikelnummer As String
    ''' <summary>
    ''' The Source* values start as 0 and Nothing until a caller fills them in, and nothing here
    ''' checks that they are set together.
    ''' </summary>
    Public Property SourceBelegJahr As Short
    Public Property SourceNVE As String
    Public Property SourceRefStID As Integer
    Public Property SourceStID As Integer
    Public Property StatusBearbeiter As String
    ''' <summary>
    ''' StatusDatum reads as Date.MinValue until assigned, just as on Palette.
    ''' </summary>
    Public Property StatusDatum As Date
    Public Property StuecklistenAndruck As Boolean

End Class
