Imports Renlarex.OfficeLine.Engine
imports Renlarex.OfficeLine.Wawi.BelegEngine


''' <summary>
''' Load carrier or layer separator of a pallet.
''' </summary>
Public Interface ILadungstraeger
#Region "Properites CollectionKey/Mandant/ARP"
    Property CollectionKey() As String

    ReadOnly Property Mandant() As Mandant
#End Region


    ''' <summary>
    ''' Origin of the entry, which ILadungstraegerContainer.GetLadungstraegerCol uses for selection.
    ''' </summary>
    Property Verursacher As PalettenEnum.AbfLadungstraegerVerursacher

#Region "PalettenTyp"
    Property PosType As Integer '0=Ladungstraeger normal 2=Mischpal 3=Ausschusspal
#End Region

#Region "Replace Set Ladungsträger"
    ''' <summary>
    ''' Typ and Kennzeichen identify the carrier kind; Artikelnummer may be empty when only the mark
    ''' counts.
    ''' </summary>
    Property Typ() As PalettenEnum.Ladungstraegertyp
    Property Kennzeichen() As String

#End Region


    ''' <summary>
    ''' Artikelnummer, kann auch null sein wenn man sich auf die Kennzeichen beziehen soll 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property Artikelnummer() As String
    Property Bezeichnung() As String
    Property Matchcode() As String

    ''' <summary>
    ''' Berechnungsart decides how Anzahl and AnzahlFaktor are used.
    ''' </summary>
    Property Berechnungsart() As PalettenEnum.LadungstraegerBerechnungsart
    Property AnzahlFaktor() As Integer
    Property Anzahl() As Integer

    ''' <summary>
    ''' Dimensions are Decimal; WandHoehe is kept apart from Hoehe.
    ''' </summary>
    Property Laenge() As Decimal
    Property Breite() As Decimal
    Property Hoehe() As Decimal
    Property WandHoehe() As Decimal

    ''' <summary>
    ''' aus Anzahl und Faktor
    ''' </summary>
    Property GewichtsFaktor() As Decimal

    Property Lademeter() As Decimal
    Property Gewicht() As Decimal
    Property IstMde() As Boolean
    
    Function Clone() As ILadungstraeger

    ''' <summary>
    ''' Binds the copy to parentPalette instead of the original pallet.
    ''' </summary>
    Function Clone(ByVal parentPalette As IPalette) As ILadungstraeger

    ''' <summary>
    ''' Typed Equals overload, separate from Object.Equals.
    ''' </summary>
    Function Equals(ByVal lt As ILadungstraeger) As Boolean

    '' <summary>
    '' Löscht die Werte der Properties auf "Nothing" (z.B. Charge)
    '' </summary>
    Sub Clear()
#Region "Palette/Ladungsträger"

    Property ParentCollection() As LadungstraegerCollectionBase

    ''' <summary>
    ''' Referenz auf die Palette
    ''' </summary>
    ReadOnly Property Palette() As IPalette

#End Region

#Region "UserProperties"
    ''' <summary>
    ''' UserProperties 
    ''' </summary>
    ReadOnly Property UserProperties() As UserDefinedFieldCollection

#End Region

End Interface
