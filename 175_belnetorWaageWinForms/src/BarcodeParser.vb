' Own missing class of 175 (the terminal's barcode command box): reads the 22-character scale
' barcode ident(4) waage(3) modus(3) druck_memo(3) wert(9), the layout that 119's
' WaageCommandRequest.FromBarCode reads. Command is the mode as written ("001" weigh, "09d" tare with d decimals).
Public Class BarcodeParser

    Public Property WaageId As Integer
    Public Property Command As String
    Public Property MitProtokoll As Boolean
    Public Property MitMemo As Boolean
    Public Property ProtokollId As Integer
    Public Property TaraGewicht As Decimal

    Public Sub Parse(ByVal input As String)
        If input Is Nothing OrElse input.Length <> 22 Then Throw New ArgumentException("Barcode: 22 Zeichen erwartet")

        WaageId = Integer.Parse(input.Substring(4, 3))
        Command = input.Substring(7, 3)

        ' Bit 1 of the flags asks for the print/protocol, bit 2 for a memo.
        Dim flags As Integer = Integer.Parse(input.Substring(10, 3))
        MitProtokoll = (flags And 1) = 1
        MitMemo = (flags And 2) = 2

        Dim wert As Integer = Integer.Parse(input.Substring(13, 9))
        If Command = "001" Then ProtokollId = wert
        If Command.StartsWith("09") Then TaraGewicht = CDec(wert) / CDec(10 ^ Integer.Parse(Command.Substring(2, 1)))
    End Sub

End Class
