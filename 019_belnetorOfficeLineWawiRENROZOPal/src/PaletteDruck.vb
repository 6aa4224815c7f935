' Holds one pallet's label print order. The constructor fixes the job id, sub id, shipping unit,
' document year, mixed-pallet flag, print configuration and capture kind, and builds the
' collection key from the first four. Printer, report, label count and preview are read through
' the held PrintConfig on each access rather than copied. IstGedruckt has the only setter with a
' side effect. ToString returns the key that PaletteDruckCollection.Contains matches on.
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Integration.Print
Imports Renlarex.OfficeLine.Wawi.Tools

''' <summary>
''' A label print order for one pallet, saved by the pallet manager under a print job id and sub id
''' (row of abaDruckPaletten); printer, report, copies and preview come from its PrintConfig.
''' </summary>
Public Class PaletteDruck
    Implements IPaletteDruck

    Private _man As Renlarex.OfficeLine.Engine.Mandant
    Private _druckJobID As Integer
    Private _druckJobIDSubID As Integer
    Private _versandeinheit As String
    Private _belegjahr As Short
    Private _istMischpalette As Boolean
    Private _printConfig As PrintConfig
    Private _erfassungsart As Erfassungsart
    Private _istGedruckt As Boolean
    Private _collectionKey As String

    Public Sub New(man As Renlarex.OfficeLine.Engine.Mandant, druckJobID As Integer, druckJobIDSubID As Integer, versandeinheit As String, belegjahr As Short, istMischpalette As Boolean, printConfig As PrintConfig, erfassungsart As Erfassungsart)
        _man = man
        _druckJobID = druckJobID
        _druckJobIDSubID = druckJobIDSubID
        _versandeinheit = versandeinheit
        _belegjahr = belegjahr
        _istMischpalette = istMischpalette
        _printConfig = printConfig
        _erfassungsart = erfassungsart
        ' For example, job 17, sub id 2, shipping unit "X1" and year 3 give "17:2:X1:3", and a
        ' Nothing shipping unit gives "17:2::3". The mixed-pallet flag and capture kind are not
        ' part of the key, so orders that differ only in those share one key.
        _collectionKey = String.Format("{0}:{1}:{2}:{3}", druckJobID, druckJobIDSubID, versandeinheit, belegjahr)
    End Sub

    Public ReadOnly Property Versandeinheit As String Implements IPaletteDruck.Versandeinheit
        Get
            Return _versandeinheit
        End Get
    End Property

    Public ReadOnly Property Belegjahr As Short Implements IPaletteDruck.Belegjahr
        Get
            Return _belegjahr
        End Get
    End Property

    Public ReadOnly Property DruckJobID As Integer Implements IPaletteDruck.DruckJobID
        Get
            Return _druckJobID
        End Get
    End Property

    Public ReadOnly Property DruckJobIDSubID As Integer Implements IPaletteDruck.DruckJobIDSubID
        Get
            Return _druckJobIDSubID
        End Get
    End Property

    ''' <summary>
    ''' The setter replaces the key built in the constructor but leaves the fields it came from
    ''' unchanged. ToString and PaletteDruckCollection.Contains then match on the new value.
    ''' </summary>
    Public Property CollectionKey As String Implements IPaletteDruck.CollectionKey
        Get
            Return _collectionKey
        End Get
        Set(value As String)
            _collectionKey = value
        End Set
    End Property

    Public ReadOnly Property Drucker As String Implements IPaletteDruck.Drucker
        Get
            ' printConfig must not be Nothing, because Drucker, Bericht, AnzahlEtiketten and
            ' DruckMitVorschau read through it on every call. A later change to that PrintConfig
            ' object therefore shows up here.
            Return _printConfig.Printer
        End Get
    End Property

    Public ReadOnly Property Bericht As String Implements IPaletteDruck.Bericht
        Get
            Return _printConfig.Report
        End Get
    End Property

    Public ReadOnly Property AnzahlEtiketten As Short Implements IPaletteDruck.AnzahlEtiketten
        Get
            Return _printConfig.Quantity
        End Get
    End Property

    Public ReadOnly Property DruckMitVorschau As Boolean Implements IPaletteDruck.DruckMitVorschau
        Get
            Return _printConfig.Preview
        End Get
    End Property

    Public ReadOnly Property IstMischpalette As Boolean Implements IPaletteDruck.IstMischpalette
        Get
            Return _istMischpalette
        End Get
    End Property

    Public ReadOnly Property Erfassungsart As Erfassungsart Implements IPaletteDruck.Erfassungsart
        Get
            Return _erfassungsart
        End Get
    End Property

    ''' <summary>
    ''' Setting the flag also writes it to the print job row (IstGedruckt, and GedrucktDatum when printed).
    ''' </summary>
    Public Property IstGedruckt As Boolean Implements IPaletteDruck.IstGedruckt
        Get
            Return _istGedruckt
        End Get
        Set(value As Boolean)
            ' The field is set before the row is written, so if GedrucktDatumSetzen throws, the
            ' object already reports the new value. The write also runs on every assignment, even
            ' when the value is unchanged.
            _istGedruckt = value
            PalettenDataProvider.GedrucktDatumSetzen(_man, _druckJobID, _druckJobIDSubID, Not value)
        End Set
    End Property

    Public Overrides Function ToString() As String Implements IPaletteDruck.ToString
        Return CollectionKey
    End Function

End Class
