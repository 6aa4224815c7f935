' Moves pallet positions, with their batches, serial numbers and collis, between the database and
' in-memory Palette and PalettePosition objects. The DeepLoad overloads run a select built by
' SqlPaletten and create one position per row through AddPosition or AddSubPosition. data2Object
' fills each position from the row, and further readers then load the details of that position.
' The Save overloads walk a PalettePositionenCollection, write each position, call themselves for
' SubPositionen, and then write batches, serial numbers and, in some contexts, collis. Several of
' them first run a "not existing" command so that rows missing from the lists are dealt with
' before the current ones are written. SetArtikel fills a position's article, unit, EAN, weight
' and carrier data, and Delete removes everything stored for a document line.
Imports System.Text
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic

''' <summary>
''' All members are Shared and the class holds no state. Every call gets the Mandant whose
''' MainDevice.GenericConnection runs the queries and supplies the mandant id for the SQL. Each load
''' helper takes ownership of the reader it is given and disposes it.
''' </summary>
Public Class PalettePositionDataProvider

#Region "CONSTRUCTUS"

#End Region

#Region "PUBLIC"

#Region "DEEP-LOAD"

	''' <summary>
	''' deep load
	''' lädt palettenpositions des palettebeleg-kopfes
	''' </summary>
	''' <param name="man"></param>
	''' <param name="palette"></param>
	''' <remarks></remarks>
	Public Shared Sub DeepLoad(ByVal man As Engine.Mandant, ByVal palette As Palette)
		' The reader is declared before the Try so that the Finally block can dispose it. This
		' also holds when reading or the recursive loads below throw.
		Dim reader As IGenericReader = Nothing
		Try
			Dim pos As PalettePosition
			' positionen einlesen
			reader = man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.PalettePositionenSelect(man, palette))
			While reader.Read()
				' Each row creates its position through AddPosition, keyed by the row's StID,
				' before any field is filled from the row.
				pos = palette.AddPosition(ConversionHelper.ToInt32(reader("StID")))
				data2Object(man, pos, reader)
				PalettePositionTracer.TraceInfo(man, pos, "SELECT Stamm")
				' The recursive call loads this position's subpositions and then its batches,
				' serial numbers and collis. The outer reader stays open the whole time. Take a
				' palette with 2 positions that each have 1 subposition: the top query is 1, and
				' each position costs 1 subposition query, plus 4 for its subposition (1 empty
				' subposition query and 3 detail queries), plus its own 3 detail queries. That
				' gives 1 + 2 × 8 = 17 queries, plus one colli-batch query per colli.
				PalettePositionDataProvider.DeepLoad(man, pos)
			End While
		Catch
			Throw
		Finally
			Tools.DisposeReader(reader)
		End Try
	End Sub

	''' <summary>
	''' deep load
	''' lädt palettenpositions-subpositonen, chargen, seriennummern und collis
	''' </summary>
	''' <param name="man"></param>
	''' <param name="palettePosition"></param>
	''' <remarks></remarks>
	Public Shared Sub DeepLoad(ByVal man As Engine.Mandant, ByVal palettePosition As PalettePosition)
		Dim reader As IGenericReader = Nothing
		Try
			Dim pos As PalettePosition
			' positionen einlesen
			reader = man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.PalettePositionenSelect(man, palettePosition))
			While reader.Read()
				' Subpositions are added without a key. Their StID comes only from the row,
				' through data2Object.
				pos = palettePosition.AddSubPosition()
				data2Object(man, pos, reader)
				PalettePositionTracer.TraceInfo(man, pos, "SELECT Stamm")
				' The recursion goes as deep as the stored nesting of subpositions. Every level
				' loads its own batches, serial numbers and collis.
				PalettePositionDataProvider.DeepLoad(man, pos)
			End While
			' chargen, seriennummern und collis laden
			'------------------------------------------
			loadChargen(man, palettePosition, man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.ChargenSelect(man, palettePosition)))
			loadSerienNr(man, palettePosition, man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.SerienNrnSelect(man, palettePosition)))
			loadCollis(man, palettePosition, man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.CollisSelect(man, palettePosition)))
		Catch
			Throw
		Finally
			Tools.DisposeReader(reader)
		End Try
	End Sub

	''' <summary>
	''' deep load
	''' lädt palettenpositions des palettebeleg-kopfes
	''' </summary>
	''' <param name="man"></param>
	''' <param name="palette"></param>
	''' <param name="belPos"></param>
	''' <remarks></remarks>
	Public Shared Sub DeepLoad(ByVal man As Engine.Mandant, ByVal palette As Palette, ByVal belPos As BelegPosition)
		' A document line maps to the filter as: the parent document's Handle as belId, the line's
		' Handle as belPosId, and 0 as belPosStId.
		PalettePositionDataProvider.DeepLoad(man, palette, belPos.Parent.Handle, belPos.Handle, 0, belPos.Erfassungsart)
	End Sub

	''' <summary>
	''' deep load für den zugriff aus der stückliste
	''' </summary>
	''' <param name="man"></param>
	''' <param name="palette"></param>
	''' <param name="stueckliste"></param>
	''' <remarks></remarks>
	Public Shared Sub DeepLoad(ByVal man As Engine.Mandant, ByVal palette As Palette, ByVal stueckliste As BelegStueckliste)
		' A bill-of-materials line maps to the filter as: its grandparent's Handle as belId, its
		' PositionsHandle as belPosId, and its own Handle as belPosStId.
		PalettePositionDataProvider.DeepLoad(man, palette, stueckliste.Parent.Parent.Handle, stueckliste.PositionsHandle, stueckliste.Handle, stueckliste.Erfassungsart)
	End Sub

	' wird von den methoden
	' DeepLoad(Engine.Mandant, Palette, BelegPosition)
	' DeepLoad(Engine.Mandant, Palette, BelegStueckliste)
	' aufgerufen.
	Public Shared Sub DeepLoad(ByVal man As Engine.Mandant, ByVal palette As Palette, ByVal belId As Int32, ByVal belPosId As Int32, ByVal belPosStId As Int32, ByVal erfassungsArt As Erfassungsart)
		' Unlike the Palette-only overload, this one reads a single level and does not recurse
		' into subpositions. The same five filter values restrict the position query and each of
		' the three detail queries.
		Dim pos As PalettePosition
		Dim sql As New StringBuilder()
		Dim reader As IGenericReader = Nothing
		Try
			' positionen einlesen
			reader = man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.PalettePositionenSelect(man, palette, belId, belPosId, belPosStId, erfassungsArt))
			' The clear happens after the query has run but before any row is read. If
			' ExecuteReader throws, the palette keeps its old positions; otherwise they are
			' replaced by the query result. The other DeepLoad overloads do not clear and so
			' append to what the palette already holds.
			palette.Positionen.Clear()
			While reader.Read()
				pos = palette.AddPosition(ConversionHelper.ToInt32(reader("StID")))
				data2Object(man, pos, reader)
				' chargen, seriennummern und collis laden
				'------------------------------------------
				loadChargen(man, pos, man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.ChargenSelect(man, pos, belId, belPosId, belPosStId, erfassungsArt)))
				loadSerienNr(man, pos, man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.SerienNrnSelect(man, pos, belId, belPosId, belPosStId, erfassungsArt)))
				loadCollis(man, pos, man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.CollisSelect(man, pos, belId, belPosId, belPosStId, erfassungsArt)))
			End While
		Catch exc As Exception
			Throw
		Finally
			Tools.DisposeReader(reader)
		End Try
	End Sub

	''' <summary>
	''' deep load
	''' lädt palettenpositions des palettebeleg-kopfes
	''' </summary>
	''' <param name="man"></param>
	''' <param name="palette"></param>
	''' <param name="lagerbuchung"></param>
	''' <remarks></remarks>
	Public Shared Sub DeepLoad(ByVal man As Engine.Mandant, ByVal palette As Palette, ByVal lagerbuchung As LagerplatzBuchung)
		' This overload appends positions without clearing the palette and does not recurse. It
		' loads batches and serial numbers but no collis, each filtered by the stock booking.
		Dim pos As PalettePosition
		Dim sql As New StringBuilder()
		Dim reader As IGenericReader = Nothing
		Try
			' positionen einlesen
			reader = man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.PalettePositionenSelect(man, palette, lagerbuchung))
			While reader.Read()
				pos = palette.AddPosition(ConversionHelper.ToInt32(reader("StID")))
				data2Object(man, pos, reader)
				' chargen und seriennummern laden
				'------------------------------------------
				loadChargen(man, pos, man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.ChargenSelect(man, pos, lagerbuchung)))
				loadSerienNr(man, pos, man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.SerienNrnSelect(man, pos, lagerbuchung)))
			End While
		Catch
			Throw
		Finally
			Tools.DisposeReader(reader)
		End Try
	End Sub


	''' <summary>
	''' deep load
	''' lädt palettenpositions des palettebeleg-kopfes
	''' </summary>
	''' <param name="man"></param>
	''' <param name="palette"></param>
	''' <param name="rueckmeldung"></param>
	''' <remarks></remarks>
	Public Shared Sub DeepLoad(ByVal man As Engine.Mandant, ByVal palette As Palette, ByVal rueckmeldung As Pps.RueckmeldungEngine.Rueckmeldung)
		' This overload works like the stock-booking one but filters by the Rueckmeldung. It also
		' appends, does not recurse and loads no collis.
		Dim pos As PalettePosition
		Dim sql As New StringBuilder()
		Dim reader As IGenericReader = Nothing
		Try
			' positionen einlesen
			reader = man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.PalettePositionenSelect(man, palette, rueckmeldung))
			While reader.Read()
				pos = palette.AddPosition(ConversionHelper.ToInt32(reader("StID")))
				data2Object(man, pos, reader)
				' chargen und seriennummern laden
				'------------------------------------------
				loadChargen(man, pos, man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.ChargenSelect(man, pos, rueckmeldung)))
				loadSerienNr(man, pos, man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.SerienNrnSelect(man, pos, rueckmeldung)))
			End While
		Catch
			Throw
		Finally
			Tools.DisposeReader(reader)
		End Try
	End Sub

	''' <summary>
	''' deep load für inventur
	''' </summary>
	''' <param name="man"></param>
	''' <param name="palette"></param>
	''' <param name="zaehllisteId"></param>
	''' <param name="position"></param>
	''' <remarks></remarks>
	Public Shared Sub DeepLoadInventur(ByVal man As Engine.Mandant, ByVal palette As Palette, ByVal zaehllisteId As Int32, ByVal position As Int32)
		' For an inventory count list, the count-list id and the position number filter the
		' position select and both detail selects. The palette is not cleared first and collis are
		' not loaded.
		Dim pos As PalettePosition
		Dim sql As New StringBuilder()
		Dim reader As IGenericReader = Nothing
		Try
			' positionen einlesen
			reader = man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.PalettePositionenSelectInventur(man, palette, zaehllisteId, position))
			While reader.Read()
				pos = palette.AddPosition(ConversionHelper.ToInt32(reader("StID")))
				data2Object(man, pos, reader)
				' chargen und seriennummern laden
				'------------------------------------------
				loadChargen(man, pos, man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.ChargenSelectInventur(man, pos, zaehllisteId, position)))
				loadSerienNr(man, pos, man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.SerienNrnSelectInventur(man, pos, zaehllisteId, position)))
			End While
		Catch
			Throw
		Finally
			Tools.DisposeReader(reader)
		End Try
	End Sub

#End Region

#Region "SAVE"

	''' <summary>
	''' Gefactored
	''' </summary>
	''' <param name="man"></param>
	''' <param name="positionen"></param>
	''' <remarks></remarks>
	Public Shared Sub Save(ByVal man As Engine.Mandant, ByVal positionen As PalettePositionenCollection)
		' Rows for positions missing from this collection are removed before anything is written.
		' The method calls itself for SubPositionen, so this step runs once per nesting level,
		' each time against that level's own collection.
		SqlPaletten.PalettePositionDeleteNotExistingCommand(man, positionen).ExecuteNonQuery()

		' The order within each position is fixed: save the position itself, then its
		' subpositions, then batches, serial numbers and collis.
		For Each pos As PalettePosition In positionen
			' POSITIONEN
			SqlPaletten.PalettePositionSaveCommand(man, pos).ExecuteNonQuery()
			' The trace entry is written only after the position's save command has run. A failing
			' command therefore leaves no "SAVE Stamm" trace for that position.
			PalettePositionTracer.TraceInfo(man, pos, "SAVE Stamm")

			' SUBPOSITIONEN
			Save(man, pos.SubPositionen)

			' CHARGEN
			SqlPaletten.PalettePositionChargenUpdateNotExistingCommand(man, pos).ExecuteNonQuery()
			' The not-existing command for batches has already run for this position, so each
			' batch still in the list is written afterwards.
			For Each Charge As Charge In pos.Chargen
				SqlPaletten.PalettePositionChargeSaveCommand(man, pos, Charge).ExecuteNonQuery()
			Next

			' SERIENNUMMERN
			SqlPaletten.PalettePositionSerienNrDeleteNotExistingCommand(man, pos).ExecuteNonQuery()
			' Serial numbers follow the same pattern as batches: rows missing from the list are
			' deleted first, then each remaining entry is saved.
			For Each Serial As SeriennummernEintrag In pos.Seriennummern
				SqlPaletten.PalettePositionSerienNrSaveCommand(man, pos, Serial).ExecuteNonQuery()
			Next

			' COLLIS, COLLI-CHARGEN
			SqlPaletten.PalettePositionCollisChargenDeleteNotExistingCommand(man, pos).ExecuteNonQuery()
			' Batch rows of collis are removed before the collis themselves, so the colli delete
			' runs once their batch rows have been dealt with.
			SqlPaletten.PalettePositionCollisDeleteNotExistingCommand(man, pos).ExecuteNonQuery()
			For Each colli As belnetor.OfficeLine.Integration.Colli In pos.Collis
				' For each colli kept, first its batch rows that are no longer in colli.Chargen
				' are removed, then the colli is saved, then each of its batches.
				SqlPaletten.PalettePositionColliChargenDeleteNotExistingCommand(man, pos, colli).ExecuteNonQuery()
				SqlPaletten.PalettePositionColliSaveCommand(man, pos, colli).ExecuteNonQuery()
				For Each charge As belnetor.OfficeLine.Integration.Charge In colli.Chargen
					SqlPaletten.PalettePositionColliChargeSaveCommand(man, pos, colli, charge).ExecuteNonQuery()
				Next
			Next
		Next
	End Sub

	''' <summary>
	''' speichert Positionen aus dem PrintJob bei erfolgreichem drucken
	''' eigenständige tabelle für die historie der druckereinstellungen über die palettendruckjobs
	''' </summary>
	''' <param name="man"></param>
	''' <param name="positionen"></param>
	''' <param name="druckJobId"></param>
	''' <param name="sprache"></param>
	''' <param name="druckJobIdSubID"></param>
	''' <remarks></remarks>
	Public Shared Sub Save(ByVal man As Engine.Mandant, ByVal positionen As PalettePositionenCollection, ByVal druckJobId As Int32, ByVal druckJobIdSubID As Int32, ByVal sprache As String)
		' This overload records positions under a print job and its sub-id. It writes positions,
		' batches and serial numbers but no collis. The only delete or update of missing rows it
		' runs is per position, for batches and serial numbers.
		Dim var As String
		Dim verfallsdatum As DateTime
		' Subpositions are saved recursively with the same print-job ids and language, so the
		' whole tree ends up under one job.
		For Each pos As PalettePosition In positionen
			' POSITIONEN
			SqlPaletten.PalettePositionSaveCommand(man, pos, druckJobId, druckJobIdSubID, sprache).ExecuteNonQuery()
			' SUBPOSITIONEN
			Save(man, pos.SubPositionen, druckJobId, druckJobIdSubID, sprache)

			' CHARGEN
			SqlPaletten.PalettePositionChargenUpdateNotExistingCommand(man, pos, druckJobId, druckJobIdSubID).ExecuteNonQuery()
			For Each Charge As Charge In pos.Chargen
				' The WHERE clause for the expiry-date lookup puts the mandant id in as a number.
				' Article number and batch go through SqlStrings.ToSqlString, so they appear as
				' quoted SQL literals.
				var = String.Format("Mandant = {0} AND Artikel = {1} AND Charge = {2}", man.Id, SqlStrings.ToSqlString(pos.Artikelnummer), SqlStrings.ToSqlString(Charge.Charge))
				' One lookup runs per batch: a position with 3 batches does 3 lookups and 3 save
				' commands. The ReadUnCommitted hint reads ELBELORChargen without waiting for
				' locks held by other transactions.
				verfallsdatum = man.MainDevice.GenericConnection.Lookup.GetDateTime("Verfallsdatum", "ELBELORChargen WITH (ReadUnCommitted)", var)
				' The looked-up expiry date is stored with the batch under the print job, next to
				' the quantity and batch number taken from the Charge object.
				SqlPaletten.PalettePositionChargePrintSaveCommand(man, pos, Charge, druckJobId, druckJobIdSubID, verfallsdatum).ExecuteNonQuery()
			Next

			' SERIENNUMMERN
			SqlPaletten.PalettePositionSerienNrDeleteNotExistingCommand(man, pos, druckJobId, druckJobIdSubID).ExecuteNonQuery()
			For Each Serial As SeriennummernEintrag In pos.Seriennummern
				SqlPaletten.PalettePositionSerienNrSaveCommand(man, pos, Serial, druckJobId, druckJobIdSubID).ExecuteNonQuery()
			Next
		Next
	End Sub

	''' <summary>
	''' speichert Positionen der Palettenbeleg bei der sung vom TrackingEvent
	''' </summary>
	''' <param name="man"></param>
	''' <param name="positionen"></param>
	''' <param name="trackingEvent"></param>
	''' <remarks></remarks>
	Public Shared Sub Save(ByVal man As Engine.Mandant, ByVal positionen As PalettePositionenCollection, ByVal trackingEvent As TrackingEvent)
		' For a tracking event, only save commands are issued. No missing rows are deleted or
		' updated and no collis are written. Subpositions go through this same overload with the
		' same event.
		For Each pos As PalettePosition In positionen
			' POSITIONEN
			SqlPaletten.PalettePositionSaveCommand(man, pos, trackingEvent).ExecuteNonQuery()
			' SUBPOSITIONEN
			Save(man, pos.SubPositionen, trackingEvent)

			' CHARGEN
			For Each Charge As Charge In pos.Chargen
				' Each batch is written together with the tracking event, one command per batch.
				SqlPaletten.PalettePositionChargeSaveCommand(man, pos, Charge, trackingEvent).ExecuteNonQuery()
			Next

			' SERIENNUMMERN
			For Each Serial As SeriennummernEintrag In pos.Seriennummern
				SqlPaletten.PalettePositionSerienNrSaveCommand(man, pos, Serial, trackingEvent).ExecuteNonQuery()
			Next
		Next
	End Sub

	''' <summary>
	''' speichert positionen der palettenbeleg bei der speicherung aus esd
	''' </summary>
	''' <param name="man"></param>
	''' <param name="positionen"></param>
	''' <param name="rueckmeldung"></param>
	''' <remarks></remarks>
	Public Shared Sub Save(ByVal man As Engine.Mandant, ByVal positionen As PalettePositionenCollection, ByVal rueckmeldung As Pps.RueckmeldungEngine.Rueckmeldung)
		' For a Rueckmeldung, only save commands are issued, as in the tracking-event overload.
		' Subpositions recurse with the same Rueckmeldung and collis are not written.
		For Each pos As PalettePosition In positionen
			' POSITIONEN
			SqlPaletten.PalettePositionSaveCommand(man, pos, rueckmeldung).ExecuteNonQuery()
			' SUBPOSITIONEN
			Save(man, pos.SubPositionen, rueckmeldung)

			' CHARGEN
			For Each Charge As Charge In pos.Chargen
				SqlPaletten.PalettePositionChargeSaveCommand(man, pos, Charge, rueckmeldung).ExecuteNonQuery()
			Next

			' SERIENNUMMERN
			For Each Serial As SeriennummernEintrag In pos.Seriennummern
				SqlPaletten.PalettePositionSerienNrSaveCommand(man, pos, Serial, rueckmeldung).ExecuteNonQuery()
			Next
		Next
	End Sub

	''' <summary>
	''' speichert positionen der palettenbeleg bei der speicherung aus der abholung
	''' </summary>
	''' <param name="man"></param>
	''' <param name="positionen"></param>
	''' <param name="komBeleg"></param>
	''' <remarks></remarks>
	Public Shared Sub Save(ByVal man As Engine.Mandant, ByVal positionen As PalettePositionenCollection, ByVal komBeleg As KomBeleg)
		' For a pick document, the positions are written with the KomBeleg. Subpositions go
		' through the plain Save overload instead, so they get its delete of missing positions and
		' its colli handling.
		For Each pos As PalettePosition In positionen
			' POSITIONEN
			SqlPaletten.PalettePositionSaveCommand(man, pos, komBeleg).ExecuteNonQuery()
			' SUBPOSITIONEN
			Save(man, pos.SubPositionen)

			' CHARGEN
			SqlPaletten.PalettePositionChargenUpdateNotExistingCommand(man, pos, komBeleg).ExecuteNonQuery()
			' Before this loop, the not-existing command for batches ran with the KomBeleg. Each
			' batch is then saved with the same KomBeleg.
			For Each Charge As Charge In pos.Chargen
				SqlPaletten.PalettePositionChargeSaveCommand(man, pos, Charge, komBeleg).ExecuteNonQuery()
			Next

			' SERIENNUMMERN
			SqlPaletten.PalettePositionSerienNrDeleteNotExistingCommand(man, pos, komBeleg).ExecuteNonQuery()
			' Serial numbers are deleted-if-missing and then saved, both with the KomBeleg.
			For Each Serial As SeriennummernEintrag In pos.Seriennummern
				SqlPaletten.PalettePositionSerienNrSaveCommand(man, pos, Serial, komBeleg).ExecuteNonQuery()
			Next

		Next
	End Sub

	''' <summary>
	''' speichert positionen der palettenbeleg bei einer belegpal umwandlung
	''' </summary>
	''' <param name="man"></param>
	''' <param name="positionen"></param>
	''' <param name="belegPos"></param>
	''' <remarks></remarks>
	Public Shared Sub Save(ByVal man As Engine.Mandant, ByVal positionen As PalettePositionenCollection, ByVal belegPos As BelegPosition)
		' Only positions with MengeBasis greater than 0 are written. Given base quantities 5, 0
		' and 2, the second position is skipped entirely, including its subpositions, batches,
		' serial numbers and collis. Nothing is deleted for positions that are missing or filtered
		' out.
		For Each pos As PalettePosition In positionen.Where(Function(p) p.MengeBasis > 0)
			' POSITIONEN
			SqlPaletten.PalettePositionSaveCommand(man, pos, belegPos, 0).ExecuteNonQuery()
			' SUBPOSITIONEN
			Save(man, pos.SubPositionen)

			' CHARGEN
			For Each Charge As Charge In pos.Chargen
				' Batches, serial numbers, collis and colli batches get the same document line and
				' the same trailing 0 as the position, so they are stored under that line.
				SqlPaletten.PalettePositionChargeSaveCommand(man, pos, Charge, belegPos, 0).ExecuteNonQuery()
			Next

			' SERIENNUMMERN
			For Each Serial As SeriennummernEintrag In pos.Seriennummern
				SqlPaletten.PalettePositionSerienNrSaveCommand(man, pos, Serial, belegPos, 0).ExecuteNonQuery()
			Next

			' COLLIS, COLLI-CHARGEN
			For Each colli As belnetor.OfficeLine.Integration.Colli In pos.Collis
				' Each colli is saved before its batches. There is no delete of missing collis or
				' colli batches in this overload.
				SqlPaletten.PalettePositionColliSaveCommand(man, pos, colli, belegPos, 0).ExecuteNonQuery()
				For Each charge As belnetor.OfficeLine.Integration.Charge In colli.Chargen
					SqlPaletten.PalettePositionColliChargeSaveCommand(man, pos, colli, charge, belegPos, 0).ExecuteNonQuery()
				Next
			Next
		Next
	End Sub

	''' <summary>
	''' speichert positionen der palettenbeleg bei einer belegpal umwandlung
	''' </summary>
	''' <param name="man"></param>
	''' <param name="positionen"></param>
	''' <param name="stueckliste"></param>
	''' <remarks></remarks>
	Public Shared Sub Save(ByVal man As Engine.Mandant, ByVal positionen As PalettePositionenCollection, ByVal stueckliste As BelegStueckliste)
		' This overload has the same MengeBasis filter and the same write order as the
		' document-line overload. The rows are attached to the bill of materials' parent line,
		' with the bill-of-materials Handle as the last argument.
		For Each pos As PalettePosition In positionen.Where(Function(p) p.MengeBasis > 0)
			' POSITIONEN
			SqlPaletten.PalettePositionSaveCommand(man, pos, stueckliste.Parent, stueckliste.Handle).ExecuteNonQuery()
			' SUBPOSITIONEN
			Save(man, pos.SubPositionen)

			' CHARGEN
			For Each Charge As Charge In pos.Chargen
				' Every detail command repeats stueckliste.Parent and stueckliste.Handle, so the
				' details are keyed exactly like their position.
				SqlPaletten.PalettePositionChargeSaveCommand(man, pos, Charge, stueckliste.Parent, stueckliste.Handle).ExecuteNonQuery()
			Next

			' SERIENNUMMERN
			For Each Serial As SeriennummernEintrag In pos.Seriennummern
				SqlPaletten.PalettePositionSerienNrSaveCommand(man, pos, Serial, stueckliste.Parent, stueckliste.Handle).ExecuteNonQuery()
			Next

			' COLLIS, COLLI-CHARGEN
			For Each colli As belnetor.OfficeLine.Integration.Colli In pos.Collis
				' Collis and their batches are only saved here, never deleted, as in the
				' document-line overload.
				SqlPaletten.PalettePositionColliSaveCommand(man, pos, colli, stueckliste.Parent, stueckliste.Handle).ExecuteNonQuery()
				For Each charge As belnetor.OfficeLine.Integration.Charge In colli.Chargen
					SqlPaletten.PalettePositionColliChargeSaveCommand(man, pos, colli, charge, stueckliste.Parent, stueckliste.Handle).ExecuteNonQuery()
				Next
			Next
		Next
	End Sub

	''' <summary>
	''' speichert positionen der palettenbeleg bei der speicherung aus der lagerbuchung
	''' </summary>
	''' <param name="man"></param>
	''' <param name="positionen"></param>
	''' <param name="lagerbuchung"></param>
	''' <remarks></remarks>
	Public Shared Sub Save(ByVal man As Engine.Mandant, ByVal positionen As PalettePositionenCollection, ByVal lagerbuchung As LagerplatzBuchung)
		' For a stock booking, subpositions recurse with the same LagerplatzBuchung. Batches and
		' serial numbers get the not-existing step before saving, and collis are not written.
		For Each pos As PalettePosition In positionen
			' POSITIONEN
			SqlPaletten.PalettePositionSaveCommand(man, pos, lagerbuchung).ExecuteNonQuery()
			' SUBPOSITIONEN
			Save(man, pos.SubPositionen, lagerbuchung)

			' CHARGEN
			SqlPaletten.PalettePositionChargenUpdateNotExistingCommand(man, pos, lagerbuchung).ExecuteNonQuery()
			' Each batch still in the list is saved with the stock booking after the not-existing
			' command has run for this position.
			For Each Charge As Charge In pos.Chargen
				SqlPaletten.PalettePositionChargeSaveCommand(man, pos, Charge, lagerbuchung).ExecuteNonQuery()
			Next

			' SERIENNUMMERN
			SqlPaletten.PalettePositionSerienNrDeleteNotExistingCommand(man, pos, lagerbuchung).ExecuteNonQuery()
			For Each Serial As SeriennummernEintrag In pos.Seriennummern
				SqlPaletten.PalettePositionSerienNrSaveCommand(man, pos, Serial, lagerbuchung).ExecuteNonQuery()
			Next
		Next
	End Sub

	''' <summary>
	''' speichern der positionen einer zählliste (inventur)
	''' </summary>
	''' <param name="man"></param>
	''' <param name="positionen"></param>
	''' <param name="zaehllisteID"></param>
	''' <param name="position"></param>
	''' <remarks></remarks>
	Public Shared Sub SaveInventur(ByVal man As Engine.Mandant, ByVal positionen As PalettePositionenCollection, ByVal zaehllisteID As Int32, ByVal position As Int32)
		' For an inventory count list, every command is given the count-list id and the position
		' number. Subpositions recurse with the same pair.
		For Each pos As PalettePosition In positionen
			' POSITIONEN
			SqlPaletten.PalettePositionSaveCommandInventur(man, pos, zaehllisteID, position).ExecuteNonQuery()
			' SUBPOSITIONEN
			SaveInventur(man, pos.SubPositionen, zaehllisteID, position)

			' CHARGEN
			SqlPaletten.PalettePositionChargenUpdateNotExistingCommandInventur(man, pos, zaehllisteID, position).ExecuteNonQuery()
			' Batches get the same not-existing step followed by saving as in the plain Save,
			' using the inventory variants of the commands.
			For Each Charge As Charge In pos.Chargen
				SqlPaletten.PalettePositionChargeSaveCommandInventur(man, pos, Charge, zaehllisteID, position).ExecuteNonQuery()
			Next

			' SERIENNUMMERN
			SqlPaletten.PalettePositionSerienNrDeleteNotExistingCommandInventur(man, pos, zaehllisteID, position).ExecuteNonQuery()
			' Serial numbers are deleted-if-missing and then saved, both filtered by count list
			' and position.
			For Each Serial As SeriennummernEintrag In pos.Seriennummern
				SqlPaletten.PalettePositionSerienNrSaveCommandInventur(man, pos, Serial, zaehllisteID, position).ExecuteNonQuery()
			Next
		Next
	End Sub

#End Region

#Region "SELECT"

#End Region

#End Region

#Region "PRIVATE"

	''' <summary>
	''' data to object
	''' lädt
	''' - stammdaten
	''' - ursprungsdaten
	''' - anwenderfelder
	''' </summary>
	''' <param name="man"></param>
	''' <param name="position"></param>
	''' <param name="reader"></param>
	''' <remarks></remarks>
	Private Shared Function data2Object(ByVal man As Engine.Mandant, ByVal position As PalettePosition, ByVal reader As IGenericReader) As PalettePosition
		' The method fills the given position in place and returns that same object. Only the
		' GUID, source and target, origin and user-field columns are checked for presence. Every
		' other column is read directly, so each position select that feeds this method must
		' supply it.
		Try
			' STAMMDATEN
			'--------------------------
			If reader.Contains("GUID") Then position.GUID = ConversionHelper.ToString(reader("GUID"))

			position.Versandeinheit = ConversionHelper.ToString(reader("Versandeinheit"))
			position.Belegjahr = reader.GetInt16("Belegjahr")
			' StID is set from the row even for top-level positions that AddPosition already keyed
			' by it. Subpositions get their StID only here.
			position.StID = reader.GetInt32("StID")
			position.ReferenzStID = reader.GetInt32("ReferenzStID")
			position.StuecklistenTyp = reader.GetInt16("StuecklistenTyp")
			position.StuecklistenAndruck = ConversionHelper.ToBoolean(reader("StuecklistenAndruck"))
			' Artikel          
			'--------------------      
			position.Artikelnummer = reader.GetString("Artikelnummer")
			position.AuspraegungID = reader.GetInt32("AuspraegungID")
			position.Bezeichnung1 = reader.GetString("Bezeichnung1")
			position.Bezeichnung2 = reader.GetString("Bezeichnung2")
			position.ReferenzArtikelnummer = reader.GetString("ReferenzArtikelnummer")
			position.EANHandelseinheitIndustrie = reader.GetString("EANHandelseinheitIndustrie")
			position.EANHandelseinheit = reader.GetString("EANHandelseinheit")
			position.EANVerbrauchereinheit = reader.GetString("EANVerbrauchereinheit")
			position.AnzahlIEKartonProLage = reader.GetInt32("AnzahlIEKartonProLage")
			position.AnzahlLagen = reader.GetInt32("AnzahlLagen")
			position.LageHoehe = reader.GetDecimal("LageHoehe")
			position.Langtext = reader.GetString("Langtext")
			position.StatusBearbeiter = reader.GetString("StatusBearbeiter")
			position.StatusDatum = ConversionHelper.ToDateTime(reader("StatusDatum"))

			' A NULL consumer-unit kind is passed on as -1. SetArtikel uses the same -1 value when
			' the kind is not defined.
			Dim mengeInName As Int16
			If IsDBNull(reader("MengeArtVerbrauchereinheit")) Then
				mengeInName = -1
			Else
				mengeInName = reader.GetInt16("MengeArtVerbrauchereinheit")
			End If
			' The 21 arguments are positional. SetArtikel calls SetMengeStammInfo twice with the
			' same order, so a change to the parameter list has to be made at all three calls.
			position.SetMengeStammInfo(reader.GetString("MengeBasisEinheit"),
																 reader.GetInt16("MengeBasisNKS"),
																 reader.GetDecimal("MengeVKUmrechnung"),
																 reader.GetString("MengeVKEinheit"),
																 reader.GetInt16("MengeVKNKS"),
																 reader.GetDecimal("MengeEKUmrechnung"),
																 reader.GetString("MengeEKEinheit"),
																 reader.GetInt16("MengeEKNKS"),
																 reader.GetDecimal("MengeLagerUmrechnung"),
																 reader.GetString("MengeLagerEinheit"),
																 reader.GetInt16("MengeLagerNKS"),
																 reader.GetDecimal("MengeVPUmrechnung"),
																 reader.GetString("MengeVPEinheit"),
																 reader.GetInt16("MengeVPNKS"),
																 reader.GetInt16("MengeartHandelseinheit"),
																 reader.GetDecimal("MengeHandelseinheitUmrechnung"),
																 reader.GetString("MEHandelseinheit"),
																 reader.GetDecimal("MengeVerbrauchereinheitenJeHandelseinheit"),
																 mengeInName,
																 ConversionHelper.ToDouble(reader("MengeVerbrauchereinheitUmrechnung")),
																 reader.GetString("MEVerbrauchereinheit"))

			position.SetMenge(reader.GetDecimal("Menge"), reader.GetInt16("MengeArt"), True)

			' The eight weights are passed as net and gross pairs: base, LME, VK and VP units, in
			' that order.
			position.SetGewichtStammInfo(reader.GetDecimal("GewichtBasisNetto"),
																	 reader.GetDecimal("GewichtBasisBrutto"),
																	 reader.GetDecimal("GewichtLMENetto"),
																	 reader.GetDecimal("GewichtLMEBrutto"),
																	 reader.GetDecimal("GewichtVKNetto"),
																	 reader.GetDecimal("GewichtVKBrutto"),
																	 reader.GetDecimal("GewichtVPNetto"),
																	 reader.GetDecimal("GewichtVPBrutto"))

			' ursprungsdaten nachfolger
			'-------------------------------
			Try
				' An exception while reading SourceVersandeinheit is caught and ignored. SourceNVE
				' then keeps its previous value and loading goes on.
				If reader.Contains("SourceVersandeinheit") Then
					position.SourceNVE = ConversionHelper.ToString(reader("SourceVersandeinheit"))
				End If
			Catch exc As Exception
			End Try
			' Each source and target field is read only when its column exists, so selects without
			' these columns leave the fields as they were.
			If reader.Contains("SourceBelegjahr") Then position.SourceBelegJahr = reader.GetInt16("SourceBelegjahr")
			If reader.Contains("SourceStID") Then position.SourceStID = reader.GetInt32("SourceStID")
			If reader.Contains("SourceRefStID") Then position.SourceRefStID = reader.GetInt32("SourceRefStID")
			If reader.Contains("ZielFaBelID") Then position.ZielFaBelID = reader.GetInt32("ZielFaBelID")
			If reader.Contains("ZielFaBelPosID") Then position.ZielFaBelPosID = reader.GetInt32("ZielFaBelPosID")

			' ursprungsdaten vorgänger
			'----------------------------
			Try
				' If any of the four origin columns is missing or unreadable, the exception is
				' swallowed and SetUrsprungsData is not applied. The position then keeps its
				' earlier origin data.
				position.SetUrsprungsData(ConversionHelper.ToString(reader("UrsprungsVersandeinheit")),
																	reader.GetInt16("UrsprungsBelegJahr"),
																	reader.GetDecimal("UrsprungsMenge"),
																	reader.GetString("UrsprungsME"))
			Catch exc As Exception
			End Try

			' USER-PROPERTIES
			'--------------------------
			For Each uf As Engine.UserDefinedField In position.UserProperties
				' A user field is copied only when its column exists and is not NULL. Otherwise
				' the field keeps whatever value the position already had.
				If reader.Contains(uf.Name) Then
					If Not reader.IsDBNull(uf.Name) Then
						position.UserProperties.Item(uf.Name).Value = reader.Item(uf.Name)
					End If
				End If
			Next
			' The collection key is derived from position.ToString() only after all fields above
			' are set.
			position.CollectionKey = position.ToString()
			Return position
		Catch exc As Exception
			Throw
		End Try
	End Function

	''' <summary>
	''' data to object charge
	''' </summary>
	''' <param name="man"></param>
	''' <param name="charge"></param>
	''' <param name="reader"></param>
	''' <remarks></remarks>
	Private Shared Sub data2ObjectCharge(ByVal man As Engine.Mandant, ByVal charge As Charge, ByVal reader As IGenericReader)
		' The same mapping fills both position batches and colli batches. Menge and Charge are
		' required columns, and the three ordering numbers are optional.
		charge.Menge = ConversionHelper.ToDecimal(reader("Menge"))
		charge.Charge = ConversionHelper.ToString(reader("Charge"))
		If reader.Contains("AnzeigeIndex") Then charge.AnzeigeIndex = ConversionHelper.ToInt32(reader("AnzeigeIndex"))
		If reader.Contains("LfdNummerInCharge") Then charge.LfdNummerInCharge = ConversionHelper.ToInt32(reader("LfdNummerInCharge"))
		If reader.Contains("LfdNummerInArtikelCharge") Then charge.LfdNummerInArtikelCharge = ConversionHelper.ToInt32(reader("LfdNummerInArtikelCharge"))
	End Sub


	''' <summary>
	''' data to object serienNr
	''' </summary>
	''' <param name="man"></param>
	''' <param name="serienNr"></param>
	''' <param name="reader"></param>
	''' <remarks></remarks>
	Private Shared Sub data2ObjectSerienNr(ByVal man As Engine.Mandant, ByVal serienNr As SeriennummernEintrag, ByVal reader As IGenericReader)
		serienNr.Seriennummer = ConversionHelper.ToString(reader("Seriennummer"))
	End Sub

	''' <summary>
	''' data to object colli
	''' </summary>
	''' <param name="man"></param>
	''' <param name="colli"></param>
	''' <param name="reader"></param>
	''' <remarks></remarks>
	Private Shared Sub data2ObjectColli(ByVal man As Engine.Mandant, ByVal colli As belnetor.OfficeLine.Integration.Colli, ByVal reader As IGenericReader)
		With colli
			' ColliId is read from the row again after AddColli already received the same ColliID
			' value.
			.ColliId = ConversionHelper.ToInt32(reader("ColliID"))
			.Menge = ConversionHelper.ToDecimal(reader("Menge"))
			.GRAI = ConversionHelper.ToString(reader("GRAI"))
		End With
	End Sub

	''' <summary>
	''' läd die seriennummern zur position
	''' </summary>
	''' <param name="man"></param>
	''' <param name="palettePos"></param>
	''' <param name="reader"></param>
	''' <remarks></remarks>
	Private Shared Sub loadSerienNr(ByVal man As Engine.Mandant, ByVal palettePos As PalettePosition, ByVal reader As IGenericReader)
		' The reader is owned by this helper and disposed in its Finally block, also when reading
		' fails. Entries are appended to Seriennummern without clearing it first.
		Try
			Dim serialNr As SeriennummernEintrag

			While reader.Read()
				serialNr = New SeriennummernEintrag()
				data2ObjectSerienNr(man, serialNr, reader)
				palettePos.Seriennummern.Add(serialNr)
			End While
		Catch
			Throw
		Finally
			Tools.DisposeReader(reader)
		End Try
	End Sub

	''' <summary>
	''' lädt die chargen zur position
	''' </summary>
	''' <param name="man"></param>
	''' <param name="palettePos"></param>
	''' <param name="reader"></param>
	''' <remarks></remarks>
	Private Shared Sub loadChargen(ByVal man As Engine.Mandant, ByVal palettePos As PalettePosition, ByVal reader As IGenericReader)
		Try
			Dim charge As Charge

			' Each row becomes a new Charge appended to the position's list. The list is not
			' cleared, so loading twice into the same position adds the batches again.
			While reader.Read()
				charge = New Charge()
				data2ObjectCharge(man, charge, reader)
				palettePos.Chargen.Add(charge)
			End While
		Catch
			Throw
		Finally
			Tools.DisposeReader(reader)
		End Try
	End Sub

	''' <summary>
	''' läd die collis zur position
	''' </summary>
	''' <param name="man"></param>
	''' <param name="palettePos"></param>
	''' <param name="reader"></param>
	''' <remarks></remarks>
	Private Shared Sub loadCollis(ByVal man As Engine.Mandant, ByVal palettePos As PalettePosition, ByVal reader As IGenericReader)
		Try
			Dim colli As belnetor.OfficeLine.Integration.Colli

			While reader.Read()
				' Collis are created through AddColli keyed by their ColliID and are then filled
				' from the same row.
				colli = palettePos.Collis.AddColli(ConversionHelper.ToInt32(reader("ColliID")))
				data2ObjectColli(man, colli, reader)
				' While the colli reader is still open, a second reader fetches this colli's
				' batches. loadColliChargen disposes that reader before the next colli row is
				' read.
				loadColliChargen(man, colli, man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.ColliChargenSelect(man, palettePos, colli)))
			End While
		Catch
			Throw
		Finally
			Tools.DisposeReader(reader)
		End Try
	End Sub

	''' <summary>
	''' läd die colli-chargen
	''' </summary>
	''' <param name="man"></param>
	''' <param name="colli"></param>
	''' <param name="reader"></param>
	''' <remarks></remarks>
	Private Shared Sub loadColliChargen(ByVal man As Engine.Mandant, ByVal colli As belnetor.OfficeLine.Integration.Colli, ByVal reader As IGenericReader)
		Try
			Dim charge As belnetor.OfficeLine.Integration.Charge

			' Colli batches use data2ObjectCharge, so the same columns as for position batches are
			' expected.
			While reader.Read()
				charge = New belnetor.OfficeLine.Integration.Charge()
				data2ObjectCharge(man, charge, reader)
				colli.Chargen.Add(charge)
			End While
		Catch
			Throw
		Finally
			Tools.DisposeReader(reader)
		End Try
	End Sub

	''' <summary>
	''' setzt den artikel und die mainen daten in der position
	''' </summary>
	''' <param name="man"></param>
	''' <param name="palPos"></param>
	''' <param name="mengeEkUmrechnung"></param>
	''' <param name="mengeEkEinheit"></param>
	''' <param name="mengeEkNks"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function SetArtikel(ByVal man As Engine.Mandant, ByVal palPos As PalettePosition,
																		 ByVal config As EtikettenConfig,
																		 Optional ByVal mengeEkUmrechnung As Object = Nothing,
																		 Optional ByVal mengeEkEinheit As Object = Nothing,
																		 Optional ByVal mengeEkNks As Object = Nothing) As Boolean
		' This overload takes the article entirely from config. The placeholder article number and
		' variant id it passes are replaced by the config values at the start of the second
		' overload.
		Return SetArtikel(man,
											palPos,
											"",
											0,
											mengeEkUmrechnung,
											mengeEkEinheit,
											mengeEkNks,
											config)
	End Function

	Public Shared Function SetArtikel(ByVal man As Engine.Mandant,
																		 ByVal palPos As PalettePosition,
																		 ByVal artikelnummer As String,
																		 ByVal auspraegungID As Int32,
																		 Optional ByVal mengeEkUmrechnung As Object = Nothing,
																		 Optional ByVal mengeEkEinheit As Object = Nothing,
																		 Optional ByVal mengeEkNks As Object = Nothing,
																		 Optional ByVal config As EtikettenConfig = Nothing) As Boolean
		' A supplied config wins over the passed article number and variant id. Both the query and
		' the later GetConfig call use the config's values.
		If config IsNot Nothing Then
			artikelnummer = config.Artikelnummer
			auspraegungID = config.AuspraegungId
		End If


		Dim rs As IGenericRecordset = Nothing
		Dim loadFromConfig As Boolean = True
		Try
			' If the checked license option is not available, the variant id is forced to 0. The
			' article query then looks for variant 0.
			If Not Renlarex.Licensing.OfficeLine.LicenseService.LicenseInfo.OptionAvailable(
					CType(2048, Renlarex.Licensing.OfficeLine.LicenseOptionsWawi)) Then auspraegungID = 0

			Dim sql As New StringBuilder()
			' The article is joined to its variants on article number and mandant. The
			' ReadUncommitted hints read both tables without waiting for locks.
			sql.Append("SELECT ELBELORArtikel.*, ELBELORArtikelVarianten.* FROM ")
			sql.Append(" (ELBELORArtikel WITH(Readuncommitted) ")
			sql.Append(" INNER JOIN ELBELORArtikelVarianten WITH(Readuncommitted) ON ")
			sql.Append(" (ELBELORArtikel.Artikelnummer = ELBELORArtikelVarianten.Artikelnummer ")
			sql.Append(" AND ELBELORArtikel.Mandant = ELBELORArtikelVarianten.Mandant)) ")
			' The article number is quoted through SqlStrings.ToSqlString. The mandant id and the
			' variant id are formatted in as numbers.
			sql.AppendFormat(" WHERE ELBELORArtikel.Artikelnummer = {0}", SqlStrings.ToSqlString(artikelnummer))
			sql.AppendFormat("   AND ELBELORArtikel.Mandant = {0}", man.Id)
			sql.AppendFormat("   AND ELBELORArtikelVarianten.AuspraegungID = {0}", auspraegungID)

			rs = man.MainDevice.GenericConnection.OpenRecordset(sql.ToString(), True)
			' If the article has no matching variant row, error 1000 is recorded on the position
			' and False is returned with the position's data unchanged. The Finally block still
			' disposes the recordset.
			If (rs.EOF) Then
				palPos.Errors.AppendError(1000, String.Format(My.Resources.ErrorArtikelnummerCanNotInit, "Artikel", artikelnummer))
				Return False
			End If

			Dim isMengeLMENotDefined As Boolean
			If loadFromConfig Then
				' A config is fetched for the resolved article and variant only when none was
				' passed in. The fields below are then copied from it.
				If config Is Nothing Then config = EtikettenConfigDataProvider.GetConfig(man, artikelnummer, auspraegungID, "", True, True)

				Dim cfgx = config
				With palPos
					.Artikelnummer = cfgx.Artikelnummer
					.AuspraegungID = cfgx.AuspraegungId
					.Bezeichnung1 = cfgx.Bezeichnung1
					.Bezeichnung2 = cfgx.Bezeichnung2
				End With

				'mengen se
				If Not IsNothing(mengeEkEinheit) Then mengeEkEinheit = ConversionHelper.ToString(mengeEkEinheit)
				' The optional purchase-unit arguments are converted to their target types only
				' when given. They are the only source of the EK values passed to
				' SetMengeStammInfo.
				If Not IsNothing(mengeEkUmrechnung) Then mengeEkUmrechnung = ConversionHelper.ToDecimal(mengeEkUmrechnung)
				If Not IsNothing(mengeEkNks) Then mengeEkNks = ConversionHelper.ToInt16(mengeEkNks)

				' The trade unit counts as undefined when either its kind is not defined or its
				' conversion is empty. Either condition alone leads to the fallback below.
				isMengeLMENotDefined = False
				If (Not config.MengeArtHandelseinheitDefined) Then
					isMengeLMENotDefined = True
				End If
				If (Info.IsNullOrEmpty(config.UmrechnungHandelseinheit)) Then
					isMengeLMENotDefined = True
				End If
				' diese abfrage dient dafür, dass artikel mit merheren bestandseinheiten
				' wenden auch noch unter dieses rvb fallen, solage die kundenanforderungen
				' keine lme verwalten
				Dim mengeArtHandelseinheit As Int16
				Dim mengeHandelseinheitME As String
				Dim mengeArtHandelseinheit_In As Int16
				Dim mengeHandelseinheitME_In As String
				Dim mengeHandelseinheitUmrechnung_In As Decimal
				' In the fallback, the trade unit becomes the base unit with kind 0 and factor 1,
				' so one trade unit equals one base unit.
				If (isMengeLMENotDefined) Then
					mengeArtHandelseinheit = 0
					mengeHandelseinheitME = cfgx.MengeBasisEinheit
					mengeArtHandelseinheit_In = 0
					mengeHandelseinheitME_In = cfgx.MengeBasisEinheit
					mengeHandelseinheitUmrechnung_In = 1
				Else
					If (Not config.MengeArtHandelseinheitDefined) Then
						mengeArtHandelseinheit_In = -1
					Else
						mengeArtHandelseinheit_In = config.MengeartHandelseinheit
					End If
					mengeHandelseinheitME_In = config.HandelseinheitME
					mengeHandelseinheitUmrechnung_In = config.UmrechnungHandelseinheit
					mengeArtHandelseinheit = mengeArtHandelseinheit_In
					mengeHandelseinheitME = mengeHandelseinheitME_In
				End If

				Dim cUinVKME_In As Decimal

				' CUinVKME is passed on to SetMengeStammInfo in the argument slot that data2Object
				' fills from MengeVerbrauchereinheitenJeHandelseinheit.
				cUinVKME_In = cfgx.CUinVKME
				Dim mengeArtVerbrauchereinheit_In As Int16
				' An undefined consumer-unit kind is passed as -1, the same value data2Object uses
				' for a NULL column.
				If (Not config.MengeArtVerbrauchereinheitDefined) Then
					mengeArtVerbrauchereinheit_In = -1
				Else
					mengeArtVerbrauchereinheit_In = config.MengeartVerbrauchereinheit
				End If

				Dim mengeVerbrauchereinheitME_In As String
				Dim mengeVerbrauchereinheitUmrechnung_In As Double

				mengeVerbrauchereinheitME_In = cfgx.VerbraucherEinheitME
				mengeVerbrauchereinheitUmrechnung_In = cfgx.UmrechnungVerbrauchereinheit


				' The consumer-unit conversion is recomputed from the trade-unit factor and
				' CUinVKME, replacing the config value read just before. With a trade-unit factor
				' of 12 and CUinVKME 4, it becomes 3. With CUinVKME 0, it stays 0 instead of
				' dividing by zero.
				mengeVerbrauchereinheitUmrechnung_In = 0
				If (cUinVKME_In <> 0) Then
					mengeVerbrauchereinheitUmrechnung_In = mengeHandelseinheitUmrechnung_In / cUinVKME_In
				End If

				' The base, VK, storage and VP unit data come from the config. The EK slots come
				' from the optional arguments, and the trade-unit and consumer-unit slots come
				' from the values computed above.
				palPos.SetMengeStammInfo(cfgx.MengeBasisEinheit,
																			 cfgx.MengeBasisNKS,
																			 cfgx.MengeVKUmrechnung,
																			 cfgx.MengeVKEinheit,
																			 cfgx.MengeVKNKS,
																			 ConversionHelper.ToDecimal(mengeEkUmrechnung),
																			 ConversionHelper.ToString(mengeEkEinheit),
																			 ConversionHelper.ToInt16(mengeEkNks),
																			 cfgx.MengeLagerUmrechnung,
																			 cfgx.MengeLagerEinheit,
																			 cfgx.MengeLagerNKS,
																			 cfgx.MengeVPUmrechnung,
																			 cfgx.MengeVPEinheit,
																			 cfgx.MengeVPNKS,
																			 mengeArtHandelseinheit_In,
																			 mengeHandelseinheitUmrechnung_In,
																			 mengeHandelseinheitME_In,
																			 cUinVKME_In,
																			 mengeArtVerbrauchereinheit_In,
																			 mengeVerbrauchereinheitUmrechnung_In,
																			 mengeVerbrauchereinheitME_In)


				' The config's EAN fields are mapped onto the position as follows: EANUnterVP to
				' the consumer unit, EANHandelseinheit to the trade unit, and EANPalette to the
				' industry trade unit.
				palPos.EANVerbrauchereinheit = cfgx.EANUnterVP
				palPos.EANHandelseinheit = cfgx.EANHandelseinheit
				palPos.EANHandelseinheitIndustrie = cfgx.EANPalette

				palPos.SetGewichtStammInfo(cfgx.GewichtBasisNetto,
																			 cfgx.GewichtBasisBrutto,
																			 cfgx.GewichtLMENetto,
																			 cfgx.GewichtLMEBrutto,
																			 cfgx.GewichtVKNetto,
																			 cfgx.GewichtVKBrutto,
																			 cfgx.GewichtVPNetto,
																			 cfgx.GewichtVPBrutto)

				' Cartons per layer and layer height come from the config, while the number of
				' layers is reset to 0.
				palPos.AnzahlIEKartonProLage = cfgx.StckLage
				palPos.AnzahlLagen = 0
				palPos.LageHoehe = cfgx.LageHoehe

				Dim addArticleData As Boolean = False
				' The carrier and layer separators of the config are copied only when the position
				' belongs to a palette.
				If palPos.ParentPalette IsNot Nothing Then
					palPos.ParentPalette.Ladungstraeger = cfgx.Ladungstraeger
					palPos.ParentPalette.Lagentrenner = cfgx.Lagentrenner
				End If
			Else
				If Not Renlarex.Licensing.OfficeLine.LicenseService.LicenseInfo.OptionAvailable(
							 CType(2048, Renlarex.Licensing.OfficeLine.LicenseOptionsWawi)) Then auspraegungID = 0

				With palPos
					.Artikelnummer = artikelnummer
					.AuspraegungID = auspraegungID
					.Bezeichnung1 = ConversionHelper.ToString(rs.Item("Bezeichnung1"))
					.Bezeichnung2 = ConversionHelper.ToString(rs.Item("Bezeichnung2"))
				End With

				'mengen se
				If Not IsNothing(mengeEkEinheit) Then mengeEkEinheit = ConversionHelper.ToString(mengeEkEinheit)
				If Not IsNothing(mengeEkUmrechnung) Then mengeEkUmrechnung = ConversionHelper.ToDecimal(mengeEkUmrechnung)
				If Not IsNothing(mengeEkNks) Then mengeEkNks = ConversionHelper.ToInt16(mengeEkNks)

				isMengeLMENotDefined = False
				' In this branch, the trade-unit and consumer-unit data come from the USER_
				' columns of the joined article and variant row. A NULL or empty value falls back
				' the same way as in the config branch.
				If (IsDBNull(rs.Item("USER_MengeartHandelseinheit"))) Then
					isMengeLMENotDefined = True
				End If
				If (Info.IsNullOrEmpty(rs.Item("USER_UmrechnungHandelseinheit"))) Then
					isMengeLMENotDefined = True
				End If
				' diese abfrage dient dafür, dass artikel mit merheren bestandseinheiten
				' wenden auch noch unter dieses rvb fallen, solage die kundenanforderungen
				' keine lme verwalten
				Dim mengeArtHandelseinheit As Int16
				Dim mengeHandelseinheitME As String
				Dim mengeArtHandelseinheit_In As Int16
				Dim mengeHandelseinheitME_In As String
				Dim mengeHandelseinheitUmrechnung_In As Decimal
				If (isMengeLMENotDefined) Then
					mengeArtHandelseinheit = 0
					mengeHandelseinheitME = ConversionHelper.ToString(rs.Item("Basismengeneinheit"))
					mengeArtHandelseinheit_In = 0
					mengeHandelseinheitME_In = ConversionHelper.ToString(rs.Item("Basismengeneinheit"))
					mengeHandelseinheitUmrechnung_In = 1
				Else
					If (IsDBNull(rs.Item("USER_MengeartHandelseinheit"))) Then
						mengeArtHandelseinheit_In = -1
					Else
						mengeArtHandelseinheit_In = ConversionHelper.ToInt16(rs.Item("USER_MengeartHandelseinheit"))
					End If
					mengeHandelseinheitME_In = ConversionHelper.ToString(rs.Item("USER_HandelseinheitME"))
					mengeHandelseinheitUmrechnung_In = ConversionHelper.ToDecimal(rs.Item("USER_UmrechnungHandelseinheit"))
					mengeArtHandelseinheit = mengeArtHandelseinheit_In
					mengeHandelseinheitME = mengeHandelseinheitME_In
				End If

				Dim cUinVKME_In As Decimal

				cUinVKME_In = ConversionHelper.ToDecimal(rs.Item("USER_CUinVKME"))
				Dim mengeArtVerbrauchereinheit_In As Int16
				If (IsDBNull(rs.Item("USER_MengeartVerbrauchereinheit"))) Then
					mengeArtVerbrauchereinheit_In = -1
				Else
					mengeArtVerbrauchereinheit_In = ConversionHelper.ToInt16(rs.Item("USER_MengeartVerbrauchereinheit"))
				End If

				Dim mengeVerbrauchereinheitME_In As String
				Dim mengeVerbrauchereinheitUmrechnung_In As Double

				mengeVerbrauchereinheitME_In = ConversionHelper.ToString(rs.Item("USER_VerbraucherEinheitME"))
				mengeVerbrauchereinheitUmrechnung_In = ConversionHelper.ToDouble(rs.Item("USER_UmrechnungVerbrauchereinheit"))

				mengeVerbrauchereinheitUmrechnung_In = 0
				If (cUinVKME_In <> 0) Then
					' The same derivation as in the config branch applies here: the trade-unit
					' factor divided by USER_CUinVKME, or 0 when that value is 0.
					mengeVerbrauchereinheitUmrechnung_In = mengeHandelseinheitUmrechnung_In / cUinVKME_In
				End If

				palPos.SetMengeStammInfo(ConversionHelper.ToString(rs.Item("Basismengeneinheit")),
															 ConversionHelper.ToInt16(rs.Item("DezimalstellenBasis")),
															 ConversionHelper.ToDecimal(rs.Item("UmrechnungsfaktorVK")),
															 ConversionHelper.ToString(rs.Item("Verkaufsmengeneinheit")),
															 ConversionHelper.ToInt16(rs.Item("DezimalstellenVK")),
															 ConversionHelper.ToDecimal(mengeEkUmrechnung),
															 ConversionHelper.ToString(mengeEkEinheit),
															 ConversionHelper.ToInt16(mengeEkNks),
															 ConversionHelper.ToDecimal(rs.Item("UmrechnungsfaktorLME")),
															 ConversionHelper.ToString(rs.Item("Lagermengeneinheit")),
															 ConversionHelper.ToInt16(rs.Item("DezimalstellenLager")),
															 ConversionHelper.ToDecimal(rs.Item("UmrechnungsfaktorVPVK")),
															 ConversionHelper.ToString(rs.Item("VerpackungseinheitVK")),
															 ConversionHelper.ToInt16(rs.Item("DezimalstellenVK")),
															 mengeArtHandelseinheit_In,
															 mengeHandelseinheitUmrechnung_In,
															 mengeHandelseinheitME_In,
															 cUinVKME_In,
															 mengeArtVerbrauchereinheit_In,
															 mengeVerbrauchereinheitUmrechnung_In,
															 mengeVerbrauchereinheitME_In)


				palPos.EANVerbrauchereinheit = ConversionHelper.ToString(rs.Item("USER_EANUnterVP"))
				palPos.EANHandelseinheit = ConversionHelper.ToString(rs.Item("USER_EANHandelseinheit"))
				palPos.EANHandelseinheitIndustrie = ConversionHelper.ToString(rs.Item("USER_EANPalette"))

				palPos.SetGewichtStammInfo(ConversionHelper.ToDecimal(rs.Item("USER_GewichtBasisNetto")),
																		 ConversionHelper.ToDecimal(rs.Item("USER_GewichtBasisBrutto")),
																		 ConversionHelper.ToDecimal(rs.Item("USER_GewichtLMENetto")),
																		 ConversionHelper.ToDecimal(rs.Item("USER_GewichtLMEBrutto")),
																		 ConversionHelper.ToDecimal(rs.Item("USER_GewichtVKNetto")),
																		 ConversionHelper.ToDecimal(rs.Item("USER_GewichtVKBrutto")),
																		 ConversionHelper.ToDecimal(rs.Item("USER_GewichtVPNetto")),
																		 ConversionHelper.ToDecimal(rs.Item("USER_GewichtVPBrutto")))

				palPos.AnzahlIEKartonProLage = ConversionHelper.ToInt32(rs.Item("USER_StckLage"))
				palPos.AnzahlLagen = 0
				palPos.LageHoehe = ConversionHelper.ToDecimal(rs.Item("USER_LageHoehe"))

				' The carrier and layer separators are read from the article's carrier rows and
				' applied to the parent palette, if there is one.
				SetArtikelLadungstraeger(man, palPos, artikelnummer, auspraegungID)
				If palPos.ParentPalette IsNot Nothing Then
					' In debug mode only, the resulting carrier and each layer separator are
					' printed with their mark, factor and count.
					If (Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode) Then
						Debug.Print("PalettePositionDataProvider::SetArtikel:")

						If palPos.ParentPalette.Ladungstraeger IsNot Nothing Then
							Debug.Print("{0}:  {1} ({2}/{3})",
														"Ladungstraeger",
														palPos.ParentPalette.Ladungstraeger.Kennzeichen,
														palPos.ParentPalette.Ladungstraeger.AnzahlFaktor,
														palPos.ParentPalette.Ladungstraeger.Anzahl
														)
						End If

						If palPos.ParentPalette.Lagentrenner IsNot Nothing Then
							For Each traennr As Ladungstraeger In palPos.ParentPalette.Lagentrenner
								Debug.Print("{0}:  {1} ({2}/{3})",
															"Lagentrenner",
															traennr.Kennzeichen,
															traennr.AnzahlFaktor,
															traennr.Anzahl
															)
							Next
						End If
					End If
				End If

			End If

			' Anwenderfelder
			'--------------------------
			Dim feldsMaster As Engine.UserDefinedFieldCollection = man.UserDefinedFieldManager.GetUserDefinedFields("Artikel")
			' Article user fields are copied for every name that exists both on the line and
			' among the article's field definitions. The value is taken from the ELBELORArtikel.*
			' columns of the row.
			Dim feldsPos As Engine.UserDefinedFieldCollection = palPos.UserProperties

			' A user field takes its value only when the article field definitions know its name.
			' All other fields on the position keep their current values.
			For Each uf As Engine.UserDefinedField In feldsPos
				If feldsMaster.Contains(uf.Name) Then
					uf.Value = rs.Item(uf.Name)
				End If
			Next
			Return True
		Catch exc As Exception
			Throw
		Finally
			' The recordset is disposed on every path, including the early return when the article
			' is not found.
			Tools.DisposeRecordset(rs)
		End Try
	End Function

	''' <summary>
	''' setzt den ladungstraeger des artikels
	''' </summary>
	''' <param name="man"></param>
	''' <param name="palPos"></param>
	''' <param name="artikelnummer"></param>
	''' <param name="auspraegungID"></param>
	''' <remarks></remarks>
	Private Shared Sub SetArtikelLadungstraeger(ByVal man As Engine.Mandant, ByVal palPos As PalettePosition,
																							ByVal artikelnummer As String, ByVal auspraegungID As Int32)
		Dim traegerTyp As Int16
		Try
			' Nothing is read when the position has no parent palette, because carriers are stored
			' on the palette and not on the position.
			If palPos.ParentPalette IsNot Nothing Then
				Using reader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.ArtikelLadungstraegerSelect(man, artikelnummer, auspraegungID))
					While reader.Read()
						traegerTyp = reader.GetInt16("Typ")
						' A row of type carrier replaces the palette's carrier only if one is
						' already set. A carrier whose factor is 0 afterwards gets factor 1.
						If traegerTyp = PalettenEnum.Ladungstraegertyp.Ladungstraeger Then
							If palPos.ParentPalette.Ladungstraeger IsNot Nothing Then
								PalettenDataProvider.SetLadungstraeger(man, palPos.ParentPalette, reader.GetString("Ladungstraeger"))
								If palPos.ParentPalette.Ladungstraeger IsNot Nothing Then
									If palPos.ParentPalette.Ladungstraeger.AnzahlFaktor = 0 Then palPos.ParentPalette.Ladungstraeger.AnzahlFaktor = 1
								End If
							End If
						ElseIf traegerTyp = PalettenEnum.Ladungstraegertyp.Lagentrenner Then
							' A row of type layer separator is applied with its count only when
							' the palette's separator list exists. Rows of any other type are
							' ignored.
							If palPos.ParentPalette.Lagentrenner IsNot Nothing Then
								PalettenDataProvider.SetLagentrenner(man, palPos.ParentPalette, reader.GetString("Ladungstraeger"), reader.GetInt32("Anzahl"))
							End If
						End If
					End While
				End Using
			End If
		Catch exc As Exception
			Throw
		End Try
	End Sub

#End Region

	''' <summary>
	''' All palette data of a document line is removed in this order: serial numbers, then batches,
	''' then collis, and the positions themselves last. Each delete runs as its own statement with
	''' -1 as the last argument.
	''' </summary>
	Public Shared Sub Delete(ByVal man As Engine.Mandant, ByVal belPos As BelegPosition)
		man.MainDevice.GenericConnection.ExecuteNonQuery(SqlPaletten.PalettenPositionenSerienNrDelete(man, belPos, -1))
		man.MainDevice.GenericConnection.ExecuteNonQuery(SqlPaletten.PalettenPositionenChargenDelete(man, belPos, -1))
		man.MainDevice.GenericConnection.ExecuteNonQuery(SqlPaletten.PalettenPositionenColliDelete(man, belPos, -1))
		man.MainDevice.GenericConnection.ExecuteNonQuery(SqlPaletten.PalettenPositionenDelete(man, belPos, -1))
	End Sub
End Class
