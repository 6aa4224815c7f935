' The company settings of the rough plan that GrobplanManager reads by name (GrobplanEnum.ManProp), which the first
' commit does not hold.
Imports Renlarex.Core.Tools

Namespace BusinessLogic

  Partial Public Class GrobplanManager

    ''' <summary>
    ''' Like every setting here, it is read from the property manager on each access and is not
    ''' cached.
    ''' </summary>
    Private ReadOnly Property LosgroessenBeachten As Boolean
      Get
        Return ConversionHelper.ToBoolean(Man.PropertyManager.GetValue(GrobplanEnum.ManProp.GrobproduktionsPlanLosgroessenBeachten))
      End Get
    End Property

    ''' <summary>
    ''' Switch for creating sub-assembly orders, converted with ConversionHelper.ToBoolean.
    ''' </summary>
    Private ReadOnly Property ErzeugungUnterbaugruppen As Boolean
      Get
        Return ConversionHelper.ToBoolean(Man.PropertyManager.GetValue(GrobplanEnum.ManProp.GrobproduktionsPlanErzeugungUnterbaugruppen))
      End Get
    End Property

    ''' <summary>
    ''' Switch for changing sub-assembly orders, converted the same way.
    ''' </summary>
    Private ReadOnly Property AenderungUnterbaugruppen As Boolean
      Get
        Return ConversionHelper.ToBoolean(Man.PropertyManager.GetValue(GrobplanEnum.ManProp.GrobproduktionsPlanAenderungUnterbaugruppen))
      End Get
    End Property

    ' the number of weeks (or, with working days as interval, of days) shown
    Private ReadOnly Property AnzahlIntervalleVorschau As Integer
      Get
        Return ConversionHelper.ToInt32(Man.PropertyManager.GetValue(GrobplanEnum.ManProp.GrobproduktionsPlanAnzahlWochen))
      End Get
    End Property

    ''' <summary>
    ''' Number of working days, converted to Int32.
    ''' </summary>
    Private ReadOnly Property AnzahlWerktage As Integer
      Get
        Return ConversionHelper.ToInt32(Man.PropertyManager.GetValue(GrobplanEnum.ManProp.GrobproduktionsPlanAnzahlWerktage))
      End Get
    End Property

    Private ReadOnly Property Mengenart As GrobplanEnum.GrobplanMengenart
      Get
        ' The stored number is cast to GrobplanMengenart without a range check, so a value that
        ' has no member still comes back as that number.
        Return CType(ConversionHelper.ToInt32(Man.PropertyManager.GetValue(GrobplanEnum.ManProp.GrobproduktionsPlanMengenart)), GrobplanEnum.GrobplanMengenart)
      End Get
    End Property

    Private ReadOnly Property MengeneinheitDezimalstellen As Short
      Get
        ' Same setting and conversion as in ExportManager, so both managers use the same decimals.
        Return ConversionHelper.ToInt16(Man.PropertyManager.GetValue(GrobplanEnum.ManProp.GrobproduktionsPlanMengeneinheitDezimalstellen))
      End Get
    End Property

    ' the article groups (comma-separated) of the base production
    Private ReadOnly Property ArtikelgruppenGrundproduktion As String
      Get
        ' The string is returned as stored; splitting it at the commas is left to the caller.
        Return ConversionHelper.ToString(Man.PropertyManager.GetValue(GrobplanEnum.ManProp.GrundproduktionArtikelgruppePueree))
      End Get
    End Property

  End Class

End Namespace
