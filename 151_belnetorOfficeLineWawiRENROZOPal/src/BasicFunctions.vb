' Reads production-order, pallet and article data through the client's generic connection for
' pallet label printing. PalettenFAGetMengenGedruckt totals the printed pallet quantities of a
' production order. PalettenEtikettenJobGetArbeitsplatz finds the machine of a label job.
' GetArtikelbezeichnungen assembles label texts from article, variant and customer data. The
' shared functions pick the production-order table from the production variant, and they walk a
' production order's positions to find the one flagged to carry its material batch into the
' finished article, following successor orders recursively when asked. No state is kept between
' calls, and each method opens and releases its own recordset or reader.
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic

Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps.Rueckmeldung
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.BelegBasic

Imports System.Text

Public Class BasicFunctions

    ''' <summary>
    ''' Module name that TableFertigungsauftraege passes to gnCatchError together with its function
    ''' name when it reports an error.
    ''' </summary>
    Private Const _modulname As String = ("BasicFunctions")

    ''' <summary>
    ''' Looks up resource 101 through LoadResString, which is the string stored under the key
    ''' "str101".
    ''' </summary>
    Public Function StandarddruckerBezeichnung() As String
        Return LoadResString(RES_STANDEARTDRUCKERBEZEICHNUNG)
    End Function


#Region "Pps"
    ''' <summary>
    ''' Adds the totals of all printed, active and non-deleted pallets of production order faID to
    ''' the ByRef arguments. They are accumulated with += and never reset, so callers must pass
    ''' zeros to get plain totals. When faID is 0 the method returns without touching them.
    ''' </summary>
    Public Sub PalettenFAGetMengenGedruckt(man As Mandant,
                                           faID As Integer,
                                           Optional ByRef anzahlPaletten As Decimal = 0D,
                                           Optional ByRef menge As Decimal = 0D,
                                           Optional ByRef mengeBasis As Decimal = 0D,
                                           Optional ByRef mengeHandelseinheiten As Decimal = 0D,
                                           Optional ByRef mengeVerbrauchereinheiten As Decimal = 0D)

        Const _function As String = "PalettenFAGetMengengedruckt"
        Dim rsPaletten As IGenericRecordset = Nothing
        Dim sql As String

        Try

            If faID = 0 Then
                Exit Try
            End If

            ' For each pallet position the quantity comes from the newest non-reversed tracking
            ' event of type 2 with a positive stock effect, found by OUTER APPLY TOP 1 ordered by
            ' TrackingID descending. When that quantity is NULL or 0, the pallet position's own
            ' quantity is summed instead. The join to ELBELORPpsFaBelege keeps only positions
            ' whose article and variant match the order's.
            sql = "Select" &
                  " SUM(case isnull(TrackingFm.MengeBasis, 0) When 0 Then pp.MengeBasis Else TrackingFm.MengeBasis End) As SumMengeBasis" &
                  ", SUM(case isnull(TrackingFm.Menge, 0) when 0 then pp.Menge else TrackingFm.Menge end) as SumMenge" &
                  ", count(p.Versandeinheit) as Anzahl" &
                  ", pp.MengeHandelseinheitUmrechnung as UmrHE" &
                  ", pp.MengeVerbrauchereinheitUmrechnung as UmrVE" &
                  " From abaPaletten p with (readuncommitted)" &
                  "  inner Join abaPalettenPos pp with (readuncommitted) on pp.Mandant = p.Mandant And pp.Versandeinheit = p.Versandeinheit And pp.Belegjahr = p.Belegjahr" &
                  "  inner Join ELBELORPpsFaBelege fb with (readuncommitted) on fb.Mandant = pp.Mandant And fb.BelID = p.ProdAuftragNr" &
                  "   And fb.Artikelnummer = pp.Artikelnummer And fb.AuspraegungID = pp.AuspraegungID" &
                      "  outer apply" &
                      "  (" &
                      "  Select top 1 tpp.MengeBasis, tpp.Menge from abaTrackingPalettenPos tpp" &
                      "   inner Join abaTrackingPaletten tp on tp.Mandant = tpp.Mandant And tp.Versandeinheit = tpp.Versandeinheit And tp.Belegjahr = tpp.Belegjahr And tp.TrackingID = tpp.TrackingID" &
                      "   inner Join abaTrackingEvent t on t.Mandant = tp.Mandant And t.TrackingID = tp.TrackingID" &
                      "   where t.EventTyp = 2 And t.LagerWirkung > 0 And t.istReverced = 0" &
                      "   And tpp.Mandant = pp.Mandant And tpp.Versandeinheit = pp.Versandeinheit And tpp.Belegjahr = pp.Belegjahr And tpp.StID = pp.StID" &
                      "   order by t.TrackingID desc" &
                      "  ) as TrackingFm"

            ' The client id and the order number are numbers and are formatted directly into the
            ' statement.
            sql &= String.Format(" where p.Mandant = {0} And p.ProdAuftragNr = {1}", man.Id, faID)


            sql &= "  And p.IstGeloescht = 0"
            sql &= "  And p.Aktiv = -1"
            sql &= "  And p.GedrucktDatum Is Not NULL"
            ' Grouping by both conversion factors yields one row per distinct factor pair, so the
            ' loop below can convert each row's base quantity with that row's own factors.
            sql &= " group by pp.MengeHandelseinheitUmrechnung"
            sql &= ", pp.MengeVerbrauchereinheitUmrechnung"


            rsPaletten = man.MainDevice.GenericConnection.OpenRecordset(sql, True)

            While Not rsPaletten.BOF AndAlso Not rsPaletten.EOF ' über alle Paletten in der Datenbank...

                Dim mengeBasisZeile As Decimal = ConversionHelper.ToDecimal(rsPaletten.Item("SumMengeBasis"))

                menge += ConversionHelper.ToDecimal(rsPaletten.Item("SumMenge"))
                mengeBasis += mengeBasisZeile

                Dim mengeToAdd As Decimal = 0
                ' Handling units per row are the base quantity divided by the handling-unit
                ' factor. For example, SumMengeBasis 120 with UmrHE 12 adds 10. A factor of 0 adds
                ' nothing instead of dividing by zero.
                Dim umr = ConversionHelper.ToDecimal(rsPaletten.Item("UmrHE"))
                If umr <> 0 Then
                    mengeToAdd = mengeBasisZeile / umr
                    mengeHandelseinheiten += mengeToAdd
                End If

                Dim mengeToAddV As Decimal = 0
                ' Consumer units follow the same rule with the consumer-unit factor, and a factor
                ' of 0 is skipped.
                Dim umrV = ConversionHelper.ToDouble(rsPaletten.Item("UmrVE"))
                If umrV <> 0 Then
                    mengeToAddV = mengeBasisZeile / umrV
                    mengeVerbrauchereinheiten += mengeToAddV
                End If

                ' Anzahl is the number of joined pallet-position rows in the group.
                anzahlPaletten += ConversionHelper.ToDecimal(rsPaletten.Item("Anzahl"))    ' Haupteinheit

                rsPaletten.MoveNext()
            End While
            rsPaletten.Close()
            rsPaletten = Nothing
        Catch ex As Exception
            Throw ex
        Finally
            ' Runs on both the normal and the error path, so a recordset left open by an exception
            ' is still released.
            DisposeRecordset(rsPaletten)
        End Try

    End Sub
    ''' <summary>
    ''' Returns the MaschinenNr of the label job of production order faID with the highest
    ''' PalettenJob number, limited to jobID when one is given. Returns "" when no job row exists.
    ''' </summary>
    Public Function PalettenEtikettenJobGetArbeitsplatz(man As Mandant,
                                                        faID As Integer,
                                                        Optional jobID As Integer = Nothing) As String

        Const _function As String = "PalettenEtikettenJobGetArbeitsplatz"
        Dim rsPaletten As IGenericRecordset = Nothing
        Dim sqlPaletten As String

        Try

            sqlPaletten = "SELECT ProdAuftragNr, PalettenJob, MaschinenNr"
            sqlPaletten &= " FROM abaPalettenEtikettenJobs WITH(ReadUncommitted) "
            sqlPaletten &= " WHERE (Mandant=" & man.Id & ")"
            sqlPaletten &= " AND (ProdAuftragNr=" & faID & ")"
            ' Info.IsNullOrEmpty decides whether jobID narrows the query. The default Nothing
            ' becomes 0 for an Integer.
            If Not Info.IsNullOrEmpty(jobID) Then
                sqlPaletten &= " AND (PalettenJob=" & jobID & ")"
            End If
            sqlPaletten &= " ORDER BY PalettenJob DESC"

            rsPaletten = man.MainDevice.GenericConnection.OpenRecordset(sqlPaletten, True)

            If Not rsPaletten.BOF And Not rsPaletten.EOF Then ' es gibt sowas wie den gesuchten DB-Satz
                Return ConversionHelper.ToString(rsPaletten.Item("MaschinenNr"))
            End If
        Catch ex As Exception
            Throw ex
        Finally
            DisposeRecordset(rsPaletten)
        End Try

        Return ""

    End Function

#End Region
#Region "Etiketten druck"
    ''' <summary>
    ''' Fills the ByRef label texts for an article and variant in this order: master data, then the
    ''' variant's dimension text, then customer-specific overrides, and finally a call that passes
    ''' all texts ByRef to BelegTexte.GetArtikeltexte. All outputs are set to "" first, so an empty
    ''' article yields empty texts.
    ''' </summary>
    Public Sub GetArtikelbezeichnungen(man As Mandant,
                                       vk As Boolean,
                                       artikel As String,
                                       auspraegungId As Integer,
                                       kunde As String,
                                       sprache As String,
                                       silent As Boolean,
                                       Optional ByRef bezeichnung1 As String = Nothing,
                                       Optional ByRef bezeichnung2 As String = Nothing,
                                       Optional ByRef dimText As String = Nothing,
                                       Optional ByRef langtext As String = Nothing,
                                       Optional ByRef referenzArtikel As String = Nothing)

        Const _function As String = "GetArtikelbezeichnungen"
        Dim rsArtikel As IGenericRecordset = Nothing
        Dim sql As String
        Dim dimText1 As String
        Dim flgGefunden As Boolean = False


        Try
            bezeichnung1 = ""
            bezeichnung2 = ""
            dimText = ""
            langtext = ""
            referenzArtikel = ""

            If Info.IsNullOrEmpty(artikel) Then
                Exit Try
            End If


            ' An empty language falls back to the language set for all users of the client.
            If CStr(sprache) = "" Then
                sprache = man.PropertyManager.PropertiesAllUsers.Sprache
            End If

            ' Artikelstammdaten und Variante
            sql = "SELECT * FROM ELBELORArtikel WITH(ReadUncommitted) "
            sql &= " INNER JOIN ELBELORArtikelVarianten WITH(ReadUncommitted) "
            sql &= " ON (ELBELORArtikel.Mandant = ELBELORArtikelVarianten.Mandant)"
            sql &= " AND (ELBELORArtikel.Artikelnummer = ELBELORArtikelVarianten.Artikelnummer)"
            sql &= " WHERE (ELBELORArtikel.Mandant=" & man.Id & ")"
            sql &= " AND (ELBELORArtikel.Artikelnummer = " & SqlStrings.ToSqlString(artikel) & ")"
            sql &= " AND (ELBELORArtikelVarianten.Mandant=" & man.Id & ")"
            sql &= " AND (ELBELORArtikelVarianten.Artikelnummer = " & SqlStrings.ToSqlString(artikel) & ")"
            sql &= " AND (ELBELORArtikelVarianten.AuspraegungID=" & auspraegungId & ")"

            rsArtikel = man.MainDevice.GenericConnection.OpenRecordset(sql, True)

            If Not rsArtikel.EOF And Not rsArtikel.BOF Then
                bezeichnung1 = ConversionHelper.ToString(rsArtikel.Item("Bezeichnung1"))
                bezeichnung2 = ConversionHelper.ToString(rsArtikel.Item("Bezeichnung2"))
                ' The dimension text is cut to its first 20000 characters.
                dimText = Left(ConversionHelper.ToString(rsArtikel.Item("Dimensionstext")), 20000)
                langtext = ConversionHelper.ToString(rsArtikel.Item("Langtext"))
            End If

            rsArtikel.Close()
            rsArtikel = Nothing

            ' Abmessungstext
            If auspraegungId > 0 Then
                ' For a variant with auspraegungId > 0, the variant text from WawiMethods is
                ' appended on a new line. It is used alone when the article has no dimension text
                ' of its own.
                dimText1 = (New WawiMethods(man.MainDevice, man.Id, man.PropertyManager)).
                                    GetArtikelVariantenText(auspraegungId, True, "", sprache)

                If CStr(dimText) = "" Then
                    dimText = dimText1
                Else
                    dimText = dimText & vbCrLf & dimText1
                End If
            End If


            ' Without a customer the method ends here, so neither the customer overrides nor
            ' GetArtikeltexte are applied.
            If Info.IsNullOrEmpty(kunde) Then   ' PalettenEtikettenDruck ist kein Geschäftsvorfall
                Exit Try
            End If

            ' Looks up the customer-specific article row for the same article and variant.
            sql = "SELECT * FROM ELBELORArtikelKunden WITH(ReadUncommitted) "
            sql &= " WHERE (Mandant=" & man.Id & ")"
            sql &= " AND (Kunde = " & SqlStrings.ToSqlString(kunde) & ")"
            sql &= " AND (Artikelnummer = " & SqlStrings.ToSqlString(artikel) & ")"
            sql &= " AND (AuspraegungID=" & auspraegungId & ")"

            rsArtikel = man.MainDevice.GenericConnection.OpenRecordset(sql, True)

            If Not rsArtikel.EOF And Not rsArtikel.BOF Then  ' Es gibt sowas wie den Datensatz, den ich suche

                If Not flgGefunden Then
                    ' Only non-NULL customer columns overwrite the master texts, so a customer row
                    ' whose Bezeichnung2 is NULL keeps the article's own value. Referenznummer is
                    ' filled only from this row.
                    If Not rsArtikel.IsDBNull("Bezeichnung1") Then
                        bezeichnung1 = ConversionHelper.ToString(rsArtikel.Item("Bezeichnung1"))
                    End If
                    If Not rsArtikel.IsDBNull("Bezeichnung2") Then
                        bezeichnung2 = ConversionHelper.ToString(rsArtikel.Item("Bezeichnung2"))
                    End If
                    If Not rsArtikel.IsDBNull("Referenznummer") Then
                        referenzArtikel = ConversionHelper.ToString(rsArtikel.Item("Referenznummer"))
                    End If
                End If
            End If
            rsArtikel.Close()

            ' Artikeltexte holen
            Renlarex.OfficeLine.Wawi.BelegEngine.BelegTexte.GetArtikeltexte(man, artikel, auspraegungId, kunde, sprache, bezeichnung1, bezeichnung2, dimText, langtext)


        Catch ex As Exception
            Throw ex
        Finally
            DisposeRecordset(rsArtikel)
        End Try

    End Sub
#End Region

#Region "Funktionen Produktivapplikation"

    '----------------------------------------------------------------------------------------
    ' Hier Eintrag für neue Varianten 
    '----------------------------------------------------------------------------------------
    Public Shared Function TableFertigungsauftraege(man As Mandant,
                                                    Optional ByVal varianteProduktion As String = "") As String

        Const _function As String = "gsTableFertigungsauftraege"

        ' Errors anywhere except during the variant lookup jump to L0, where the user chooses how
        ' to continue.
        On Error GoTo L0

        If Info.IsNullOrEmpty(varianteProduktion) Then
            ' A failing GetVarianteProduktion is not reported to the user: the error is cleared
            ' and the function returns "".
            On Error Resume Next
            varianteProduktion = belnetor.OfficeLine.Wawi.RENROZO.Basic.
                                 BasicFunctions.GetVarianteProduktion(man)
            If Err.Number Then
                Err.Clear()
                Return ("")
            End If
        End If

        On Error GoTo L0
        ' The BRARARIX variant uses the PPS production order table. Every other value, including
        ' "", uses the add-on's own table.
        Select Case varianteProduktion
            Case abaEnum.VAR_PROD_BRARARIX
                TableFertigungsauftraege = TABLE_FA_BELEGE_PPS
                Exit Function
            Case Else
                TableFertigungsauftraege = TABLE_FA_BELEGE_PPS_KEINE
                Exit Function
        End Select

L0:
        ' gnCatchError shows the error with Abort, Retry and Ignore. Abort ends the function,
        ' Retry runs the failing statement again, and Ignore continues with the statement after
        ' it.
        Select Case gnCatchError(Err.Number, Err.Description,
                                 _function, _modulname, MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Exclamation)
            Case MsgBoxResult.Abort : Exit Function
            Case MsgBoxResult.Retry : Resume
            Case MsgBoxResult.Ignore : Resume Next
        End Select

    End Function

    ''' <summary>
    ''' Returns True when production order faBelID has at least one position whose
    ''' USER_UebernahmeChargeInFertigartikel is -1; NULL counts as 0, meaning not set. With mitSubFA
    ''' it also searches the successor orders of its positions, recursively and depth first,
    ''' stopping at the first hit.
    ''' </summary>
    Public Shared Function FaMitMaterialCharge(man As Mandant,
                                               faBelID As Integer,
                                               mitSubFA As Boolean) As Boolean

        Dim retVal As Boolean = False
        Dim sqlWhereClause As StringBuilder
        Dim sql As StringBuilder
        Dim cmd As IGenericCommand

        sqlWhereClause = New StringBuilder
        sqlWhereClause.Append("(Mandant = @Mandant) AND (BelID = @BelID)")
        sqlWhereClause.AppendFormat(" AND (ISNULL({0}, 0) = -1)", "USER_UebernahmeChargeInFertigartikel")

        cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlWhereClause.ToString)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("BelID", GetType(Integer), faBelID)

        ' RowExists takes the where clause built above, with Mandant and BelID bound as parameters
        ' on the command.
        If man.MainDevice.GenericConnection.Lookup.RowExists("BelID", "ELBELORPpsFaBelegePositionen", cmd.DynamicSql) Then
            Return True
        End If

        If mitSubFA = True Then

            sql = New StringBuilder
            sql.Append("SELECT BelIDNachfolger")
            sql.Append(" FROM ELBELORPpsFaBelegePositionen WITH (ReadUnCommitted)")
            sql.Append(" WHERE (Mandant = @Mandant) AND (BelID = @BelID) AND (BelIDNachfolger > 0)")

            cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString)
            cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
            cmd.AppendInParameter("BelID", GetType(Integer), faBelID)

            Using rsReader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(cmd.DynamicSql)
                While rsReader.Read
                    If retVal Then
                        Exit While
                    End If

                    ' Each successor is checked with the same mitSubFA, so the search goes down
                    ' the whole chain of successor orders.
                    If FaMitMaterialCharge(man, rsReader.GetInt32("BelIDNachfolger"), mitSubFA) Then
                        retVal = True
                        Exit While
                    End If
                End While
            End Using

        End If

        Return retVal

    End Function

    ''' <summary>
    ''' Returns the RessourceNummer of the first flagged position of faBelID, or of a successor
    ''' order when mitSubFA is set. It sets umrechnungsfaktor only when a resource is found.
    ''' Otherwise the caller's value stays and String.Empty is returned.
    ''' </summary>
    Public Shared Function LookupFaRessourceMitMaterialCharge(man As Mandant,
                                                              faBelID As Integer,
                                                              mitSubFA As Boolean,
                                                              ByRef umrechnungsfaktor As Decimal) As String
        Dim retVal As String = ""
        Dim menge As Decimal = 0D
        Dim umrFa As Decimal = 0D
        Dim sqlWhereClause As StringBuilder
        Dim sql As StringBuilder
        Dim cmd As IGenericCommand

        Try
            sqlWhereClause = New StringBuilder
            sqlWhereClause.Append("(Mandant = @Mandant) AND (BelID = @BelID)")
            sqlWhereClause.AppendFormat(" AND (ISNULL({0}, 0) = -1)", "USER_UebernahmeChargeInFertigartikel")

            sql = New StringBuilder
            sql.Append("SELECT RessourceNummer, Menge, Umrechnungsfaktor")
            sql.Append(" FROM ELBELORPpsFaBelegePositionen WITH (ReadUnCommitted)")
            sql.Append(" WHERE ")
            sql.Append(sqlWhereClause.ToString)

            cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString)
            cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
            cmd.AppendInParameter("BelID", GetType(Integer), faBelID)

            Using rsReader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(cmd.DynamicSql)
                ' Only the first row is used. The query has no ORDER BY, so the statement does not
                ' fix which flagged position comes first.
                If rsReader.Read Then
                    retVal = rsReader.GetString("RessourceNummer")
                    menge = rsReader.GetDecimal("Menge")
                    umrFa = rsReader.GetDecimal("Umrechnungsfaktor")
                    If umrFa = 0 Then
                        umrFa = 1
                    End If

                    ' The factor is the position quantity per conversion unit, with 0 treated as
                    ' 1. For example, Menge 50 and Umrechnungsfaktor 2 give 25.
                    umrFa = menge / umrFa
                End If
            End Using

            If String.IsNullOrEmpty(retVal) Then

                If mitSubFA = True Then
                    Dim umrFa1 As Decimal = 0D

                    sql = New StringBuilder
                    sql.Append("SELECT BelIDNachfolger, Menge, Umrechnungsfaktor")
                    sql.Append(" FROM ELBELORPpsFaBelegePositionen WITH (ReadUnCommitted)")
                    sql.Append(" WHERE (Mandant = @Mandant) AND (BelID = @BelID) AND (BelIDNachfolger > 0)")

                    cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString)
                    cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
                    cmd.AppendInParameter("BelID", GetType(Integer), faBelID)

                    Using rsReader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(cmd.DynamicSql)
                        While rsReader.Read
                            ' umrFa1 receives the successor's own factor. The loop ends at the
                            ' first successor that yields a resource.
                            retVal = LookupFaRessourceMitMaterialCharge(man, rsReader.GetInt32("BelIDNachfolger"), mitSubFA, umrFa1)
                            If Not String.IsNullOrEmpty(retVal) Then
                                menge = rsReader.GetDecimal("Menge")
                                umrFa = rsReader.GetDecimal("Umrechnungsfaktor")
                                If umrFa = 0 Then
                                    umrFa = 1
                                End If

                                ' Factors multiply along the chain. For example, a linking
                                ' position with Menge 4 and factor 1 gives 4, and times a
                                ' successor factor of 25 that gives 100.
                                umrFa = (menge / umrFa) * umrFa1

                                Exit While
                            End If
                        End While
                    End Using

                End If

            End If

            If Not String.IsNullOrEmpty(retVal) Then
                umrechnungsfaktor = umrFa
                Return retVal
            End If

            Return String.Empty

        Catch ex As Exception
            ' Throw without an argument rethrows the caught exception with its original stack
            ' trace.
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Same search as LookupFaRessourceMitMaterialCharge, but it returns the BelPosID of the first
    ''' flagged position. It returns 0 when none is found in the order or, with mitSubFA, in its
    ''' successors.
    ''' </summary>
    Public Shared Function LookupFaBelPosIdMitMaterialCharge(man As Mandant,
                                                             faBelID As Integer,
                                                             mitSubFA As Boolean) As Integer
        Dim retVal As Integer = 0
        Dim sqlWhereClause As StringBuilder
        Dim sql As StringBuilder
        Dim cmd As IGenericCommand

        Try
            sqlWhereClause = New StringBuilder
            sqlWhereClause.Append("(Mandant = @Mandant) AND (BelID = @BelID)")
            sqlWhereClause.AppendFormat(" AND (ISNULL({0}, 0) = -1)", "USER_UebernahmeChargeInFertigartikel")

            sql = New StringBuilder
            sql.Append("SELECT BelPosID")
            sql.Append(" FROM ELBELORPpsFaBelegePositionen WITH (ReadUnCommitted)")
            sql.Append(" WHERE ")
            sql.Append(sqlWhereClause.ToString)

            cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString)
            cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
            cmd.AppendInParameter("BelID", GetType(Integer), faBelID)

            Using rsReader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(cmd.DynamicSql)
                If rsReader.Read Then
                    retVal = rsReader.GetInt32("BelPosID")
                End If
            End Using

            ' An id of 0 or less counts as not found and starts the successor search.
            If Not retVal > 0 Then

                If mitSubFA = True Then
                    sql = New StringBuilder
                    ' DISTINCT visits each successor order once, even when several positions point
                    ' to it.
                    sql.Append("SELECT DISTINCT BelIDNachfolger")
                    sql.Append(" FROM ELBELORPpsFaBelegePositionen WITH (ReadUnCommitted)")
                    sql.Append(" WHERE (Mandant = @Mandant) AND (BelID = @BelID) AND (BelIDNachfolger > 0)")

                    cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString)
                    cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
                    cmd.AppendInParameter("BelID", GetType(Integer), faBelID)

                    Using rsReader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(cmd.DynamicSql)
                        While rsReader.Read
                            retVal = LookupFaBelPosIdMitMaterialCharge(man, rsReader.GetInt32("BelIDNachfolger"), mitSubFA)
                            If retVal > 0 Then
                                Exit While
                            End If
                        End While
                    End Using

                End If

            End If

            Return retVal

        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

End Class
