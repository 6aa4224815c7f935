' Turns an existing document, referenced by the MDE document's ReferenzBelId, into a new target
' document of the kind named by the command parameter ZielBelegKennzeichen, and saves it.
' Initialize must run first: it runs the base initialization and fails when that parameter is
' missing or blank. Execute runs the before, executing and after GARRITIX hooks around the
' transform and the save. Its Finally block writes the protocol entry and the MDE document status
' on every path, including cancellations and exceptions.
Imports belnetor.OfficeLine.Integration
Imports belnetor.Sage100.Wawi.Mde
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Devices.Main
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.Tools

Public Class MdeBuildAbfBelegTransform
    Inherits MdeBuildBaseCore

    Public Event MeterInit As EventHandler(Of TaskMeterInitEventArgs)
    Public Event MeterUpdate As EventHandler(Of TaskMeterUpdateEventArgs)
    Public Event MeterRemove As EventHandler(Of EventArgs)
    Public Event StatusSet As EventHandler(Of TaskStatusSetEventArgs)
    Public Event StatusReset As EventHandler(Of EventArgs)

    ''' <summary>
    ''' Nothing until Execute has called the transform; it is set even when the later save fails or
    ''' is skipped.
    ''' </summary>
    Public ReadOnly Property Zielbeleg() As Beleg
        Get
            Return _zielbeleg
        End Get
    End Property

    ''' <summary>
    ''' Filled only from the command parameter in Initialize; Execute passes it to the transform as
    ''' the target document kind.
    ''' </summary>
    Private _zielBelegKennzeichen As String = String.Empty
    Private _zielbeleg As Beleg = Nothing

    Public Overrides Function Initialize(ByVal man As Mandant, ByVal belegjahr As Short, ByVal mdeBeleg As MdeBeleg, ByVal errors As ApplicationStateInfo, ByVal autoVerarbeiten As Boolean) As Boolean

        Try

            If Not MyBase.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten) Then
                Return False
            End If

            ' A missing key and a key with an empty or whitespace value both end in the exception
            ' below.
            If Me.MdeCommandParameters.ContainsKey("ZielBelegKennzeichen") Then
                Me._zielBelegKennzeichen = Me.MdeCommandParameters("ZielBelegKennzeichen")
            End If
            If String.IsNullOrWhiteSpace(Me._zielBelegKennzeichen) Then Throw New ApplicationException(String.Format("MDE-Belegart '{0}': Command-Parameter 'ZielBelegKennzeichen' ist leer/ungültig.", mdeBeleg.MdeBelegKennzeichen))

            Return True

        Catch ex As Exception

            ' Error 25020 goes to both error lists so the MDE document and this run both carry it,
            ' and the exception is then rethrown to the caller.
            mdeBeleg.Errors.AppendError(25020, ex.Message)
            Me.Errors.AppendError(25020, ex.Message)

            Throw

        End Try

    End Function

    Public Overrides Sub Execute()

        Dim NotOwnerOfTransaction As Boolean = False
        Dim TransactionBegun As Boolean = False
        Dim ExecuteError As Boolean = False
        Dim zielbelegHandle As Integer = 0
        Dim zielbelegNummer As String = ""
        Dim erfassungsart As Erfassungsart = Nothing

        Try

            Dim args1 As New GarritixContextMdeBuildEngine(Me, Me.Errors)
            Man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBuildEngineBeforeExecute), args1)
            ' Cancelling here skips all work, but the Finally block still runs, so the document is
            ' protocolled and its status is updated as failed.
            If args1.Cancel Then
                ExecuteError = True
                Exit Sub
            End If

            OnMeterInit(New TaskMeterInitEventArgs("verarbeite MDE-Beleg ...", 1))

            ' The transform is told to skip its check of the target kind for Kommissionierung.
            Dim behaviourConfiguration As New belnetor.Sage100.Integration.Telrirel.Helper.BelegHelperBehaviourConfiguration(New belnetor.Sage100.Integration.Telrirel.Helper.BelegTransformBehaviourConfiguration() With {.IgnoreCheckZielbelegartFuerKommissionierung = True})
            ' MDE kinds that MdeBelegartIstEK accepts use 4100 and all others use 4000; the 4000
            ' value later also selects the VK result type.
            If (MdeBelegarten.MdeBelegartIstEK(Man, MdeBeleg.MdeBelegKennzeichen)) Then
                erfassungsart = CType(4100, Erfassungsart)
            Else
                erfassungsart = CType(4000, Erfassungsart)
            End If

            Dim appContext As New Renlarex.Shared.RealTimeData.Common.ApplicationContext() With {.ApplicationDate = System.DateTime.Now, .IsLegacyClient = True}
            _zielbeleg = belnetor.Sage100.Integration.Telrirel.Helper.BelegHelper.TransformBeleg(Man, erfassungsart, Me.MdeBeleg.ReferenzBelId, _zielBelegKennzeichen, behaviourConfiguration, appContext)

            Dim args2 As New GarritixContextMdeBuildEngine(Me, Me.Errors)
            Man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBuildEngineExecuting), args2)
            If args2.Cancel Then
                ExecuteError = True
                Exit Sub
            End If

            If NotOwnerOfTransaction Then
                Man.MainDevice.GenericConnection.BeginTransaction()
                TransactionBegun = True
            End If

            ' Saving needs a transformed document and no errors, and with AutoVerarbeiten on, even
            ' one warning blocks it. For example, 0 errors and 1 warning saves when
            ' AutoVerarbeiten is False but fails the run when it is True.
            If Zielbeleg IsNot Nothing AndAlso Errors.NumberOfErrors <= 0 AndAlso Not (AutoVerarbeiten AndAlso Errors.NumberOfWarnings > 0) Then

                Dim res As MdeBelegResult

                If Zielbeleg.Save(AutoVerarbeiten) Then
                    zielbelegHandle = Zielbeleg.Handle
                    zielbelegNummer = Zielbeleg.BelegnummerFormatiert
                    ' A result entry is recorded only for a saved document with a positive handle
                    ' and ZielbelegDrucken equal to 1.
                    If (Zielbeleg.Handle > 0 And MdeBeleg.ZielbelegDrucken = 1) Then
                        If CInt(erfassungsart) = 4000 Then
                            res = New MdeBelegResult(MdeEnum.MdeResultTypEnum.VK, Zielbeleg.Handle.ToString)
                        Else
                            res = New MdeBelegResult(MdeEnum.MdeResultTypEnum.EK, Zielbeleg.Handle.ToString)
                        End If
                        Try
                            Me.BelegResults.Add(res)
                        Catch
                        End Try
                    End If
                Else
                    ' The target document's own errors are copied so the protocol summary written
                    ' in Finally shows why the save failed.
                    Zielbeleg.Errors.CopyTo(Me.Errors)
                    ExecuteError = True
                    Exit Sub
                End If


            Else
                ExecuteError = True
                Exit Sub
            End If

            If TransactionBegun Then
                Man.MainDevice.GenericConnection.CommitTransaction()
                TransactionBegun = False
            End If

            Dim args4 As New GarritixContextMdeBuildEngine(Me, Me.Errors)
            ' Reached only after a successful save, and its Cancel flag is not read.
            Man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBuildEngineAfterExecute), args4)

        Catch ex As Exception

            ' Any exception marks the run as failed, so the Finally block reports it that way.
            If Not ExecuteError Then ExecuteError = True

            Integration.Tools.LogError(ex, Me.Errors)

            If TransactionBegun Then
                Man.MainDevice.GenericConnection.RollbackTransaction()
                TransactionBegun = False
            End If

        Finally

            OnMeterRemove(New TaskMeterInitEventArgs("", 1))
            If TransactionBegun Then
                Man.MainDevice.GenericConnection.RollbackTransaction()
                TransactionBegun = False
            End If

            ' zielbelegHandle and zielbelegNummer stay 0 and empty unless Save succeeded, so
            ' failed runs are protocolled without a target.
            Dim statiBemerkung As String = Me.Errors.GetDescriptionSummary()
            Me.MdeProtokoll.AddItem(Me.MdeBeleg, String.Empty, 0D, 0D, 0, 0, CShort(0), Me.MdeBeleg.Belegdatum, zielbelegHandle, zielbelegNummer, statiBemerkung)
            Me.MdeProtokoll.Save()

            ' The status is written after the protocol is saved, with the negated error flag as
            ' the success value.
            UpdateBelegStatus(Not ExecuteError, zielbelegHandle, zielbelegNummer)

            Me.SollbelegUpdate()
            Me.SaveBelegStatus()

        End Try

    End Sub

End Class
