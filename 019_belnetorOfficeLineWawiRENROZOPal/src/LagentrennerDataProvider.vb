' Gives load and save access to Ladungstraeger of type lagentrenner by forwarding each call to
' LadungstraegerBaseDataProvider with Ladungstraegertyp.lagentrenner fixed as the type argument.
' The caller supplies the Mandant plus either a Kennzeichen or a Palette with an optional context,
' and the base provider does all the database work. No state is kept here, so the order of calls
' is set only by the base provider. The Imports line lets Ladungstraegertyp be used without
' qualification.
Imports belnetor.OfficeLine.Integration.Paletten.PalettenEnum


''' <summary>
''' Adding a new overload means mirroring a LadungstraegerBaseDataProvider signature and passing
''' Ladungstraegertyp.lagentrenner as the final argument.
''' </summary>
Public Class LagentrennerDataProvider

    ''' <summary>
    ''' Hands back the Ladungstraeger that the base provider returns, while the LoadLagentrenner
    ''' overload below fills an instance that the caller passes in.
    ''' </summary>
    Public Shared Function GetLagentrenner(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal kennzeichen As String) As Ladungstraeger
        Return LadungstraegerBaseDataProvider.GetLadungstraeger(man, kennzeichen, Ladungstraegertyp.lagentrenner)
    End Function


    ''' <summary>
    ''' Lädt einen Lagentrenner aus der Datenbank anhand des Kennzeichens.
    ''' </summary>
    Public Shared Sub LoadLagentrenner(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal lt As Ladungstraeger, ByVal kennzeichen As String)
        LadungstraegerBaseDataProvider.LoadLadungstraeger(man, lt, kennzeichen, Ladungstraegertyp.lagentrenner)
    End Sub


    ''' <summary>
    ''' Lädt den Lagentrenner einer Palette.
    ''' </summary>
    Public Shared Sub LoadLagentrenner(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette)
        ' Only the palette is passed, so there is no document or bill-of-materials context for the
        ' lookup.
        LadungstraegerBaseDataProvider.LoadLadungstraeger(man, palette, Ladungstraegertyp.lagentrenner)
    End Sub


    ''' <summary>
    ''' Same palette load, but the base provider also receives the document position as context.
    ''' </summary>
    Public Shared Sub LoadLagentrenner(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette, ByVal belPos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition)
        LadungstraegerBaseDataProvider.LoadLadungstraeger(man, palette, belPos, Ladungstraegertyp.lagentrenner)
    End Sub
    ''' <summary>
    ''' Same palette load with a bill-of-materials line as context instead of a document position.
    ''' </summary>
    Public Shared Sub LoadLagentrenner(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette, ByVal stueckliste As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste)
        LadungstraegerBaseDataProvider.LoadLadungstraeger(man, palette, stueckliste, Ladungstraegertyp.lagentrenner)
    End Sub


    ''' <summary>
    ''' Takes raw document, position and bill-of-materials ids plus an Erfassungsart instead of
    ''' engine objects, and passes all of them through unchanged.
    ''' </summary>
    Public Shared Sub LoadLagentrenner(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
                                    ByVal palette As Palette, ByVal belId As Integer, _
                                    ByVal belPosId As Integer, ByVal belPosStId As Integer, ByVal erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart)
        LadungstraegerBaseDataProvider.LoadLadungstraeger(man, palette, belId, belPosId, belPosStId, erfassungsart, Ladungstraegertyp.lagentrenner)
    End Sub

    ''' <summary>
    ''' Same palette load with a whole document as context.
    ''' </summary>
    Public Shared Sub LoadLagentrenner(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette, _
                                       ByVal beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg)
        LadungstraegerBaseDataProvider.LoadLadungstraeger(man, palette, beleg, Ladungstraegertyp.lagentrenner)
    End Sub

    ''' <summary>
    ''' Speichert den Lagentrenner einer Palette in die Datenbank
    ''' </summary>
    Public Shared Sub Save(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette)
        LadungstraegerBaseDataProvider.Save(man, palette, Ladungstraegertyp.lagentrenner)
    End Sub

    ''' <summary>
    ''' Passes the print job id and its sub id through unchanged, next to the palette.
    ''' </summary>
    Public Shared Sub Save(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette, druckJobId As Integer, druckJobIdSubID As Integer)
        LadungstraegerBaseDataProvider.Save(man, palette, druckJobId, druckJobIdSubID, Ladungstraegertyp.lagentrenner)
    End Sub


    ''' <summary>
    ''' Saving with a document position, bill-of-materials line, tracking event, feedback or storage
    ''' booking follows the same pattern, and only the base provider overload that is chosen
    ''' differs.
    ''' </summary>
    Public Shared Sub Save(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette, ByVal belpos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition)
        LadungstraegerBaseDataProvider.Save(man, palette, belpos, Ladungstraegertyp.lagentrenner)
    End Sub

    Public Shared Sub Save(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette, ByVal stueckliste As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste)
        LadungstraegerBaseDataProvider.Save(man, palette, stueckliste, Ladungstraegertyp.lagentrenner)
    End Sub

    Public Shared Sub Save(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette, ByVal trackingEvent As TrackingEvent)
        LadungstraegerBaseDataProvider.Save(man, palette, trackingEvent, Ladungstraegertyp.lagentrenner)
    End Sub

    Public Shared Sub Save(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette, ByVal rueckmeldung As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung)
        LadungstraegerBaseDataProvider.Save(man, palette, rueckmeldung, Ladungstraegertyp.lagentrenner)
    End Sub

    Public Shared Sub Save(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette, ByVal lagerBuchung As Renlarex.OfficeLine.Wawi.LagerEngine.LagerplatzBuchung)
        LadungstraegerBaseDataProvider.Save(man, palette, lagerBuchung, Ladungstraegertyp.lagentrenner)
    End Sub

    ''' <summary>
    ''' Inventory variant: the count list id and the position number go to the base provider's
    ''' SaveInventur rather than Save.
    ''' </summary>
    Public Shared Sub SaveInventur(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette, ByVal zaehllisteId As Integer, ByVal position As Integer)
        LadungstraegerBaseDataProvider.SaveInventur(man, palette, zaehllisteId, position, Ladungstraegertyp.lagentrenner)
    End Sub

End Class
