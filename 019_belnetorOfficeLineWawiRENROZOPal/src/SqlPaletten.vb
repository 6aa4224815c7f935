' Builds the SQL SELECT text for pallet data: pallet headers, their positions, batches (Chargen),
' serial numbers and the load carriers of an article. Each kind of data has a family of tables,
' one per context: picking, VK, EK, KomBel, PPS, warehouse, tracking, print and inventory. The
' constants name those tables. The Shared functions choose the table that fits the object they are
' given and return a string that the caller runs. Overloads that take engine objects
' (BelegPosition, BelegStueckliste) only pull out handles and pass them to a core overload that
' takes plain ids. Every query filters on the client id (Mandant) and reads with READUNCOMMITTED.
#Region "Imports"

Imports belnetor.OfficeLine.Wawi.RENROZO.Chargen
Imports Renlarex.OfficeLine.Wawi.Tools

Imports System.Text

#End Region

Partial Public Class SqlPaletten

#Region "Konstanten"

    ' abaArtikelLadungstraeger
    Public Const TABLE_ARTIKEL_LADUNGSTRAEGER As String = "abaArtikelLadungstraeger"

    ' abaLadungstraeger
    Public Const TABLE_LADUNGSTRAEGER As String = "abaLadungstraeger"

#Region "Komissionierung"

    ' Palettenangaben 
    Public Const TABLE_PALETTEN As String = "abaPaletten"
    ''' <summary>
    ''' The picking set: pallet headers, then positions, their batches and serial numbers, and load
    ''' carriers per pallet. The other context regions repeat this set under a different table
    ''' prefix. The no-suffix functions below (PalettenSelect by Versandeinheit,
    ''' PalettePositionenSelect by Palette, ChargenSelect by stID, SerienNrnSelect by
    ''' PalettePosition) read this set.
    ''' </summary>
    Public Const TABLE_PALETTENPOS As String = "abaPalettenPos"
    Public Const TABLE_PALETTENPOSCHARGEN As String = "abaPalettenPosChargen"
    Public Const TABLE_PALETTENPOSSERIENNR As String = "abaPalettenPosSerienNr"
    Public Const TABLE_PALETTENLADUNGSTRAEGER As String = "abaPalettenLadungstraeger"

    ' weitere Komissionierungsdaten 
    Public Const TABLE_PALETTENPOSCOLLIS As String = "abaPalettenPosCollis"
    Public Const TABLE_PALETTENPOSCOLLISCHARGEN As String = "abaPalettenPosCollisCh"

    'tracer
    Public Const TABLE_PALETTENPOS_TRACER As String = "abaPalettenPosTracer"

#End Region

#Region "VK "

    ' Palettenangaben 
    Public Const TABLE_PALETTEN_VK As String = "abaVKPaletten"
    ''' <summary>
    ''' VK copy of the pallet table set. The core overloads fall back to it for every Erfassungsart
    ''' other than EK, and they also filter it on BelPosStId.
    ''' </summary>
    Public Const TABLE_PALETTENPOS_VK As String = "abaVKPalettenPos"
    Public Const TABLE_PALETTENPOSCHARGEN_VK As String = "abaVKPalettenPosChargen"
    Public Const TABLE_PALETTENPOSSERIENNR_VK As String = "abaVKPalettenPosSerienNr"
    Public Const TABLE_PALETTENLADUNGSTRAEGER_VK As String = "abaVKPalettenLadungstraeger"

    ' weitere Komissionierungsdaten 
    Public Const TABLE_PALETTENPOSCOLLIS_VK As String = "abaVKPalettenPosCollis"
    Public Const TABLE_PALETTENPOSCOLLISCHARGEN_VK As String = "abaVKPalettenPosCollisCh"

#End Region

#Region "EK "

    ' Palettenangaben 
    Public Const TABLE_PALETTEN_EK As String = "abaEKPaletten"
    ''' <summary>
    ''' EK copy of the pallet table set. It is chosen only when Erfassungsart is EK, and the EK
    ''' queries never filter on BelPosStId.
    ''' </summary>
    Public Const TABLE_PALETTENPOS_EK As String = "abaEKPalettenPos"
    Public Const TABLE_PALETTENPOSCHARGEN_EK As String = "abaEKPalettenPosChargen"
    Public Const TABLE_PALETTENPOSSERIENNR_EK As String = "abaEKPalettenPosSerienNr"
    Public Const TABLE_PALETTENLADUNGSTRAEGER_EK As String = "abaEKPalettenLadungstraeger"

    ' weitere Komissionierungsdaten 
    Public Const TABLE_PALETTENPOSCOLLIS_EK As String = "abaEKPalettenPosCollis"
    Public Const TABLE_PALETTENPOSCOLLISCHARGEN_EK As String = "abaEKPalettenPosCollisCh"

#End Region

#Region "KomBel "

    ' Palettenangaben 
    Public Const TABLE_PALETTEN_KOM As String = "abaKomBelPaletten"
    ''' <summary>
    ''' KomBel copy of the pallet tables. It has no Collis tables, and its queries are keyed by the
    ''' KomBeleg's BelID alone.
    ''' </summary>
    Public Const TABLE_PALETTENPOS_KOM As String = "abaKomBelPalettenPos"
    Public Const TABLE_PALETTENPOSCHARGEN_KOM As String = "abaKomBelPalettenPosChargen"
    Public Const TABLE_PALETTENPOSSERIENNR_KOM As String = "abaKomBelPalettenPosSerienNr"
    Public Const TABLE_PALETTENLADUNGSTRAEGER_KOM As String = "abaKomBelPalettenLadungstraeger"

#End Region

#Region "PPS "

    ' Palettenangaben 
    Public Const TABLE_PALETTEN_PPS As String = "abaPpsPaletten"
    ''' <summary>
    ''' PPS copy of the pallet tables. Its queries are keyed by the feedback record's
    ''' RueckmeldungsHandle, stored as RueckmeldungId.
    ''' </summary>
    Public Const TABLE_PALETTENPOS_PPS As String = "abaPpsPalettenPos"
    Public Const TABLE_PALETTENPOSCHARGEN_PPS As String = "abaPpsPalettenPosChargen"
    Public Const TABLE_PALETTENPOSSERIENNR_PPS As String = "abaPpsPalettenPosSerienNr"
    Public Const TABLE_PALETTENLADUNGSTRAEGER_PPS As String = "abaPpsPalettenLadungstraeger"

#End Region

#Region "LAGER "

    ' Palettenangaben 
    Public Const TABLE_PALETTEN_LAGER As String = "abaLagerPaletten"
    ''' <summary>
    ''' Warehouse copy of the pallet tables. Its queries are keyed by the storage-location booking's
    ''' BuchungsHandle, stored as BuchungsID.
    ''' </summary>
    Public Const TABLE_PALETTENPOS_LAGER As String = "abaLagerPalettenPos"
    Public Const TABLE_PALETTENPOSCHARGEN_LAGER As String = "abaLagerPalettenPosChargen"
    Public Const TABLE_PALETTENPOSSERIENNR_LAGER As String = "abaLagerPalettenPosSerienNr"
    Public Const TABLE_PALETTENLADUNGSTRAEGER_LAGER As String = "abaLagerPalettenLadungstraeger"

#End Region

#Region "TRACKING "

    ' Palettenangaben 
    Public Const TABLE_PALETTEN_TRACKING As String = "abaTrackingPaletten"
    ''' <summary>
    ''' Tracking copy of the pallet table set, with the same five-table layout as the other
    ''' contexts.
    ''' </summary>
    Public Const TABLE_PALETTENPOS_TRACKING As String = "abaTrackingPalettenPos"
    Public Const TABLE_PALETTENPOSCHARGEN_TRACKING As String = "abaTrackingPalettenPosChargen"
    Public Const TABLE_PALETTENPOSSERIENNR_TRACKING As String = "abaTrackingPalettenPosSerienNr"
    Public Const TABLE_PALETTENLADUNGSTRAEGER_TRACKING As String = "abaTrackingPalettenLadungstraeger"

#End Region

#Region "Druck"

    ' Palettenangaben 
    Public Const TABLE_PALETTEN_PRINT As String = "abaDruckPaletten"
    ''' <summary>
    ''' Print copy of the pallet table set, including the Collis tables like the picking, VK and EK
    ''' sets.
    ''' </summary>
    Public Const TABLE_PALETTENPOS_PRINT As String = "abaDruckPalettenPos"
    Public Const TABLE_PALETTENPOSCHARGEN_PRINT As String = "abaDruckPalettenPosChargen"
    Public Const TABLE_PALETTENPOSSERIENNR_PRINT As String = "abaDruckPalettenPosSerienNr"
    Public Const TABLE_PALETTENLADUNGSTRAEGER_PRINT As String = "abaDruckPalettenLadungstraeger"

    ' weitere Komissionierungsdaten 
    Public Const TABLE_PALETTENPOSCOLLIS_PRINT As String = "abaDruckPalettenPosCollis"
    Public Const TABLE_PALETTENPOSCOLLISCHARGEN_PRINT As String = "abaDruckPalettenPosCollisCh"

#End Region

#Region "Inventur"

    ' Palettenangaben 
    Public Const TABLE_PALETTEN_IV As String = "abaIVPaletten"
    ''' <summary>
    ''' Inventory copy of the pallet tables. Its queries are keyed by count list id (ZaehllisteID)
    ''' and position instead of a document.
    ''' </summary>
    Public Const TABLE_PALETTENPOS_IV As String = "abaIVPalettenPos"
    Public Const TABLE_PALETTENPOSCHARGEN_IV As String = "abaIVPalettenPosChargen"
    Public Const TABLE_PALETTENPOSSERIENNR_IV As String = "abaIVPalettenPosSerienNr"
    Public Const TABLE_PALETTENLADUNGSTRAEGER_IV As String = "abaIVPalettenLadungstraeger"

#End Region

#End Region

#Region "Methoden"

    ''' <summary>
    ''' Returns the load-carrier rows of one article variant. The article number is formatted by
    ''' SqlStrings.ToSqlString; the client id and AuspraegungID are inserted as plain numbers.
    ''' </summary>
    Public Shared Function ArtikelLadungstraegerSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal artikelnummer As String, ByVal auspraegungID As Integer) As String
        Dim statement As New StringBuilder()

        ' READUNCOMMITTED takes no shared locks, so this read is not blocked by open writes. It
        ' can also return rows that are not yet committed. Every query in this class uses the same
        ' hint.
        statement.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_ARTIKEL_LADUNGSTRAEGER)
        ' Example: client id 1, AuspraegungID 0 and an article number produce "WHERE Mandant = 1
        ' AND Artikelnummer = " followed by the ToSqlString form of that number, then " AND
        ' AuspraegungID = 0".
        statement.AppendFormat(" WHERE Mandant = {0} AND Artikelnummer = {1} AND AuspraegungID = {2}", man.Id, Renlarex.Core.Tools.SqlStrings.ToSqlString(artikelnummer), auspraegungID)
        ' Rows come back grouped by Typ and, within a type, by carrier, so callers can rely on
        ' this order.
        statement.AppendFormat(" ORDER BY Typ, Ladungstraeger")
        Return statement.ToString()
    End Function

#Region "weitere Palettenabfragen"

    ''' <summary>
    ''' Reads picking pallet headers by shipping unit and document year, the pair that identifies a
    ''' pallet in the base tables.
    ''' </summary>
    Public Overloads Shared Function PalettenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal versandeinheit As String, ByVal belegjahr As Short) As String
        Dim statement As New StringBuilder()

        statement.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTEN)
        ' The client is cast to MandantBase to read Id. ArtikelLadungstraegerSelect and
        ' ChargenSelect read man.Id directly instead.
        statement.AppendFormat(" WHERE Mandant = {0}", CType(man, Renlarex.OfficeLine.Engine.MandantBase).Id)
        statement.AppendFormat(" AND Versandeinheit = {0} AND BelegJahr = {1}", Renlarex.Core.Tools.SqlStrings.ToSqlString(versandeinheit), belegjahr)
        Return statement.ToString
    End Function

    ''' <summary>
    ''' Inventory variant: the pallet headers of one count list position, matched on ZaehllisteID
    ''' and position.
    ''' </summary>
    Public Shared Function PalettenSelectInventur(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal zaehllisteId As Integer, ByVal position As Integer) As String
        Dim statement As New StringBuilder()

        statement.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTEN_IV)
        statement.AppendFormat(" WHERE Mandant = {0}", CType(man, Renlarex.OfficeLine.Engine.MandantBase).Id)
        statement.AppendFormat(" AND ZaehllisteID = {0} AND position = {1}", zaehllisteId, position)
        Return statement.ToString
    End Function

    ''' <summary>
    ''' Reads the pallet headers that belong to a whole document, not to one of its positions.
    ''' </summary>
    Public Overloads Shared Function PalettenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg) As String
        Dim statement As New StringBuilder()

        ' Only Erfassungsart EK reads the EK table. Every other value, including Beleg, reads the
        ' VK table.
        If beleg.Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.EK Then
            statement.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTEN_EK)
        Else
            statement.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTEN_VK)
        End If

        ' BelPosID = 0 limits the result to pallets stored at document level. Pallets of single
        ' positions carry their position handle and are excluded.
        statement.AppendFormat(" WHERE Mandant = {0} AND BelId = {1} AND BelPosID = 0", CType(man, Renlarex.OfficeLine.Engine.MandantBase).Id, beleg.Handle)
        Return statement.ToString
    End Function

    ''' <summary>
    ''' A plain document position has no parts-list row, so BelPosStId is passed as 0. The document
    ''' id comes from the position's Parent.
    ''' </summary>
    Public Overloads Shared Function PalettenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal belegposition As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition) As String
        Return PalettenSelect(man, belegposition.Parent.Handle, belegposition.Handle, 0, belegposition.Erfassungsart)
    End Function

    Public Overloads Shared Function PalettenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal stueckliste As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste) As String
        ' For a parts-list row, the document is two Parents up. Example: grandparent handle 10,
        ' PositionsHandle 3, Handle 7 gives BelId 10, BelPosId 3, BelPosStId 7.
        Return PalettenSelect(man, stueckliste.Parent.Parent.Handle, stueckliste.PositionsHandle, stueckliste.Handle, stueckliste.Erfassungsart)
    End Function

    ''' <summary>
    ''' Core lookup of position-level pallet headers. It is shared by the BelegPosition and
    ''' BelegStueckliste overloads.
    ''' </summary>
    Public Overloads Shared Function PalettenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal belId As Integer, ByVal belPosId As Integer, ByVal belPosStId As Integer, _
                                                    ByVal erfassungsArt As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart) As String
        Dim statement As New StringBuilder()

        If erfassungsArt = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.EK Then
            statement.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTEN_EK)
            ' EK rows are matched on document and position only. The belPosStId argument is
            ' ignored here, so pallets of all parts-list rows of an EK position are returned
            ' together.
            statement.AppendFormat(" WHERE Mandant = {0} AND BelId = {1} AND BelPosId = {2}", CType(man, Renlarex.OfficeLine.Engine.MandantBase).Id, belId, belPosId)
        Else
            statement.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTEN_VK)
            ' In the VK table the parts-list id is part of the key. A plain position (BelPosStId
            ' 0) therefore does not pick up pallets stored for its parts-list rows.
            statement.AppendFormat(" WHERE Mandant = {0} AND BelId = {1} AND BelPosId = {2} AND BelPosStId = {3}", CType(man, Renlarex.OfficeLine.Engine.MandantBase).Id, belId, belPosId, belPosStId)
        End If

        Return statement.ToString
    End Function

    ''' <summary>
    ''' Warehouse variant: the pallet headers linked to one storage-location booking, through its
    ''' BuchungsHandle.
    ''' </summary>
    Public Overloads Shared Function PalettenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal lagerBuchung As Renlarex.OfficeLine.Wawi.LagerEngine.LagerplatzBuchung) As String
        Dim statement As New StringBuilder()

        statement.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTEN_LAGER)
        statement.AppendFormat(" WHERE Mandant = {0} AND BuchungsID = {1}", CType(man, Renlarex.OfficeLine.Engine.MandantBase).Id, lagerBuchung.BuchungsHandle)
        Return statement.ToString
    End Function

    ''' <summary>
    ''' PPS variant: the pallet headers of one production feedback, through its RueckmeldungsHandle.
    ''' </summary>
    Public Overloads Shared Function PalettenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal rueckmeldung As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung) As String
        Dim statement As New StringBuilder()

        statement.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTEN_PPS)
        statement.AppendFormat(" WHERE Mandant = {0} AND RueckmeldungId = {1}", CType(man, Renlarex.OfficeLine.Engine.MandantBase).Id, rueckmeldung.RueckmeldungsHandle)
        Return statement.ToString
    End Function


    ''' <summary>
    ''' KomBel variant: all pallet headers of the KomBeleg's BelID, with no position filter.
    ''' </summary>
    Public Overloads Shared Function PalettenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal komBeleg As KomBeleg) As String
        Dim statement As New StringBuilder()

        statement.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTEN_KOM)
        statement.AppendFormat(" WHERE Mandant = {0} AND BelId = {1}", CType(man, Renlarex.OfficeLine.Engine.MandantBase).Id, komBeleg.BelID)
        Return statement.ToString
    End Function

#End Region

#Region "Palettenpositionen"

    ''' <summary>
    ''' Reads the top-level positions of a picking pallet, matched on the pallet's Versandeinheit
    ''' and Belegjahr.
    ''' </summary>
    Public Overloads Shared Function PalettePositionenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette) As String
        Dim statement As New StringBuilder()

        statement.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTENPOS)
        statement.AppendFormat(" WHERE Mandant = {0} ", CType(man, Renlarex.OfficeLine.Engine.MandantBase).Id)
        ' ISNULL maps a missing ReferenzStID to 0, so positions with NULL and those with 0 both
        ' count as top level. Positions that point to another position's StID are left out.
        statement.AppendFormat(" AND Versandeinheit = {0} AND BelegJahr = {1} AND ISNULL(ReferenzStID, 0) = 0", Renlarex.Core.Tools.SqlStrings.ToSqlString(palette.Versandeinheit), palette.Belegjahr)
        Return statement.ToString
    End Function


    ''' <summary>
    ''' Reads the positions whose ReferenzStID equals the given position's StID, that is the rows
    ''' that refer to this position, on the same pallet.
    ''' </summary>
    Public Overloads Shared Function PalettePositionenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palettePosition As PalettePosition) As String
        Dim statement As New StringBuilder()

        ' The table name is written out here, not taken from TABLE_PALETTENPOS. A rename of that
        ' constant does not reach this query.
        statement.Append("SELECT * FROM abaPalettenPos WITH(READUNCOMMITTED) WHERE ")
        statement.AppendFormat(" Mandant = {0} AND Versandeinheit = {1} AND BelegJahr = {2} AND ReferenzStID = {3}", _
                                CType(man, Renlarex.OfficeLine.Engine.MandantBase).Id, Renlarex.Core.Tools.SqlStrings.ToSqlString(palettePosition.Versandeinheit), palettePosition.Belegjahr, palettePosition.StID)
        Return statement.ToString
    End Function

    Public Overloads Shared Function PalettePositionenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette, ByVal belegposition As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition) As String
        ' A document position delegates with parts-list id 0, the same mapping as PalettenSelect.
        Return PalettePositionenSelect(man, palette, belegposition.Parent.Handle, belegposition.Handle, 0, belegposition.Erfassungsart)
    End Function

    Public Overloads Shared Function PalettePositionenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette, ByVal stueckliste As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste) As String
        ' A parts-list row delegates with its grandparent's handle as BelId and PositionsHandle as
        ' BelPosId.
        Return PalettePositionenSelect(man, palette, stueckliste.Parent.Parent.Handle, stueckliste.PositionsHandle, stueckliste.Handle, stueckliste.Erfassungsart)
    End Function

    ''' <summary>
    ''' Core lookup of a pallet's positions for one document position. The EK or VK branch builds
    ''' the WHERE clause, then the pallet filter is added after it.
    ''' </summary>
    Public Overloads Shared Function PalettePositionenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette, ByVal belId As Integer, ByVal belPosId As Integer, ByVal belPosStId As Integer, _
                                                             ByVal erfassungsArt As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart) As String
        Dim statement As New StringBuilder()

        If erfassungsArt = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.EK Then
            statement.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTENPOS_EK)
            ' The trailing space in both branches keeps the AND that follows separated from the
            ' last value.
            statement.AppendFormat(" WHERE Mandant = {0} AND BelId = {1} AND BelPosId = {2} ", CType(man, Renlarex.OfficeLine.Engine.MandantBase).Id, belId, belPosId)
        Else
            statement.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTENPOS_VK)
            statement.AppendFormat(" WHERE Mandant = {0} AND BelId = {1} AND BelPosId = {2} AND BelPosStId = {3} ", CType(man, Renlarex.OfficeLine.Engine.MandantBase).Id, belId, belPosId, belPosStId)
        End If

        ' The pallet key narrows the document-position match to one pallet. Without it, the
        ' positions of every pallet of that document position would be returned.
        statement.AppendFormat(" AND Versandeinheit = {0} AND BelegJahr = {1}", Renlarex.Core.Tools.SqlStrings.ToSqlString(palette.Versandeinheit), palette.Belegjahr)
        Return statement.ToString
    End Function

    ''' <summary>
    ''' Warehouse variant: the positions of one pallet under a storage-location booking.
    ''' </summary>
    Public Overloads Shared Function PalettePositionenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette, ByVal lagerBuchung As Renlarex.OfficeLine.Wawi.LagerEngine.LagerplatzBuchung) As String
        Dim statement As New StringBuilder()

        statement.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTENPOS_LAGER)
        statement.AppendFormat(" WHERE Mandant = {0} AND BuchungsID = {1}", CType(man, Renlarex.OfficeLine.Engine.MandantBase).Id, lagerBuchung.BuchungsHandle)
        statement.AppendFormat(" AND Versandeinheit = {0} AND BelegJahr = {1}", Renlarex.Core.Tools.SqlStrings.ToSqlString(palette.Versandeinheit), palette.Belegjahr)
        Return statement.ToString
    End Function

    ''' <summary>
    ''' PPS variant: the positions of one pallet under a production feedback.
    ''' </summary>
    Public Overloads Shared Function PalettePositionenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette, ByVal rueckmeldung As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung) As String
        Dim statement As New StringBuilder()

        statement.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTENPOS_PPS)
        statement.AppendFormat(" WHERE Mandant = {0} AND RueckmeldungId = {1}", CType(man, Renlarex.OfficeLine.Engine.MandantBase).Id, rueckmeldung.RueckmeldungsHandle)
        statement.AppendFormat(" AND Versandeinheit = {0} AND BelegJahr = {1}", Renlarex.Core.Tools.SqlStrings.ToSqlString(palette.Versandeinheit), palette.Belegjahr)
        Return statement.ToString
    End Function


    ''' <summary>
    ''' KomBel variant: the positions of one pallet under the KomBeleg's BelID.
    ''' </summary>
    Public Overloads Shared Function PalettePositionenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette, ByVal komBeleg As KomBeleg) As String
        Dim statement As New StringBuilder()

        statement.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTENPOS_KOM)
        statement.AppendFormat(" WHERE Mandant = {0} AND BelId = {1}", CType(man, Renlarex.OfficeLine.Engine.MandantBase).Id, komBeleg.BelID)
        statement.AppendFormat(" AND Versandeinheit = {0} AND BelegJahr = {1}", Renlarex.Core.Tools.SqlStrings.ToSqlString(palette.Versandeinheit), palette.Belegjahr)
        Return statement.ToString
    End Function

    ''' <summary>
    ''' Inventory variant: the positions of one pallet on a count list position.
    ''' </summary>
    Public Shared Function PalettePositionenSelectInventur(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette, ByVal zaehllisteId As Integer, ByVal position As Integer) As String
        Dim statement As New StringBuilder()

        statement.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTENPOS_IV)
        statement.AppendFormat(" WHERE Mandant = {0} AND ZaehllisteId = {1} and Position = {2}", CType(man, Renlarex.OfficeLine.Engine.MandantBase).Id, zaehllisteId, position)
        statement.AppendFormat(" AND Versandeinheit = {0} AND BelegJahr = {1}", Renlarex.Core.Tools.SqlStrings.ToSqlString(palette.Versandeinheit), palette.Belegjahr)
        Return statement.ToString
    End Function


#End Region

#Region "Chargen"

    ''' <summary>
    ''' Picking batches of a single pallet position. The position's StID is passed, so the StId
    ''' filter applies, and checkNullMenge is False, so zero-quantity batches are kept.
    ''' </summary>
    Public Overloads Shared Function ChargenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palettePos As PalettePosition) As String
        Return ChargenSelect(man, palettePos.Versandeinheit, palettePos.Belegjahr, palettePos.StID, False)
    End Function

    ''' <summary>
    ''' Reads the batches of the picking pallet, together with the article number and the
    ''' external batch field from ELBELORChargen.
    ''' </summary>
    Public Overloads Shared Function ChargenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal versandeinheit As String, ByVal belegjahr As Short, ByVal stID As Integer, ByVal checkNullMenge As Boolean) As String
        ' The query text is built piece by piece, and each fragment starts with a space so that
        ' the parts stay separated when joined.
        Dim statement As New StringBuilder

        ' The ELBELORChargen field is returned under the alias USER_ChargeExternCharge. Readers of
        ' the result must use that name.
        statement.AppendFormat("SELECT {0}.*, {1}.Artikelnummer, ELBELORChargen.USER_ChargeExtern AS USER_ChargeExternCharge FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTENPOSCHARGEN, TABLE_PALETTENPOS)
        ' Both joins are INNER. A batch row only appears if its pallet position exists and
        ' ELBELORChargen holds the same batch for that position's article and AuspraegungID.
        statement.AppendFormat(" INNER JOIN {0} WITH (ReadUnCommitted)", TABLE_PALETTENPOS)
        ' The joined tables share column names such as Mandant, Versandeinheit and Belegjahr. Each
        ' column is therefore qualified with its table name; unqualified names would make the
        ' statement ambiguous.
        statement.AppendFormat(" ON {0}.Mandant = {1}.Mandant", TABLE_PALETTENPOS, TABLE_PALETTENPOSCHARGEN)
        statement.AppendFormat(" AND {0}.Versandeinheit = {1}.Versandeinheit", TABLE_PALETTENPOS, TABLE_PALETTENPOSCHARGEN)
        statement.AppendFormat(" AND {0}.Belegjahr = {1}.Belegjahr", TABLE_PALETTENPOS, TABLE_PALETTENPOSCHARGEN)
        statement.AppendFormat(" AND {0}.StID = {1}.StID", TABLE_PALETTENPOS, TABLE_PALETTENPOSCHARGEN)
        statement.AppendFormat(" INNER JOIN ELBELORChargen WITH (ReadUnCommitted)")
        statement.AppendFormat(" ON ELBELORChargen.Mandant = {0}.Mandant", TABLE_PALETTENPOSCHARGEN)
        statement.AppendFormat(" AND ELBELORChargen.Charge = {0}.Charge", TABLE_PALETTENPOSCHARGEN)
        statement.AppendFormat(" AND ELBELORChargen.Artikel = {0}.Artikelnummer", TABLE_PALETTENPOS)
        statement.AppendFormat(" AND ELBELORChargen.AuspraegungID = {0}.AuspraegungID", TABLE_PALETTENPOS)
        ' Placeholder {3} is used three times, so every filter refers to the batch table. Example:
        ' Belegjahr 5 gives "abaPalettenPosChargen.BelegJahr = 5".
        statement.AppendFormat(" WHERE {3}.Mandant = {0} AND {3}.Versandeinheit = {1} AND {3}.BelegJahr = {2}", man.Id, Renlarex.Core.Tools.SqlStrings.ToSqlString(versandeinheit), belegjahr, TABLE_PALETTENPOSCHARGEN)
        ' A negative stID adds no StId filter and returns all batches of the pallet. Example: -1
        ' returns all of them; 0 adds "abaPalettenPosChargen.StId = 0" and matches only StID 0.
        If stID >= 0 Then
            statement.AppendFormat(" AND {0}.StId = {1} ", TABLE_PALETTENPOSCHARGEN, stID)
        End If

        ' When checkNullMenge is True, batch rows with a quantity of zero or less are dropped.
        If checkNullMenge Then statement.AppendFormat(" AND {0}.Menge > 0", TABLE_PALETTENPOSCHARGEN)

        Return statement.ToString
    End Function

    ''' <summary>
    ''' A document position delegates with BelPosStId 0. The pallet position supplies
    ''' Versandeinheit, Belegjahr and StID.
    ''' </summary>
    Public Overloads Shared Function ChargenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palettePos As PalettePosition, ByVal belegPosition As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition) As String
        Return ChargenSelect(man, palettePos, belegPosition.Parent.Handle, belegPosition.Handle, 0, belegPosition.Erfassungsart)
    End Function

    ''' <summary>
    ''' A parts-list row delegates with its grandparent's handle, PositionsHandle and its own Handle
    ''' as BelId, BelPosId and BelPosStId.
    ''' </summary>
    Public Overloads Shared Function ChargenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palettePos As PalettePosition, ByVal stueckliste As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste) As String
        Return ChargenSelect(man, palettePos, stueckliste.Parent.Parent.Handle, stueckliste.PositionsHandle, stueckliste.Handle, stueckliste.Erfassungsart)
    End Function

    ''' <summary>
    ''' Core batch lookup for one pallet position within a document position, read from the EK or
    ''' the VK batch table.
    ''' </summary>
    Public Overloads Shared Function ChargenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palettePos As PalettePosition, ByVal belId As Integer, ByVal belPosId As Integer, ByVal belPosStId As Integer, _
                                                   ByVal erfassungsArt As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart) As String
        Dim statement As New StringBuilder()

        If erfassungsArt = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.EK Then
            statement.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTENPOSCHARGEN_EK)
        Else
            statement.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTENPOSCHARGEN_VK)
        End If

        ' This filter is the same for both tables. Only the table name before it and the optional
        ' BelPosStId after it depend on erfassungsArt.
        statement.AppendFormat(" WHERE Mandant = {0} AND BelId = {1} AND BelPosId = {2} AND Versandeinheit = {3} AND BelegJahr = {4} AND StId = {5}", CType(man, Renlarex.OfficeLine.Engine.MandantBase).Id, belId, belPosId, Renlarex.Core.Tools.SqlStrings.ToSqlString(palettePos.Versandeinheit), palettePos.Belegjahr, palettePos.StID)

        ' BelPosStId is added only for Erfassungsart Beleg. Any other non-EK value reads the VK
        ' table without it, so all parts-list rows of that position match.
        If erfassungsArt = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Beleg Then
            statement.AppendFormat(" AND BelPosStId = {0}", belPosStId)
        End If

        Return statement.ToString
    End Function


    ''' <summary>
    ''' Warehouse variant: the batches of one pallet position under a storage-location booking.
    ''' </summary>
    Public Overloads Shared Function ChargenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palettePos As PalettePosition, ByVal lagerBuchung As Renlarex.OfficeLine.Wawi.LagerEngine.LagerplatzBuchung) As String
        Dim statement As New StringBuilder()

        statement.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTENPOSCHARGEN_LAGER)
        statement.AppendFormat(" WHERE Mandant = {0} AND BuchungsID = {1} AND Versandeinheit = {2} AND BelegJahr = {3} AND StId = {4}", _
            CType(man, Renlarex.OfficeLine.Engine.MandantBase).Id, lagerBuchung.BuchungsHandle, Renlarex.Core.Tools.SqlStrings.ToSqlString(palettePos.Versandeinheit), palettePos.Belegjahr, palettePos.StID)
        Return statement.ToString
    End Function

    ''' <summary>
    ''' KomBel variant: the batches of one pallet position under the KomBeleg's BelID.
    ''' </summary>
    Public Overloads Shared Function ChargenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palettePos As PalettePosition, ByVal kombeleg As KomBeleg) As String
        Dim statement As New StringBuilder()

        statement.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTENPOSCHARGEN_KOM)
        statement.AppendFormat(" WHERE Mandant = {0} AND BelId = {1} AND Versandeinheit = {2} AND BelegJahr = {3} AND StId = {4}", _
            CType(man, Renlarex.OfficeLine.Engine.MandantBase).Id, kombeleg.BelID, Renlarex.Core.Tools.SqlStrings.ToSqlString(palettePos.Versandeinheit), palettePos.Belegjahr, palettePos.StID)
        Return statement.ToString
    End Function

    ''' <summary>
    ''' PPS variant: the batches of one pallet position under a production feedback.
    ''' </summary>
    Public Overloads Shared Function ChargenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palettePos As PalettePosition, ByVal rueckmeldung As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung) As String
        Dim statement As New StringBuilder()

        statement.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTENPOSCHARGEN_PPS)
        statement.AppendFormat(" WHERE Mandant = {0} AND RueckmeldungID = {1} AND Versandeinheit = {2} AND BelegJahr = {3} AND StId = {4}", _
            CType(man, Renlarex.OfficeLine.Engine.MandantBase).Id, rueckmeldung.RueckmeldungsHandle, Renlarex.Core.Tools.SqlStrings.ToSqlString(palettePos.Versandeinheit), palettePos.Belegjahr, palettePos.StID)
        Return statement.ToString
    End Function

    ''' <summary>
    ''' Inventory variant: the batches of one pallet position on a count list position.
    ''' </summary>
    Public Shared Function ChargenSelectInventur(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palettePos As PalettePosition, ByVal zaehllisteid As Integer, ByVal position As Integer) As String
        Dim statement As New StringBuilder()

        statement.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTENPOSCHARGEN_IV)
        statement.AppendFormat(" WHERE Mandant = {0} AND zaehllisteId = {1} AND position = {2} AND Versandeinheit = {3} AND BelegJahr = {4} AND StId = {5}", _
            CType(man, Renlarex.OfficeLine.Engine.MandantBase).Id, zaehllisteid, position, Renlarex.Core.Tools.SqlStrings.ToSqlString(palettePos.Versandeinheit), palettePos.Belegjahr, palettePos.StID)
        Return statement.ToString
    End Function

#End Region

#Region "SerienNr."

    ''' <summary>
    ''' Picking serial numbers of one pallet position, matched on the pallet key and the position's
    ''' StID. Unlike ChargenSelect, it has no join and no quantity filter.
    ''' </summary>
    Public Overloads Shared Function SerienNrnSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palettePos As PalettePosition) As String
        Dim statement As New StringBuilder()

        statement.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTENPOSSERIENNR)
        statement.AppendFormat(" WHERE Mandant = {0} AND Versandeinheit = {1} AND BelegJahr = {2} AND StId = {3}", CType(man, Renlarex.OfficeLine.Engine.MandantBase).Id, Renlarex.Core.Tools.SqlStrings.ToSqlString(palettePos.Versandeinheit), palettePos.Belegjahr, palettePos.StID)
        Return statement.ToString
    End Function

    ''' <summary>
    ''' A document position delegates with BelPosStId 0, the same mapping as the batch overloads.
    ''' </summary>
    Public Overloads Shared Function SerienNrnSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palettePos As PalettePosition, ByVal belegPosition As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition) As String
        Return SerienNrnSelect(man, palettePos, belegPosition.Parent.Handle, belegPosition.Handle, 0, belegPosition.Erfassungsart)
    End Function

    ''' <summary>
    ''' A parts-list row delegates with its grandparent's handle, PositionsHandle and Handle.
    ''' </summary>
    Public Overloads Shared Function SerienNrnSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palettePos As PalettePosition, ByVal stueckliste As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste) As String
        Return SerienNrnSelect(man, palettePos, stueckliste.Parent.Parent.Handle, stueckliste.PositionsHandle, stueckliste.Handle, stueckliste.Erfassungsart)
    End Function

    ''' <summary>
    ''' Core serial-number lookup for a pallet position within a document position. Its structure
    ''' matches the batch core overload: EK or VK table, a shared filter, then an optional
    ''' BelPosStId.
    ''' </summary>
    Public Overloads Shared Function SerienNrnSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palettePos As PalettePosition, ByVal belId As Integer, ByVal belPosId As Integer, ByVal belPosStId As Integer, _
                                                     ByVal erfassungsArt As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart) As String
        Dim statement As New StringBuilder()

        If erfassungsArt = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.EK Then
            statement.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTENPOSSERIENNR_EK)
        Else
            statement.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTENPOSSERIENNR_VK)
        End If

        statement.AppendFormat(" WHERE Mandant = {0} AND BelId = {1} AND BelPosID = {2} AND Versandeinheit = {3} AND BelegJahr = {4} AND StId = {5}", CType(man, Renlarex.OfficeLine.Engine.MandantBase).Id, belId, belPosId, Renlarex.Core.Tools.SqlStrings.ToSqlString(palettePos.Versandeinheit), palettePos.Belegjahr, palettePos.StID)

        ' As with batches, only Erfassungsart Beleg narrows the result to one parts-list row.
        If erfassungsArt = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Beleg Then
            statement.AppendFormat(" AND BelPosStId = {0}", belPosStId)
        End If

        Return statement.ToString
    End Function

    ''' <summary>
    ''' Warehouse variant: the serial numbers of one pallet position under a storage-location
    ''' booking.
    ''' </summary>
    Public Overloads Shared Function SerienNrnSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palettePos As PalettePosition, ByVal lagerBuchung As Renlarex.OfficeLine.Wawi.LagerEngine.LagerplatzBuchung) As String
        Dim statement As New StringBuilder()

        statement.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTENPOSSERIENNR_LAGER)
        statement.AppendFormat(" WHERE Mandant = {0} AND BuchungsID = {1} AND Versandeinheit = {2} AND BelegJahr = {3} AND StId = {4}", _
            CType(man, Renlarex.OfficeLine.Engine.MandantBase).Id, lagerBuchung.BuchungsHandle, Renlarex.Core.Tools.SqlStrings.ToSqlString(palettePos.Versandeinheit), palettePos.Belegjahr, palettePos.StID)
        Return statement.ToString
    End Function

    ''' <summary>
    ''' KomBel variant: the serial numbers of one pallet position under the KomBeleg's BelID.
    ''' </summary>
    Public Overloads Shared Function SerienNrnSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palettePos As PalettePosition, ByVal komBeleg As KomBeleg) As String
        Dim statement As New StringBuilder()

        statement.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTENPOSSERIENNR_KOM)
        statement.AppendFormat(" WHERE Mandant = {0} AND BelId = {1} AND Versandeinheit = {2} AND BelegJahr = {3} AND StId = {4}", _
            CType(man, Renlarex.OfficeLine.Engine.MandantBase).Id, komBeleg.BelID, Renlarex.Core.Tools.SqlStrings.ToSqlString(palettePos.Versandeinheit), palettePos.Belegjahr, palettePos.StID)
        Return statement.ToString
    End Function

#End Region

#End Region

End Class
