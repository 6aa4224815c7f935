' A Windows Forms dialog that drives one scale, picked from the scales listed for a given manId,
' and shows its live readings. The current scale object comes from WaageProviderFactory, and its
' NotificationRecieved events are passed to the UI thread and drawn by ShowWaageStatus. Buttons,
' and barcode text typed into txtCommandInput, trigger taring, counting and weighing. A weighing
' or add-weighing stores its reply in _waageReply and closes the form, so the caller reads the
' WaageReply property after the dialog returns. Moving to another scale goes through InitWaage,
' which first stops status notifications on the previous instance.
Imports belnetor.Waage.Core


Public Class WaageTerminal

    ''' <summary>
    ''' Declared WithEvents, so assigning a new instance moves the NotificationRecieved handler onto
    ''' it, and assigning Nothing detaches it.
    ''' </summary>
    Dim WithEvents _waage As Waage.Core.Waage
    Dim _conn As IDbConnection
    Dim _benutzer As String
    Dim _manId As Integer
    Dim _protokollId As Integer

    ''' <summary>
    ''' Holds the last weighing, counting or barcode-tare result. It stays Nothing if the form is
    ''' closed without one, for example through btnClose.
    ''' </summary>
    Dim _waageReply As WaageReply
    Public ReadOnly Property WaageReply()
        Get
            Return _waageReply
        End Get

    End Property

    Public Sub New(ByVal conn As IDbConnection, ByVal benutzer As String, ByVal manId As Integer, ByVal waageId As Integer, protokollId As Integer)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _conn = conn
        _benutzer = benutzer
        _manId = manId
        _protokollId = protokollId

        ' The combo box is filled before any scale is chosen. A waageId of 0 leaves the form
        ' without a scale until the user picks one or scans a barcode.
        InitDatasources(WaageProviderFactory.GetAvailableWaage(manId, conn))

        If waageId = 0 Then
            Return
        End If
        InitWaage(waageId)
        SetCboWaageValue(waageId)
    End Sub

    ''' <summary>
    ''' A BindingSource over the dictionary exposes KeyValuePair entries, so the combo box shows the
    ''' Value text and SelectedValue is the Integer key. SetCboWaageValue relies on the items having
    ''' this type.
    ''' </summary>
    Private Sub InitDatasources(ByVal availableWaage As Dictionary(Of Integer, String))
        cboWaage.DisplayMember = "Value"
        cboWaage.ValueMember = "Key"

        cboWaage.DataSource = New BindingSource(availableWaage, Nothing)
    End Sub

    Private Sub InitWaage(ByVal waageId As Integer)

        ' Stops notifications on the old instance before the field, and with it the event handler,
        ' moves to the new one.
        If _waage IsNot Nothing Then
            _waage.StopNotifyStatus()
        End If
        ' manId is narrowed with CShort, so a value outside the Short range throws an
        ' OverflowException here.
        _waage = WaageProviderFactory.GetWaage(_benutzer, _conn, CShort(_manId), waageId)
        Waage2Form()

    End Sub

    Private Sub Waage2Form()
        ' SetCboWaageValue raises SelectedValueChanged again. That handler returns early because
        ' _waage.WaageId already matches, so this does not recurse into InitWaage.
        If Not Convert.ToInt32(cboWaage.SelectedValue) = _waage.WaageId Then
            SetCboWaageValue(_waage.WaageId)
        End If

        ' Starts the status notifications that arrive through _waage_NotificationRecieved.
        _waage.ShowStatus(500)
    End Sub

    ''' <summary>
    ''' Prompts for a memo only when mitMemo is True; otherwise an empty memo is sent. The reply
    ''' also carries the terminal-server client name from the integration tools.
    ''' </summary>
    Private Function Wiegen(ByVal mitMemo As Boolean, ByVal mitProtokoll As Boolean, ByVal protokollId As Integer) As WaageReply

        If _waage Is Nothing Then Throw New ArgumentException("Waage")

        Dim memo As String = ""

        If (mitMemo) Then
            memo = FormsHandler.MemoDialog("Memo", "Memo", "")
        End If

        Return _waage.Wiegen(mitProtokoll, protokollId, memo, Sage100.Integration.Tools.GetTSClientName(), 0L, 0)

    End Function

    ''' <summary>
    ''' Same flow as Wiegen, but calls the scale's Zuwiegen operation.
    ''' </summary>
    Private Function Zuwiegen(ByVal mitMemo As Boolean, ByVal mitProtokoll As Boolean, ByVal protokollId As Integer) As WaageReply

        If _waage Is Nothing Then Throw New ArgumentException("Waage")

        Dim memo As String = ""

        If (mitMemo) Then

            memo = FormsHandler.MemoDialog("Memo", "Memo", "")
        End If

        Return _waage.Zuwiegen(mitProtokoll, protokollId, memo, Sage100.Integration.Tools.GetTSClientName(), 0L, 0)

    End Function

    Private Sub btnTara_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTara.Click
        Dim strResult As String

        Dim taraGewicht As Decimal = 0.0
        Dim reply As WaageReply

        ' Asks again until the text parses as a Decimal in the current culture. Input such as
        ' "abc" shows an error and repeats the prompt, while empty input cancels without taring.
        While (True)

            strResult = FormsHandler.InputDialog("Tagagewicht", "Taragewicht", "0")
            If String.IsNullOrEmpty(strResult) Then Return
            If Decimal.TryParse(strResult, taraGewicht) = True Then
                Exit While
            End If
            MsgBox("Bitte Decimal Eingeben", MsgBoxStyle.Critical, "Invalid Input")
        End While

        ' The weight is asked for before the scale is checked, so with no scale the input is
        ' discarded.
        If _waage Is Nothing Then Return
        reply = _waage.Tara(taraGewicht)

    End Sub

    Private Sub btnReferenzAnzahl_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReferenzAnzahl.Click
        Dim strAnzahl As String
        Dim anzahl As Integer = 0
        Dim referenzgewichtId As String

        ' Same retry loop as btnTara, but it accepts only integers.
        While (True)

            strAnzahl = FormsHandler.InputDialog("Anzahl", "Anzahl", "0")
            If String.IsNullOrEmpty(strAnzahl) Then Return
            If Integer.TryParse(strAnzahl, anzahl) = True Then
                Exit While
            End If
            MsgBox("Bitte Integer Eingeben", MsgBoxStyle.Critical, "Invalid Input")
        End While


        referenzgewichtId = FormsHandler.MemoDialog("ReferenzgewichtId", "ReferenzgewichtId", "")
        ' Unlike the other buttons, a missing scale throws here, and only after both prompts.
        If _waage Is Nothing Then Throw New ArgumentException("Waage")

        _waage.ReferenzAnzahl(anzahl, referenzgewichtId, False)
    End Sub

    Private Sub btnZaehlen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnZaehlen.Click
        Dim referenzgewichtId As String

        referenzgewichtId = FormsHandler.MemoDialog("ReferenzgewichtId", "ReferenzgewichtId", "")
        If _waage Is Nothing Then Return
        ' Stores the counting result but leaves the form open.
        _waageReply = _waage.Zaehlen(referenzgewichtId, False, "", "", 0L, 0)

    End Sub

    Private Sub btnWiegen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWiegen.Click
        If _waage Is Nothing Then Return
        ' The scale's own Memo and Etikett flags decide whether a memo is asked for and whether a
        ' protocol entry is written.
        _waageReply = Wiegen(_waage.Memo, _waage.Etikett, _protokollId)

        Me.Close()
    End Sub

    Private Sub btnZuwiegen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnZuwiegen.Click
        If _waage Is Nothing Then Return
        _waageReply = Zuwiegen(_waage.Memo, _waage.Etikett, _protokollId)
        Me.Close()
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' The event can be raised off the UI thread. BeginInvoke posts the update without blocking the
    ''' thread that raised it.
    ''' </summary>
    Private Sub _waage_NotificationRecieved(ByVal sender As Object, ByVal e As belnetor.Waage.Core.WaageEventArgs) Handles _waage.NotificationRecieved
        If Me.InvokeRequired Then
            Me.BeginInvoke(New ShowWaageStatusDelegate(AddressOf ShowWaageStatus), e.WaageReply)
        Else
            ShowWaageStatus(e.WaageReply)
        End If

    End Sub


    Private Sub ShowWaageStatus(ByVal reply As WaageReply)

        ' Weight messages show gross, tare and net and drive the gauge with the gross value. Any
        ' other message type hides the weights, shows the message text and resets the gauge to 0.
        If reply.MessageType = MessageType.Gewicht Then
            lblBrutto.Visible = True
            lblTara.Visible = True
            lblNetto.Visible = True
            lblStatus.Visible = False
            lblBrutto.Text = String.Format("Brutto {0}", reply.GewichtLesenReply.Bruttogewicht)
            lblTara.Text = String.Format("Tara   {0}", reply.GewichtLesenReply.Taragewicht)
            lblNetto.Text = String.Format("Netto  {0}", reply.GewichtLesenReply.Nettogewicht)
            AGauge1.Value = CSng(reply.GewichtLesenReply.Bruttogewicht)

        Else
            lblBrutto.Visible = False
            lblTara.Visible = False
            lblNetto.Visible = False
            lblStatus.Visible = True
            lblStatus.Text = reply.Message
            lblBrutto.Text = ""
            lblTara.Text = ""
            lblNetto.Text = ""
            AGauge1.Value = 0

        End If

    End Sub

    Private Sub WaageTerminal_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Stops and releases the scale so no further notifications reach the closing form.
        If _waage IsNot Nothing Then
            _waage.StopNotifyStatus()
            _waage = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Parses the whole text on every change. Any exception, from parsing or from the scale, is
    ''' shown in lblStatus instead of propagating.
    ''' </summary>
    Private Sub txtCommandInput_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtCommandInput.TextChanged

        Try

            Dim barcodeParser As New BarcodeParser
            barcodeParser.Parse(txtCommandInput.Text)


            'Handle Waage
            If _waage Is Nothing Then
                InitWaage(barcodeParser.WaageId)
            End If

            ' Makes sure the active scale matches the barcode before running the command. For
            ' example, text naming scale 3 while scale 2 is active re-initialises to scale 3
            ' first.
            If _waage.WaageId <> barcodeParser.WaageId Then
                InitWaage(barcodeParser.WaageId)
            End If

            ' 000 and 008 re-initialise the scale and 090 tares with the scanned weight. 001 and
            ' 002 weigh and close the form, while 003, 007 and unknown codes only switch scales.
            Select Case barcodeParser.Command
                Case "008"
                    InitWaage(barcodeParser.WaageId)
                Case "090"
                    _waageReply = _waage.Tara(barcodeParser.TaraGewicht)
                Case "001"
                    _waageReply = Wiegen(barcodeParser.MitMemo, barcodeParser.MitProtokoll, barcodeParser.ProtokollId)
                    Me.Close()
                Case "002"
                    _waageReply = Zuwiegen(barcodeParser.MitMemo, barcodeParser.MitProtokoll, barcodeParser.ProtokollId)
                    Me.Close()
                Case "000"
                    InitWaage(barcodeParser.WaageId)
                Case "003"
                    'Do nothing
                Case "007"
                    'Do nothing
                Case Else
            End Select

        Catch ex As Exception
            ' A synthetic error reply sends the message through the non-weight branch of
            ' ShowWaageStatus.
            Dim reply As New WaageReply With {.MessageType = MessageType.ErrorMessage, .Message = ex.Message}
            ShowWaageStatus(reply)
        End Try
    End Sub

    Delegate Sub ShowWaageStatusDelegate(ByVal reply As WaageReply)

    Private Sub cboWaage_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboWaage.SelectedValueChanged

        Dim waageId As Integer = Convert.ToInt32(cboWaage.SelectedValue)

        ' A selected value of 0 stops and clears the current scale.
        If waageId = 0 Then
            If _waage IsNot Nothing Then
                _waage.StopNotifyStatus()
            End If
            _waage = Nothing
            Return
        End If

        If _waage IsNot Nothing Then
            ' Returning on the same id ends the re-entrant call raised by SetCboWaageValue.
            If _waage.WaageId = waageId Then
                Return
            End If
        End If

        InitWaage(waageId)

        If Not cboWaage.SelectedValue.ToString = _waage.WaageId.ToString Then
            SetCboWaageValue(_waage.WaageId)
        End If


    End Sub

    ''' <summary>
    ''' Reads the current gross weight with WiegenInBewegung and tares with it. If the reply has no
    ''' weight part, nothing is tared.
    ''' </summary>
    Private Sub btnTarieren_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTarieren.Click
        If _waage Is Nothing Then Return
        Dim reply As WaageReply = _waage.WiegenInBewegung()
        If reply.GewichtLesenReply IsNot Nothing Then
            _waage.Tara(reply.GewichtLesenReply.Bruttogewicht)
        End If

    End Sub

    ''' <summary>
    ''' Linear search over the KeyValuePair items. If no key matches, the selection stays unchanged.
    ''' </summary>
    Private Sub SetCboWaageValue(ByVal waageId As Integer)
        Dim count As Integer = cboWaage.Items.Count - 1
        For i As Integer = 0 To count
            Dim item As KeyValuePair(Of Integer, String) = CType(cboWaage.Items(i), KeyValuePair(Of Integer, String))
            If item.Key = waageId Then
                cboWaage.SelectedIndex = i
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Scales the gauge to the scale's MaxGewicht. A Nothing instance leaves the gauge as it is.
    ''' </summary>
    Private Sub ConfigureGuage(ByVal waageInstanz As Waage.Core.Waage)
        If waageInstanz Is Nothing Then Exit Sub
        AGauge1.MaxValue = CSng(waageInstanz.MaxGewicht)
    End Sub

End Class
