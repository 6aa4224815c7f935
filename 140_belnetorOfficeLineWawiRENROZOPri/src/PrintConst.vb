''' <summary>
''' Holds the ten data source names of the pallet, load-carrier and batch print tables. PrintHelper
''' clears or updates all of them, and PrintChargenBelegAbf registers the two batch names once it
''' has queued commands for them.
''' </summary>
Public Class PrintConst
    Public Const DataSourcePrintEnginePalette = "AbaPrintPaletten"
    Public Const DataSourcePrintEnginePalettePos = "AbaPrintPalettenPos"
    Public Const DataSourcePrintEnginePalettePosCh = "AbaPrintPalettenPosCh"
    Public Const DataSourcePrintEnginePalettePosSn = "AbaPrintPalettenPosSn"
    Public Const DataSourcePrintEnginePalettePosCollis = "AbaPrintPalettenPosCollis"
    Public Const DataSourcePrintEnginePalettePosCollisCh = "AbaPrintPalettenPosCollisCh"
    Public Const DataSourcePrintEngineLadungstraeger = "AbaPrintLadungstraeger"
    Public Const DataSourcePrintEnginePaletteFormatiert = "AbaPrintPalettenFormatiert"
    Public Const DataSourcePrintEngineChargenDetails = "AbaPrintChargenDetails"
    Public Const DataSourcePrintEngineChargenAnalysen = "AbaPrintChargenAnalysen"

End Class
