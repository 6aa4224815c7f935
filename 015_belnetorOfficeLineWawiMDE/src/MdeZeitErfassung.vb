' Processes one MDE time-stamp document by creating or completing a start/end record in
' abaMdeRueckmeldungen through MdeRueckmeldungData. Initialize must run first: it reads the
' document type's command text and sets _zeitEnde, which decides in Execute whether the document
' stamps a start or an end. Execute resolves the production order and work-step position, then
' loads the open record for an end stamp or builds a new one. It saves the record in a transaction
' and afterwards writes a protocol entry and the document status, whether or not processing
' succeeded.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegEngine.Core

Public Class MdeZeitErfassung
    Inherits MdeBuildBaseCore

    ''' <summary>
    ''' True when the document type's command marks it as an end stamp; it is set only by
    ''' Initialize.
    ''' </summary>
    Private _zeitEnde As Boolean


    Public Sub New()
    End Sub

    Public Overrides Function Initialize(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal belegjahr As Short,
                                         ByVal mdeBeleg As MdeBeleg,
                                         ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo,
                                         ByVal autoVerarbeiten As Boolean) As Boolean
        MyBase.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten)

        ' Looks up the Command column of abaMdeBelegarten for the row whose Kennzeichen matches
        ' the document, then takes the zeitEnde parameter from that text.
        Dim cmd = ConversionHelper.ToString(man.MainDevice.GenericConnection.Lookup.GetValue("Command", "abaMdeBelegarten",
                                                                                     $"Kennzeichen = {SqlStrings.ToSqlString(mdeBeleg.MdeBelegKennzeichen)}"))

        _zeitEnde = ConversionHelper.ToBoolean(Expression.GetParameter(cmd, "zeitEnde"))

        Return True
    End Function

    Public Overrides Sub Execute()
        Dim blnOK As Boolean = True
        Dim bIsTransaction As Boolean = False

        Try
            OnMeterInit(New TaskMeterInitEventArgs("Beleg verarbeiten...", MdeBeleg.MdePositionen.Count))

            Dim fabID As Integer = MdeBeleg.FaBelID
            Dim agPosID As Integer
            Dim rawEmpfaengerId = MdeBeleg.Empfaenger
            ' An empty Empfaenger is accepted only when the document itself carries a FaBelID.
            If String.IsNullOrWhiteSpace(rawEmpfaengerId) And fabID = 0 Then
                'nicht gewartet auf Missing-Object, da Fa-Beleg übergeben wird - daher nicht relevant!
                Throw New OfficeLineException("Kein Fertigungsauftrag definiert")
            End If

            ' Empfaenger is read as order/position. Example: "4711/3" gives fabID 4711 and agPosID
            ' 3, and "4711" gives fabID 4711 with the first AG position from getFirstAG. An empty
            ' Empfaenger keeps MdeBeleg.FaBelID, while a non-empty one always overrides it.
            Dim empfaenger As String() = If(String.IsNullOrWhiteSpace(rawEmpfaengerId), New String() {}, rawEmpfaengerId.Split("/"c))
            If empfaenger.Length > 0 Then fabID = CONVERT.ToInt32(empfaenger(0))
            If fabID = 0 Then
                'nicht gewartet auf Missing-Object, da Fa-Beleg übergeben wird - daher nicht relevant!
                Throw New OfficeLineException("Kein Fertigungsauftrag definiert")
            End If
            If empfaenger.Length > 1 Then
                agPosID = CONVERT.ToInt32(empfaenger(1))
            Else
                agPosID = getFirstAG(Man, fabID)
                If agPosID = 0 Then
                    Throw New OfficeLineException($"Keine AG-Position in FaertigungsAuftrag {fabID}")
                End If
            End If

            Dim rueck As MdeRueckmeldungItem = Nothing

            ' If no open record is found, an end stamp still proceeds with a new record that holds
            ' only an end time.
            If _zeitEnde Then
                rueck = MdeRueckmeldungData.GetOpenedItem(Man, fabID, agPosID, MdeBeleg.MdeErfasser)
            End If

            If rueck Is Nothing Then
                rueck = New MdeRueckmeldungItem
                rueck.Mandant = Man.Id
                rueck.MachineID = MdeBeleg.MachineID
                rueck.ReferenzBelID = fabID
                rueck.ReferenzBelPosID = agPosID
                rueck.MdeErfasserStart = MdeBeleg.MdeErfasser
            End If

            If Not _zeitEnde Then
                rueck.DatumZeitStart = MdeBeleg.Belegdatum
                rueck.MdeErfasserStart = MdeBeleg.MdeErfasser
            Else
                rueck.DatumZeitEnde = MdeBeleg.Belegdatum
                rueck.MdeErfasserEnde = MdeBeleg.MdeErfasser
            End If

            ' The employee number is looked up in ELBELORMitarbeiter by matching the recorder's
            ' user name, and it is refreshed on every stamp.
            rueck.Mitarbeiternummer = Man.MainDevice.Lookup.GetString("Nummer", "ELBELORMitarbeiter", $"Mandant = {Man.Id} AND UserName = {SqlStrings.ToSqlString(MdeBeleg.MdeErfasser)}")
            rueck.Typ = 1


            Man.MainDevice.GenericConnection.BeginTransaction()
            ' The flag is cleared once the transaction is committed or rolled back, so the Catch
            ' block rolls back only a transaction that is still open.
            bIsTransaction = True

            MdeRueckmeldungData.SaveItem(Man, rueck)

            If Errors.Count > 0 Then
                Errors.CopyTo(MdeBeleg.Errors)
            End If

            ' This commits when there are no errors and, with AutoVerarbeiten set, no warnings.
            blnOK = (Not AutoVerarbeiten Or Errors.NumberOfWarnings = 0) And Errors.NumberOfErrors = 0

            If blnOK Then
                Man.MainDevice.GenericConnection.CommitTransaction()
            Else
                Man.MainDevice.GenericConnection.RollbackTransaction()
            End If
            bIsTransaction = False

        Catch exception As Exception
            If bIsTransaction Then
                Man.MainDevice.GenericConnection.RollbackTransaction()
            End If

            blnOK = False
            MdeBeleg.Errors.AppendError(25020, exception.Message)
            Errors.AppendError(25020, exception.Message)

        Finally
            ' Runs whether processing succeeded or threw, so each document gets a protocol line
            ' carrying the error summary and a status that reflects blnOK.
            MdeProtokoll.AddItem(MdeBeleg, String.Empty, 0D, 0D, 0, 0, 0S, MdeBeleg.Belegdatum, 0, "0", Errors.GetDescriptionSummary())
            MdeProtokoll.Save()

            UpdateBelegStatus(blnOK, 0, "")
            SaveBelegStatus()


            OnMeterRemove(New TaskMeterInitEventArgs(String.Empty, MdeBeleg.MdePositionen.Count))
        End Try
    End Sub

    Private Function getFirstAG(man As Renlarex.OfficeLine.Engine.Mandant, faBelId As Integer) As Integer
        Dim sb = New Text.StringBuilder
        sb.AppendFormat("RessourceTyp = 'AG' and Mandant = {0} AND BelID = {1}", man.Id, faBelId)
        ' Returns 0 when the order has no AG position, which Execute treats as an error. The
        ' filter sets no order, so with several AG positions any one of them may be returned. The
        ' readuncommitted hint reads without waiting on locks.
        Return man.MainDevice.GenericConnection.Lookup.GetInt32("BelPosID", "ELBELORPpsFaBelegePositionen with (readuncommitted)", sb.ToString, 0)
    End Function

End Class
