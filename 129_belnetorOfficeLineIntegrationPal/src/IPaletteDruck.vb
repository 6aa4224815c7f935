''' <summary>
''' Describes one pending label print for a pallet, identified by Versandeinheit and Belegjahr. The
''' job IDs, printer, report, label count and preview switch are read-only; only IstGedruckt and
''' CollectionKey can be set.
''' </summary>
Public Interface IPaletteDruck

    ''' <summary>
    ''' Palettenid
    ''' </summary>
    ReadOnly Property Versandeinheit() As String

    ''' <summary>
    ''' Belegjahr
    ''' </summary>
    ReadOnly Property Belegjahr() As Short

    ReadOnly Property DruckJobID() As Integer
    ReadOnly Property DruckJobIDSubID() As Integer

    Property CollectionKey() As String

    ReadOnly Property Drucker() As String
    ReadOnly Property Bericht() As String
    ReadOnly Property AnzahlEtiketten() As Short
    ReadOnly Property DruckMitVorschau() As Boolean
    ReadOnly Property IstMischpalette() As Boolean
    ReadOnly Property Erfassungsart() As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart

    Property IstGedruckt() As Boolean

    Function ToString() As String

End Interface
