' Own missing class of 175: the dialogs the terminal asks for (memo, input) and the entry that
' 107's AppLibrary call WaageStatus uses to open the terminal and hand back its WaageReply.
Imports belnetor.Waage.Core

''' <summary>
''' Shared entry points for the terminal's dialogs. WaageStatus shows the scale terminal modally and
''' returns its WaageReply. MemoDialog and InputDialog both go through TextDialog and differ only in
''' the multiline flag they pass.
''' </summary>
Public Class FormsHandler

    Public Shared Function WaageStatus(ByVal conn As IDbConnection, ByVal benutzer As String, ByVal manId As Integer, ByVal waageId As Integer, ByVal protokollId As Integer) As WaageReply
        ' The Using block disposes the terminal once the Return value has been read. WaageReply is
        ' therefore taken after ShowDialog returns and before the form is disposed.
        Using terminal As New WaageTerminal(conn, benutzer, manId, waageId, protokollId)
            terminal.ShowDialog()
            Return terminal.WaageReply
        End Using
    End Function

    Public Shared Function MemoDialog(ByVal title As String, ByVal prompt As String, ByVal defaultValue As String) As String
        Return TextDialog(title, prompt, defaultValue, True)
    End Function

    Public Shared Function InputDialog(ByVal title As String, ByVal prompt As String, ByVal defaultValue As String) As String
        Return TextDialog(title, prompt, defaultValue, False)
    End Function

    ' Returns the text typed, or "" when the dialog is cancelled.
    Private Shared Function TextDialog(ByVal title As String, ByVal prompt As String, ByVal defaultValue As String, ByVal multiline As Boolean) As String
        Using dialog As New Form()
            dialog.Text = title
            dialog.Font = New Drawing.Font("Tahoma", 8.25!)
            dialog.FormBorderStyle = FormBorderStyle.FixedDialog
            dialog.StartPosition = FormStartPosition.CenterParent
            ' A memo gets a 150-pixel client area and a single line gets 90. The buttons sit 32
            ' pixels above the bottom, at y = 118 or y = 58 respectively.
            dialog.ClientSize = New Drawing.Size(300, If(multiline, 150, 90))

            Dim label As New Label With {.Text = prompt, .Location = New Drawing.Point(10, 10), .AutoSize = True}
            Dim text As New TextBox With {.Text = defaultValue, .Multiline = multiline, .Location = New Drawing.Point(10, 30), .Width = 280}
            If multiline Then text.Height = 75
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Drawing.Point(130, dialog.ClientSize.Height - 32)}
            Dim cancel As New Button With {.Text = "Abbrechen", .DialogResult = DialogResult.Cancel, .Location = New Drawing.Point(215, dialog.ClientSize.Height - 32)}
            dialog.Controls.AddRange(New Control() {label, text, ok, cancel})
            ' A memo has no AcceptButton, so pressing Enter stays in the text box instead of
            ' confirming with OK. Esc maps to Abbrechen in both modes through CancelButton.
            dialog.AcceptButton = If(multiline, Nothing, ok)
            dialog.CancelButton = cancel

            ' Abbrechen, Esc and closing the window all give "". An OK with an emptied text box
            ' also gives "", so the two cases return the same value.
            If dialog.ShowDialog() <> DialogResult.OK Then Return ""
            Return text.Text
        End Using
    End Function

End Class
