''' <summary>
''' Defines the contract for an engine that works from one MDE document. Initialize receives the
''' Mandant, the document year, the MdeBeleg, a shared error collector and the auto-processing flag,
''' and reports success as a Boolean. Prepare and Execute carry out the work. Outcomes come back
''' through Errors, BelegResults, the source, target and print pallet collections and the pallet
''' print mode, and the remaining properties are settings a caller can read or assign.
''' </summary>
Public Interface IMdeBuildEngine

    ReadOnly Property Errors() As Renlarex.OfficeLine.Shared.ApplicationStateInfo

    Property MdeProtokoll() As MdeProtokoll

    Property AutoVerarbeiten() As Boolean
    Property TrotzWarnungSpeichern() As Boolean
    Property Belegjahr() As Short
    Property Message() As Renlarex.OfficeLine.Wawi.Basic.Message
    Function Initialize(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal belegjahr As Short, ByVal mdeBeleg As MDE.MdeBeleg, ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo, ByVal autoVerarbeiten As Boolean) As Boolean

    ReadOnly Property QuellPaletten As belnetor.OfficeLine.Integration.Paletten.PalettenCollectionBase
    ReadOnly Property ZielPaletten As belnetor.OfficeLine.Integration.Paletten.PalettenCollectionBase
    ReadOnly Property PrintPaletten As belnetor.OfficeLine.Integration.Paletten.PaletteDruckCollectionBase
    ReadOnly Property DruckModusPaletten As belnetor.OfficeLine.Integration.abaEnum.DruckModusBerichte
    ReadOnly Property BelegResults() As MDE.MdeBelegResults

#Region "Interne Logik verwenden"

    Property UseOwnMeter() As Boolean

    Sub Execute()

#End Region

#Region "a) Virtuelle Kommissionierung vorbereiten"

Sub Prepare()

#End Region

End Interface
