Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Erweiterungen.Chargen
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.Core.Tools

''' <summary>
''' Shared helpers for batch release. The queries read ELBELORChargen and the reason tables; the
''' builders return commands without executing them. Any method that returns an IGenericReader hands
''' over an open reader, and the caller must dispose it.
''' </summary>
Public Class ChargenFreigabeDataProvider

    ''' --------------------------------------------------------------------------------------------------------------------
    ''' <Doku>
    '''   <Description>Gibt die Sperrgründe der Charge zurück</Description>
    '''   <Errorhandling>Keine</Errorhandling>
    '''   <Callerinfo>Frei</Callerinfo>
    '''   <Calleeinfo>Keine</Calleeinfo>
    ''' </Doku>
    ''' <param name="artikel">Die Artikelnummer</param>
    ''' <param name="auspraegungId">Die Artikelauspraegung Id</param>
    ''' <param name="charge">Die Chargennummer</param>
    ''' --------------------------------------------------------------------------------------------------------------------
    Public Shared Function getChargenSperrgruendeReader(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Int32, ByVal charge As String) As IGenericReader
        ' Uses the same select that ChargeCountSperrgruende counts, so for the same arguments the
        ' count matches the rows this reader yields.
        Return man.MainDevice.GenericConnection.ExecuteReader(ChargenFreigabeSql.chargenSperrgruendeSelect(man, artikel, auspraegungId, charge))
    End Function


    ''' --------------------------------------------------------------------------------------------------------------------
    ''' <Doku>
    '''   <Description>Gibt die Sonderfreigaben der Charge zurück</Description>
    '''   <Errorhandling>Keine</Errorhandling>
    '''   <Callerinfo>Frei</Callerinfo>
    '''   <Calleeinfo>Keine</Calleeinfo>
    ''' </Doku>
    ''' <param name="artikel">Die Artikelnummer</param>
    ''' <param name="auspraegungId">Die Artikelauspraegung Id</param>
    ''' <param name="charge">Die Chargennummer</param>
    ''' --------------------------------------------------------------------------------------------------------------------
    Public Shared Function getChargenSonderfreigabenReader(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Int32, ByVal charge As String) As IGenericReader
        ' Uses the same select as ChargeCountSonderfreigaben, so both see the same rows.
        Return man.MainDevice.GenericConnection.ExecuteReader(ChargenFreigabeSql.chargenSonderfreigabenSelect(man, artikel, auspraegungId, charge))
    End Function

    ''' --------------------------------------------------------------------------------------------------------------------
    ''' <Doku>
    '''   <Description>Gibt den errechneten Freigabestatus zurück</Description>
    '''   <Errorhandling>Keine</Errorhandling>
    '''   <Callerinfo>Frei</Callerinfo>
    '''   <Calleeinfo>Keine</Calleeinfo>
    ''' </Doku>
    ''' <param name="man">Das Mandantenobjekt</param>
    ''' <param name="artikel">Die Artikelnummer</param>
    ''' <param name="auspraegungId">Die Artikelauspraegung-Id</param>
    ''' <param name="charge">Die Chargennummer</param>
    ''' --------------------------------------------------------------------------------------------------------------------
    Public Shared Function getChargenFreigabeStatus(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Int32, ByVal charge As String) As abaEnum.abaFREIGABE_STATUS
        Dim freigabeStatus As abaEnum.abaFREIGABE_STATUS

        ' A batch is identified by item number, variant id and batch number together; each lookup
        ' in this class filters on all three.
        Dim FilterClausel As String = ChargenItemSql.ChargenItemClause(man, artikel, auspraegungId, charge, True)

        ' CType casts the stored Int16 straight to the enum and does not check that it is a
        ' defined member. An unexpected number in abaFreigabeStatus comes through as an undefined
        ' enum value.
        freigabeStatus = CType(man.MainDevice.Lookup.GetInt16("abaFreigabeStatus",
                                                              "ELBELORChargen",
                                                              FilterClausel.ToString),
                                abaEnum.abaFREIGABE_STATUS)

        Return freigabeStatus
    End Function

    ''' --------------------------------------------------------------------------------------------------------------------
    ''' <Doku>
    '''   <Description>Gibt den Sperrgrund der Charge zurück</Description>
    '''   <Errorhandling>Keine</Errorhandling>
    '''   <Callerinfo>Frei</Callerinfo>
    '''   <Calleeinfo>Keine</Calleeinfo>
    ''' </Doku>
    ''' <param name="man">Das Mandantenobjekt</param>
    ''' <param name="artikel">Die Artikelnummer</param>
    ''' <param name="auspraegungId">Die Artikelauspraegung-Id</param>
    ''' <param name="charge">Die Chargennummer</param>
    ''' --------------------------------------------------------------------------------------------------------------------
    Public Shared Function GetChargenSperrgrund(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Int32, ByVal charge As String) As Int32

        ' Reads the single USER_Sperrgrund field on the batch row. This is separate from the list
        ' of reasons held in dalnoViaSperrgruende.
        Dim FilterClausel As String = ChargenItemSql.ChargenItemClause(man, artikel, auspraegungId, charge, True)

        GetChargenSperrgrund = ConversionHelper.ToInt32(man.MainDevice.Lookup.GetInt32("USER_Sperrgrund",
                                                                      "ELBELORChargen",
                                                                      FilterClausel.ToString))

    End Function

    ''' --------------------------------------------------------------------------------------------------------------------
    ''' <Doku>
    '''   <Description>Gibt die Menge an Paletten der Charge zurück</Description>
    '''   <Errorhandling>Keine</Errorhandling>
    '''   <Callerinfo>Frei</Callerinfo>
    '''   <Calleeinfo>Keine</Calleeinfo>
    ''' </Doku>
    ''' <param name="man">Das Mandantenobjekt</param>
    ''' <param name="artikel">Die Artikelnummer</param>
    ''' <param name="auspraegungId">Die Artikelauspraegung-Id</param>
    ''' <param name="charge">Die Chargennummer</param>
    ''' --------------------------------------------------------------------------------------------------------------------
    Public Shared Function ChargeCountPaletten(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Int32, ByVal charge As String) As Integer
        Dim sbSQL As String
        Dim rdr As IGenericReader = Nothing
        Dim AnzPaletten As Integer = 0

        ' Without a status filter the count covers every pallet of the batch.
        sbSQL = ChargenFreigabeSql.chargeCountPalettenSelect(man, artikel, auspraegungId, charge)

        rdr = man.MainDevice.GenericConnection.ExecuteReader(sbSQL)

        ' The count arrives in column "Anz". If no row comes back, the result stays 0.
        If rdr.Read Then
            AnzPaletten = rdr.GetInt32("Anz")
        End If

        ' Unlike the Reader methods, this method owns the reader it opens, so it disposes it
        ' before returning.
        Bfct.DisposeReader(rdr)

        Return AnzPaletten
    End Function

    ''' --------------------------------------------------------------------------------------------------------------------
    ''' <Doku>
    '''   <Description>Gibt die Menge an Paletten der Charge zurück</Description>
    '''   <Errorhandling>Keine</Errorhandling>
    '''   <Callerinfo>Frei</Callerinfo>
    '''   <Calleeinfo>Keine</Calleeinfo>
    ''' </Doku>
    ''' <param name="man">Das Mandantenobjekt</param>
    ''' <param name="artikel">Die Artikelnummer</param>
    ''' <param name="auspraegungId">Die Artikelauspraegung-Id</param>
    ''' <param name="charge">Die Chargennummer</param>
    ''' <param name="freigabeStatus">Der Freigabestatus der Paletten</param>
    ''' --------------------------------------------------------------------------------------------------------------------
    Public Shared Function ChargeCountPaletten(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Int32, ByVal charge As String, ByVal freigabeStatus As abaEnum.abaFREIGABE_STATUS) As Integer
        Dim sbSQL As String
        Dim rdr As IGenericReader = Nothing
        Dim AnzPaletten As Integer = 0

        ' Counts only pallets with the given status. If this count equals the unfiltered
        ' overload's count, every pallet of the batch has that status.
        sbSQL = ChargenFreigabeSql.chargeCountPalettenSelect(man, artikel, auspraegungId, charge, freigabeStatus)

        rdr = man.MainDevice.GenericConnection.ExecuteReader(sbSQL)

        If rdr.Read Then
            AnzPaletten = rdr.GetInt32("Anz")
        End If

        Bfct.DisposeReader(rdr)

        Return AnzPaletten
    End Function

    ''' --------------------------------------------------------------------------------------------------------------------
    ''' <Doku>
    '''   <Description>Gibt zurück, ob der Sperrgrund bereits als Eintrag existiert</Description>
    '''   <Errorhandling>Keine</Errorhandling>
    '''   <Callerinfo>Frei</Callerinfo>
    '''   <Calleeinfo>Keine</Calleeinfo>
    ''' </Doku>
    ''' <param name="man">Das Mandantenobjekt</param>
    ''' <param name="artikel">Die Artikelnummer</param>
    ''' <param name="auspraegungId">Die Artikelauspraegung-Id</param>
    ''' <param name="charge">Die Chargennummer</param>
    ''' <param name="sperrgrund">Der Sperrgrund</param>
    ''' --------------------------------------------------------------------------------------------------------------------
    Public Shared Function ChargeSperrgrundExists(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Int32, ByVal charge As String, ByVal sperrgrund As Integer) As Boolean

        ' Matches on the exact reason number. Only whether a row exists matters; the column named
        ' in RowExists is just the one selected.
        Dim ChargeSperrgrundExistsClause As String = ChargenFreigabeSql.chargeSperrgrundExistsClause(man, artikel, auspraegungId, charge, sperrgrund)

        ' The table name is written literally here rather than through TBL_CHARG_SPERRGR, so
        ' renaming one leaves the other unchanged.
        Return man.MainDevice.Lookup.RowExists("Artikelnummer", "dalnoViaSperrgruende", ChargeSperrgrundExistsClause)

    End Function

    ''' --------------------------------------------------------------------------------------------------------------------
    ''' <Doku>
    '''   <Description>Gibt zurück, ob die Sonderfreigabe bereits als Eintrag existiert</Description>
    '''   <Errorhandling>Keine</Errorhandling>
    '''   <Callerinfo>Frei</Callerinfo>
    '''   <Calleeinfo>Keine</Calleeinfo>
    ''' </Doku>
    ''' <param name="man">Das Mandantenobjekt</param>
    ''' <param name="artikel">Die Artikelnummer</param>
    ''' <param name="auspraegungId">Die Artikelauspraegung-Id</param>
    ''' <param name="charge">Die Chargennummer</param>
    ''' <param name="sonderfreigabe">Die Sonderfreigabe</param>
    ''' --------------------------------------------------------------------------------------------------------------------
    Public Shared Function ChargeSonderfreigabeExists(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Int32, ByVal charge As String, ByVal sonderfreigabe As Integer) As Boolean

        Dim ChargeSonderfreigabeExistsClause As String = ChargenFreigabeSql.chargeSonderfreigabeExistsClause(man, artikel, auspraegungId, charge, sonderfreigabe)

        ' The same applies to the literal dalnoViaSonderfreigaben and TBL_CHARG_SONDERFR.
        Return man.MainDevice.Lookup.RowExists("Artikelnummer", "dalnoViaSonderfreigaben", ChargeSonderfreigabeExistsClause)

    End Function


    ''' --------------------------------------------------------------------------------------------------------------------
    ''' <Doku>
    '''   <Description>Zählt die Anzahl Sperrgründe zu einer Charge</Description>
    '''   <Errorhandling>Keine</Errorhandling>
    '''   <Callerinfo>Frei</Callerinfo>
    '''   <Calleeinfo>Keine</Calleeinfo>
    ''' </Doku>
    ''' <param name="man">Das Mandantenobjekt</param>
    ''' <param name="artikel">Die Artikelnummer</param>
    ''' <param name="auspraegungId">Die Artikelauspraegung-Id</param>
    ''' <param name="charge">Die Chargennummer</param>
    ''' --------------------------------------------------------------------------------------------------------------------
    Public Shared Function ChargeCountSperrgruende(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Int32, ByVal charge As String) As Integer
        Dim SperrgruendeSql As String
        Dim rdrSperrgruende As IGenericReader = Nothing
        Dim AnzSperrgruende As Integer = 0

        SperrgruendeSql = ChargenFreigabeSql.chargenSperrgruendeSelect(man, artikel, auspraegungId, charge)

        rdrSperrgruende = man.MainDevice.GenericConnection.ExecuteReader(SperrgruendeSql)

        ' The count is taken by reading every row on the client, so the cost grows with the number
        ' of reasons. Zero rows yields 0.
        While rdrSperrgruende.Read
            AnzSperrgruende = AnzSperrgruende + 1
        End While

        Bfct.DisposeReader(rdrSperrgruende)

        Return AnzSperrgruende

    End Function

    ''' --------------------------------------------------------------------------------------------------------------------
    ''' <Doku>
    '''   <Description>Zählt die Anzahl Sonderfreigabe zu einer Charge</Description>
    '''   <Errorhandling>Keine</Errorhandling>
    '''   <Callerinfo>Frei</Callerinfo>
    '''   <Calleeinfo>Keine</Calleeinfo>
    ''' </Doku>
    ''' <param name="man">Das Mandantenobjekt</param>
    ''' <param name="artikel">Die Artikelnummer</param>
    ''' <param name="auspraegungId">Die Artikelauspraegung-Id</param>
    ''' <param name="charge">Die Chargennummer</param>
    ''' --------------------------------------------------------------------------------------------------------------------
    Public Shared Function ChargeCountSonderfreigaben(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Int32, ByVal charge As String) As Integer
        Dim SonderfreigabenSql As String
        Dim rdrSonderfreigaben As IGenericReader = Nothing
        Dim AnzSonderfreigaben As Integer = 0

        SonderfreigabenSql = ChargenFreigabeSql.chargenSonderfreigabenSelect(man, artikel, auspraegungId, charge)

        rdrSonderfreigaben = man.MainDevice.GenericConnection.ExecuteReader(SonderfreigabenSql)

        ' Counted on the client in the same way as block reasons. Zero rows yields 0.
        While rdrSonderfreigaben.Read
            AnzSonderfreigaben = AnzSonderfreigaben + 1
        End While

        Bfct.DisposeReader(rdrSonderfreigaben)

        Return AnzSonderfreigaben

    End Function

    ''' --------------------------------------------------------------------------------------------------------------------
    ''' <Doku>
    '''   <Description>Gibt alle zur Charge zugehörigen Paletten zurück</Description>
    '''   <Errorhandling>Keine</Errorhandling>
    '''   <Callerinfo>Frei</Callerinfo>
    '''   <Calleeinfo>Keine</Calleeinfo>
    ''' </Doku>
    ''' <param name="man">Das Mandantenobjekt</param>
    ''' <param name="artikel">Die Artikelnummer</param>
    ''' <param name="auspraegungId">Die Artikelauspraegung-Id</param>
    ''' <param name="charge">Die Chargennummer</param>
    ''' --------------------------------------------------------------------------------------------------------------------
    Public Shared Function ChargeGetPalettenReader(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Int32, ByVal charge As String) As IGenericReader

        ' Returns every pallet of the batch, whatever its status or reasons.
        Return man.MainDevice.GenericConnection.ExecuteReader(ChargenFreigabeSql.chargeGetPalettenSelect(man, artikel, auspraegungId, charge))

    End Function

    ''' <summary>
    ''' Like ChargeGetPalettenReader, but limited to pallets carrying the given block reason number.
    ''' The caller disposes the reader.
    ''' </summary>
    Public Shared Function ChargeGetPalettenMitSperrgrundReader(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Int32, ByVal charge As String, ByVal sperrgrund As Int32) As IGenericReader

        Return man.MainDevice.GenericConnection.ExecuteReader(ChargenFreigabeSql.chargeGetPalettenMitSperrgrundSelect(man, artikel, auspraegungId, charge, sperrgrund))

    End Function


    ''' <summary>
    ''' Pallet counterpart for a single special release number. The caller disposes the reader.
    ''' </summary>
    Public Shared Function ChargeGetPalettenMitSonderfreigabeReader(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Int32, ByVal charge As String, ByVal sonderfreigabe As Int32) As IGenericReader

        Return man.MainDevice.GenericConnection.ExecuteReader(ChargenFreigabeSql.chargeGetPalettenMitSonderfreigabeSelect(man, artikel, auspraegungId, charge, sonderfreigabe))

    End Function

    ''' --------------------------------------------------------------------------------------------------------------------
    ''' <Doku>
    '''   <Description>Setzt den neuen Freigabestatus und gibt bei sperren einen Sperrgrund an</Description>
    '''   <Errorhandling>Keine</Errorhandling>
    '''   <Callerinfo>Frei</Callerinfo>
    '''   <Calleeinfo>Keine</Calleeinfo>
    ''' </Doku>
    ''' <param name="man">Das Mandantenobjekt</param>
    ''' <param name="artikel">Die Artikelnummer</param>
    ''' <param name="auspraegungId">Die Artikelauspraegung-Id</param>
    ''' <param name="charge">Die Chargennummer</param>
    ''' --------------------------------------------------------------------------------------------------------------------
    Public Shared Function ChargeFreigabestatusSetzenCommand(ByVal man As Mandant,
                                                             ByVal artikel As String, ByVal auspraegungId As Int32, ByVal charge As String,
                                                             ByVal sperrgrund As Int32, ByVal freigabeDatum As Date, ByVal freigabeStatus As abaEnum.abaFREIGABE_STATUS,
                                                             ByVal mitPaletten As Boolean, ByVal addTracking As Boolean) As List(Of IGenericCommand)
        ' Both commands are only built here; the caller executes them. The second entry receives
        ' no status value, only the batch key and mitPaletten, so it must stay after the first
        ' when executed.
        Dim result As New List(Of IGenericCommand)
        ' sperrgrund, freigabeDatum, freigabeStatus and addTracking go only to the first command.
        result.Add(ChargenFreigabeSql.ChargeFreigabestatusSetzenCommand(man, artikel, auspraegungId, charge, sperrgrund, freigabeDatum, freigabeStatus, mitPaletten, addTracking))
        ' Gets the same mitPaletten as the first command, so both cover the same scope: the batch
        ' alone, or the batch with its pallets.
        result.Add(ChargenFreigabeSql.ChargeAbaFreigabestatusSetzenCommand(man, artikel, auspraegungId, charge, mitPaletten))
        Return result
    End Function


    ''' --------------------------------------------------------------------------------------------------------------------
    ''' <Doku>
    '''   <Description>Setzte Charge frei</Description>
    '''   <Errorhandling>Keine</Errorhandling>
    '''   <Callerinfo>Frei</Callerinfo>
    '''   <Calleeinfo>Keine</Calleeinfo>
    ''' </Doku>
    ''' <param name="man">Das Mandantenobjekt</param>
    ''' <param name="artikel">Die Artikelnummer</param>
    ''' <param name="auspraegungId">Die Artikelauspraegung-Id</param>
    ''' <param name="charge">Die Chargennummer</param>
    ''' --------------------------------------------------------------------------------------------------------------------
    Public Shared Function ChargeFreigebenCommand(ByVal man As Mandant,
                                                  ByVal artikel As String, ByVal auspraegungId As Int32, ByVal charge As String,
                                                  ByVal freigabeDatum As Date, ByVal mitPaletten As Boolean, ByVal addTracking As Boolean) As List(Of IGenericCommand)
        ' Same two-step order: the release command first, then the shared status command.
        Dim result As New List(Of IGenericCommand)
        result.Add(ChargenFreigabeSql.ChargeFreigebenCommand(man, artikel, auspraegungId, charge, freigabeDatum, mitPaletten, addTracking))
        ' Must stay second, as in ChargeFreigabestatusSetzenCommand.
        result.Add(ChargenFreigabeSql.ChargeAbaFreigabestatusSetzenCommand(man, artikel, auspraegungId, charge, mitPaletten))
        Return result
    End Function

    ''' --------------------------------------------------------------------------------------------------------------------
    ''' <Doku>
    '''   <Description>Setzte Charge gesperrt</Description>
    '''   <Errorhandling>Keine</Errorhandling>
    '''   <Callerinfo>Frei</Callerinfo>
    '''   <Calleeinfo>Keine</Calleeinfo>
    ''' </Doku>
    ''' <param name="man">Das Mandantenobjekt</param>
    ''' <param name="artikel">Die Artikelnummer</param>
    ''' <param name="auspraegungId">Die Artikelauspraegung-Id</param>
    ''' <param name="charge">Die Chargennummer</param>
    ''' --------------------------------------------------------------------------------------------------------------------
    Public Shared Function ChargeSperrenCommand(ByVal man As Mandant,
                                          ByVal artikel As String, ByVal auspraegungId As Int32, ByVal charge As String, ByVal sperrgrund As Int32,
                                          ByVal mitPaletten As Boolean, ByVal addTracking As Boolean) As List(Of IGenericCommand)
        ' Same two-step order: the block command, with its reason number, first.
        Dim result As New List(Of IGenericCommand)
        result.Add(ChargenFreigabeSql.ChargeSperrenCommand(man, artikel, auspraegungId, charge, sperrgrund, mitPaletten, addTracking))
        ' Must stay second and receive the same mitPaletten as the block command.
        result.Add(ChargenFreigabeSql.ChargeAbaFreigabestatusSetzenCommand(man, artikel, auspraegungId, charge, mitPaletten))
        Return result
    End Function


    ''' --------------------------------------------------------------------------------------------------------------------
    ''' <Doku>
    '''   <Description>Setzte Chargensperrgrund</Description>
    '''   <Errorhandling>Keine</Errorhandling>
    '''   <Callerinfo>Frei</Callerinfo>
    '''   <Calleeinfo>Keine</Calleeinfo>
    ''' </Doku>
    ''' <param name="man">Das Mandantenobjekt</param>
    ''' <param name="artikel">Die Artikelnummer</param>
    ''' <param name="auspraegungId">Die Artikelauspraegung-Id</param>
    ''' <param name="charge">Die Chargennummer</param>
    ''' --------------------------------------------------------------------------------------------------------------------
    Public Shared Function ChargenSperrgrundSetzenCommand(ByVal man As Mandant,
                                                          ByVal artikel As String, ByVal auspraegungId As Int32, ByVal charge As String,
                                                          ByVal sperren As Boolean, ByVal sperrgrund As Integer,
                                                          ByVal sperrgrundBezeichnung As String, ByVal massnahme As String, ByVal kommentar As String,
                                                          ByVal freigabeDatum As Date, ByVal mitPaletten As Boolean, ByVal addTracking As Boolean) As List(Of IGenericCommand)
        ' sperren chooses between setting and lifting the reason. Either way, the status command
        ' follows.
        Dim result As New List(Of IGenericCommand)
        result.Add(ChargenFreigabeSql.ChargenSperrgrundSetzenCommand(man, artikel, auspraegungId, charge, sperren, sperrgrund, sperrgrundBezeichnung, massnahme, kommentar, freigabeDatum, mitPaletten, addTracking))
        ' Must stay second and receive the same mitPaletten.
        result.Add(ChargenFreigabeSql.ChargeAbaFreigabestatusSetzenCommand(man, artikel, auspraegungId, charge, mitPaletten))
        Return result
    End Function


    ''' --------------------------------------------------------------------------------------------------------------------
    ''' <Doku>
    '''   <Description>Setzt Chargensonderfreigabe</Description>
    '''   <Errorhandling>Keine</Errorhandling>
    '''   <Callerinfo>Frei</Callerinfo>
    '''   <Calleeinfo>Keine</Calleeinfo>
    ''' </Doku>
    ''' <param name="man">Das Mandantenobjekt</param>
    ''' <param name="artikel">Die Artikelnummer</param>
    ''' <param name="auspraegungId">Die Artikelauspraegung-Id</param>
    ''' <param name="charge">Die Chargennummer</param>
    ''' --------------------------------------------------------------------------------------------------------------------
    Public Shared Function ChargenSonderfreigabeSetzenCommand(ByVal man As Mandant,
                                                              ByVal artikel As String, ByVal auspraegungId As Int32, ByVal charge As String,
                                                              ByVal aktiv As Boolean, ByVal sonderfreigabe As Integer, ByVal sonderfreigabeBezeichnung As String,
                                                              ByVal freigabeDatum As Date, ByVal mitPaletten As Boolean, ByVal addTracking As Boolean) As List(Of IGenericCommand)
        ' aktiv chooses between setting and removing the special release. Either way, the status
        ' command follows.
        Dim result As New List(Of IGenericCommand)
        result.Add(ChargenFreigabeSql.ChargenSonderfreigabeSetzenCommand(man, artikel, auspraegungId, charge, aktiv, sonderfreigabe, sonderfreigabeBezeichnung, freigabeDatum, mitPaletten, addTracking))
        ' Must stay second and receive the same mitPaletten.
        result.Add(ChargenFreigabeSql.ChargeAbaFreigabestatusSetzenCommand(man, artikel, auspraegungId, charge, mitPaletten))
        Return result
    End Function

End Class
