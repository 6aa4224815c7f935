' Loads a document's surcharge rows from the database into its surcharge collection and decides
' whether surcharges should be added. FillZuschlaegeVonQuellbeleg reads a source document's rows
' through SelectBelegZuschlag and maps each one onto a new BelegZuschlag in SetZuschlagItem.
' SetZuschlagItem runs a second query per row through SelectZuschlaege to fetch the surcharge type
' text. ZuschlaegeRequired checks the document type and, in the once-per-process mode, asks
' zuschlaegeInVorgangVorhanden whether other documents of the same process already carry
' surcharges.
Imports Renlarex.OfficeLine
Imports Renlarex.OfficeLine.Wawi
Imports Renlarex.OfficeLine.Data
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Wawi.BelegBasic

Public Class AbfBelegData

#Region " Helper "

	''' <summary>
	''' The table comes from erfassungsart and archiv; the AenderungsNr filter and its parameter are
	''' added only when archiv is set, so the SQL text and the parameter list always match.
	''' </summary>
	Friend Shared Function SelectBelegZuschlag(ByVal mandant As Engine.Mandant, ByVal erfassungsart As Tools.Erfassungsart, ByVal belegHandle As Integer, ByVal archiv As Boolean, ByVal aenderungsnummer As Integer) As IGenericReader
		
		Dim aenderungsnummerPart As String
		If archiv Then
			aenderungsnummerPart = "AND AenderungsNr=@aenderungsnummer"
		Else
			aenderungsnummerPart = String.Empty
		End If
		' With archiv False the placeholder is empty, giving "WHERE BelId=@belID  AND
		' Mandant=@mandantID"; rows come back in Sortierung order.
		Dim sql As String = StringHelper.Format("SELECT * FROM {0} WITH(Readuncommitted) WHERE BelId=@belID {1} AND Mandant=@mandantID ORDER BY Sortierung", BelegeTable.BelegeZuschlaege(erfassungsart, archiv), aenderungsnummerPart)

		Dim cmd As IGenericCommand = DirectCast(mandant.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sql, True)
		cmd.AppendInParameter("mandantID", GetType(Int16), mandant.Id)
		cmd.AppendInParameter("belID", GetType(Int32), belegHandle)
		If archiv Then
			cmd.AppendInParameter("aenderungsnummer", GetType(Int32), aenderungsnummer)
		End If
		Return cmd.ExecuteReader()
		
	End Function
	
	''' <summary>
	''' Looks up the surcharge type master row for one ZuschlagID within the mandant; callers use at
	''' most the first row.
	''' </summary>
	Friend Shared Function SelectZuschlaege(ByVal mandant As Engine.Mandant, ByVal zuschlagsHandle As Integer) As IGenericReader
		Dim cmd As IGenericCommand = DirectCast(mandant.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand("SELECT * FROM ELBELORZuschlagsarten WHERE ZuschlagID=@zuschlagID AND Mandant=@mandantID", True)
		cmd.AppendInParameter("mandantID", GetType(Int16), mandant.Id)
		cmd.AppendInParameter("zuschlagID", GetType(Int32), zuschlagsHandle)
		Return cmd.ExecuteReader()
    End Function
    
	''' <summary>
	''' Expects reader to be already positioned on a row; if no type row exists, Zuschlagsart keeps
	''' whatever value it had.
	''' </summary>
	Private Shared Sub SetZuschlagItem(ByVal mandant As Engine.Mandant, ByVal reader As IGenericReader, ByRef zuschlag As BelegEngine.BelegZuschlag)

		zuschlag.Handle = reader.GetInt32("ZuschlagID")

		Using readerZuschlaege As IGenericReader = SelectZuschlaege(mandant, zuschlag.Handle)
			If readerZuschlaege.Read() Then
				zuschlag.Zuschlagsart = readerZuschlaege.GetString("Zuschlagsart")
			End If
		End Using
		zuschlag.Zuschlagsbetrag = reader.GetDecimal("Zuschlag")
		zuschlag.ZuschlagsbetragIntern = reader.GetDecimal("ZuschlagIntern")
		zuschlag.StaffelWert = reader.GetDecimal("AbWert")
		zuschlag.Steuercode = reader.GetInt16("Steuercode")
		zuschlag.Steuerbetrag = reader.GetDecimal("Steuerbetrag")

		zuschlag.VorgangspositionsHandle = reader.GetInt32("VorPosId")
		zuschlag.Sortierung = reader.GetInt16("Sortierung")
		zuschlag.Kontocode = reader.GetInt16("Erloescode")
		zuschlag.Sachkonto = reader.GetString("Sachkonto")
        zuschlag.Steuerklasse = reader.GetInt16("Steuerklasse")
        zuschlag.SteuerPeriode = reader.GetInt32("Steuerperiode")
        ' Fallback for an empty tax class: Steuerklasse 0 with Steuercode 2 becomes 2, while
        ' Steuercode 3 leaves it at 0.
        If zuschlag.Steuerklasse = 0 Then
			If zuschlag.Steuercode = 1 Or zuschlag.Steuercode = 2 Then
				zuschlag.Steuerklasse = zuschlag.Steuercode
			End If
        End If
	End Sub

	''' <summary>
	''' Creating the collection if needed and then clearing it means repeated calls replace the
	''' surcharges instead of appending. The source is always read from the non-archive table, using
	''' the target document's Erfassungsart.
	''' </summary>
	Friend Shared Sub FillZuschlaegeVonQuellbeleg(ByVal man As Engine.Mandant, ByVal beleg As BelegEngine.Beleg, ByVal quellbelId As Integer)
		If beleg.Zuschlaege Is Nothing Then
			beleg.Zuschlaege = New BelegEngine.BelegZuschlagCollection
		End If
		beleg.Zuschlaege.Clear()

		Using reader As IGenericReader = AbfBelegData.SelectBelegZuschlag(man, beleg.Erfassungsart, quellbelId, False, 0)
			While reader.Read()
				Dim zuschlag As BelegEngine.BelegZuschlag = New BelegEngine.BelegZuschlag(beleg)
				AbfBelegData.SetZuschlagItem(man, reader, zuschlag)
				beleg.Zuschlaege.Add(zuschlag)
			End While
		End Using
	End Sub

	''' <summary>
	''' Returns False whenever GleichgewichtsStatistikGeliefertWirkung is zero or negative, whatever
	''' the mode.
	''' </summary>
	Friend Shared Function ZuschlaegeRequired(ByVal man As Engine.Mandant, ByVal beleg As BelegEngine.Beleg, ByVal zuschlagMode As MdeEnum.MDE_ZUSCHLAG_MODE) As Boolean
		
		If beleg.Belegart.GleichgewichtsStatistikGeliefertWirkung <= 0 Then
			Return False
		Else
			If zuschlagMode = MdeEnum.MDE_ZUSCHLAG_MODE.MDE_ZUSCHLAG_QUELLBELEG_EINMAL_PRO_VORGANG Then			
				'Zuschläge nur, wenn noch keine in den Vorgängen vorhanden sind
				Return Not zuschlaegeInVorgangVorhanden(man, beleg)
			Else
				'Zuschläge immer
				Return True
			End If			
		End If
	End Function 

    ''' <summary>
    ''' Returns True when another document in the same process (VorId), of a type with positive
    ''' GGGeliefertWirkung, has at least one surcharge row. EK_Bestellung returns True without any
    ''' query, so ZuschlaegeRequired yields False for it.
    ''' </summary>
    Private Shared Function zuschlaegeInVorgangVorhanden(ByVal man As Engine.Mandant, ByVal beleg As BelegEngine.Beleg) As Boolean
		Dim sql As New System.Text.StringBuilder

		If beleg.Erfassungsart = Tools.Erfassungsart.EK_Bestellung Then
			'keine Zuschläge in ERFA-Bestellung!
			Return True
		End If

		sql.Append("SELECT 1 FROM KHKVKBelege WITH (READUNCOMMITTED) ")

		'Belegart
		sql.Append(" INNER JOIN KHKVKBelegarten WITH (READUNCOMMITTED) ON KHKVKBelege.Belegkennzeichen = KHKVKBelegarten.Kennzeichen")

		'Vorgangspositionen
		sql.Append(" INNER JOIN KHKVKBelegeVorgaenge WITH (READUNCOMMITTED) ")
		sql.Append("    ON KHKVKBelege.Mandant = KHKVKBelegeVorgaenge.Mandant ")
		sql.Append("    AND KHKVKBelege.BelID = KHKVKBelegeVorgaenge.BelID ")

		'Zuschläge
		sql.Append(" INNER JOIN KHKVKBelegeZuschlaege WITH (READUNCOMMITTED) ")
		sql.Append("    ON KHKVKBelege.Mandant = KHKVKBelegeZuschlaege.Mandant ")
		sql.Append("    AND KHKVKBelege.BelID = KHKVKBelegeZuschlaege.BelID ")

		'Filtern
		sql.AppendFormat(" WHERE KHKVKBelege.Mandant = {0} ", man.Id)
		sql.Append("       AND KHKVKBelegarten.GGGeliefertWirkung > 0")
		sql.AppendFormat(" AND KHKVKBelegeVorgaenge.VorId = {0}", beleg.VorgangsHandle)
		sql.AppendFormat(" AND KHKVKBelegeVorgaenge.BelID != {0}", beleg.Handle) 'bei Änderungen nur prüfen, ob man im Erstbeleg schon Zuschlag/e erfasst hat. Zuschlag aus einem Enderungsbeleg nützt ja nichts ;-)

		'Prüfen, ob es Zuschläge gibt
		Using reader As IGenericReader = DirectCast(man.MainDevice, GenericDevice).GenericConnection.ExecuteReader(sql.ToString)
			' One row is enough for the answer; the Using block disposes the reader on this early
			' return too.
			If reader.Read() Then
				Return True
			End If
		End Using

		Return False
	End Function
#End Region
	
End Class
