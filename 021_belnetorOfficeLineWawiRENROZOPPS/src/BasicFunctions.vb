Imports Renlarex.Core
Imports Renlarex.OfficeLine
Imports Renlarex.OfficeLine.Data
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic

Public Class BasicFunctions

    ''' <summary>
    ''' Sets the given bin on each material line (RessourceTyp "MA") whose article has
    ''' USER_PpsMaLagerplatzSetzen set. All other lines keep their bin.
    ''' </summary>
    Public Shared Sub SetLagerplatzEntnahme(ByVal man As Engine.Mandant, ByVal fa As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg, ByVal lagerPlatzID As Integer)
        Dim isDirty As Boolean = False

        For Each faBelpos As Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition In fa.Positionen
            If faBelpos.RessourceTyp <> "MA" Then Continue For

            Dim filter As String = String.Format("Mandant = {0} AND Artikelnummer = {1}", man.Id, Tools.SqlStrings.ToSqlString(faBelpos.RessourceNummer))
            ' The flag is read once per line with ReadUncommitted.
            Dim mustSet As Boolean = Tools.ConversionHelper.ToBoolean(man.MainDevice.GenericConnection.Lookup.GetValue("USER_PpsMaLagerplatzSetzen", "ELBELORArtikel WITH (ReadUnCommitted)", filter))
            If mustSet = False Then Continue For

            isDirty = True
            faBelpos.PlatzHandle = lagerPlatzID
        Next

        ' The order is saved only if a line changed and it has a handle above 0. Otherwise the new
        ' bin stays only on the in-memory object.
        If isDirty Then
            If fa.BelegHandle > 0 Then fa.Save()
        End If
    End Sub

	''' <summary>
	''' speichert alle Artikel, die im Tabelle 'abaLagerbestaendeHistorisch' mit dem aktuellen Datum als Buchungsdatum
	''' gespeichert werden sollen in die Tabelle 'abaLagerplatzbestand'
	''' </summary>
	Public Shared Sub SaveLagerbestaendeHistorisch(ByVal man As Engine.Mandant)

		Try

			' One transaction number is drawn and shared by all four snapshot commands of this
			' run.
			Dim tan As Integer = Integration.BasicFunctions.GetBelnetorTan(man, "abaLagerplatzbestaendeHistorie", 1)

			' No transaction is opened here. If a later command fails, rows written by the earlier
			' commands stay unless a surrounding transaction rolls them back.
			SqlPps.LagerbestaendeHistorischSaveCommand(man, tan).ExecuteNonQuery()
			SqlPps.LagerbestaendeChargenHistorischSaveCommand(man, tan).ExecuteNonQuery()
			SqlPps.LagerbestaendeSerienNrHistorischSaveCommand(man, tan).ExecuteNonQuery()
			SqlPps.LagerbestaendeHistorischPalettenSaveCommand(man, tan).ExecuteNonQuery()

		Catch ex As Exception
			Throw
		End Try

	End Sub

    Public Shared Sub ResetGesamtFmKennzeichen(ByVal man As Engine.Mandant, ByVal faBelID As Integer)
        SqlPps.ResetGesamtFmKennzeichen(man, faBelID)
    End Sub

    ''' <summary>
    ''' This runs in two phases. First every internal order in the range is built, recalculated and
    ''' scheduled in memory. Only then are all of them saved together, so an error while reading
    ''' stores none of them.
    ''' </summary>
    Public Shared Sub UebernahmeIFAuftraegeInFaBelege(ByVal man As Engine.Mandant, ByVal artikelnummerVon As String, ByVal artikelnummerBis As String, ByVal lieferdatumVon As System.DateTime, ByVal lieferdatumBis As System.DateTime, ByVal nurArtikelMitRessListe As Boolean)

		Dim toExecuteFas As New List(Of Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg)

		Try
			Using r As IGenericReader = SqlPps.IFAuftraegeSelect(man, artikelnummerVon, artikelnummerBis, _
										lieferdatumVon, lieferdatumBis, nurArtikelMitRessListe).ExecuteReader
				While r.Read

					' The helper converts MengeBasis into the OF quantity below.
					Dim artHelp As New belnetor.OfficeLine.Integration.ArtikelHelperOL(man, r.GetString("Artikelnummer"), r.GetInt32("AuspraegungID"), New Renlarex.OfficeLine.Shared.ApplicationStateInfo)

					Dim newFA As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg
					newFA = belnetor.OfficeLine.Integration.PPSIntegration.CreateFertigungsauftrag(man, r.GetString("Artikelnummer"), r.GetInt32("AuspraegungID"), "", False, New Renlarex.OfficeLine.Shared.ApplicationStateInfo)
					newFA.SollEndtermin = r.GetDateTime("Liefertermin")
					newFA.Fertigungsmenge = artHelp.GetMenge(r.GetDecimal("MengeBasis"), Engine.ArtikelMengenart.OF)
					newFA.Sollmenge = newFA.Fertigungsmenge
					newFA.TerminierungsArt = 0

					' The reference is appended on its own line, so existing memo text is kept.
					' For example, an empty memo becomes just "Interner FA #123".
					If Len(newFA.Memo) > 0 Then newFA.Memo = newFA.Memo & Environment.NewLine
					newFA.Memo = newFA.Memo & String.Format("Interner FA #{0}", r.GetInt32("BelID"))

					' Recalc runs after quantity and date are set and before Terminieren. Keep
					' that order when more fields are set.
					newFA.Recalc()
					newFA.Terminieren()

					toExecuteFas.Add(newFA)
				End While
			End Using
		Catch ex As Exception
			Throw
		End Try

		' Saving starts only after the reader is disposed, so no reader is open while the
		' transaction runs.
		Try
			executeFertigungsauftraege(man, toExecuteFas)
		Catch ex As Exception
			Throw
		End Try
    End Sub

    ''' <summary>
    ''' Returns the object already stored on the feedback. Only when none exists is the passed
    ''' object stored and returned, so later calls get that first instance.
    ''' </summary>
    Public Shared Function GetArtikelRueckmeldung(ByVal rm As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung, ByVal artRueckmeldung As ArtikelRueckmeldung) As ArtikelRueckmeldung
        If rm.GarritixProperties.ExistParameter(My.Resources.GarritixPropertyAbaArtikelRueckmeldung) = True Then
            Return DirectCast(rm.GarritixProperties.ObjectValues(My.Resources.GarritixPropertyAbaArtikelRueckmeldung), ArtikelRueckmeldung)
        Else
            rm.GarritixProperties.ObjectValues(My.Resources.GarritixPropertyAbaArtikelRueckmeldung) = artRueckmeldung
            Return artRueckmeldung
        End If
    End Function

    ''' <summary>
    ''' Validates whether all corresponding FaBelegeUnterauftraege are closed, based on the
    ''' selected 'Verhalten beim Beenden bei noch offenen Unterauftraegen' in OfficeLine or
    ''' based on the selected behaviour set with GrundeinstellungenRENROZO
    ''' </summary>
    Public Shared Function ValidateUnterauftraege(ByVal man As Engine.Mandant, ByVal fa As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg) As Boolean

        ' The stored setting is converted to Int16 and used as the enum. A value outside the enum
        ' reaches Case Else and allows closing.
        Dim beendenBehandlungUnterauftraege As abaPpsEnum.FaBeendenBehandlungUnterauftraege = Tools.ConversionHelper.ToInt16(man.PropertyManager.GetValue(PpsMsSqlProperties.FaBeendenBehandlungUnterauftraege))
        Dim unterauftraegeByWareneinsatzCharge As Boolean = Tools.ConversionHelper.ToBoolean(man.PropertyManager.GetValue(PpsMsSqlProperties.FaBeendenUnterauftraegeByWareneinsatzCharge))

        Select Case beendenBehandlungUnterauftraege

            Case abaPpsEnum.FaBeendenBehandlungUnterauftraege.AutoClose
                If unterauftraegeByWareneinsatzCharge Then
                    Try
                        beendeUnterauftraegeByWareneinsatzCharge(man, fa)
                    Catch ex As Exception
                        fa.Errors.AppendException(ex)
                        Return False
                    End Try
                Else
                    Try
                        ' Without batch mode, only the direct sub-orders in fa.Belege are closed.
                        ' The first failure is added to fa.Errors and blocks closing, but
                        ' sub-orders closed before it stay closed.
                        beendeFertigungsauftraege(man, fa.Belege)
                    Catch ex As Exception
                        fa.Errors.AppendException(ex)
                        Return False
                    End Try
                End If

            Case abaPpsEnum.FaBeendenBehandlungUnterauftraege.PreventClose

                If unterauftraegeByWareneinsatzCharge Then
                    Return validateUnterauftraegeByWareneinsatzChargen(man, fa)
                Else
                    ' The order is loaded again by its handle before its sub-orders are checked.
                    ' If loading fails, True is returned and closing is not blocked.
                    Dim faBel As New Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg(man)
					If faBel.Load(fa.BelegHandle, True) = False Then Return True

                    ' Only unfinished sub-orders are listed, so an empty string means none are
                    ' open.
                    Dim openUnterauftraege As String = faBelegeToString(faBel.Belege)
                    If openUnterauftraege.Length > 0 Then
                        fa.Errors.AppendError(25020, My.Resources.ErrUnterauftraegeNichtBeendet, openUnterauftraege)
                        Return False
                    End If
                End If

            Case abaPpsEnum.FaBeendenBehandlungUnterauftraege.NoControl
                Return True

			Case Else
				Return True

        End Select

        ' AutoClose ends here, and closing is allowed once the sub-orders were closed without
        ' error.
        Return True

    End Function


#Region "Private Methods"

    ''' <summary>
    ''' Checks whether all 'Fertigungsauftraege' based on the 'Waren- oder Dienstleistungs-Einsatzchargen'
    ''' are closed before closing the corresponding Fertigungsauftrag. If one of the related 'Fertigungsauftraege'
    ''' is not closed without returning 'fertiggemeldete Artikel' of 'Einsatzchargen' of the corresponding
    ''' 'Fertigungsauftrag', an error will be prompted.
    ''' </summary>
    Private Shared Function validateUnterauftraegeByWareneinsatzChargen(ByVal man As Engine.Mandant, ByVal fa As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg) As Boolean

        Dim openFaBelege As Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegCollection = getFaBelegeNichtBeendetByWareneinsatzChargen(man, fa)

        If openFaBelege.Count > 0 Then
            fa.Errors.AppendError(25020, My.Resources.ErrUnterauftraegeNichtBeendet, faBelegeToString(openFaBelege))
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Returns all 'Fertigungsauftraege' based on the 'Waren- oder Dienstleistungs-Einsatzchargen' of
    ''' the corresponding fertigung. If one of the related 'Fertigungsauftraege' is not closed without returning
    ''' 'fertiggemeldete Artikel' of 'Einsatzchargen' of the corresponding 'Fertigungsauftrag', the 'Fertigungsauftrag' 
    ''' will be prompted as open.
    ''' </summary>
    Private Shared Function getFaBelegeNichtBeendetByWareneinsatzChargen(ByVal man As Engine.Mandant, ByVal fa As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg) As Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegCollection

        ' Selects unfinished orders other than fa that have a Typ 6 feedback with the same article
        ' and batch as one of fa's Typ 2 feedbacks.
        Dim openFaBelege As New Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegCollection
        Dim sbCommandText As New Text.StringBuilder

        ' DISTINCT returns each order once even when several of its batches match.
        sbCommandText.Append("SELECT DISTINCT ELBELORPpsRueckmeldungen.BelID")
        ' All tables are read with ReadUncommitted, so feedbacks from transactions that have not
        ' committed yet can be counted.
        sbCommandText.Append(" FROM ELBELORPpsRueckmeldungen WITH (ReadUnCommitted)")
        sbCommandText.Append("  INNER JOIN ELBELORPpsRueckmeldungenChargen WITH (ReadUnCommitted)")
        sbCommandText.Append("   ON ELBELORPpsRueckmeldungen.RueckmeldungID = ELBELORPpsRueckmeldungenChargen.RueckmeldungID")
        sbCommandText.Append("   AND ELBELORPpsRueckmeldungen.Mandant = ELBELORPpsRueckmeldungenChargen.Mandant")
        sbCommandText.Append("  INNER JOIN ELBELORPpsFaBelege WITH (ReadUnCommitted)")
        sbCommandText.Append("   ON ELBELORPpsFaBelege.BelID = ELBELORPpsRueckmeldungen.BelID")
        sbCommandText.Append("   AND ELBELORPpsFaBelege.Mandant = ELBELORPpsRueckmeldungen.Mandant")
        sbCommandText.Append(" WHERE ELBELORPpsRueckmeldungen.Mandant = @Mandant")
        sbCommandText.Append("  AND ELBELORPpsRueckmeldungen.Typ = 6")
        sbCommandText.Append("  AND ELBELORPpsFaBelege.IstBeendet = 0")
        ' Excludes fa itself from the result.
        sbCommandText.Append("  AND ELBELORPpsFaBelege.BelId != @BelID")
        sbCommandText.Append("  AND EXISTS (SELECT 1 FROM ELBELORPpsRueckmeldungen tSub1")
        sbCommandText.Append(" 			  INNER JOIN ELBELORPpsRueckmeldungenChargen tSub2")
        sbCommandText.Append(" 			   ON tSub2.RueckmeldungID = tSub1.RueckmeldungID")
        sbCommandText.Append(" 			   AND tSub2.Mandant = tSub1.Mandant")
        sbCommandText.Append(" 			   AND tSub1.Typ = 2")  '02 = Fertigmeldung
        sbCommandText.Append("              WHERE tSub1.Mandant = @Mandant")
        sbCommandText.Append(" 			   AND tSub1.BelID = @BelID")
        sbCommandText.Append(" 			   AND tSub1.Artikelnummer = ELBELORPpsRueckmeldungen.Artikelnummer")
        sbCommandText.Append("               AND tSub2.Charge = ELBELORPpsRueckmeldungenChargen.Charge)")

        Dim cmdExists As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbCommandText.ToString, True)
        cmdExists.AppendInParameter("Mandant", GetType(Int16), man.Id)
        cmdExists.AppendInParameter("BelID", GetType(Int32), fa.BelegHandle)

        Try
            Using r As IGenericReader = cmdExists.ExecuteReader
                While r.Read
                    Dim openFa As New Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg(man)
                    ' If a matching order cannot be loaded, the whole check ends with an exception
                    ' instead of skipping that order.
                    If openFa.Load(r.GetInt32("BelID")) = False Then
                        Throw New Renlarex.OfficeLine.Shared.OfficeLineException(2520, openFa.Errors.GetDescriptionSummary)
                    End If
                    If openFaBelege.Contains(openFa) = False Then openFaBelege.Add(openFa)
                End While
            End Using
        Catch ex As Exception
            Throw
        End Try

        Return openFaBelege

    End Function

    ''' <summary>
    ''' Closes all open 'Fertigungsauftraege' based on the 'Einsatzchargen' of the
    ''' corresponding fertigung.
    ''' </summary>
    Private Shared Sub beendeUnterauftraegeByWareneinsatzCharge(ByVal man As Engine.Mandant, ByVal fa As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg)

        Dim openFaBelege As Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegCollection = getFaBelegeNichtBeendetByWareneinsatzChargen(man, fa)

        beendeFertigungsauftraege(man, openFaBelege)

    End Sub
    ''' <summary>
    ''' Closes all 'Fertigungsauftraege' of the collection
    ''' </summary>
    Private Shared Sub beendeFertigungsauftraege(ByVal man As Engine.Mandant, ByVal faBelege As Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegCollection)
        ' Orders that are already finished are skipped. The first close that fails stops the loop
        ' and propagates, and orders closed before it stay closed.
        For Each faBel As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg In faBelege
            If faBel.IstBeendet Then Continue For
            Try
                faBel.BelegBeenden(faBel.BelegHandle, man)
            Catch ex As Exception
                Throw
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Returns all 'Fertigungsauftrag' numbers concatened to a strings
    ''' </summary>
    Private Shared Function faBelegeToString(ByVal faBelege As Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegCollection) As String

        Dim sb As New System.Text.StringBuilder

        ' Finished orders are left out, so a collection of finished orders gives an empty string.
        ' For example, open handles 12 and 15 give "12, 15".
        For Each faBel As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg In faBelege
            If faBel.IstBeendet Then Continue For
            If sb.Length > 0 Then sb.Append(", ")
            sb.Append(faBel.BelegHandle.ToString)
        Next

        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Executes a list of several 'Fertigungsauftraege'
    ''' </summary>
    Private Shared Sub executeFertigungsauftraege(ByVal man As Engine.Mandant, ByVal faBelege As List(Of Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg))

		' All orders are loaded and saved in one transaction. If Einlasten or Save fails for any
		' order, every order in the batch is rolled back.
		Dim inTransaction As Boolean = False
        Try
            man.MainDevice.GenericConnection.BeginTransaction()
            ' The flag is set only after BeginTransaction returns, so Finally never rolls back a
            ' transaction that was not started.
            inTransaction = True
            For Each newFA In faBelege
                newFA.Einlasten(False)
				' A False from Save becomes an exception so that Finally rolls back the whole
				' batch.
				If newFA.Save(False) = False Then
					Throw New Renlarex.OfficeLine.Shared.OfficeLineException(25020, newFA.Errors.GetDescriptionSummary)
				End If
            Next
            If inTransaction Then
                man.MainDevice.GenericConnection.CommitTransaction()
                ' The flag is cleared after the commit, so Finally does not roll back committed
                ' work.
                inTransaction = False
            End If
        Catch ex As Exception
            Throw
        Finally
            If inTransaction Then man.MainDevice.GenericConnection.RollbackTransaction()
        End Try

    End Sub

#End Region


	''' <summary>
	''' Wenn es für die übergebene Materialentnahme zu einem PPSFaBelegePosition ein gesetzter 
	''' Eintrag in KHKpPPSFaBelegePositionenHerkunft vorhanden ist lgomat.
	''' </summary>
	Public Shared Function faBelPosHatMaterialHerkunftFuerEntnahmen(ByVal man As Engine.Mandant, ByVal faPos As Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition) As Boolean
		Return faBelPosHatMaterialHerkunftFuerEntnahmen(man, faPos, False)
	End Function

	''' <summary>
	''' Wenn es für die übergebene Materialentnahme zu einem PPSFaBelegePosition ein gesetzter 
	''' Eintrag in KHKpPPSFaBelegePositionenHerkunft vorhanden ist lgomat.
	''' </summary>
	''' <param name="lagerplatzLeer">gibt an das der Lagerplatz auf null sonst auf lager gesetzt wird um richtige Lagerplatzbestand zu ermitteln.</param>
	Public Shared Function faBelPosHatMaterialHerkunftFuerEntnahmen(ByVal man As Engine.Mandant, ByVal faPos As Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition, ByVal lagerplatzLeer As Boolean) As Boolean
		' This overload passes platzID 0.
		Return faBelPosHatMaterialHerkunftFuerEntnahmen(man, faPos.BelegHandle, faPos.BelegPositionsHandle, 0, lagerplatzLeer)
	End Function
	''' <summary>
	''' Wenn es für die übergebene Materialentnahme zu einem PPSFaBelegePosition ein gesetzter 
	''' Eintrag in KHKpPPSFaBelegePositionenHerkunft vorhanden ist lgomat.
	''' </summary>
	Public Shared Function faBelPosHatMaterialHerkunftFuerEntnahmen(ByVal man As Engine.Mandant, ByVal faBelID As Integer, ByVal faBelPosID As Integer) As Boolean
		Return faBelPosHatMaterialHerkunftFuerEntnahmen(man, faBelID, faBelPosID, 0, False)
	End Function

	Public Shared Function faBelPosHatMaterialHerkunftFuerEntnahmen(ByVal man As Engine.Mandant, ByVal faBelID As Integer, ByVal faBelPosID As Integer, ByVal platzID As Integer) As Boolean
		Return faBelPosHatMaterialHerkunftFuerEntnahmen(man, faBelID, faBelPosID, platzID, False)
	End Function
	''' <summary>
	''' Wenn es für die übergebene Materialentnahme zu einem PPSFaBelegePosition ein gesetzter 
	''' Eintrag in KHKpPPSFaBelegePositionenHerkunft vorhanden ist lgomat.
	''' </summary>
	''' <param name="lagerplatzLeer">gibt an das der Lagerplatz auf null sonst auf lager gesetzt wird um richtige Lagerplatzbestand zu ermitteln.</param>
	Public Shared Function faBelPosHatMaterialHerkunftFuerEntnahmen(ByVal man As Engine.Mandant, ByVal faBelID As Integer, ByVal faBelPosID As Integer, ByVal platzID As Integer, ByVal lagerplatzLeer As Boolean) As Boolean
		' Es wird geprüft ob eine Zeile für die Entnahme vorhanden ist
		Dim sbSql As New Text.StringBuilder
		' A single matching row in abaPpsFaBelegePositionenLager is enough. The match uses client,
		' order, position and LagerplatzLeer, and also the bin when platzID is not 0.
		sbSql.Append("Mandant = @Mandant AND BelID = @BelID AND BelPosID = @BelPosID AND LagerplatzLeer = @LagerplatzLeer")
		If platzID <> 0 Then sbSql.Append(" AND PlatzID = @PlatzID")

		Dim sqlExists As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString())
		sqlExists.AppendInParameter("Mandant", GetType(Int16), man.Id)
		sqlExists.AppendInParameter("BelID", GetType(Int32), faBelID)
		sqlExists.AppendInParameter("BelPosID", GetType(Int32), faBelPosID)
		If platzID <> 0 Then sqlExists.AppendInParameter("PlatzID", GetType(Int32), platzID)
		' CShort turns True into -1 and False into 0, and these are the values compared with
		' LagerplatzLeer.
		sqlExists.AppendInParameter("LagerplatzLeer", GetType(Int16), CShort(lagerplatzLeer))

		Return man.MainDevice.GenericConnection.Lookup.RowExists("PlatzID", "abaPpsFaBelegePositionenLager", sqlExists.DynamicSql)
	End Function


	''' <summary>
	''' Any nonzero USER_Sperrstatus counts as locked. The error is added to beleg.Errors even when
	''' an exception is thrown right after.
	''' </summary>
	Public Shared Function ValidateFertigungsauftragSperrstatus(ByVal man As Engine.Mandant, ByVal beleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg, ByVal throwExOnError As Boolean) As Boolean

		Dim sperrstatus As Int16 = GetFertigungsauftragSperrstatus(man, beleg)

		If sperrstatus <> 0 Then

			Dim descr As String = String.Format(My.Resources.errFertigungsauftrag_X0_IstGesperrt, beleg.BelegHandle.ToString)
			beleg.Errors.AppendError(25020, descr)

			If throwExOnError Then
				Throw New Renlarex.OfficeLine.Shared.OfficeLineException(25020, descr)
			Else
				Return False
			End If
		End If

		'alles ok
		Return True

	End Function

	''' <summary>
	''' Validate the 'Sperrstatus' of a Fertigungsauftrag based on the BelID
	''' </summary>
	Public Shared Function ValidateFertigungsauftragSperrstatus(ByVal man As Engine.Mandant, ByVal belId As Int32, ByVal throwExOnError As Boolean) As Boolean

		' Unlike the Beleg overload, no error collection is filled here. Only the exception or the
		' False result reports the lock.
		Dim sperrstatus As Int16 = GetFertigungsauftragSperrstatus(man, belId)

		If sperrstatus <> 0 Then

			Dim descr As String = String.Format(My.Resources.errFertigungsauftrag_X0_IstGesperrt, belId.ToString)
			If throwExOnError Then
				Throw New Renlarex.OfficeLine.Shared.OfficeLineException(25020, descr)
			Else
				Return False
			End If
		End If

		'alles ok
		Return True

	End Function

	''' <summary>
	''' Return the 'Sperrstatus' of the Fertigungsauftrag
	''' </summary>
	Public Shared Function GetFertigungsauftragSperrstatus(ByVal man As Engine.Mandant, ByVal beleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg) As Int16
		Return Tools.ConversionHelper.ToInt16(beleg.UserDefinedField("USER_Sperrstatus"))
	End Function

	''' <summary>
	''' Return the 'Sperrstatus' of the Fertigungsauftrag based on the BelID
	''' </summary>
	Public Shared Function GetFertigungsauftragSperrstatus(ByVal man As Engine.Mandant, ByVal belId As Int32) As Int16
		' An order that is not found gives 0, which means not locked.
		Dim beleg = man.MainDevice.Entities.PpsFaBelege.GetItem(belId, man.Id)
		If beleg IsNot Nothing Then
			' When the entity carries no user-defined fields, the value is read directly from
			' ELBELORPpsFaBelege instead.
			If beleg.UserDefinedFields.Count > 0 Then
				Return Tools.ConversionHelper.ToInt16(beleg.UserDefinedFields.Item("USER_Sperrstatus").Value)
			Else
				' Both values are numbers, so they go into the filter without quoting.
				Dim sql = String.Format("Mandant = {0} AND BelID = {1}", man.Id, belId)
				Return Tools.ConversionHelper.ToInt16(man.MainDevice.GenericConnection.Lookup.GetInt16("USER_Sperrstatus", "ELBELORPpsFaBelege", sql))
			End If
		End If
		Return 0
	End Function

End Class
