' Applies an MDE re-palleting document to the pallets it names. Initialize must run first: it
' reads the Wirkung parameter of the MDE document type into _wirkung. Execute then loads each
' pallet referenced by a LagerUmlag position and either rewrites the matching article line or
' resets the whole pallet. It hands every changed pallet to a PalettenManagerManuell, which runs
' once after the loop. The Finally block always writes the protocol entry and the document status.
Option Explicit On
Option Strict On

Imports System
Imports belnetor.OfficeLine.Wawi.MDE
Imports Renlarex.Core
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten
Imports Tools = Renlarex.Core.Tools

Public Class PalBestand
    Inherits belnetor.OfficeLine.Wawi.MDE.MdeBuildBaseCore

    Public Overrides Function Initialize(man As Mandant, belegjahr As Short, mdeBeleg As MdeBeleg, errors As ApplicationStateInfo, autoVerarbeiten As Boolean) As Boolean

        Initialize = MyBase.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten)

        Dim GenericConnection As GenericDataConnection = man.MainDevice.GenericConnection
        ' Reads the Command text of the document type whose Kennzeichen matches this document; the
        ' Kennzeichen is quoted with ToSqlString before going into the filter.
        Dim strBelegArt As String = _
            Tools.ConversionHelper.ToString(GenericConnection.Lookup.GetValue("Command", "abaMdeBelegarten", _
                String.Format("Kennzeichen = {0}", Tools.SqlStrings.ToSqlString(mdeBeleg.MdeBelegKennzeichen))))

        ' Wirkung is one named parameter inside that text. A value above zero makes Execute
        ' overwrite only the matching article lines; any other value resets whole pallets.
        Dim Wirkung As Short = _
            Tools.ConversionHelper.ToInt16( _
                Tools.Expression.GetParameter(strBelegArt, "Wirkung"))

        _wirkung = Wirkung

    End Function

    Public Overrides Sub Execute()

        Dim bOkay As Boolean = False

        Try

            _palManagerManuell = New PalettenManagerManuell(Me.Man, _
                                                            Me.Errors, _
                                                            TrackingEventType.Palletted, _
                                                            Me.MdeBeleg.MdeBelegKennzeichen, _
                                                            Me.MdeBeleg.MdeBelID, _
                                                            Me.MdeBeleg.MachineID, _
                                                            Me.AutoVerarbeiten)


            Dim Warnung As MDE.MdeBelegPosition = Nothing

            ' The loop advances the meter once per position; the manager run and the final stage
            ' each add one more step.
            OnMeterInit(New TaskMeterInitEventArgs("Beleg verarbeiten...", Me.MdeBeleg.MdePositionenAll.Count + 3))

            Dim i As Integer
            For i = 0 To Me.MdeBeleg.MdePositionenAll.Count - 1

                Dim Position As MdeBelegPosition = Me.MdeBeleg.MdePositionenAll(i)

                If Position.lPosType = MdeEnum.aoMdePositionsTypen.LagerUmlag Then

                    For Each Referenz As MdePositionReferenz In Position.MdePosReferenzen

                        For Each ReferenzPaletten As MdePositionRefPal In Referenz.MdePosRefPaletten

                            Dim objPal As Palette = _palManagerManuell.GetPalette(ReferenzPaletten.Versandeinheit, ReferenzPaletten.Belegjahr)


                            ' Example: with Wirkung 1 and a pallet holding two article lines, only
                            ' the line whose StID equals the reference's StID is cleared and then
                            ' set from Referenz.ToLagerPos(). The other line keeps its quantity.
                            ' With Wirkung 0, both lines are cleared.
                            If _wirkung > 0 Then
                                For Each palPos As PalettePosition In objPal.Positionen
                                    If palPos.StID = ReferenzPaletten.StID Then
                                        palPos.ResetMenge()
                                        palPos.SetMenge(Referenz.ToLagerPos(), Nothing)
                                    End If
                                Next
                            Else
                                objPal.ResetMenge()
                            End If

                            ' Pallets are collected here and processed together by the single
                            ' Execute call after the loop.
                            _palManagerManuell.AddPalette(objPal)
                        Next

                    Next

                End If

                OnMeterUpdate(New TaskMeterUpdateEventArgs())

            Next

            _palManagerManuell.Execute()

            OnMeterUpdate(New TaskMeterUpdateEventArgs())

            If Me.Errors.Count > 0 Then
                Me.Errors.CopyTo(Me.MdeBeleg.Errors)
            End If

            ' The run counts as successful when there are no errors and, in automatic mode, no
            ' warnings.
            bOkay = ((Me.AutoVerarbeiten = True) And (Me.Errors.NumberOfWarnings = 0))
            ' Example: automatic mode with one warning and no errors gives False, then (False Or
            ' False) And True = False. Manual mode with the same counts gives (False Or True) And
            ' True = True.
            bOkay = (bOkay Or Not Me.AutoVerarbeiten) And (Me.Errors.NumberOfErrors = 0)

            If bOkay Then

                Me.PrintPalettenPrepare()

            End If

            OnMeterUpdate(New TaskMeterUpdateEventArgs())

        Catch ex As Exception
            bOkay = False

            ' The exception text goes straight to the document's own error list, and the status
            ' update below receives False.
            Me.MdeBeleg.Errors.AppendError(25020, ex.Message)
        Finally
            ' Runs after success and after an exception alike: it adds and saves one protocol line
            ' with the collected error summary, sets and saves the status from bOkay, then removes
            ' the meter.
            Me.MdeProtokoll.AddItem(Me.MdeBeleg, _
                  String.Empty, Decimal.Zero, Decimal.Zero, 0S, 0S, 0S, _
                  Me.MdeBeleg.Belegdatum, 0S, CStr(0S), Me.Errors.GetDescriptionSummary)
            Me.MdeProtokoll.Save()

            Me.UpdateBelegStatus(bOkay, 0, String.Empty)

            Me.SaveBelegStatus()

            Me.OnMeterRemove(New EventArgs())

        End Try


    End Sub

    Private _palManagerManuell As PalettenManagerManuell

    Private _wirkung As Short

End Class
