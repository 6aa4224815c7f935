''' <summary>
''' Loads and saves how the feedback quantity for one source article and Auspraegung is split across
''' target articles. The caller sets Artikelnummer, AuspraegungsHandle, RueckmeldungsHandle and
''' BatchHandle, and before saving also LagerjobHandle, then calls SplitDatenRead. SplitDatenRead
''' fills Positionen from the split definition and merges in the quantities already booked for that
''' feedback and batch. Booked positions also get their storage places, batches and serial numbers
''' through LagerdetailsReadIn, and booked positions missing from the definition get their article
''' settings through ArtikelDetailsReadIn. SplitbuchungenWrite replaces the stored split rows of the
''' feedback and batch with one row per entry in Positionen, and all queries run on the connection
''' of the Mandant given to the constructor.
''' </summary>
Public Class Split

#Region " Member "

    ''' <summary>
    ''' Written into LagerJobID of every row that SplitbuchungenWrite inserts; no read in this class
    ''' uses it.
    ''' </summary>
    Private _lagerjobHandle As Integer
    Private _artikelnummer As String = String.Empty
    Private _belegHandleFA As Integer
    ''' <summary>
    ''' Only values above zero make SplitDatenRead load booked quantities; together with
    ''' _batchHandle it selects the rows that SplitbuchungenWrite deletes and inserts.
    ''' </summary>
    Private _rueckmeldungsHandle As Integer
    ''' <summary>
    ''' Reset to zero at the start of SplitDatenRead and then only increased by booked quantities,
    ''' so definition entries without a booking add nothing to it.
    ''' </summary>
    Private _gesamtMenge As Decimal
    Private _auspraegungsHandle As Integer
    Private _batchHandle As Integer
    ''' <summary>
    ''' Keyed by SplitIndex and replaced by a new instance on every SplitDatenRead, so a reference
    ''' taken from Positionen before that call no longer shows the current positions.
    ''' </summary>
    Private _splitPositionen As SplitPositionDictionary
    ''' <summary>
    ''' Supplies the client id used in every WHERE clause and the connection used for all reads and
    ''' writes.
    ''' </summary>
    Private _mandant As Engine.Mandant

#End Region


#Region " Constructor "

    ''' <summary>
    ''' Nothing is rejected at once, because every query needs the client id and the connection of
    ''' this Mandant.
    ''' </summary>
    Public Sub New(ByVal mandant As Engine.Mandant)
        If mandant Is Nothing Then
            Throw New ArgumentNullException("mandant")
        Else
            Me._mandant = mandant
        End If
    End Sub

#End Region


#Region " Public Methods "

    ''' <summary>
    ''' Returns the number of positions after both passes; this can exceed the number of definition
    ''' rows when booked rows have no matching definition entry.
    ''' </summary>
    Public Function SplitDatenRead() As Integer
        ' A new dictionary and a zero total make a repeated call start over instead of adding to
        ' the results of an earlier call.
        _splitPositionen = New SplitPositionDictionary
        Me.Gesamtmenge = 0
        Dim sqlString As String = "SELECT SPLIT.*, ART.Nachweispflicht, " &
                                    "ART.Chargenpflicht, ART.PlatzID, ART.Matchcode, ART.Lagerplatzzuordnung, ART.DezimalstellenBasis, " &
                                    "ART.DezimalstellenLager, ART.Lagermengeneinheit,  ART.Lagerfuehrung, ART.UmrechnungsfaktorLME" &
                                    " FROM ELBELORPpsArtikelSplit AS SPLIT WITH(Readuncommitted)" &
                                    " INNER JOIN ELBELORArtikel AS ART WITH(ReadUncommitted)" &
                                    " ON SPLIT.Mandant=ART.Mandant AND SPLIT.ArtikelnummerSplit=ART.Artikelnummer " &
                                    " WHERE SPLIT.Mandant = " & _mandant.Id &
                                    " AND SPLIT.ArtikelnummerQuelle = " & Core.Tools.SqlStrings.ToSqlString(Me.Artikelnummer) & _
                                    " AND SPLIT.AuspraegungIDQuelle = " & Me.AuspraegungsHandle & _
                                    " ORDER BY SPLIT.SplitIndex"
        Dim splitPosition As SplitPosition
        Dim ok As Boolean

        ' Each definition row comes joined with the settings of its target article, reads its own
        ' fields into a new position and is keyed by its SplitIndex, in ascending SplitIndex
        ' order.
        Using genericReader As Data.IGenericReader = _mandant.MainDevice.GenericConnection.ExecuteReader(sqlString, Data.GenericReaderBehaviour.SingleRow)
            Do While genericReader.Read()
                splitPosition = New SplitPosition(_mandant)
                splitPosition.Read(genericReader)
                _splitPositionen.Add(splitPosition.SplitIndex, splitPosition)
            Loop
        End Using

        ' Without a feedback key nothing is booked yet, so only the definition is returned and
        ' Gesamtmenge stays zero.
        If Me.RueckmeldungsHandle > 0 Then
            'Nun noch die Daten, welche schon in der Rückmeldung enthalten
            'sind, einlesen.
            sqlString = "SELECT Menge, Artikelnummer, AuspraegungID, SplitIndex FROM ELBELORPpsRueckmeldungenSplit WITH(Readuncommitted)" & _
            " WHERE Mandant = " & _mandant.Id & " AND RueckmeldungsID = " & Me.RueckmeldungsHandle & _
            " AND BatchID = " & Me.BatchHandle
            Using dataReader As Data.IGenericReader = _mandant.MainDevice.GenericConnection.ExecuteReader(sqlString, Data.GenericReaderBehaviour.SingleRow)

                Do While dataReader.Read
                    ' Positions are keyed by their SplitIndex, so at most one of them can match
                    ' all three columns of the booked row; ok records whether one did.
                    ok = False
                    For Each splitPosition In Me.Positionen.Values
                        If splitPosition.Artikelnummer = dataReader.GetString("Artikelnummer") _
                            AndAlso splitPosition.AuspraegungsHandle = dataReader.GetInt32("AuspraegungId") _
                            AndAlso splitPosition.SplitIndex = dataReader.GetInt16("SplitIndex") Then

                            splitPosition.Menge = dataReader.GetDecimal("Menge")
                            Me.Gesamtmenge += splitPosition.Menge
                            ' MengeOld equal to Menge marks the loaded quantity as already stored;
                            ' SplitbuchungenWrite sets it the same way after saving.
                            splitPosition.MengeOld = splitPosition.Menge
                            splitPosition.AuspraegungsHandle = dataReader.GetInt32("AuspraegungId")
                            LagerdetailsReadIn(splitPosition)
                            ok = True
                        End If
                    Next
                    ' A booked row without a matching definition entry still becomes a position,
                    ' so its quantity stays in Positionen and in Gesamtmenge.
                    If Not ok Then
                        splitPosition = New SplitPosition(_mandant)
                        splitPosition.Artikelnummer = dataReader.GetString("Artikelnummer")
                        splitPosition.AuspraegungsHandle = dataReader.GetInt32("AuspraegungId")
                        splitPosition.SplitIndex = dataReader.GetInt16("SplitIndex")
                        ' Definition rows carry the article columns from the join, but this
                        ' position has none, so its article settings are read here; this runs
                        ' before LagerdetailsReadIn, which can only switch the batch and serial
                        ' flags on and never off.
                        ArtikelDetailsReadIn(splitPosition)
                        splitPosition.Menge = dataReader.GetDecimal("Menge")
                        Me.Gesamtmenge += splitPosition.Menge
                        splitPosition.MengeOld = splitPosition.Menge
                        ' Runs with the SplitIndex of the booked row, before any renumbering
                        ' below, so the storage, batch and serial rows are found under the index
                        ' they were stored with.
                        LagerdetailsReadIn(splitPosition)
                        ' A taken index moves the position to the first free key from Count + 1
                        ' on. For example, with keys 1, 2 and 3 and a booked row for another
                        ' article at index 2, the new position gets key 4.
                        If _splitPositionen.ContainsKey(splitPosition.SplitIndex) Then
                            splitPosition.SplitIndex = _splitPositionen.Count + 1
                            Do While _splitPositionen.ContainsKey(splitPosition.SplitIndex)
                                splitPosition.SplitIndex += 1
                            Loop
                            _splitPositionen.Add(splitPosition.SplitIndex, splitPosition)
                        Else
                            _splitPositionen.Add(splitPosition.SplitIndex, splitPosition)
                        End If

                    End If
                Loop
            End Using
        End If
        Return _splitPositionen.Count
    End Function


    ''' <summary>
    ''' Rewrites the split rows of the current feedback and batch by deleting all of them and
    ''' inserting one row per position, positions with quantity zero included. Only the split table
    ''' is written; the storage, batch and serial tables read by LagerdetailsReadIn are left as they
    ''' are. Returns True whenever it gets to the end; database errors come out as exceptions.
    ''' </summary>
    Public Function SplitbuchungenWrite() As Boolean
        Dim command As Data.IGenericCommand
        Dim sqlString As String = "DELETE " & _
        " FROM ELBELORPpsRueckmeldungenSplit" & _
        " WHERE Mandant = " & _mandant.Id & " AND RueckmeldungsID = " & Me.RueckmeldungsHandle & _
        " AND BatchID = " & Me.BatchHandle
        ' Deleting first means positions no longer in Positionen vanish from the table and
        ' renumbered SplitIndex values cannot meet old rows with the same key.
        _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlString)

        sqlString = "INSERT INTO ELBELORPpsRueckmeldungenSplit (Mandant, Artikelnummer, SplitIndex, Menge, LagerbuchID, Einzelpreis, AuspraegungID, RueckmeldungsID, BatchID, LagerJobID)" & _
        " VALUES(@mandantId, @artikelnummer, @splitIndex, @menge, @lagerbuchId, @einzelpreis, @auspraegungId, @rueckmeldungsId, @batchId, @lagerJobId)"

        Dim splitPosition As SplitPosition
        ' The stored SplitIndex is the position's current one, so a booked row that SplitDatenRead
        ' moved to a free key is saved under that new key.
        For Each splitPosition In Me.Positionen.Values
            command = Me._mandant.MainDevice.GenericConnection.CreateSqlStringCommand(sqlString)
            With command
                .AppendInParameter("mandantId", GetType(Int16), _mandant.Id)
                .AppendInParameter("artikelnummer", GetType(String), splitPosition.Artikelnummer)
                .AppendInParameter("splitIndex", GetType(Int16), splitPosition.SplitIndex)
                .AppendInParameter("menge", GetType(Decimal), splitPosition.Menge)
                .AppendInParameter("lagerbuchId", GetType(Int32), splitPosition.LagerbuchungsHandle)
                .AppendInParameter("einzelpreis", GetType(Decimal), splitPosition.Einzelpreis)
                .AppendInParameter("auspraegungId", GetType(Int32), splitPosition.AuspraegungsHandle)
                .AppendInParameter("rueckmeldungsId", GetType(Int32), Me.RueckmeldungsHandle)
                .AppendInParameter("batchId", GetType(Int32), Me.BatchHandle)
                .AppendInParameter("lagerJobId", GetType(Int32), Me.LagerjobHandle)
            End With
            command.ExecuteNonQuery()
            ' After the insert the saved quantity counts as the old one, the same state
            ' SplitDatenRead leaves behind.
            splitPosition.MengeOld = splitPosition.Menge
        Next
        Return True
    End Function

    ''' <summary>
    ''' Fills the article settings of a position that came from a booked row, reading one article
    ''' row by client and article number. HatChargen and HatSeriennummer become True only when
    ''' Chargenpflicht or Nachweispflicht is 3; any other value leaves them False.
    ''' HatLagerplatzzuordnung is forced to False whenever the LagerErweitert licence token is off,
    ''' whatever the article row says.
    ''' </summary>
    Private Sub ArtikelDetailsReadIn(ByRef splitPosition As SplitPosition)
        Dim sqlString As String = "SELECT Chargenpflicht,Nachweispflicht,Lagerplatzzuordnung,Matchcode," &
                                  "Lagermengeneinheit,DezimalstellenBasis,DezimalstellenLager,UmrechnungsfaktorLME," &
                                  "PlatzID,Lagerfuehrung" &
                                  " FROM ELBELORArtikel WITH(ReadUncommitted)" &
                                  " WHERE Mandant = " & _mandant.Id &
                                  " AND Artikelnummer = " & Core.Tools.SqlStrings.ToSqlString(splitPosition.Artikelnummer)

        Using genericReader As Data.IGenericReader = _mandant.MainDevice.GenericConnection.ExecuteReader(sqlString, Data.GenericReaderBehaviour.SingleRow Or Data.GenericReaderBehaviour.SingleResult)
            genericReader.Read()
            splitPosition.HatChargen = (genericReader.GetInt16("Chargenpflicht") = 3)
            splitPosition.HatSeriennummer = (genericReader.GetInt16("Nachweispflicht") = 3)
            splitPosition.HatLagerplatzzuordnung = genericReader.GetDBBoolean("Lagerplatzzuordnung")
            splitPosition.Matchcode = genericReader.GetString("Matchcode")
            splitPosition.LagerME = genericReader.GetString("Lagermengeneinheit")
            splitPosition.NksBasis = genericReader.GetInt16("DezimalstellenBasis")
            splitPosition.NksLager = genericReader.GetInt16("DezimalstellenLager")
            splitPosition.UmrechnungsfaktorLagerME = genericReader.GetDecimal("UmrechnungsfaktorLME")
            splitPosition.LagerplatzHandle = genericReader.GetInt32("PlatzID")
            splitPosition.HatLagerfuehrung = genericReader.GetDBBoolean("Lagerfuehrung")
            If _mandant.IsLicenseTokenActive("LagerErweitert") = False Then
                splitPosition.HatLagerplatzzuordnung = False
            End If
        End Using
    End Sub


    ''' <summary>
    ''' Loads the storage places of one position with their batches and serial numbers, filtered by
    ''' feedback, batch and the position's SplitIndex, with places ordered by short name. With the
    ''' LagerErweitert licence token active each row becomes its own entry in Lagerplaetze. With it
    ''' off, the first row becomes the only entry, each later row just adds its quantity to that
    ''' entry, and batches and serials are then reloaded across all places. Example: rows for place
    ''' A with 3 and place B with 2 give one entry A with quantity 5.
    ''' </summary>
    Private Sub LagerdetailsReadIn(ByRef splitPosition As SplitPosition)
        ' 0 while no place has been read, 1 after the first place when the licence token is off,
        ' and 2 once a further row has been folded into the first place.
        Dim showErroMessage As Int16
        Dim lagerPosition As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition
        Dim sqlString As String = "SELECT ELBELORPpsRueckmeldungenLager.*,ELBELORLagerplaetze.Kurzbezeichnung" &
                                  " FROM ELBELORPpsRueckmeldungenLager WITH(Readuncommitted)" &
                                  " LEFT JOIN ELBELORLagerplaetze WITH(Readuncommitted)" &
                                  " ON ELBELORPpsRueckmeldungenLager.Mandant = ELBELORLagerplaetze.Mandant AND ELBELORPpsRueckmeldungenLager.PlatzID = ELBELORLagerplaetze.PlatzID" &
                                  " WHERE ELBELORPpsRueckmeldungenLager.Mandant = " & _mandant.Id &
                                  " AND ELBELORPpsRueckmeldungenLager.RueckmeldungID = " & Me.RueckmeldungsHandle &
                                  " AND ELBELORPpsRueckmeldungenLager.BatchID = " & Me.BatchHandle &
                                  " AND ELBELORPpsRueckmeldungenLager.SplitIndex = " & splitPosition.SplitIndex &
                                  " ORDER BY ELBELORLagerplaetze.Kurzbezeichnung"

        Using genericReader = _mandant.MainDevice.GenericConnection.ExecuteReader(sqlString, Data.GenericReaderBehaviour.SingleRow)
            ' Existing places are dropped only when stored rows exist, so a position without
            ' storage rows keeps whatever Lagerplaetze it already had.
            If genericReader.HasRows Then splitPosition.Lagerplaetze = Nothing
            Do While genericReader.Read()
                If showErroMessage > 0 Then
                    ' Used only when the licence token is off: the row becomes no new place and
                    ' its quantity goes to the entry at index 1.
                    lagerPosition = splitPosition.Lagerplaetze(1)
                    lagerPosition.Menge += genericReader.GetDecimal("Menge")
                    showErroMessage = 2
                Else
                    lagerPosition = New Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition()
                    lagerPosition.PlatzHandle = genericReader.GetInt32("PlatzID")
                    ' Place id 0 gets "*" as its short name, which also serves as its key in
                    ' Lagerplaetze.
                    If lagerPosition.PlatzHandle = 0 Then
                        lagerPosition.Kurzbezeichnung = "*"
                    Else
                        lagerPosition.Kurzbezeichnung = genericReader.GetString("Kurzbezeichnung")
                    End If

                    lagerPosition.Menge = genericReader.GetDecimal("Menge")
                    lagerPosition.LagerbuchungHandle = genericReader.GetInt32("LagerbuchungID")
                    lagerPosition.BestandBuchen = genericReader.GetDBBoolean("KZBestandBuchen")

                    ' Batches are filtered by the PlatzID of this row, so each place gets only its
                    ' own batches.
                    Dim sqlStringL As String = "SELECT Charge,Menge" &
                                               " FROM ELBELORPpsRueckmeldungenChargen WITH(Readuncommitted)" &
                                               " WHERE Mandant = " & _mandant.Id &
                                               " AND RueckmeldungID = " & Me.RueckmeldungsHandle &
                                               " AND BatchID = " & Me.BatchHandle &
                                               " AND PlatzID = " & lagerPosition.PlatzHandle &
                                               " AND SplitIndex = " & splitPosition.SplitIndex

                    Using genericReaderKind As Data.IGenericReader = _mandant.MainDevice.GenericConnection.ExecuteReader(sqlStringL, Data.GenericReaderBehaviour.SingleRow)

                        Dim chargienEintrag As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag
                        ' Any batch row switches the position's batch flag on, even when the
                        ' article data left it off.
                        If genericReaderKind.HasRows Then
                            splitPosition.HatChargen = True
                            lagerPosition.ChargenCollection = New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection
                        End If
                        Do While genericReaderKind.Read()
                            chargienEintrag = New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag()
                            chargienEintrag.Charge = genericReaderKind.GetString("Charge")
                            chargienEintrag.Menge = genericReaderKind.GetDecimal("Menge")
                            lagerPosition.ChargenCollection.Add(chargienEintrag)
                        Loop
                    End Using
                    ' Serial numbers are filtered by place in the same way as the batches above.
                    sqlStringL = "SELECT Seriennummer" &
                                  " FROM ELBELORPpsRueckmeldungenSerienNr WITH(Readuncommitted)" &
                                  " WHERE Mandant = " & _mandant.Id &
                                  " AND RueckmeldungID = " & Me.RueckmeldungsHandle &
                                  " AND BatchID = " & Me.BatchHandle &
                                  " AND PlatzID = " & lagerPosition.PlatzHandle &
                                  " AND SplitIndex = " & splitPosition.SplitIndex

                    Using genericReaderKind As Data.IGenericReader = _mandant.MainDevice.GenericConnection.ExecuteReader(sqlStringL, Data.GenericReaderBehaviour.SingleRow)

                        Dim seriennummernEintrag As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintrag
                        If genericReaderKind.HasRows Then
                            splitPosition.HatSeriennummer = True
                            lagerPosition.SeriennummernEintraege = New Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection
                        End If
                        Do While genericReaderKind.Read()
                            seriennummernEintrag = New Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintrag()
                            seriennummernEintrag.Seriennummer = genericReaderKind.GetString("Seriennummer")
                            lagerPosition.SeriennummernEintraege.Add(seriennummernEintrag)
                        Loop
                    End Using
                    ' The collection was cleared above when rows exist, so the first row creates
                    ' it anew.
                    If splitPosition.Lagerplaetze Is Nothing Then splitPosition.Lagerplaetze = New Wawi.LagerEngine.LagerPositionCollection()

                    ' The short name is the collection key, so each place appears once under the
                    ' name shown to the user.
                    splitPosition.Lagerplaetze.Add(lagerPosition, lagerPosition.Kurzbezeichnung)
                    ' The licence check comes only after the first place has been stored in full,
                    ' so one complete place is always kept.
                    If showErroMessage = 0 AndAlso _mandant.IsLicenseTokenActive("LagerErweitert") = False Then
                        showErroMessage = 1
                    End If
                End If
            Loop
        End Using

        ' The single entry still holds the batches and serials of its own place only; these
        ' queries drop the PlatzID filter so the entry covers the whole position. Example: batch X
        ' with 1 at place A and 2 at place B becomes one batch X with 3.
        If showErroMessage = 2 Then
            lagerPosition = splitPosition.Lagerplaetze(1)

            Dim sqlStringL As String = "SELECT Charge,Sum(Menge) as SumMenge " &
                                       " FROM ELBELORPpsRueckmeldungenChargen WITH(Readuncommitted)" &
                                       " WHERE Mandant = " & _mandant.Id &
                                       " AND RueckmeldungID = " & Me.RueckmeldungsHandle &
                                       " AND BatchID = " & Me.BatchHandle &
                                       " AND SplitIndex = " & splitPosition.SplitIndex &
                                       " GROUP BY Charge"
            Using genericReaderKind As Data.IGenericReader = _mandant.MainDevice.GenericConnection.ExecuteReader(sqlStringL, Data.GenericReaderBehaviour.SingleRow)

                Dim chargienEintrag As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag
                If genericReaderKind.HasRows Then
                    splitPosition.HatChargen = True
                    lagerPosition.ChargenCollection = New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection
                End If
                Do While genericReaderKind.Read()
                    chargienEintrag = New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag()
                    chargienEintrag.Charge = genericReaderKind.GetString("Charge")
                    chargienEintrag.Menge = genericReaderKind.GetDecimal("SumMenge")
                    lagerPosition.ChargenCollection.Add(chargienEintrag)
                Loop
            End Using
            ' Serial numbers are taken from every place without grouping and added to the single
            ' entry.
            sqlStringL = "SELECT Seriennummer" &
                          " FROM ELBELORPpsRueckmeldungenSerienNr WITH(Readuncommitted)" &
                          " WHERE Mandant = " & _mandant.Id &
                          " AND RueckmeldungID = " & Me.RueckmeldungsHandle &
                          " AND BatchID = " & Me.BatchHandle &
                          " AND SplitIndex = " & splitPosition.SplitIndex

            Using genericReaderKind As Data.IGenericReader = _mandant.MainDevice.GenericConnection.ExecuteReader(sqlStringL, Data.GenericReaderBehaviour.SingleRow)

                Dim seriennummernEintrag As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintrag
                If genericReaderKind.HasRows Then
                    splitPosition.HatSeriennummer = True
                    lagerPosition.SeriennummernEintraege = New Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection
                End If
                Do While genericReaderKind.Read()
                    seriennummernEintrag = New Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintrag()
                    seriennummernEintrag.Seriennummer = genericReaderKind.GetString("Seriennummer")
                    lagerPosition.SeriennummernEintraege.Add(seriennummernEintrag)
                Loop
            End Using
        End If
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Creates an empty dictionary on first access so callers can use it before SplitDatenRead;
    ''' SplitDatenRead still replaces it with a new one.
    ''' </summary>
    Public ReadOnly Property Positionen() As SplitPositionDictionary
        Get
            If _splitPositionen Is Nothing Then _splitPositionen = New SplitPositionDictionary
            Return _splitPositionen
        End Get
    End Property

    Public Property LagerjobHandle() As Integer
        Get
            Return _lagerjobHandle
        End Get
        Set(value As Integer)
            _lagerjobHandle = value
        End Set
    End Property


    ''' <summary>
    ''' The source article whose split definition SplitDatenRead loads; SplitbuchungenWrite stores
    ''' the article number of each position instead.
    ''' </summary>
    Public Property Artikelnummer() As String
        Get
            Return _artikelnummer
        End Get
        Set(value As String)
            _artikelnummer = value
        End Set
    End Property

    Public Property BelegHandleFA() As Integer
        Get
            Return _belegHandleFA
        End Get
        Set(value As Integer)
            _belegHandleFA = value
        End Set
    End Property

    Public Property RueckmeldungsHandle() As Integer
        Get
            Return _rueckmeldungsHandle
        End Get
        Set(value As Integer)
            _rueckmeldungsHandle = value
        End Set
    End Property

    ''' <summary>
    ''' SplitDatenRead sets it to the sum of the booked quantities; SplitbuchungenWrite neither
    ''' reads nor changes it.
    ''' </summary>
    Public Property Gesamtmenge() As Decimal
        Get
            Return _gesamtMenge
        End Get
        Set(value As Decimal)
            _gesamtMenge = value
        End Set
    End Property

    ''' <summary>
    ''' Source Auspraegung used only to select the definition rows; each position keeps its own
    ''' Auspraegung.
    ''' </summary>
    Public Property AuspraegungsHandle() As Integer
        Get
            Return _auspraegungsHandle
        End Get
        Set(value As Integer)
            _auspraegungsHandle = value
        End Set
    End Property

    ''' <summary>
    ''' Goes into every feedback query and into the delete together with RueckmeldungsHandle, so
    ''' both must be set before SplitDatenRead or SplitbuchungenWrite.
    ''' </summary>
    Public Property BatchHandle() As Integer
        Get
            Return _batchHandle
        End Get
        Set(value As Integer)
            _batchHandle = value
        End Set
    End Property

#End Region

End Class
