' The company settings of the rough plan that ExportManager reads by name (GrobplanEnum.ManProp): the colours (OLE
' colour numbers) and the decimals of the quantity unit.
Imports Renlarex.Core.Tools

Namespace BusinessLogic

    Partial Public Class ExportManager

        ''' <summary>
        ''' Every colour property calls this on each read, so a changed company setting takes effect
        ''' on the next access without caching. The value goes through ConversionHelper.ToInt32.
        ''' </summary>
        Private Function farbe(ByVal prop As GrobplanEnum.ManProp) As Integer
            Return ConversionHelper.ToInt32(Man.PropertyManager.GetValue(prop))
        End Function

        ''' <summary>
        ''' Colour of orders not yet loaded into capacity planning.
        ''' </summary>
        Private ReadOnly Property FarblDarstellungFaNichtEingelastet As Integer
            Get
                Return farbe(GrobplanEnum.ManProp.GrobproduktionsPlanFaNichtEingelastetFarbe)
            End Get
        End Property

        ''' <summary>
        ''' Colour of orders that are already started.
        ''' </summary>
        Private ReadOnly Property FarblDarstellungFaBegonnen As Integer
            Get
                Return farbe(GrobplanEnum.ManProp.GrobproduktionsPlanFaBegonnenFarbe)
            End Get
        End Property

        ''' <summary>
        ''' Colour of orders that are finished.
        ''' </summary>
        Private ReadOnly Property FarblDarstellungFaBeendet As Integer
            Get
                Return farbe(GrobplanEnum.ManProp.GrobproduktionsPlanFaBeendetFarbe)
            End Get
        End Property

        ''' <summary>
        ''' Colour of new orders.
        ''' </summary>
        Private ReadOnly Property FarblDarstellungFaNeu As Integer
            Get
                Return farbe(GrobplanEnum.ManProp.GrobproduktionsPlanFaNeuFarbe)
            End Get
        End Property

        ''' <summary>
        ''' Colour of the calendar-week memo.
        ''' </summary>
        Private ReadOnly Property FarblDarstellungKalenderwocheMemo As Integer
            Get
                Return farbe(GrobplanEnum.ManProp.GrobproduktionsPlanKwMemoFarbe)
            End Get
        End Property

        ''' <summary>
        ''' Colour of the calendar-week sum.
        ''' </summary>
        Private ReadOnly Property FarblDarstellungKalenderwocheSumme As Integer
            Get
                Return farbe(GrobplanEnum.ManProp.GrobproduktionsPlanKwSummeFarbe)
            End Get
        End Property

        ''' <summary>
        ''' Colour of the work-centre-group sum.
        ''' </summary>
        Private ReadOnly Property FarblDarstellungArbeitsplatzgruppeSumme As Integer
            Get
                Return farbe(GrobplanEnum.ManProp.GrobproduktionsPlanApGrSummeFarbe)
            End Get
        End Property

        ''' <summary>
        ''' Read through the same property manager but converted to Short, not through farbe. The
        ''' same setting is also read by GrobplanManager.
        ''' </summary>
        Private ReadOnly Property MengeneinheitDezimalstellen As Short
            Get
                Return ConversionHelper.ToInt16(Man.PropertyManager.GetValue(GrobplanEnum.ManProp.GrobproduktionsPlanMengeneinheitDezimalstellen))
            End Get
        End Property

    End Class

End Namespace
