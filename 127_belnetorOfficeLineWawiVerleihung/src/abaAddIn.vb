' Keeps batch entries and rental bookings of document positions in step with document events, and
' fills temporary print tables. Entry receives a callback context and picks a branch by its list
' id. Save and booking events write rental movements, save batch entries per position and process
' batch bookings; reopen and cancel events remove them again. Copy and transform events reset
' rental ids or duplicate batch entries. Any other list id is treated as a print hook that passes
' a DAO database to PrintAddIn, which checks two temp tables, clears this connection's rows for
' the header and writes one row per batch entry for article positions.
Imports Renlarex.Core.Rtl
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Objects.BelegAutoKomponente
Imports Renlarex.OfficeLine.Data.Objects.BelegFettKomponente
Imports Renlarex.OfficeLine.Data.Objects.BelegTextKomponente
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Shared.Customizing
Imports Renlarex.OfficeLine.Shared.DBQueries
Imports Renlarex.OfficeLine.Shared.DBQueriesHelper
Imports Renlarex.OfficeLine.Shared.Session
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.BelegEngine.BelegBasic
Imports Renlarex.OfficeLine.Wawi.BelegEngine.Interop90
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.Settings.OfficeLine

Friend Module Bfct

Private Const _modulname As String = "basBfct"

  ''' <summary>
  ''' The key is "str" followed by the number, so id 12 looks up "str12".
  ''' </summary>
  Public Function LoadResString(ByRef id As Short) As String
    Return My.Resources.ResourceManager.GetString("str" & id)
  End Function

  Public Sub DisposeRecordset(ByVal rs As IGenericRecordset)

    If rs Is Nothing Then Exit Sub
    ' A Nothing recordset is ignored, and only an open recordset is closed before it is disposed.
    If rs.State = GenericRecordsetState.Open Then rs.Close()

    rs.Dispose()
  End Sub


End Module

<System.Runtime.InteropServices.ComVisible(False)>
Partial Public Class GARRITIXHandler
  Implements IGarritixCallback

  Private _verleihbewegungsarten As Verleihbewegungsarten

  ''' <summary>
  ''' The instance is created on first access and then reused for the handler's lifetime.
  ''' </summary>
  Private ReadOnly Property Verleihbewegungsarten As Verleihbewegungsarten
    Get
      If _verleihbewegungsarten Is Nothing Then
        _verleihbewegungsarten = New Verleihbewegungsarten
      End If
      Return _verleihbewegungsarten
    End Get
  End Property

  Private _verleihbuchungen As Verleihbuchungen

  ''' <summary>
  ''' The instance is created on first access and then reused for the handler's lifetime.
  ''' </summary>
  Private ReadOnly Property Verleihbuchungen As Verleihbuchungen
    Get
      If _verleihbuchungen Is Nothing Then
        _verleihbuchungen = New Verleihbuchungen
      End If
      Return _verleihbuchungen
    End Get
  End Property

  ''' <summary>
  ''' Returns True when a branch completes; a failed print-table check or any caught exception gives
  ''' False.
  ''' </summary>
  Public Function Entry(ByVal context As IGarritixContext) As Boolean Implements IGarritixCallback.Entry

    Try

      Select Case context.ListId

        ' On save, rental movements are written first, then batch entries per position, then batch
        ' bookings.
        Case GarritixDefinitionManager.GarritixListId.Beleg_Speichern
          Dim ctx = DirectCast(context, GarritixContextBeleg)
          BelegSaveVerleihbewegungen(ctx.Mandant, ctx.Beleg, Nothing)
          Call PositionenSave(ctx.Mandant, ctx.Beleg)
          Call ProcessPartieBuchungen(ctx.Mandant, ctx.Beleg)

        Case GarritixDefinitionManager.GarritixListId.BelegDatenOeffnen
          Dim ctx = DirectCast(context, GarritixContextBeleg)
          ' Reopening document data and cancelling a transaction both remove rental data, batch
          ' bookings and position batch entries.
          HandleGarritixDeleteBeleg(ctx)
          Call DeletePartieBuchungen(ctx.Mandant, ctx.Beleg)
          Call positionenDelete(ctx.Mandant, ctx.Beleg)

        Case GarritixDefinitionManager.GarritixListId.Transaktionen_Buchen
          Dim ctx = DirectCast(context, GarritixContextBeleg)
          ' On booking, batch bookings are processed before position batch entries are saved, the
          ' reverse of the save branch.
          BelegSaveVerleihbewegungen(ctx.Mandant, ctx.Beleg, Nothing)
          Call ProcessPartieBuchungen(ctx.Mandant, ctx.Beleg)
          Call PositionenSave(ctx.Mandant, ctx.Beleg)


        Case GarritixDefinitionManager.GarritixListId.Transaktionen_Storno
          Dim ctx = DirectCast(context, GarritixContextBeleg)
          HandleGarritixDeleteBeleg(ctx)
          Call DeletePartieBuchungen(ctx.Mandant, ctx.Beleg)
          Call positionenDelete(ctx.Mandant, ctx.Beleg)

        Case GarritixDefinitionManager.GarritixListId.VerkaufBelegToLieferschein,
             GarritixDefinitionManager.GarritixListId.BelegeVkToLs
          Dim ctx = DirectCast(context, GarritixContextBelegTransform)
          ' The transformed document starts with rental job id 0 instead of carrying a job id
          ' over.
          ctx.Beleg.UserProperty(abaEnum.FIELD_VERLEIH_JOB_ID) = 0

        Case GarritixDefinitionManager.GarritixListId.POS_NEU_EK_Zeile,
             GarritixDefinitionManager.GarritixListId.VK_POS_Zeile_Neu

          Dim ctx = DirectCast(context, GarritixContextBelegPosition)
          Dim beleg = ctx.Beleg

          Dim man = ctx.Mandant

          Dim posPartieCol As ChargenEintragCollection = PartieDataProvider.GetPartieCollection(man, ctx.BelegPosition)

          ' A new position starts with rental booking id 0.
          ctx.BelegPosition.UserDefinedProperty(abaEnum.FIELD_VERLEIH_BUCHUNG_ID) = 0 'ID der Verleihbuchung

        Case GarritixDefinitionManager.GarritixListId.PositionsKopieren_VK_rechterlinker,
          GarritixDefinitionManager.GarritixListId.PositionsKopieren_VK_rechterOrderer,
          GarritixDefinitionManager.GarritixListId.PositionsKopieren_EK_rechterlinker,
          GarritixDefinitionManager.GarritixListId.PositionsKopieren_EK_rechterOrderer

          Dim ctx = DirectCast(context, GarritixContextBelegPositionCopy)

          Dim posPartieCopy As ChargenEintragCollection = PartieDataProvider.GetPartieCollection(ctx.Mandant, ctx.PositionFrom)
          Dim posPartieCopyTo As ChargenEintragCollection = PartieDataProvider.GetPartieCollection(ctx.Mandant, ctx.PositionTo)

          ' Target entries are cleared first, so a copy replaces rather than appends. Each source
          ' entry becomes a new entry holding only charge and quantity; for example, a source with
          ' batches of 5 and 3 gives two fresh target entries of 5 and 3.
          Call posPartieCopyTo.Clear()
          For Each charge As ChargenEintrag In posPartieCopy
            Dim part = New ChargenEintrag()

            part.Charge = charge.Charge
            part.Menge = charge.Menge
            posPartieCopyTo.Add(part)
          Next

        Case Else

          Dim prAdd As New PrintAddIn
          Dim ctx As GarritixContextEngine = DirectCast(context, GarritixContextEngine)

          Dim dbVu As DAO.Database
          Dim strMode As String
          Dim illegal As Boolean
          Dim _listName = context.Listname

          ' Names are compared upper-cased, so case does not matter. The three VK lists read
          ' PrintVKDataBase and set mode VK; the EK lists use the EK counterparts.
          Select Case _listName.ToUpper()
            Case "PrintVKFusstext".ToUpper(), "PrintVKBelegKopf".ToUpper(), "PrintVKArtikelpos".ToUpper()
              dbVu = ctx.ParameterBag.ObjectValues("PrintVKDataBase")
              strMode = "VK"

            Case "PrintEKFusstext".ToUpper(), "PrintEKBelegKopf".ToUpper(), "PrintEKArtikelpos".ToUpper()
              dbVu = ctx.ParameterBag.ObjectValues("PrintEKDataBase")
              strMode = "EK"

            Case Else
              illegal = True
              Exit Select
          End Select

          ' A list name outside the six print lists returns True without touching any database.
          If (illegal) Then
            Return illegal

          Else
            If Not prAdd.Validate(dbVu) Then
              Return False
            End If
          End If

          Select Case context.Listname.ToUpper()
            Case "PrintVKFusstext".ToUpper()

              ' The real document behind the interop wrapper goes to the rental print preparation,
              ' and any error it raises is caught so the print continues.
              Dim fuss As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg = CType(ctx.ParameterBag.ObjectValues("PrintVKBeleg"), Interop90.AbfBeleg).GetRealObject

              Dim vu = New VerleihungUI
              Try
                Call vu.bPrintPrepareBeleg(ctx.Mandant, dbVu, fuss)
              Catch

              End Try
            Case "PrintVKArtikelpos".ToUpper(), "PrintEKArtikelpos".ToUpper()
              ' strMode from the first selection builds the keys; for example, EK gives
              ' PrintEKBeleg and PrintEKPosition.
              Dim beleg As Beleg = DirectCast(ctx.ParameterBag.ObjectValues(String.Format("Print{0}Beleg", strMode)), Interop90.AbfBeleg).GetRealObject
              Dim position As BelegPosition = DirectCast(ctx.ParameterBag.ObjectValues(String.Format("Print{0}Position", strMode)), Interop90.AbfBelegPosition).GetRealObject

              prAdd.PrintPreparePartie(ctx.Mandant, dbVu, position)

            Case "PrintVKBelegKopf".ToUpper()
              Try
                ' For the header, this connection's rows in both temp tables are emptied before
                ' the positions add new ones.
                prAdd.ProcessPrintBelegKopf(ctx.Mandant, dbVu)
              Catch

              End Try
          End Select

      End Select

    Catch ex As Exception
      Dim errorText As String = String.Empty
      If (ConfigurationService.CommonSettings.IsDebugMode) Then
        errorText = $"Message: {ex.Message} | StackTrace: {ex.StackTrace}"
      Else
        errorText = ex.Message
        Dim mbResult As Boolean = False
      End If
      Return False
    End Try

    Return True
  End Function

  ''' <summary>
  ''' Current positions get their batch entries saved, and positions removed from the document get
  ''' theirs deleted.
  ''' </summary>
  Private Sub PositionenSave(ByVal man As Mandant, ByVal beleg As Beleg)

    For Each pos As BelegPosition In beleg.Positionen
      Call PartieDataProvider.SavePartie(man, pos)
    Next
    For Each pos As BelegPosition In beleg.PositionenDeleted
      Call PartieDataProvider.DeletePartie(man, pos)
    Next
  End Sub


  ''' <summary>
  ''' Removes the batch entries of every position still in the document.
  ''' </summary>
  Private Sub positionenDelete(ByVal man As Mandant, ByVal beleg As Beleg)
    For Each pos As BelegPosition In beleg.Positionen
      Call PartieDataProvider.DeletePartie(man, pos)
    Next
  End Sub

  Private Sub ProcessPartieBuchungen(ByVal man As Mandant, ByVal beleg As Beleg)
    ' A new booking manager is created per call for the given client.
    Dim bem = New PartieBookingManager(man)

    bem.ProcessBuchungen(beleg)
  End Sub

  Private Sub DeletePartieBuchungen(ByVal man As Mandant, ByVal beleg As Beleg)
    Dim bem = New PartieBookingManager(man)

    Call bem.deleteBuchungen(beleg)

  End Sub

End Class

Public Class PrintAddIn

  ''' <summary>
  ''' Holds only a successful check. Once it is True, Validate skips the table lookups; after a
  ''' failed check the lookups run again on the next call.
  ''' </summary>
  Private _valid As Boolean

  ''' <summary>
  ''' Prüft ob die erforderlichen Temp-Tabellen vorhanden sind.
  ''' </summary>
  Public Function Validate(dbTarget As DAO.Database) As Boolean
    If _valid Then Return _valid
    'check on table in given database
    Dim messageText As New System.Text.StringBuilder()

    Dim tableName = "abaTblPrintVerleihbestand"
    Dim td As DAO.TableDef

    ' Looking up a missing TableDef throws; the catch appends the table name, so a non-empty
    ' builder means at least one of the two tables is absent.
    Try
      td = dbTarget.TableDefs(tableName)
    Catch
      messageText.Append(tableName)
    End Try

    tableName = "abaTblPrintVerleihBelPosPartie"
    Try
      td = dbTarget.TableDefs(tableName)
    Catch
      messageText.Append(tableName)
    End Try


    If Not String.IsNullOrEmpty(messageText.ToString()) Then
      _valid = False
      Return False
    Else
      _valid = True
      Return _valid
    End If

  End Function

  Public Sub ClearData(ByVal Man As Mandant, ByVal dbTarget As DAO.Database)
    'die temporäre Tabellen leeren nach der Verarbeitung
    Try

      ' Rows are limited to the current connection id, so print data of other connections stays in
      ' place.
      Dim whereClause As String = String.Format(" WHERE ConnID={0}", Man.MultiUserServiceMain.ConnectionId)

      dbTarget.Execute(String.Format("DELETE FROM {0} {1}", "abaTblPrintVerleihbestand", whereClause))
      dbTarget.Execute(String.Format("DELETE FROM {0} {1}", "abaTblPrintVerleihBelPosPartie", whereClause))
    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' Returns the highest ID in tblPrintMain for this connection, or 0 when the recordset comes back
  ''' empty.
  ''' </summary>
  Public Function GetCurrentPositionIndex(ByVal man As Mandant, ByVal dbTarget As DAO.Database) As Int32
    Dim positionIndex As Int32 = 0
    Dim strQry As String = "SELECT max(ID) AS MaxID FROM tblPrintMain WHERE ConnId = " & man.MultiUserServiceMain.ConnectionId

    Dim iRecSet As DAO.Recordset = dbTarget.OpenRecordset(strQry)
    If Not (iRecSet.BOF Or iRecSet.EOF) Then
      positionIndex = Renlarex.Core.Tools.ConversionHelper.ToInt32(iRecSet.Fields("MaxID").Value)
    End If
    positionIndex = positionIndex + 0
    iRecSet.Close()
    Return positionIndex
  End Function

  Public Sub ProcessPrintBelegKopf(ByVal Man As Mandant, ByVal dbTarget As DAO.Database)
    If Me.Validate(dbTarget) Then
      Me.ClearData(Man, dbTarget)
    End If
  End Sub


  Public Function PrintPreparePartie(ByVal man As Mandant, ByVal dbTarget As DAO.Database, ByVal belegPos As BelegPosition) As Boolean

    ' A Nothing client, database or position returns False before anything is read.
    If man Is Nothing Or dbTarget Is Nothing Or belegPos Is Nothing Then
      Return False
    End If

    Dim posPartieCol As ChargenEintragCollection = PartieDataProvider.GetPartieCollection(man, belegPos)

    ' A position without batch entries returns True and writes nothing.
    If posPartieCol.Count = 0 Then
      Return True
    Else

      ' Every batch row of this position gets the same ID; for example, a maximum of 7 and two
      ' batch entries give two rows with ID 7.
      Dim idx As Int32 = Me.GetCurrentPositionIndex(man, dbTarget)
      Dim rec As DAO.Recordset

      For Each part As ChargenEintrag In posPartieCol

        ' The condition 1=2 opens an empty recordset whose only purpose is adding a new row to the
        ' table.
        rec = dbTarget.OpenRecordset(String.Format("SELECT * FROM {0} " & " WHERE 1=2 ", "abaTblPrintVerleihBelPosPartie"))
        rec.AddNew
        rec.Fields("ID").Value = idx
        rec.Fields("ConnId").Value = man.MultiUserServiceMain.ConnectionId
        rec.Fields("Partie").Value = part.Charge
        rec.Fields("Menge").Value = part.Menge

        'Bug:1646 19.12.2019
        rec.Fields("ME").Value = belegPos.BasisMengeneinheit
        rec.Fields("MengeNKS").Value = belegPos.MengeBasisNks

        rec.Update()
        rec.Close()
      Next
    End If

  End Function

End Class
