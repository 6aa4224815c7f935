Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Tools

''' <summary>Context of the pallet print lists PalettenPrint/PalettenPrintPre: the pallet, its document and the print job's sub id.</summary>
Public Class GARRITIXContextPalettenManagerPrintPrepare
    Inherits GarritixContextEngine

    Private ReadOnly _errors As ApplicationStateInfo

    Public Sub New(palettenManager As PalettenManagerBase, palette As Palette, erfassungsart As Erfassungsart, belId As Integer, printJobSubId As Integer, istMischpalette As Boolean, errors As ApplicationStateInfo)
        Me.PalettenManager = palettenManager
        Me.Palette = palette
        Me.Erfassungsart = erfassungsart
        Me.BelId = belId
        Me.PrintJobSubId = printJobSubId
        Me.IstMischpalette = istMischpalette
        _errors = errors
    End Sub

    Public Property PalettenManager As PalettenManagerBase
    Public Property Palette As Palette
    Public Property Erfassungsart As Erfassungsart
    Public Property BelId As Integer
    Public Property PrintJobSubId As Integer
    Public Property IstMischpalette As Boolean

    ''' <summary>The caller's error container where it passes one, else the context's own.</summary>
    Public Shadows ReadOnly Property Errors As ApplicationStateInfo
        Get
            Return If(_errors, MyBase.Errors)
        End Get
    End Property
End Class
