' The lots ("Partien") of document positions and the lot master (belnetor.OfficeLine.Wawi.Verleihung.PartieDataProvider),
' which no folder of the first commit holds. A position's lots are read once into the position's Bag (so that
' handlers may change them) and written back by SavePartie; tables abaVerleihBelegPositionenPartie and abaVerleihPartie.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine

''' <summary>
''' All members are Shared and keep no state of their own; the only cache is the lot collection that
''' each position object holds in its Bag under _bagKey.
''' </summary>
Public Class PartieDataProvider

    ''' <summary>
    ''' GetPartieCollection and SavePartie must use the same key, because a save writes whatever
    ''' collection is stored under it.
    ''' </summary>
    Private Const _bagKey As String = "belnetorVerleihPartien"

    Private Shared Function Command(ByVal man As Mandant, ByVal pos As BelegPosition, ByVal sql As String) As IGenericCommand
        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateCommand(sql)
        cmd.AppendInParameter("@Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("@Erfassungsart", GetType(Short), CShort(pos.Parent.Erfassungsart))
        cmd.AppendInParameter("@BelPosID", GetType(Integer), pos.Handle)
        Return cmd
    End Function

    ''' <summary>The lots of the position (Charge = lot, Menge = quantity), read once per position object.</summary>
    Public Shared Function GetPartieCollection(ByVal man As Mandant, ByVal pos As BelegPosition) As ChargenEintragCollection
        ' Returns the cached object itself, so edits to it are seen by later GetPartie and
        ' SavePartie calls; the database is read only on the first call for a position object.
        If pos.Bag.ExistParameter(_bagKey) Then Return DirectCast(pos.Bag.ObjectValues(_bagKey), ChargenEintragCollection)
        Dim col As New ChargenEintragCollection
        ' A position with handle 0 has no stored rows, so it gets an empty collection, which is
        ' cached all the same.
        If pos.Handle <> 0 Then
            Using r As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(Command(man, pos,
                "SELECT Partie, Menge FROM abaVerleihBelegPositionenPartie WHERE Mandant = @Mandant AND Erfassungsart = @Erfassungsart AND BelPosID = @BelPosID ORDER BY ID"))
                While r.Read()
                    ' Rows are read in ID order, and the same lot name may appear in more than one
                    ' entry.
                    col.Add(New ChargenEintrag With {.Charge = ConversionHelper.ToString(r("Partie")), .Menge = ConversionHelper.ToDecimal(r("Menge"))})
                End While
            End Using
        End If
        pos.Bag.ObjectValues(_bagKey) = col
        Return col
    End Function

    ''' <summary>One lot of the position with its master data and posting numbers.</summary>
    Public Shared Function GetPartie(ByVal man As Mandant, ByVal pos As BelegPosition, ByVal partie As String) As Partie
        Dim p As New Partie With {.Artikelnummer = pos.Artikelnummer, .Partie = partie}
        For Each e As ChargenEintrag In GetPartieCollection(man, pos)
            ' Sums every entry of the lot: entries A 2 and A 3 give Menge 5, and a lot missing
            ' from the collection gives 0.
            If e.Charge = partie Then p.Menge += e.Menge
        Next
        ' Posting numbers come from the stored rows, not the cache, so a lot added in memory but
        ' not yet saved stays at 0 and 0; if a lot has several rows, only the first row read is
        ' used.
        Dim cmd As IGenericCommand = Command(man, pos,
            "SELECT FibuTanGP, FibuTanFraht FROM abaVerleihBelegPositionenPartie WHERE Mandant = @Mandant AND Erfassungsart = @Erfassungsart AND BelPosID = @BelPosID AND Partie = @Partie")
        cmd.AppendInParameter("@Partie", GetType(String), partie)
        Using r As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(cmd)
            If r.Read() Then
                p.FibuTanGP = ConversionHelper.ToInt32(r("FibuTanGP"))
                p.FibuTanFraht = ConversionHelper.ToInt32(r("FibuTanFraht"))
            End If
        End Using
        ' Master data is keyed by article and lot, not by position; a lot without a row in
        ' abaVerleihPartie leaves accounts and prices at their defaults, and the LEFT JOIN still
        ' returns the row when the article itself is missing.
        cmd = man.MainDevice.GenericConnection.CreateCommand(
            "SELECT p.KontoGP, p.GegenKontoGP, p.EinzelpreisGP, p.KontoFraht, p.GegenKontoFraht, p.EinzelpreisFraht, a.Bezeichnung1" &
            " FROM abaVerleihPartie p LEFT JOIN ELBELORArtikel a ON a.Mandant = p.Mandant AND a.Artikelnummer = p.Artikelnummer" &
            " WHERE p.Mandant = @Mandant AND p.Artikelnummer = @Artikelnummer AND p.Partie = @Partie")
        cmd.AppendInParameter("@Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("@Artikelnummer", GetType(String), pos.Artikelnummer)
        cmd.AppendInParameter("@Partie", GetType(String), partie)
        Using r As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(cmd)
            If r.Read() Then
                p.KontoGP = ConversionHelper.ToString(r("KontoGP"))
                p.GegenKontoGP = ConversionHelper.ToString(r("GegenKontoGP"))
                p.EinzelpreisGP = ConversionHelper.ToDecimal(r("EinzelpreisGP"))
                p.KontoFraht = ConversionHelper.ToString(r("KontoFraht"))
                p.GegenKontoFraht = ConversionHelper.ToString(r("GegenKontoFraht"))
                p.EinzelpreisFraht = ConversionHelper.ToDecimal(r("EinzelpreisFraht"))
                p.ArtikelBez = ConversionHelper.ToString(r("Bezeichnung1"))
            End If
        End Using
        Return p
    End Function

    ''' <summary>Stores the posting numbers of a lot of the position.</summary>
    Public Shared Sub UpdateFibuTans(ByVal man As Mandant, ByVal pos As BelegPosition, ByVal partie As Partie)
        Dim cmd As IGenericCommand = Command(man, pos,
            "UPDATE abaVerleihBelegPositionenPartie SET FibuTanGP = @FibuTanGP, FibuTanFraht = @FibuTanFraht WHERE Mandant = @Mandant AND Erfassungsart = @Erfassungsart AND BelPosID = @BelPosID AND Partie = @Partie")
        ' Sets the numbers on every stored row of that lot for this position; if the lot has not
        ' been saved yet, no row matches and nothing changes.
        cmd.AppendInParameter("@FibuTanGP", GetType(Integer), partie.FibuTanGP)
        cmd.AppendInParameter("@FibuTanFraht", GetType(Integer), partie.FibuTanFraht)
        cmd.AppendInParameter("@Partie", GetType(String), partie.Partie)
        man.MainDevice.GenericConnection.ExecuteNonQuery(cmd)
    End Sub

    ''' <summary>Writes the position's lots (as GetPartieCollection holds them); posting numbers of lots kept stay.</summary>
    Public Shared Sub SavePartie(ByVal man As Mandant, ByVal pos As BelegPosition)
        Dim col As ChargenEintragCollection = GetPartieCollection(man, pos)
        ' Posting numbers of the stored rows, read before the delete below so that each kept lot
        ' gets its numbers back; a lot stored twice keeps the numbers of the last row read.
        Dim tans As New Dictionary(Of String, Integer())
        Using r As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(Command(man, pos,
            "SELECT Partie, FibuTanGP, FibuTanFraht FROM abaVerleihBelegPositionenPartie WHERE Mandant = @Mandant AND Erfassungsart = @Erfassungsart AND BelPosID = @BelPosID"))
            While r.Read()
                tans(ConversionHelper.ToString(r("Partie"))) = New Integer() {ConversionHelper.ToInt32(r("FibuTanGP")), ConversionHelper.ToInt32(r("FibuTanFraht"))}
            End While
        End Using
        ' Delete then insert replaces all rows of the position, so a lot dropped from the
        ' collection loses its row and its posting numbers.
        DeletePartie(man, pos)
        For Each e As ChargenEintrag In col
            Dim t As Integer() = Nothing
            ' A lot with no stored row starts with 0 and 0, meaning no posting yet.
            If Not tans.TryGetValue(e.Charge, t) Then t = New Integer() {0, 0}
            Dim cmd As IGenericCommand = Command(man, pos,
                "INSERT INTO abaVerleihBelegPositionenPartie (Mandant, Erfassungsart, BelID, BelPosID, Artikelnummer, Partie, Menge, FibuTanGP, FibuTanFraht)" &
                " VALUES (@Mandant, @Erfassungsart, @BelID, @BelPosID, @Artikelnummer, @Partie, @Menge, @FibuTanGP, @FibuTanFraht)")
            ' BelID comes from the parent document's handle, so the document must have its handle
            ' before this save.
            cmd.AppendInParameter("@BelID", GetType(Integer), pos.Parent.Handle)
            cmd.AppendInParameter("@Artikelnummer", GetType(String), pos.Artikelnummer)
            cmd.AppendInParameter("@Partie", GetType(String), e.Charge)
            cmd.AppendInParameter("@Menge", GetType(Decimal), e.Menge)
            cmd.AppendInParameter("@FibuTanGP", GetType(Integer), t(0))
            cmd.AppendInParameter("@FibuTanFraht", GetType(Integer), t(1))
            man.MainDevice.GenericConnection.ExecuteNonQuery(cmd)
            ' Makes sure the lot master row exists, so that GetPartie can later find accounts and
            ' prices for the lot.
            SavePartieStamm(man, pos.Artikelnummer, e.Charge)
        Next
    End Sub

    ''' <summary>Removes the stored lots of the position.</summary>
    Public Shared Sub DeletePartie(ByVal man As Mandant, ByVal pos As BelegPosition)
        ' Only the stored rows go; the collection cached in the Bag is untouched, so a later
        ' SavePartie writes it again.
        man.MainDevice.GenericConnection.ExecuteNonQuery(Command(man, pos,
            "DELETE FROM abaVerleihBelegPositionenPartie WHERE Mandant = @Mandant AND Erfassungsart = @Erfassungsart AND BelPosID = @BelPosID"))
    End Sub

    ''' <summary>Adds the lot to the lot master of the article when it is not there yet.</summary>
    Public Shared Sub SavePartieStamm(ByVal man As Mandant, ByVal artikelnummer As String, ByVal partie As String)
        ' An empty or missing lot name gets no master row.
        If String.IsNullOrEmpty(partie) Then Return
        ' The NOT EXISTS guard lets repeated saves of the same lot add no second master row.
        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateCommand(
            "INSERT INTO abaVerleihPartie (Mandant, Artikelnummer, Partie) SELECT @Mandant, @Artikelnummer, @Partie" &
            " WHERE NOT EXISTS (SELECT 1 FROM abaVerleihPartie WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND Partie = @Partie)")
        cmd.AppendInParameter("@Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("@Artikelnummer", GetType(String), artikelnummer)
        cmd.AppendInParameter("@Partie", GetType(String), partie)
        man.MainDevice.GenericConnection.ExecuteNonQuery(cmd)
    End Sub

End Class
