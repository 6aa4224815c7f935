''' <summary>
''' Writes MDE document positions to the database and reads them back, using SQL commands and
''' clauses built by SqlMdeBelegPosition and its companion classes, with saveMode choosing which
''' table set is used. Save writes a position row first, then its references, then its
''' bill-of-material children recursively, then reads back the RowGuid and writes each property.
''' LoadMdeBelegPositionen empties the document, counts its rows for the progress meter, and turns
''' each reader row into a position through data2Object and LoadEigenschaften. The meter events are
''' Shared, so every subscriber hears progress from every load in the process. A bill-of-material
''' child row fails to load unless its parent is already among the document's MdePositionenAll when
''' the child is read.
''' </summary>
Public Class MdeBelegPositionDataProvider

#Region "Ereignisse"

    Public Shared Event MeterInit As EventHandler(Of Renlarex.OfficeLine.Engine.TaskMeterInitEventArgs)
    Public Shared Event MeterUpdate As EventHandler(Of Renlarex.OfficeLine.Engine.TaskMeterUpdateEventArgs)
    Public Shared Event MeterRemove As EventHandler(Of EventArgs)

    Public Shared Event StatusSet As EventHandler(Of Renlarex.OfficeLine.Engine.TaskStatusSetEventArgs)
    Public Shared Event StatusReset As EventHandler(Of EventArgs)

#End Region

    Public Shared Sub Save(man As Renlarex.OfficeLine.Engine.Mandant, mdePos As MdeBelegPosition, saveMode As MdeEnum.MDE_SAVE_MODE)
        Try
            ' An id of zero or less marks a position never saved; it gets one new number from
            ' GetBelnetorTan for table abaMdeBelegePositionen before any row is written.
            If mdePos.MdeBelPosId <= 0 Then
                mdePos.MdeBelPosId = belnetor.OfficeLine.Integration.BasicFunctions.GetBelnetorTan(man, "abaMdeBelegePositionen", 1)
            End If
            ' Status is recomputed on every save from istFehler (0 without error, 1 with), so a
            ' Status loaded from the database is overwritten here.
            mdePos.Status = 0
            If mdePos.istFehler Then
                mdePos.Status = 1
            End If

            ' The position row goes first so that the reference rows and child rows written below
            ' follow their owning position.
            Call SqlMdeBelegPosition.SaveCommand(man, mdePos, saveMode).ExecuteNonQuery()

            For i As Integer = 0 To mdePos.MdePosReferenzen.Count - 1
                Dim mdePosRef As MdePositionReferenz = mdePos.MdePosReferenzen(i)
                Call MdeBelegPositionReferenzDataProvider.Save(man, mdePosRef, saveMode)
            Next

            ' Each bill-of-material child is saved through this same method, so children get their
            ' own ids and RowGuids, and nested children recurse further.
            For i As Integer = 0 To mdePos.Stueckliste.Count - 1
                Dim mdePosItem As MdeBelegPosition = mdePos.Stueckliste(i)
                Call MdeBelegPositionDataProvider.Save(man, mdePosItem, saveMode)
            Next

            ' The RowGuid is read back from the table after the write, selected by the position's
            ' clause; when no row matches, the DBNull default is converted to a string.
            mdePos.RowGuid = Renlarex.Core.Tools.ConversionHelper.ToString(man.MainDevice.GenericConnection.Lookup.GetValue("RowGuid", SqlMdeBelegPosition.getTableName(saveMode), SqlMdeBelegPosition.getClauseMdePos(man, mdePos, saveMode).ToString, DBNull.Value))

            ' auch die Eigenschaften speichern:
            For i As Integer = 0 To mdePos.Eigenschaften.Count - 1
                Dim eigenschaftItem As MdeObjektEigenschaft = mdePos.Eigenschaften(i)
                Call SqlMdeBelegPositionEigenschaften.SaveCommand(man, mdePos, eigenschaftItem, saveMode).ExecuteNonQuery()
                ' Each property's RowGuid is read back the same way, right after that property's
                ' own save command.
                eigenschaftItem.RowGuid = Renlarex.Core.Tools.ConversionHelper.ToString(man.MainDevice.GenericConnection.Lookup.GetValue("RowGuid", SqlMdeBelegPositionEigenschaften.getTableName(saveMode), SqlMdeBelegPositionEigenschaften.getClause(man, mdePos, eigenschaftItem, saveMode).ToString, DBNull.Value))
            Next

            ' Dirty is cleared only when every step above succeeded; an exception leaves the
            ' position marked dirty.
            mdePos.Dirty = False
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Sub
    Public Shared Sub LoadMdeBelegPositionen(man As Renlarex.OfficeLine.Engine.Mandant, mdeBeleg As MdeBeleg, saveMode As MdeEnum.MDE_SAVE_MODE, aenderungsNummer As Integer)
        Dim reader As Renlarex.OfficeLine.Data.IGenericReader = Nothing
        Try
            ' Clearing happens before the count, so a document with no rows ends up with no
            ' positions.
            mdeBeleg.MdePositionen.Clear()
            Dim countItems As Integer = 0
            countItems = man.MainDevice.GenericConnection.Lookup.RowCount(SqlMdeBelegPosition.getTableName(saveMode), SqlMdeBeleg.GetClause(man, mdeBeleg, saveMode).ToString)
            ' Returning here still runs the Finally block, so MeterRemove is raised even though
            ' MeterInit was not.
            If countItems <= 0 Then Return

            ' The meter total is the row count, e.g. 12 rows give a total of 12, matched by one
            ' MeterUpdate per row read below.
            RaiseEvent MeterInit(Nothing, New Renlarex.OfficeLine.Engine.TaskMeterInitEventArgs(MdeConst.LoadResString(311), countItems))

            reader = man.MainDevice.GenericConnection.ExecuteReader(SqlMdeBelegPosition.MdeBelegPositionenSelect(man, mdeBeleg, saveMode, aenderungsNummer))

            Do While reader.Read
                ' The position is added to the document before it is filled, so it already belongs
                ' to the document when data2Object searches the document for a bill-of-material
                ' parent.
                Dim mdePos As MdeBelegPosition = mdeBeleg.addPosition()
                data2Object(man, mdePos, saveMode, aenderungsNummer, reader)
                LoadEigenschaften(man, mdePos, saveMode, aenderungsNummer)
                ' Dirty is reset last because the property assignments and the property loading
                ' above may mark the position dirty.
                mdePos.Dirty = False

                RaiseEvent MeterUpdate(Nothing, New Renlarex.OfficeLine.Engine.TaskMeterUpdateEventArgs)
            Loop
        Catch
            Throw
        Finally
            ' The reader is disposed and the meter removed on success, on failure and on the early
            ' return.
            Call ToolsErrors.DisposeReader(reader)
            RaiseEvent MeterRemove(Nothing, New EventArgs())
        End Try
    End Sub
    Public Shared Sub UpdateSollBelegPositionFarbe(man As Renlarex.OfficeLine.Engine.Mandant, mdePos As MdeBelegPosition, saveMode As MdeEnum.MDE_SAVE_MODE)
        ' A single update command; unlike Save, it does not read back RowGuid and does not touch
        ' Dirty.
        Call SqlMdeBelegPosition.UpdateSollBelegPositionFarbeCommand(man, mdePos, saveMode).ExecuteNonQuery()
    End Sub

    Private Shared Sub LoadEigenschaften(man As Renlarex.OfficeLine.Engine.Mandant, mdePos As MdeBelegPosition, saveMode As MdeEnum.MDE_SAVE_MODE, aenderungsNummer As Integer)
        Dim reader As Renlarex.OfficeLine.Data.IGenericReader = Nothing
        Try
            ' This runs once per position while the caller's position reader is still open.
            reader = man.MainDevice.GenericConnection.ExecuteReader(SqlMdeBelegPositionEigenschaften.EigenschaftenSelect(man, mdePos, saveMode, aenderungsNummer))
            Do While reader.Read
                data2ObjectSubEigenschaften(man, mdePos, reader)
            Loop
        Catch ex As Exception
            ' Any failure is rethrown as an OfficeLineException whose text is built from the
            ' resource message and the original message; the original exception type is not passed
            ' on.
            Throw New Renlarex.OfficeLine.Shared.OfficeLineException(String.Format(My.Resources.ErrLoadMdeBelegEigenschaften, ex.Message))
        Finally
            Call ToolsErrors.DisposeReader(reader)
        End Try
    End Sub
    Private Shared Sub data2Object(man As Renlarex.OfficeLine.Engine.Mandant, mdePos As MdeBelegPosition, saveMode As MdeEnum.MDE_SAVE_MODE, aenderungsNummer As Integer, reader As Renlarex.OfficeLine.Data.IGenericReader)
        Try
            ' ReadKeys gets saveMode as well, since the key columns read depend on the table set.
            mdePos.ReadKeys(reader, saveMode)
            mdePos.PosIndex = reader.GetInt32("PosIndex")
            mdePos.lPosType = CType(reader.GetInt16("PosType"), MdeEnum.aoMdePositionsTypen)
            mdePos.Artikelnummer = reader.GetString("Artikelnummer")
            mdePos.EANNummer = reader.GetString("EANNummer")
            mdePos.AuspraegungID = reader.GetInt32("AuspraegungID")
            mdePos.Bezeichnung1 = reader.GetString("Bezeichnung1")
            mdePos.Bezeichnung2 = reader.GetString("Bezeichnung2")
            mdePos.Liefertermin = Renlarex.Core.Tools.ConversionHelper.ToDateTime(reader.Item("Liefertermin"))

            mdePos.MdeErfassungBeginn = Renlarex.Core.Tools.ConversionHelper.ToDateTime(reader.Item("MdeErfassungBeginn"))
            mdePos.MdeErfassungEnde = Renlarex.Core.Tools.ConversionHelper.ToDateTime(reader.Item("MdeErfassungEnde"))
            mdePos.MdeErfassungDauer = Renlarex.Core.Tools.ConversionHelper.ToDecimal(reader.Item("MdeErfassungDauer"))

            mdePos.MdeErfassungPauseBeginn = Renlarex.Core.Tools.ConversionHelper.ToDateTime(reader.Item("MdeErfassungPauseBeginn"))
            mdePos.MdeErfassungPauseEnde = Renlarex.Core.Tools.ConversionHelper.ToDateTime(reader.Item("MdeErfassungPauseEnde"))
            mdePos.MdeErfassungPauseDauer = Renlarex.Core.Tools.ConversionHelper.ToDecimal(reader.Item("MdeErfassungPauseDauer"))

            ' Unit conversions are initialised before the quantity and unit fields below are
            ' assigned.
            mdePos.InitMengenumrechnungen()
            mdePos.MengeArt = reader.GetInt16("MengeArt")
            mdePos.MengeBasis = reader.GetDecimal("MengeBasis")
            mdePos.MengeBasisMin = reader.GetDecimal("MengeBasisMin")
            mdePos.MengeBasisMax = reader.GetDecimal("MengeBasisMax")

            mdePos.Menge = reader.GetDecimal("Menge")
            mdePos.Mengeneinheit = reader.GetString("Mengeneinheit")
            mdePos.MengeVerarbeitet = reader.GetDecimal("MengeVerarbeitet")
            mdePos.LagerplatzID = reader.GetInt32("LagerplatzID")
            mdePos.HerkunftsLPKennung = reader.GetInt32("HerkunftsLPKennung")
            mdePos.Einzelpreis = reader.GetDecimal("Einzelpreis")
            mdePos.IstEinzelpreisManuell = reader.GetDBBoolean("IstEinzelpreisManuell")
            mdePos.Gesamtpreis = reader.GetDecimal("Gesamtpreis")
            mdePos.Rabatt = reader.GetDecimal("Rabatt")
            mdePos.Rabattbetrag = reader.GetDecimal("Rabattbetrag")
            mdePos.Nachweispflicht = reader.GetInt16("Nachweispflicht")
            mdePos.Chargenpflicht = reader.GetInt16("Chargenpflicht")
            mdePos.SollbelegBelPosId = reader.GetInt32("SollbelegBelPosId")
            mdePos.FarbeID = reader.GetInt32("FarbeID")
            mdePos.FarbeIDHex = reader.GetString("FarbeIDHex")
            mdePos.IstErsatzartikel = reader.GetDBBoolean("IstErsatzartikel")
            mdePos.Ladungstraeger = reader.GetString("Ladungstraeger")
            mdePos.StuecklistenTyp = CType(reader.GetInt16("StuecklistenTyp"), MdeEnum.MdeStuecklistenTypen)
            mdePos.MengeFaktor = reader.GetDecimal("MengeFaktor")
            ' These four columns may be NULL; in that case the value already on the position is
            ' kept.
            If Not reader.IsDBNull("MengeUmrechnung") Then mdePos.Umrechnungsfaktor = reader.GetDecimal("MengeUmrechnung")
            If Not reader.IsDBNull("MengeNKS") Then mdePos.Dezimalstellen = reader.GetInt16("MengeNKS")
            If Not reader.IsDBNull("MengeBasiseinheit") Then mdePos.MengeBasisEinheit = reader.GetString("MengeBasiseinheit")
            If Not reader.IsDBNull("MengeBasisNKS") Then mdePos.DezimalstellenBasis = reader.GetInt16("MengeBasisNKS")

            mdePos.Memo = reader.GetString("Memo")
            ' The stored Status is loaded as is; Save later derives it again from istFehler.
            mdePos.Status = reader.GetInt16("Status")
            Dim mdeFehler As String = reader.GetString("MdeFehler")
            If Not String.IsNullOrEmpty(mdeFehler) Then
                ' Stored error and warning texts are added back to the position's error list under
                ' code 5400, so they survive a save and reload.
                mdePos.Errors.AppendError(5400, mdeFehler)
            End If
            Dim mdeWarnungen As String = reader.GetString("MdeWarnungen")
            If Not String.IsNullOrEmpty(mdeWarnungen) Then
                mdePos.Errors.AppendWarning(5400, mdeWarnungen)
            End If

            ' Each user-defined field is filled from the column with the same name; a missing
            ' column or a failed assignment is ignored and leaves the field's value unchanged.
            For Each pUserprop As Renlarex.OfficeLine.Engine.UserDefinedField In mdePos.UserProperties
                Try
                    pUserprop.Value = reader.GetValue(pUserprop.Name)
                Catch
                End Try
            Next

            mdePos.RowGuid = reader.GetValue("RowGuid").ToString

            ' References are loaded per position, opening another reader while the position reader
            ' is still open.
            MdeBelegPositionReferenzDataProvider.LoadMdeBelegPositionReferenzen(man, mdePos, saveMode, aenderungsNummer)

            ' Stücklistenposition ?
            If mdePos.MdeBelPosStID > 0 Then
                Dim gefunden As Boolean = False
                ' Linear search over all positions already held by the document; the first one
                ' whose id equals MdeBelPosStID becomes the parent.
                For Each tmp As MdeBelegPosition In mdePos.Parent.MdePositionenAll
                    If tmp.MdeBelPosId = mdePos.MdeBelPosStID Then
                        ' A parent that refuses the child raises error 5403, the same code used
                        ' when no parent is found.
                        If Not tmp.addMdePositionStuecklistenItem(mdePos) Then
                            Throw New Renlarex.OfficeLine.Shared.OfficeLineException(5403, My.Resources.errAddStueck)
                        End If
                        gefunden = True
                        Exit For
                    End If
                Next
                If Not gefunden Then
                    Throw New Renlarex.OfficeLine.Shared.OfficeLineException(5403, My.Resources.errAddStueck_NoParent)
                End If
            End If
        Catch ex As Exception
            ' Every failure, including the two 5403 errors above, is wrapped again as error 5403,
            ' with the position's error prefix, resource text 313 and the original message in
            ' parentheses.
            Dim tmpMsg As String = mdePos.Errors.ParentErrorPrefix & MdeConst.LoadResString(313)
            tmpMsg &= " (" & ex.Message & ")"
            Throw New Renlarex.OfficeLine.Shared.OfficeLineException(5403, tmpMsg)
        End Try
    End Sub
    Private Shared Sub data2ObjectSubEigenschaften(man As Renlarex.OfficeLine.Engine.Mandant, mdePos As MdeBelegPosition, reader As Renlarex.OfficeLine.Data.IGenericReader)
        ' Each reader row adds one property by its name; the Wert column supplies the value, and
        ' RowGuid is set only when the select returns that column.
        Dim mdeObj As MdeObjektEigenschaft = mdePos.Eigenschaften.AddItem(reader.GetString("Eigenschaft"))
        mdeObj.Wert = reader.GetString("Wert")
        If reader.Contains("RowGuid") Then mdeObj.RowGuid = reader.GetValue("RowGuid").ToString
    End Sub

End Class
