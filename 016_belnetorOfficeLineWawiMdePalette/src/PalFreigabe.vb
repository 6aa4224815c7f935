' Locks or releases stock for an MDE document, either at batch (Charge) level or at
' pallet/shipping-unit level. Initialize reads the document type's command string from
' abaMdeBelegarten and takes two values from it: the target release status and whether batches
' rather than pallets are changed. Execute must run after Initialize, because it relies on both
' fields. Execute handles every position and reference inside one transaction and commits only
' after all positions are done. In every case it then writes a protocol entry and the document
' status.
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Wawi.MDE
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Engine
Imports belnetor.OfficeLine.Integration.abaEnum
Imports tools = Renlarex.Core.Tools
Imports belnetor.OfficeLine.Wawi.RENROZO.Chargen


''' <summary>
''' Die Klasse übernimmt die Ausführung der Aktion Paletten-Freigabe sperren/frei geben
''' </summary>
''' <remarks></remarks>
Public Class PalFreigabe : Inherits MdeBuildBaseCore
    ''' <summary>
    ''' Target status read in Initialize; any value other than frei is treated as a lock, using the
    ''' lock reason looked up in Execute.
    ''' </summary>
    Private _freigabestatus As abaFREIGABE_STATUS
    ''' <summary>
    ''' When True, Execute changes the batches of each reference; when False, it changes the
    ''' referenced pallets instead, never both in one run.
    ''' </summary>
    Private _chargenStatusAendern As Boolean = False

#Region "Public Routinen"

    Public Overrides Function Initialize(ByVal Man As Renlarex.OfficeLine.Engine.Mandant, ByVal belegjahr As Short, ByVal MdeBeleg As MdeBeleg, ByVal Errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo, ByVal autoVerarbeiten As Boolean) As Boolean
        ' The year passed to the base comes from MdeBeleg.Belegjahr; the belegjahr argument is not
        ' used.
        Dim result As Boolean = MyBase.Initialize(Man, MdeBeleg.Belegjahr, MdeBeleg, Errors, autoVerarbeiten)

        ' Command string of the document type, looked up by its Kennzeichen; both parameters below
        ' are parsed out of this one string.
        Dim commando As String = tools.ConversionHelper.ToString(Man.MainDevice.GenericConnection.Lookup.GetValue("Command", "abaMdeBelegarten", $"Kennzeichen = {tools.SqlStrings.ToSqlString(MdeBeleg.MdeBelegKennzeichen)}"))
        _freigabestatus = tools.ConversionHelper.ToInt16(tools.Expression.GetParameter(commando, "FreigabeStatus"))
        _chargenStatusAendern = tools.ConversionHelper.ToBoolean(tools.Expression.GetParameter(commando, "ChargenStatusAendern"))
        Return result
    End Function

    Public Overrides Sub Execute()
        Dim exitFunc As Boolean = False
        Dim protokollMeldung As String = "<n.v.>"
        Dim transactionStarted As Boolean = False
        Try
            'Meldungstext setzen
            OnMeterInit(New TaskMeterInitEventArgs("Beleg verarbeiten...", MdeBeleg.MdePositionen.Count))

            ' Bereich exklusiv anmelden
            Man.MainDevice.GenericConnection.BeginTransaction()
            transactionStarted = True

            ' The lock type is fixed at 0, so the lock reason text is always the description for
            ' type 0.
            Dim sperrtyp As Integer = 0
            Dim sperrgrund As String = ""

            If Not _freigabestatus = abaFREIGABE_STATUS.frei Then
                sperrgrund = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.SperrgrundBezeichnung(Man, sperrtyp)
            End If

            ' Alle Palettenpositionen ermitteln und behandeln
            For Each mdePos As MDE.MdeBelegPosition In MdeBeleg.MdePositionen
                For Each mdePosRef As MDE.MdePositionReferenz In mdePos.MdePosReferenzen
                    If _chargenStatusAendern Then
                        For Each mdePosRefCharge As MDE.MdePositionRefCh In mdePosRef.MdePosRefChargen
                            If _freigabestatus = abaFREIGABE_STATUS.frei Then
                                ChargenFunctions.ChargeFreigeben(Man, mdePos.Artikelnummer, mdePos.AuspraegungID, mdePosRefCharge.Charge, False, True, True, False, 0, Errors)
                            Else
                                ChargenFunctions.ChargeSperrgrundAendern(Man, mdePos.Artikelnummer, mdePos.AuspraegungID, mdePosRefCharge.Charge, False, sperrtyp, sperrgrund,
                                    "", "", False, False, True, True, False, 0, Errors)
                            End If
                        Next
                    Else
                        ' Alle betroffenen Paletten/Versandeinheiten sicherstellen
                        For Each mdePosRefPal As MDE.MdePositionRefPal In mdePosRef.MdePosRefPaletten

                            ' Sicherstellen, dass kein kommissionierter Kopf in der Liste auftaucht, der seine gescannte (InPal) Versandeinheit als Sperrgrund erhielte. Er kann sie ja nicht mehr lösen...
                            If Not String.IsNullOrEmpty(mdePosRefPal.GescanntMitVersandeinheit) Then
                                Continue For
                            End If

                            If _freigabestatus = abaFREIGABE_STATUS.frei Then
                                ChargenFunctions.PaletteFreigeben(Man, False, True, Errors, mdePosRefPal.Versandeinheit, mdePosRefPal.Belegjahr, "", True, 0)
                            Else
                                ChargenFunctions.PaletteSperrgrundAendern(Man, False, sperrtyp, sperrgrund, "", "", False, False, False, Errors, mdePosRefPal.Versandeinheit, mdePosRefPal.Belegjahr, "", True, 0)
                            End If
                        Next
                    End If

                Next

                'ProgressMeter refreshen - Returnwert sichert das Abbrechen des Prozesses
                Dim taskMeterUpdateEventArgs As New TaskMeterUpdateEventArgs
                OnMeterUpdate(taskMeterUpdateEventArgs)
                ' Cancelling rolls back everything done so far; Exit Sub still runs the Finally
                ' block, which records the document as not OK because exitFunc is still False.
                If taskMeterUpdateEventArgs.Cancel Then
                    If transactionStarted Then Man.MainDevice.GenericConnection.RollbackTransaction()
                    Exit Sub
                End If

            Next

            ' Set only after every position has been handled, so a cancel or an exception leaves
            ' the status as failed.
            exitFunc = True

            ' Bisherige Bearbeitung abschließen
            If transactionStarted Then Man.MainDevice.GenericConnection.CommitTransaction()
        Catch ex As Exception
            If transactionStarted Then Man.MainDevice.GenericConnection.RollbackTransaction()
            exitFunc = False
            ' The error goes to the document's own error list, while the protocol entry in Finally
            ' summarises the Errors object passed to Initialize.
            MdeBeleg.Errors.AppendError(25020, ex.Message)
        Finally
            ' Runs on success, cancel and failure alike: protocol entry, document status from
            ' exitFunc, then the progress meter is removed.
            MdeProtokoll.AddItem(MdeBeleg, String.Empty, 0, 0, 0, 0, 0, MdeBeleg.Belegdatum, 0, protokollMeldung, Errors.GetDescriptionSummary)
            MdeProtokoll.Save()
            UpdateBelegStatus(exitFunc, 0, "")
            SaveBelegStatus()
            OnMeterRemove(New TaskMeterInitEventArgs(String.Empty, MdeBeleg.MdePositionen.Count))
        End Try
    End Sub
#End Region

End Class
