' Prepares a reprint of the pallets recorded in an MDE document without changing them. Execute
' collects each referenced pallet once into ZielPaletten and copies errors to the document. It
' prepares printing only when the success rule holds, and saves the protocol entry and document
' status in every case.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten

Public Class PalNachDruck
  Inherits MDE.MdeBuildBaseCore

  Public Sub New()
    MyBase.New()
  End Sub

  Public Overrides Function Initialize(ByVal man As Mandant, belegjahr As Short, mdeBeleg As MdeBeleg, ByVal errors As ApplicationStateInfo, autoVerarbeiten As Boolean) As Boolean
    Dim result As Boolean = MyBase.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten)

    Return result
  End Function

  ''' <summary>
  ''' Nothing is prepared beforehand; all work happens in Execute.
  ''' </summary>
  Public Overrides Sub Prepare()

  End Sub

  Public Overrides Sub Execute()

    Dim success As Boolean

    Try
      ' Two steps beyond the positions: one after the loop and one after print preparation.
      OnMeterInit(New TaskMeterInitEventArgs("Beleg verarbeiten...", MdeBeleg.MdePositionenAll.Count + 2))


      For i As Integer = 0 To MyBase.MdeBeleg.MdePositionenAll.Count - 1

        Dim item As MdeBelegPosition = MdeBeleg.MdePositionenAll(i)

        For Each posRef In item.MdePosReferenzen
          For Each rp In posRef.MdePosRefPaletten
            Dim pal As Palette = CType(PalettenManager.GetPalette(rp.Versandeinheit, rp.Belegjahr), Palette)
            ' The CollectionKey check keeps a pallet referenced by several positions from being
            ' printed twice.
            If Not ZielPaletten.Contains(pal.CollectionKey) Then
              ZielPaletten.Add(pal)
            End If
          Next
        Next

        OnMeterUpdate(New TaskMeterUpdateEventArgs)
      Next i

      OnMeterUpdate(New TaskMeterUpdateEventArgs)

      If Errors.Count > 0 Then
        Errors.CopyTo(MdeBeleg.Errors)
      End If

      ' Same rule as in PalInPalBuilder: no errors, and no warnings when processed automatically.
      success = (Not AutoVerarbeiten Or Errors.NumberOfWarnings = 0) And Errors.NumberOfErrors = 0

      If success = True Then
        PrintPalettenPrepare()
      End If

      OnMeterUpdate(New TaskMeterUpdateEventArgs)


    Catch ex As Exception
      success = False
      MdeBeleg.Errors.AppendError(25020, ex.Message)
    Finally
      ' Booking counts are logged as zero because nothing is booked; this also runs after an
      ' exception.
      MdeProtokoll.AddItem(MdeBeleg, String.Empty, 0, 0, 0, 0, 0, MdeBeleg.Belegdatum, 0, CStr(0), Errors.GetDescriptionSummary)
      MdeProtokoll.Save()

      UpdateBelegStatus(success, 0, "")

      SaveBelegStatus()
      OnMeterRemove(New EventArgs)
    End Try

  End Sub

End Class
