' Loads and saves the pallet references of one position reference, together with the colli entries
' each pallet owns. Loading clears the pallet list and reads the matching rows. A row whose
' Versandeinheit and Belegjahr match a pallet already in the list is merged into it by adding its
' quantities. Every other row creates a new pallet, is mapped through data2Object and gets its
' collis from the colli provider. Saving assigns an ID when needed, writes the pallet, then each
' colli, and reads the RowGuid back.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.Utilities
Imports belnetor.OfficeLine.Integration

''' <summary>
''' Data-Provider für die mde-Repräsentation einer Palettenreferenz
''' </summary>
Public Class MdeBelegPositionReferenzPalDataProvider
    Public Shared Sub LoadMdeBelPosRefPaletten(ByVal man As Mandant, ByVal mdePosRef As MdePositionReferenz, ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal aenderungsNummer As Integer)

        Dim reader As IGenericReader = Nothing

        Try
            'Liste eventuell vorhandener Elemente löschen
            For i As Integer = mdePosRef.MdePosRefPaletten.Count - 1 To 0 Step -1
                ' Removing from the end keeps the indices of the remaining pallets valid, so the
                ' list is fully emptied.
                mdePosRef.MdePosRefPaletten.RemoveAt(i)
            Next i

            Dim rowCount As Integer = 0
            ' A zero count skips the select, so the reference keeps an empty pallet list.
            rowCount = CType(man.MainDevice, GenericDevice).GenericConnection.Lookup.RowCount(SqlMdeBelegPositionReferenzPal.getTableName(saveMode), SqlMdeBelegPositionReferenz.getClauseMdePosRefPaletten(man, mdePosRef, saveMode).ToString)

            If rowCount > 0 Then
                reader = CType(man.MainDevice, GenericDevice).GenericConnection.ExecuteReader(SqlMdeBelegPositionReferenzPal.MdeBelPosRefPalettenSelect(man, mdePosRef, saveMode, aenderungsNummer))
                While reader.Read

                    Dim posRefPal As MdePositionRefPal = Nothing

                    'Es dürfen keine gleichen Paletten (aus verschiedenen "Eigenhändler-Filialen" !!!) als VE-Referenzen angelegt werden.
                    Dim veKey As String = String.Format("{0}:{1}", ConversionHelper.ToString(reader.GetInt64("Versandeinheit")), reader.GetInt16("Belegjahr"))
                    ' The key is Versandeinheit and Belegjahr joined by a colon, so rows with the
                    ' same unit in the same year fall onto one pallet entry.
                    If mdePosRef.MdePosRefPaletten.Contains(veKey) Then
                        posRefPal = mdePosRef.MdePosRefPaletten(veKey)
                        ' A merged row only adds Menge and MengeBasis; its other columns are
                        ' ignored and no colli load runs for it. Example: two rows of Menge 10 and
                        ' 15 under one key give one pallet with Menge 25.
                        posRefPal.Menge += reader.GetDecimal("Menge")
                        posRefPal.MengeBasis += reader.GetDecimal("MengeBasis")
                    Else
                        'Positionsreferenzcharge anlegen
                        posRefPal = mdePosRef.AddMdePositionPalette(ConversionHelper.ToString(reader.GetInt64("Versandeinheit")), reader.GetInt16("Belegjahr"))
                        ' A Nothing result aborts the load with error 5403. Its text is the prefix
                        ' plus errAddPalette, with the unit wording replaced and the row's
                        ' Versandeinheit formatted in.
                        If posRefPal Is Nothing Then
                            Dim err As String = mdePosRef.Errors.ParentErrorPrefix & MdeBasicFunctions.MdeReplaceBezVersandeinheit(man, My.Resources.errAddPalette)
                            err = String.Format(err, ConversionHelper.ToString(reader.GetInt64("Versandeinheit")))
                            Throw New OfficeLineException(5403, err)
                        End If

                        data2Object(man, posRefPal, saveMode, reader)


                        'Palettencollis
                        MdeBelegPositionReferenzPalColliDataProvider.LoadMdeBelPosRefPalCollis(man, posRefPal, saveMode, aenderungsNummer)

                        ' Only newly created pallets are reset here; a pallet that later absorbs a
                        ' duplicate row is not reset again.
                        posRefPal.Dirty = False
                        posRefPal = Nothing
                    End If
                End While
            End If
        Catch ex As Exception
            Throw
        Finally
            ToolsErrors.DisposeReader(reader)
        End Try
    End Sub

    ''' <summary>
    ''' The ID comes from GetBelnetorTan only when MdeBelPosPalID is zero or negative. The collis
    ''' are saved after the pallet row, each through the colli provider, which fills in its own ID
    ''' and RowGuid.
    ''' </summary>
    Public Shared Sub Save(ByVal man As Mandant, ByVal mdePosRefPal As MdePositionRefPal, ByVal saveMode As MdeEnum.MDE_SAVE_MODE)
        Try
            'TAN vergeben
            If mdePosRefPal.MdeBelPosPalID <= 0 Then mdePosRefPal.MdeBelPosPalID = BasicFunctions.GetBelnetorTan(man, "abaMdeBelegePositionenReferenzPal", 1)

            'sichern
            SqlMdeBelegPositionReferenzPal.SaveCommand(man, mdePosRefPal, saveMode).ExecuteNonQuery()

            'Palettencollis
            For i As Integer = 0 To mdePosRefPal.MdePosRefPalCollis.Count - 1
                Dim mdePosRefPalColli As MdePositionRefPalColli = mdePosRefPal.MdePosRefPalCollis(i)
                MdeBelegPositionReferenzPalColliDataProvider.Save(man, mdePosRefPalColli, saveMode)
            Next i

            'RowGuid holen
            mdePosRefPal.RowGuid = ConversionHelper.ToString(CType(man.MainDevice, GenericDevice).GenericConnection.Lookup.GetValue("RowGuid", SqlMdeBelegPositionReferenzPal.getTableName(saveMode), SqlMdeBelegPositionReferenzPal.getClause(man, mdePosRefPal, saveMode).ToString, DBNull.Value))

            ' Reached only after the pallet row, every colli and the RowGuid lookup succeeded.
            mdePosRefPal.Dirty = False
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Sub

    Private Shared Sub data2Object(ByVal man As Mandant, ByVal mdeposRefPal As MdePositionRefPal, ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal reader As IGenericReader)
        Try
            'Schlüsselinfos lesen
            mdeposRefPal.ReadKeys(reader, saveMode)


            'Daten lesen
            Dim versandeinheit As Long
            versandeinheit = 0
            ' Versandeinheit is kept only as a positive number in text form. Example: 4711 becomes
            ' "4711", while 0 or a negative value becomes an empty string.
            If Long.TryParse(ConversionHelper.ToString(reader.GetInt64("Versandeinheit")), versandeinheit) And versandeinheit > 0 Then mdeposRefPal.Versandeinheit = versandeinheit.ToString Else mdeposRefPal.Versandeinheit = String.Empty
            mdeposRefPal.Belegjahr = reader.GetInt16("Belegjahr")
            mdeposRefPal.StID = reader.GetInt32("StID")
            mdeposRefPal.ReferenzStID = reader.GetInt32("ReferenzStID")
            mdeposRefPal.Menge = reader.GetDecimal("Menge")
            mdeposRefPal.MengeBasis = reader.GetDecimal("MengeBasis")
            mdeposRefPal.Bruttogewicht = reader.GetDecimal("Bruttogewicht")
            mdeposRefPal.Nettogewicht = reader.GetDecimal("Nettogewicht")
            mdeposRefPal.Taragewicht = reader.GetDecimal("Taragewicht")
            mdeposRefPal.Laenge = reader.GetDecimal("Laenge")
            mdeposRefPal.Breite = reader.GetDecimal("Breite")
            mdeposRefPal.Hoehe = reader.GetDecimal("Hoehe")
            mdeposRefPal.AnzahlLagen = reader.GetInt32("AnzahlLagen")
            mdeposRefPal.AnzahlIEKartonProLage = reader.GetInt32("AnzahlIEKartonProLage")

            Dim fehler As String = reader.GetString("MdeFehler")
            Dim warnung As String = reader.GetString("MdeWarnungen")

            ' Stored error and warning texts return as entries under code 5400; Nothing or empty
            ' texts add none.
            If Not String.IsNullOrEmpty(fehler) Then mdeposRefPal.Errors.AppendError(5400, fehler)
            If Not String.IsNullOrEmpty(warnung) Then mdeposRefPal.Errors.AppendWarning(5400, warnung)

            Try
                ' If reading GescanntMitVersandeinheit throws, the value falls back to an empty
                ' string instead of aborting the load.
                mdeposRefPal.GescanntMitVersandeinheit = ConversionHelper.ToString(reader.Item("GescanntMitVersandeinheit"))
            Catch ex As Exception
                mdeposRefPal.GescanntMitVersandeinheit = ""
            End Try
            mdeposRefPal.GescanntMitBelegJahr = reader.GetInt16("GescanntMitBelegJahr")

            'RowGuid
            mdeposRefPal.RowGuid = reader.GetValue("RowGuid").ToString()

            'User defined fields
            For Each uf As UserDefinedField In mdeposRefPal.UserProperties
                Try
                    ' Each user-defined field reads the column of its own name. A field whose read
                    ' throws keeps its previous value, and loading continues with the next field.
                    uf.Value = reader.GetValue(uf.Name)
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception
            Throw
        End Try

    End Sub
End Class
