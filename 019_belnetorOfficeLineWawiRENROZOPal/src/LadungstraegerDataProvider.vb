' Gives pallet-specific entry points for loading and saving Ladungstraeger records. Each member
' forwards its arguments unchanged to the LadungstraegerBaseDataProvider member of the same name
' and appends Ladungstraegertyp.Palette as the last argument. The class holds no state, so
' results, call order and error behaviour are those of the base provider.
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Integration.Paletten.PalettenEnum
Imports Renlarex.OfficeLine.Wawi.BelegEngine

''' <summary>
''' Because the carrier type is fixed in every member, callers of this class can only read or write
''' records of type Palette.
''' </summary>
Public Class LadungstraegerDataProvider

    ''' <summary>
    ''' Returns whatever the base provider returns for this kennzeichen with type Palette.
    ''' </summary>
    Public Shared Function GetLadungstraeger(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal kennzeichen As String) As Ladungstraeger
        Return LadungstraegerBaseDataProvider.GetLadungstraeger(man, kennzeichen, Ladungstraegertyp.Palette)
    End Function

    ''' <summary>
    ''' Fills an existing Ladungstraeger instance, selected by kennzeichen, instead of creating a
    ''' new one.
    ''' </summary>
    Public Shared Sub LoadLadungstraeger(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal lt As Ladungstraeger, ByVal kennzeichen As String)
        LadungstraegerBaseDataProvider.LoadLadungstraeger(man, lt, kennzeichen, Ladungstraegertyp.Palette)
    End Sub

    ''' <summary>
    ''' These Load overloads differ only in the context passed along: nothing extra, a
    ''' BelegPosition, a BelegStueckliste, explicit Beleg and position IDs with an Erfassungsart, or
    ''' a whole Beleg.
    ''' </summary>
    Public Shared Sub LoadLadungstraeger(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal pal As Palette)
        LadungstraegerBaseDataProvider.LoadLadungstraeger(man, pal, Ladungstraegertyp.Palette)
    End Sub

    Public Shared Sub LoadLadungstraeger(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal pal As Palette, ByVal belPos As BelegPosition)
        LadungstraegerBaseDataProvider.LoadLadungstraeger(man, pal, belPos, Ladungstraegertyp.Palette)
    End Sub

    Public Shared Sub LoadLadungstraeger(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal pal As Palette, ByVal stueckliste As BelegStueckliste)
        LadungstraegerBaseDataProvider.LoadLadungstraeger(man, pal, stueckliste, Ladungstraegertyp.Palette)
    End Sub

    Public Shared Sub LoadLadungstraeger(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal pal As Palette, ByVal belId As Integer, ByVal belPosId As Integer, ByVal belPosStId As Integer, ByVal erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart)
        LadungstraegerBaseDataProvider.LoadLadungstraeger(man, pal, belId, belPosId, belPosStId, erfassungsart, Ladungstraegertyp.Palette)
    End Sub

    Public Shared Sub LoadLadungstraeger(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal pal As Palette, ByVal bel As Beleg)
        LadungstraegerBaseDataProvider.LoadLadungstraeger(man, pal, bel, Ladungstraegertyp.Palette)
    End Sub

    ''' <summary>
    ''' The Save overloads likewise pass the pallet with one optional context: a print job ID pair,
    ''' a BelegPosition, a Beleg, a TrackingEvent, a Rueckmeldung or a LagerplatzBuchung.
    ''' </summary>
    Public Shared Sub Save(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal pal As Palette)
        LadungstraegerBaseDataProvider.Save(man, pal, Ladungstraegertyp.Palette)
    End Sub

    Public Shared Sub Save(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal pal As Palette, ByVal druckJobId As Integer, ByVal druckJobIdSubID As Integer)
        LadungstraegerBaseDataProvider.Save(man, pal, druckJobId, druckJobIdSubID, Ladungstraegertyp.Palette)
    End Sub

    Public Shared Sub Save(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal pal As Palette, ByVal belpos As BelegPosition)
        LadungstraegerBaseDataProvider.Save(man, pal, belpos, Ladungstraegertyp.Palette)
    End Sub

    Public Shared Sub Save(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal pal As Palette, ByVal bel As Beleg)
        LadungstraegerBaseDataProvider.Save(man, pal, bel, Ladungstraegertyp.Palette)
    End Sub

    Public Shared Sub Save(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal pal As Palette, ByVal trkEvent As TrackingEvent)
        LadungstraegerBaseDataProvider.Save(man, pal, trkEvent, Ladungstraegertyp.Palette)
    End Sub

    Public Shared Sub Save(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal pal As Palette, ByVal rueckMld As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung)
        LadungstraegerBaseDataProvider.Save(man, pal, rueckMld, Ladungstraegertyp.Palette)
    End Sub

    Public Shared Sub Save(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal pal As Palette, ByVal lagerBuchung As Renlarex.OfficeLine.Wawi.LagerEngine.LagerplatzBuchung)
        LadungstraegerBaseDataProvider.Save(man, pal, lagerBuchung, Ladungstraegertyp.Palette)
    End Sub

    ''' <summary>
    ''' Forwards an inventory save for the given count list ID and position number, again with type
    ''' Palette.
    ''' </summary>
    Public Shared Sub SaveInventur(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal pal As Palette, ByVal zaehllisteId As Integer, ByVal position As Integer)
        LadungstraegerBaseDataProvider.SaveInventur(man, pal, zaehllisteId, position, Ladungstraegertyp.Palette)
    End Sub

End Class
