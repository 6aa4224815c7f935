''' <summary>Property ids (Mandant.PropertyManager) the pallet print reads: the report print mode is property 40039
''' (abaEnum.DruckModusBerichte); the label printer ids are our own.</summary>
Public Enum ParameterId
    abaBasisDruckmodusBerichte = 40039
    abaPaletteEtiDruckerPaletteAndererDrucker = 40104
    abaPaletteEtiDruckerAndererDrucker = 40105
    abaPaletteEtiDruckVerwendeNutzerDruckerKonfiguration = 40106
End Enum
