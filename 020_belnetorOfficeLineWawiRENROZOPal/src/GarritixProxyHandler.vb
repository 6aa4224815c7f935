' Copies pallet and load-carrier data between document objects and the key/value DataContainer
' structures of the document proxy, in both directions. BelegToContainer serialises the document's
' load carriers as JSON into one child set per causer, and ContainerToBeleg rebuilds them from
' those children. BelegPositionToContainerPosition and ContainerPositionToBelegPosition do the
' same for a position's pallet-position references, adding two flag fields and an info text. Each
' pair depends on the same child names, field names and "JsonText" key, so both sides of a pair
' must change together.
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten
Imports Newtonsoft.Json
Imports Renlarex.Core.Data
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Shared.Customizing
Imports Renlarex.OfficeLine.Wawi.BelegProxyEngine

''' <summary>
''' Shared entry points that each take a proxy context and return True on success; when an exception
''' is caught it is logged and the function ends without a Return, so the Boolean result is False.
''' </summary>
Public Class GarritixProxyHandler

  Private Const DataContainerChildBelnetorBelegPaletten As String = "BelnetorBelegPaletten"
  Private Const DataContainerChildBelnetorPositionPaletten As String = "BelnetorPositionPaletten"
  Private Const DataContainerChildBelnetorPositionPalettenOld As String = "BelnetorPositionPalettenOld"
  Private Const DataContainerChildBelnetorPositionPalettenDataBaseState As String = "BelnetorPositionPalettenDataBaseState"
  ''' <summary>
  ''' Child set holding one JSON-serialised PalettePosReference per DataContainer for a document
  ''' position.
  ''' </summary>
  Private Const DataContainerChildBelnetorPalettePosReferenceCollection As String = "BelnetorPalettePosReferenceCollection"
  ''' <summary>
  ''' Position field carrying the collection's IstManuell flag, written as a Boolean and read back
  ''' into a Short property of -1 or 0.
  ''' </summary>
  Private Const FieldNamePalettePosReferencenManuell As String = "BelnetorPalettePosReferencenManuell"
  ''' <summary>
  ''' Position field that is True when the position has no references; the reverse direction uses it
  ''' to decide whether to rebuild the collection at all.
  ''' </summary>
  Private Const FieldNamePalettePosReferencenLeer As String = "BelnetorPalettePosReferencenLeer"
  Private Const FieldNamePalettenInfoText As String = "BelnetorPalettenInfoText"
  ''' <summary>
  ''' One child set per load-carrier causer (automatic, supplier, reverse), written and read in that
  ''' order by the loop index 1 to 3.
  ''' </summary>
  Private Const DataContainerChildBelnetorBelegLadungstraegerAuto As String = "BelnetorBelegLadungstraegerAuto"
  Private Const DataContainerChildBelnetorBelegLadungstraegerLief As String = "BelnetorBelegLadungstraegerLief"
  Private Const DataContainerChildBelnetorBelegLadungstraegerRueck As String = "BelnetorBelegLadungstraegerRueck"
  Private Const DataContainerForLadungstraeger As Boolean = True
  Private Const DataContainerForPalettenReferenzen As Boolean = True
  Private Const LogPaletten As Boolean = True
  Private Const LogLadungstraeger As Boolean = True


#Region "Übergabe an Proxy-Belege (nur für NeuAnlage)"

  ''' <summary>
  ''' Doc-API: Belegdatensatz => GarritixContextBelegProxyBelegToContainer
  ''' </summary>
  ''' <param name="context"></param>
  ''' <returns></returns>
  Friend Shared Function BelegToContainer(context As IGarritixContext) As Boolean
    Try
      Const IsEnterprise = True
      TraceLog.Logger.Information("BelegToContainer - Paletten, Ladungsträger")

      ' The context must be a GarritixContextBelegProxyBelegToContainer; otherwise contextCasted
      ' is Nothing, the next line throws, and the catch logs it.
      Dim contextCasted = TryCast(context, GarritixContextBelegProxyBelegToContainer)
      Dim beleg = contextCasted.Beleg
      Dim mandant = contextCasted.Mandant
      ' Without a property bag there is nothing to export, so no child sets are written and the
      ' reverse direction leaves the document's load carriers untouched.
      If beleg.GarritixProperties Is Nothing Then Return True

      Const StorageType = True
      If beleg.GarritixProperties.ExistParameter("abaLadungstraegerCon") Then
        Dim ladungstraegerCon = CType(beleg.GarritixProperties.ObjectValues("abaLadungstraegerCon"), LadungstraegerContainer)
        ' Index 1 to 3 selects the causer here and, in the Select below, the child name, so each
        ' causer's carriers land in their own child.
        For i = 1 To 3
          Dim ladungstraegerCol As LadungstraegerCollection = Nothing
          ' A fresh set per causer; an empty collection still yields an empty child, which lets
          ' ContainerToBeleg see the key and clear that causer's collection.
          Dim dataContainerSet As New DataContainerSet
          Select Case i
            Case 1
              ladungstraegerCol = ladungstraegerCon.GetLadungstraegerCol(mandant, PalettenEnum.AbfLadungstraegerVerursacher.Automatisch)
            Case 2
              ladungstraegerCol = ladungstraegerCon.GetLadungstraegerCol(mandant, PalettenEnum.AbfLadungstraegerVerursacher.Lieferant)
            Case 3
              ladungstraegerCol = ladungstraegerCon.GetLadungstraegerCol(mandant, PalettenEnum.AbfLadungstraegerVerursacher.Rueckwaerts)
          End Select

          Using enm = ladungstraegerCol.GetEnumerator
            While enm.MoveNext
              Dim lt = DirectCast(enm.Current, Ladungstraeger)

              ' The clone from ToCloneForDataContainer is serialised, not the live Ladungstraeger
              ' held by the document.
              Dim ltCopy = lt.ToCloneForDataContainer

              Dim datac As New DataContainer()
              datac.Fill("JsonText", JsonConvert.SerializeObject(ltCopy))
              dataContainerSet.Add(datac)

              Dim logged = True
              TraceLog.Logger.Information($"DataContainer für Ladungsträger {ltCopy.ToString} hinzugefügt")

            End While
          End Using


          Select Case i
            Case 1
              contextCasted.DataContainer.SetChild(dataContainerSet, DataContainerChildBelnetorBelegLadungstraegerAuto)
            Case 2
              contextCasted.DataContainer.SetChild(dataContainerSet, DataContainerChildBelnetorBelegLadungstraegerLief)
            Case 3
              contextCasted.DataContainer.SetChild(dataContainerSet, DataContainerChildBelnetorBelegLadungstraegerRueck)
          End Select
        Next
      End If

      Return True

    Catch ex As Exception
      TraceLog.LogException(ex)
    End Try

  End Function

  ''' <summary>
  ''' Doc-API: GarritixContextBelegProxyContainerToBeleg => Belegdatensatz
  ''' </summary>
  ''' <param name="context"></param>
  ''' <returns></returns>
  Friend Shared Function ContainerToBeleg(context As IGarritixContext) As Boolean
    Try
      Const IsEnterprise = True
      TraceLog.Logger.Information("ContainerToBeleg - Paletten, Ladungsträger")

      ' Same cast rule as BelegToContainer; a wrong context type ends in the catch and returns
      ' False.
      Dim contextCasted = TryCast(context, GarritixContextBelegProxyContainerToBeleg)
      Dim beleg = contextCasted.Beleg
      Dim mandant = contextCasted.Mandant
      ' A missing bag is created so the reset and load below have somewhere to store the
      ' container.
      If beleg.GarritixProperties Is Nothing Then beleg.GarritixProperties = New Renlarex.OfficeLine.Shared.ParameterBag

      '#108919 - Konfiguration #107204 kann ausgestellt sein, aber im DC-Ladungsträger-Child stehen noch die
      '          serialisierten Ladungsträger, daher das Löschen im DataContainerChildBelnetorBelegLadungstraeger
      '          auch losgelöst vom Konfigurationsschalter
      Const StorageType = True
      ' Only when at least one of the three causer children is present is the document's
      ' load-carrier data replaced; with none present the existing carriers stay as they are.
      If contextCasted.DataContainer.ChildEntries.Any(Function(c) c.Key = DataContainerChildBelnetorBelegLadungstraegerAuto) OrElse
         contextCasted.DataContainer.ChildEntries.Any(Function(c) c.Key = DataContainerChildBelnetorBelegLadungstraegerLief) OrElse
         contextCasted.DataContainer.ChildEntries.Any(Function(c) c.Key = DataContainerChildBelnetorBelegLadungstraegerRueck) Then

        'Clear
        BasicFunctions.ResetLadungstraegerContainer(beleg)
        ' Fetched after the reset so the collections below belong to the freshly reset container.
        Dim ladungstraegerCon = BasicFunctions.GetLadungstraegerContainer(beleg)


        'Load
        For i = 1 To 3
          Dim childName As String = Nothing
          Dim ladungstraegerCol As LadungstraegerCollection = Nothing
          Select Case i
            Case 1
              childName = DataContainerChildBelnetorBelegLadungstraegerAuto
              ladungstraegerCol = ladungstraegerCon.GetLadungstraegerCol(mandant, PalettenEnum.AbfLadungstraegerVerursacher.Automatisch)
            Case 2
              childName = DataContainerChildBelnetorBelegLadungstraegerLief
              ladungstraegerCol = ladungstraegerCon.GetLadungstraegerCol(mandant, PalettenEnum.AbfLadungstraegerVerursacher.Lieferant)
            Case 3
              childName = DataContainerChildBelnetorBelegLadungstraegerRueck
              ladungstraegerCol = ladungstraegerCon.GetLadungstraegerCol(mandant, PalettenEnum.AbfLadungstraegerVerursacher.Rueckwaerts)
          End Select

          '=> Collection leeren, dann neu laden
          If ladungstraegerCol.Any Then ladungstraegerCol.Clear()
          ' A causer whose child is absent keeps the collection that was just cleared, so it ends
          ' up empty.
          If contextCasted.DataContainer.ChildEntries.Any(Function(c) c.Key = childName) Then
            Dim datac As DataContainerSet = contextCasted.DataContainer.GetChild(childName)
            For Each c As DataContainer In datac
              ' Reads the "JsonText" value that BelegToContainer wrote; InitUserfields runs before
              ' the carrier is added to the collection.
              Dim lt = JsonConvert.DeserializeObject(Of Ladungstraeger)(ConversionHelper.ToString(c("JsonText")))
              lt.InitUserfields(mandant)
              ' Only the types Ladungstraeger and Lagentrenner are added, through their matching
              ' Add methods; any other Typ is logged as added but is not stored.
              If lt.Typ = PalettenEnum.Ladungstraegertyp.Ladungstraeger Then
                ladungstraegerCol.AddLadungstraeger(mandant, lt)
              ElseIf lt.Typ = PalettenEnum.Ladungstraegertyp.Lagentrenner Then
                ladungstraegerCol.AddLagentrenner(mandant, lt)
              End If

              Dim logged = True
              TraceLog.Logger.Information($"Ladungsträger {lt.ToString} aus DataContainer hinzugefügt")
            Next
          End If

        Next
      End If

      Return True

    Catch ex As Exception
      TraceLog.LogException(ex)
    End Try

  End Function

#End Region

#Region "Übergabe an Proxy-Belegpositionen"

  ''' <summary>
  ''' Doc-API: Belegpositionsdatensatz => GarritixContextBelegPositionProxyBelegPositionToContainerPosition
  ''' </summary>
  ''' <param name="context"></param>
  ''' <returns></returns>
  Friend Shared Function BelegPositionToContainerPosition(context As IGarritixContext) As Boolean
    Try
      Const IsPos = True
      TraceLog.Logger.Information("BelegPositionToContainerPosition - Paletten")

      Dim contextCasted = TryCast(context, GarritixContextBelegPositionProxyBelegPositionToContainerPosition)
      Dim pos = contextCasted.Position
      ' Default info text, kept when the position has no reference parameter.
      Dim infotext = "Anzahl VE: 0"
      ' No property bag means no flags, no child and no info text are written for this position.
      If pos.GARRITIXProperties Is Nothing Then Return True

      '#18047 - PalettePosReferencen
      If pos.GARRITIXProperties.ExistParameter("belnetorPalettePositionReferencen") Then
        ' A value of another type casts to Nothing and is handled as an empty collection.
        Dim references = TryCast(pos.GARRITIXProperties.ObjectValues("belnetorPalettePositionReferencen"), PalettePosReferenceCollection)
        If references Is Nothing Then
          references = New PalettePosReferenceCollection
        End If
        Dim dataContainerPalettePosReferenceCollection As New DataContainerSet

        For Each reference As PalettePosReference In references
          Dim datac As New DataContainer
          ' The reference's JSON is written before its Bag is defaulted; the Bag is then needed
          ' only for ClientInfosToContainer, which copies client information into the same
          ' DataContainer next to JsonText.
          datac.Fill("JsonText", JsonConvert.SerializeObject(reference))
          If reference.Bag Is Nothing Then
            reference.Bag = New Renlarex.OfficeLine.Shared.ParameterBag
          End If
          Belnetor.Sage100.RealTimeData.Helper.DataContainerHelper.ClientInfosToContainer(reference.Bag, datac)
          ' Round-trip check of the JSON just written; a failure is only logged and the container
          ' is still added.
          Dim veChild = JsonConvert.DeserializeObject(Of PalettePosReference)(ConversionHelper.ToString(datac("JsonText")))
          If veChild Is Nothing Then
            TraceLog.Logger.Error($"VE aus DataContainer serialisieren fehlgeschlagen! (Paletten-Referenzen)")
          End If
          dataContainerPalettePosReferenceCollection.Add(datac)

          Dim logged = True
          TraceLog.Logger.Information($"DataContainer für VE {reference.Versandeinheit} ({reference.ReservedLagerPos?.MengeBasis}) hinzugefügt (Paletten-Referenzen)")
        Next
        ' Example: three manual references give Manuell True, Leer False and "Anzahl VE: 3"; an
        ' empty collection gives Leer True and "Anzahl VE: 0".
        contextCasted.DataContainerPosition.Fill(FieldNamePalettePosReferencenManuell, references.IstManuell)
        contextCasted.DataContainerPosition.Fill(FieldNamePalettePosReferencenLeer, Not references.Any)
        contextCasted.DataContainerPosition.SetChild(dataContainerPalettePosReferenceCollection, DataContainerChildBelnetorPalettePosReferenceCollection)
        infotext = $"Anzahl VE: {references.Count}"
      Else
        ' Without the parameter, the same shape as an empty collection is written, so the reverse
        ' direction finds the child and resets the position to empty.
        contextCasted.DataContainerPosition.Fill(FieldNamePalettePosReferencenManuell, False)
        contextCasted.DataContainerPosition.Fill(FieldNamePalettePosReferencenLeer, True)
        contextCasted.DataContainerPosition.SetChild(New DataContainerSet, DataContainerChildBelnetorPalettePosReferenceCollection)
      End If

      contextCasted.DataContainerPosition.Fill(FieldNamePalettenInfoText, infotext)

      Return True


    Catch ex As Exception
      TraceLog.LogException(ex)
    End Try

  End Function

  ''' <summary>
  ''' Doc-API: GarritixContextBelegPositionProxyContainerPositionToBelegPosition => Belegpositionsdatensatz
  ''' </summary>
  ''' <param name="context"></param>
  ''' <returns></returns>
  Friend Shared Function ContainerPositionToBelegPosition(context As IGarritixContext) As Boolean
    Try
      Const IsPos = True
      TraceLog.Logger.Information("ContainerPositionToBelegPosition - Paletten")

      Dim contextCasted = TryCast(context, GarritixContextBelegPositionProxyContainerPositionToBelegPosition)
      Dim pos = contextCasted.Position
      Dim mandant = contextCasted.Mandant
      If pos.GARRITIXProperties Is Nothing Then pos.GARRITIXProperties = New Renlarex.OfficeLine.Shared.ParameterBag

      '#18047 - PalettePosReferencen
      Dim isLeer As Boolean = False
      ' If the field is missing, isLeer stays False and the collection is rebuilt from whatever
      ' child entries exist.
      If Not contextCasted.DataContainerPosition.TryGetValue(FieldNamePalettePosReferencenLeer, isLeer) Then
        TraceLog.Logger.Error($"Kennzeichen 'IstLeer' aus DataContainer deserialisieren fehlgeschlagen! (Paletten-Referenzen)")
      End If

      Dim istManuell As Boolean = False
      If Not contextCasted.DataContainerPosition.TryGetValue(FieldNamePalettePosReferencenManuell, istManuell) Then
        TraceLog.Logger.Error($"Kennzeichen 'IstManuell' aus DataContainer deserialisieren fehlgeschlagen! (Paletten-Referenzen)")
      End If

      Const Pkey = "belnetorPalettePositionReferencen"
      If contextCasted.DataContainerPosition.ChildEntries.Any(Function(c) c.Key = DataContainerChildBelnetorPalettePosReferenceCollection) Then
        Dim references As PalettePosReferenceCollection = Nothing
        ' For an empty position the stored collection is replaced and references stays Nothing, so
        ' later entries cannot be added.
        If isLeer Then
          pos.GARRITIXProperties.ObjectValues(Pkey) = New PalettePosReferenceCollection()
        Else
          ' An existing collection is cleared in place and refilled, and its own IstManuell is
          ' kept rather than taken from the container.
          If pos.GARRITIXProperties.ExistParameter(Pkey) Then
            references = CType(pos.GARRITIXProperties.ObjectValues(Pkey), PalettePosReferenceCollection)
            references.Clear()
          Else
            ' A new collection is stored at once and then gets IstManuell from the container,
            ' staying False if the field is missing.
            references = New PalettePosReferenceCollection With {
              .IstManuell = False
            }
            pos.GARRITIXProperties.ObjectValues(Pkey) = references
            If Not contextCasted.DataContainerPosition.TryGetValue(FieldNamePalettePosReferencenManuell, references.IstManuell) Then
              TraceLog.Logger.Error($"Kennzeichen 'IstManuell' aus DataContainer deserialisieren fehlgeschlagen! (Paletten-Referenzen)")
            End If
          End If
        End If

        Dim datacSet As DataContainerSet = contextCasted.DataContainerPosition.GetChild(DataContainerChildBelnetorPalettePosReferenceCollection)
        For Each datac As DataContainer In datacSet
          ' Entries arriving while isLeer is set or without a target collection contradict the
          ' flags; this is logged, and a debug build also stops at the assertion.
          If isLeer OrElse references Is Nothing Then
            TraceLog.Logger.Error($"VE-Referenzen aus DataContainer ist leer. (Paletten-Referenzen)")
            Debug.Assert(False, "VE-Referenzen aus DataContainer ist leer. (Paletten-Referenzen)")
          End If
          Dim veChild = JsonConvert.DeserializeObject(Of PalettePosReference)(ConversionHelper.ToString(datac("JsonText")))
          If veChild Is Nothing Then
            TraceLog.Logger.Error($"VE aus DataContainer deserialisieren fehlgeschlagen! (Paletten-Referenzen)")
          Else
            If veChild.Bag Is Nothing Then
              veChild.Bag = New Renlarex.OfficeLine.Shared.ParameterBag
            End If
            Belnetor.Sage100.RealTimeData.Helper.DataContainerHelper.ContainerToClientInfos(veChild.Bag, datac)
            ' Entries the container marks IsDeleted are skipped, so references removed on the
            ' client side are not restored.
            If Belnetor.Sage100.RealTimeData.Helper.HelperFunctions.GetDataServiceContextTagValue2(datac, "IsDeleted").GetValueOrDefault Then
              'Gelöschte Positionen aus dem Daten DataContainer suchen.
              TraceLog.Logger.Warning($"VE {veChild.Versandeinheit} ({veChild.ReservedLagerPos?.MengeBasis}) in DataContainer ist gelöscht. (Paletten-Referenzen)")
            ElseIf references.Any(Function(r) r.CollectionKey = veChild.CollectionKey) Then
              TraceLog.Logger.Error($"VE {veChild.Versandeinheit} aus DataContainer bereits vorhanden! (Paletten-Referenzen)")
            Else
              references.Add(veChild)
              Dim logged = True
              TraceLog.Logger.Information($"VE {veChild.Versandeinheit} ({veChild.ReservedLagerPos?.MengeBasis}) aus DataContainer hinzugefügt (Paletten-Referenzen)")
            End If
          End If
        Next

        ' In the isLeer case this replaces the empty collection from above with one that carries
        ' the container's IstManuell value.
        If references Is Nothing Then references = New PalettePosReferenceCollection With {.IstManuell = istManuell}
        pos.GARRITIXProperties.ObjectValues(Pkey) = references

        If references IsNot Nothing Then
          ' Booleans are stored in VB form: True becomes -1 and False becomes 0, so a manual
          ' collection gives -1.
          pos.GARRITIXProperties.ShortValues(FieldNamePalettePosReferencenManuell) = CType(If(references.IstManuell, -1, 0), Short)
        Else
          pos.GARRITIXProperties.ShortValues(FieldNamePalettePosReferencenManuell) = CType(If(istManuell, -1, 0), Short)
        End If
        pos.GARRITIXProperties.ShortValues(FieldNamePalettePosReferencenLeer) = CType(If(isLeer, -1, 0), Short)

      Else
        'Collection to 0 reset
        pos.GARRITIXProperties.ObjectValues(Pkey) = New PalettePosReferenceCollection
        pos.GARRITIXProperties.ShortValues(FieldNamePalettePosReferencenManuell) = 0
        pos.GARRITIXProperties.ShortValues(FieldNamePalettePosReferencenLeer) = -1
      End If

      Return True

    Catch ex As Exception
      TraceLog.LogException(ex)
    End Try

  End Function

#End Region

End Class
