' Reads and writes batch data for production orders, with SQL built by ChargenSql. Each method
' either returns an open reader, returns an unexecuted command, or runs a lookup that yields a
' single value. Planned batches of a position are loaded once through GetSollChargen and
' loadSollChargen and then cached on the position object. The SaveSollChargen overloads read that
' cached collection and rewrite the stored rows from it, so what is saved is whatever was edited
' in memory. The instance members at the end expose the shared functions through
' IChargenDataProvider.
Imports System.Data.OleDb
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag

Imports belnetor.OfficeLine.Integration.Chargen
Imports belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen
Imports belnetor.RENROZO.ChargenAnalysen
Imports Renlarex.Shared.Core

Public Class ChargenDataProvider
    Implements IChargenDataProvider

#Region "Methoden"
    ''' --------------------------------------------------------------------------------------------------------------------
    ''' <Doku>
    '''   <Description>Gibt die ELBELORCharge des Artikels zurück</Description>
    '''   <Errorhandling>Keine</Errorhandling>
    '''   <Callerinfo>Frei</Callerinfo>
    '''   <Calleeinfo>Keine</Calleeinfo>
    ''' </Doku>
    ''' <param name="artikel">Die Artikelnummer</param>
    ''' <param name="auspraegungId">Die Artikelauspraegung Id</param>
    ''' <param name="charge">Die Chargennummer</param>
    ''' --------------------------------------------------------------------------------------------------------------------
    Public Shared Function getChargenReader(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Int32, ByVal charge As String) As IGenericReader
        ' The select runs at once and the reader comes back still open; the caller must dispose
        ' it, as LookupChargePalettenMenge does with Using for its own reader.
        Return man.MainDevice.GenericConnection.ExecuteReader(ChargenSql.ChargenSelect(man, artikel, auspraegungId, charge))
    End Function


    ''' --------------------------------------------------------------------------------------------------------------------
    ''' <Doku>
    '''   <Description>Gibt die IDs der Chargenanalysen des Artikels/Charge zurück</Description>
    '''   <Errorhandling>Keine</Errorhandling>
    '''   <Callerinfo>Frei</Callerinfo>
    '''   <Calleeinfo>Keine</Calleeinfo>
    ''' </Doku>
    ''' <param name="artikel">Die Artikelnummer</param>
    ''' <param name="auspraegungId">Die Artikelauspraegung Id</param>
    ''' <param name="charge">Die Chargennummer</param>
    ''' --------------------------------------------------------------------------------------------------------------------
    Public Shared Function getChargenAnalysenIDReader(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Int32, ByVal charge As String, ByVal analysenReferenz As String, ByVal merkmalMitBelegdruck As Boolean) As IGenericReader
        ' Here ChargenSql builds a command object and ExecuteReader is called on it directly;
        ' analysenReferenz and merkmalMitBelegdruck are only passed on to that builder, and the
        ' open reader is the caller's to dispose.
        Return ChargenSql.ChargenAnalysenIdSelectCommand(man, artikel, auspraegungId, charge, analysenReferenz, merkmalMitBelegdruck).ExecuteReader
    End Function

    ''' <summary>
    ''' Returns an open reader in the same way as the functions above, so the caller must dispose
    ''' it.
    ''' </summary>
    Public Shared Function getChargenArbeitspatzReader(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Int32, ByVal charge As String) As IGenericReader
        Return ChargenSql.chargenArbeitspatzSelectCommand(man, artikel, auspraegungId, charge).ExecuteReader
    End Function

    ''' <summary>
    ''' Only builds the update for the new workplace; nothing is written until the caller executes
    ''' the returned command.
    ''' </summary>
    Public Shared Function ChargeArbeitspatzSetzenCommand(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Int32, ByVal charge As String, ByVal arbeitsplatzNeu As String) As IGenericCommand
        Dim result = ChargenSql.chargeArbeitspatzSetzenCommand(man, artikel, auspraegungId, charge, arbeitsplatzNeu)
        Return result
    End Function

    ''' <summary>
    ''' Loads a position's planned batches once and caches them in its GARRITIXProperties under
    ''' "belnetorSollChargen". Later calls return that same instance, unsaved edits included, and
    ''' never reread the database.
    ''' </summary>
    Public Shared Function GetSollChargen(ByVal man As Mandant, ByVal faBelegPosition As BelegPosition) As abaSollChargen
        ' Checked before GARRITIXProperties is touched, so the null check inside loadSollChargen
        ' is never reached from this path.
        If faBelegPosition Is Nothing Then
            Throw New ArgumentNullException("BelegPosition")
        End If
        ' A position without a property bag gets a new one, so the cache entry can always be
        ' stored.
        If faBelegPosition.GARRITIXProperties Is Nothing Then
            faBelegPosition.GARRITIXProperties = New Renlarex.OfficeLine.Shared.ParameterBag
        End If

        Dim sollChargen As abaSollChargen = Nothing
        ' Cache hit: the stored object is cast back to abaSollChargen, so any other type stored
        ' under this key would make the cast fail.
        If faBelegPosition.GARRITIXProperties.ExistParameter("belnetorSollChargen") Then
            sollChargen = CType(faBelegPosition.GARRITIXProperties.ObjectValues("belnetorSollChargen"), abaSollChargen)
        Else
            ' Cache miss: the collection is filled before it is stored, so if loadSollChargen
            ' throws, nothing is cached and the next call reads the database again.
            sollChargen = New abaSollChargen
            loadSollChargen(man, sollChargen, faBelegPosition)
            faBelegPosition.GARRITIXProperties.ObjectValues("belnetorSollChargen") = sollChargen
        End If
        Return sollChargen
    End Function

    Public Shared Sub SaveSollChargen(ByVal man As Mandant, ByVal faBeleg As Beleg)
        ' Every position is passed on, and the overload below skips those that are not of type MA.
        For Each pos In faBeleg.Positionen
            SaveSollChargen(man, pos)
        Next
    End Sub

    Public Shared Sub SaveSollChargen(ByVal man As Mandant, ByVal faBelegPosition As BelegPosition)
        ' Only positions with RessourceTyp "MA" are saved; for any other type the method returns
        ' without touching the database.
        If faBelegPosition.RessourceTyp <> "MA" Then
            Exit Sub
        End If

        ' This goes through the cache. An uncached position is first loaded from the database and
        ' then written back unchanged, while a cached one writes its in-memory edits.
        Dim sollChargen = GetSollChargen(man, faBelegPosition)
        SaveSollChargen(man, sollChargen)
    End Sub

    Public Shared Sub SaveSollChargen(ByVal man As Mandant, ByVal sollchargen As abaSollChargen)

        Try
            ' All stored rows of this order position are deleted first, and then every entry is
            ' inserted, so the table ends up matching the collection. An empty collection just
            ' clears the rows, and Dirty flags are not consulted.
            ChargenSql.SollChargenDelete(man, sollchargen.FaBelID, sollchargen.FaBelPosID).ExecuteNonQuery()
            For Each charge As abaSollCharge In sollchargen
                ChargenSql.SaveSollChargenCommand(man, charge).ExecuteNonQuery()
            Next
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Private Shared Sub loadSollChargen(ByVal man As Mandant, ByVal sollchargen As abaSollChargen, ByVal faBelegPosition As BelegPosition)

        Try
            If faBelegPosition Is Nothing Then
                Exit Sub
            End If

            ' Rows are matched by the position's BelegHandle and BelegPositionsHandle; when no row
            ' matches, the collection stays empty.
            Using rdr As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(ChargenSql.SollChargenSelect(man, faBelegPosition.BelegHandle, faBelegPosition.BelegPositionsHandle))
                While rdr.Read
                    Dim charge As New abaSollCharge(man, faBelegPosition)
                    charge.Charge = rdr.GetString("Charge")
                    charge.Menge = rdr.GetDecimal("Menge")
                    ' The flag is reset after the setters have run, so values just loaded from the
                    ' database do not count as edits.
                    charge.Dirty = False
                    sollchargen.Add(charge)
                End While
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' --------------------------------------------------------------------------------------------------------------------
    ''' <Doku>
    '''   <Description>Gibt zurück, ob der Ressourcenposition für die entsprechende Fertigartikel/Variante Material-Chargen übernommen werden sollen</Description>
    '''   <Errorhandling>Keine</Errorhandling>
    '''   <Callerinfo>Frei</Callerinfo>
    '''   <Calleeinfo>Keine</Calleeinfo>
    ''' </Doku>
    ''' --------------------------------------------------------------------------------------------------------------------
    Public Shared Function RessourcenPositionMitMaterialCharge(ByVal man As Mandant, ByVal ressourcennummer As String, ByVal fertigungsArtikelnummer As String, ByVal variante As String) As Boolean
        Try
            Dim sQuery As New Text.StringBuilder
            ' The text is only a filter clause for Lookup, with named parameters bound below
            ' instead of values spliced into the string.
            sQuery.Append("(Mandant = @Mandant) AND (Artikelnummer = @Artikelnummer) AND (Ressourcenummer = @Ressourcenummer)")
            'Filter: Variante
            If Not String.IsNullOrEmpty(variante) Then sQuery.Append("AND (Variante = @Variante)")
            'Filter: Charge übernehmen
            sQuery.AppendFormat(" AND (ISNULL({0}, 0) = -1)", "USER_UebernahmeChargeInFertigartikel")

            ' Example: with an empty variante the filter checks Mandant, Artikelnummer,
            ' Ressourcenummer and the -1 flag, so a matching row of any variant counts. The
            ' Variante parameter is still appended even though the text does not refer to it.
            Dim selectMerkmalchargeCommand As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sQuery.ToString)
            selectMerkmalchargeCommand.AppendInParameter("Mandant", GetType(System.Int16), man.Id)
            selectMerkmalchargeCommand.AppendInParameter("Artikelnummer", GetType(System.String), fertigungsArtikelnummer)
            selectMerkmalchargeCommand.AppendInParameter("Variante", GetType(System.String), variante)
            selectMerkmalchargeCommand.AppendInParameter("Ressourcenummer", GetType(System.String), ressourcennummer)

            ' The filter already demands that the flag is -1 (NULL is treated as 0), so the result
            ' can only be True when such a row is found; False is passed as the last argument of
            ' GetBoolean.
            RessourcenPositionMitMaterialCharge = man.MainDevice.Lookup.GetBoolean("USER_UebernahmeChargeInFertigartikel", "ELBELORPpsRessourcenPositionen", selectMerkmalchargeCommand.DynamicSql, False)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' --------------------------------------------------------------------------------------------------------------------
    ''' <Doku>
    '''   <Description>Gibt zurück, ob der Fertigungsartikel Material-Chargen verwenden soll</Description>
    '''   <Errorhandling>Keine</Errorhandling>
    '''   <Callerinfo>Frei</Callerinfo>
    '''   <Calleeinfo>Keine</Calleeinfo>
    ''' </Doku>
    ''' --------------------------------------------------------------------------------------------------------------------
    Public Shared Function FertigungsArtikelMitMaterialChargeVerwenden(ByVal man As Mandant, ByVal artikelnummer As String) As Boolean
        Try
            Dim sQuery As New Text.StringBuilder
            ' A row matches only when IstFertigungsartikel is -1 and USER_ChargennummerRegel
            ' equals the bound value 3; a NULL rule counts as 0 and never matches.
            sQuery.Append("(Mandant = @Mandant) AND (Artikelnummer = @Artikelnummer)")
            'Filter: Fertigungsartikel
            sQuery.Append(" AND (IstFertigungsartikel = -1)")
            'Filter: Chargennummerregel = 3
            sQuery.AppendFormat(" AND (ISNULL({0}, 0) = @ChargennummerRegel)", "USER_ChargennummerRegel")

            Dim selectChargeCommand As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sQuery.ToString)
            selectChargeCommand.AppendInParameter("Mandant", GetType(System.Int16), man.Id)
            selectChargeCommand.AppendInParameter("Artikelnummer", GetType(System.String), artikelnummer)
            selectChargeCommand.AppendInParameter("ChargennummerRegel", GetType(System.Int32), 3)

            ' RowExists reduces the filter to a yes or no, so any number of matching rows gives
            ' True.
            FertigungsArtikelMitMaterialChargeVerwenden = man.MainDevice.Lookup.RowExists("Artikelnummer", "ELBELORArtikel", selectChargeCommand.DynamicSql)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "private-shared"

    ''' <summary>
    ''' Only the Menge of the first row is used, and when no row is found the result is 0.
    ''' </summary>
    Friend Shared Function LookupChargePalettenMenge(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Int32, ByVal charge As String) As Decimal
        Using rdr As IGenericReader = ChargenSql.ChargePalettenMengeSelectCommand(man, artikel, auspraegungId, charge).ExecuteReader
            If rdr.Read Then
                Return ConversionHelper.ToDecimal(rdr.GetValue("Menge"))
            Else
                Return 0
            End If
        End Using
    End Function
#End Region

#Region "IChargenDataProvider Interface"
    ''' <summary>
    ''' These instance members only delegate to the shared functions, so callers that go through
    ''' IChargenDataProvider use the same cache on the position as shared callers; the result is
    ''' returned as ISollChargenCollectionBase.
    ''' </summary>
    Public Function GetSollChargen1(ByVal man As Mandant, ByVal faBelegPosition As BelegPosition) As ISollChargenCollectionBase Implements IChargenDataProvider.GetSollChargen
        Return GetSollChargen(man, faBelegPosition)
    End Function

    Public Function FertigungsArtikelMitMaterialChargeVerwenden1(ByVal man As Mandant, ByVal artikelnummer As String) As Boolean Implements IChargenDataProvider.FertigungsArtikelMitMaterialChargeVerwenden
        Return FertigungsArtikelMitMaterialChargeVerwenden(man, artikelnummer)
    End Function

    Public Function RessourcenPositionMitMaterialCharge1(ByVal man As Mandant, ByVal ressourcennummer As String, ByVal fertigungsArtikelnummer As String, ByVal variante As String) As Boolean Implements IChargenDataProvider.RessourcenPositionMitMaterialCharge
        Return RessourcenPositionMitMaterialCharge(man, ressourcennummer, fertigungsArtikelnummer, variante)
    End Function
#End Region
End Class
