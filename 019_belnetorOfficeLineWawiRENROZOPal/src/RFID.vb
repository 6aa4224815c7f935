' Builds and decodes 28-digit decimal SSCC-96 style codes for pallets. GetRFID_SSCC96 reads the
' company prefix from the Mandant property manager and checks it with
' ValidateCompanyPrefix_SSCC96. It derives the partition digit from the prefix length, gets a
' zero-padded pallet serial from GetSerialNumber, and joins header, filter, partition, prefix,
' serial and seven unallocated zeros. ParseRFID_SSCC96 reverses this layout, using the partition
' digit to find where the prefix ends. Problems are appended to an optional ApplicationStateInfo
' instead of being thrown.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.Core.Tools

Public Class RFID

    ''' <summary>
    ''' Key under which the company prefix is read from the Mandant property manager in
    ''' GetRFID_SSCC96.
    ''' </summary>
    Private Const _man_PROP_COMPANY_PREFIX As Integer = 250203946
    ''' <summary>
    ''' RFID-96SSCC Standard Sachen aus der ISO-Norm
    ''' </summary>
    ''' <remarks></remarks>
    Private Const _rfid_SSCC_96_HEADER As Integer = 49
    ''' <summary>
    ''' Single digit written third in every generated code; the parser rejects filter digits above
    ''' 8.
    ''' </summary>
    Private Const _rfid_SSCC_96_FILTERVALUE As Integer = 2

    ''' <summary>
    ''' Generiert RFID-96SSCC Alogrithmus
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="palId"></param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Function GetRFID_SSCC96(ByVal man As Mandant, ByVal palId As Integer, Optional ByVal errors As ApplicationStateInfo = Nothing) As String
        ' Example: a 9-digit prefix gives partition 3 and an 8-digit serial, so pallet 42 yields
        ' "49" + "2" + "3" + prefix + "00000042" + "0000000", 28 digits in all; any prefix length
        ' from 6 to 12 also totals 28.
        Dim result As String
        Dim header100Str As String = ConversionHelper.ToString(_rfid_SSCC_96_HEADER)
        Dim filterValueStr As String = ConversionHelper.ToString(_rfid_SSCC_96_FILTERVALUE)
        Dim partitionValueStr As String
        ' A missing prefix yields an empty result without appending any error.
        Dim companyPrefixValStr As String = ConversionHelper.ToString(man.PropertyManager.GetValue(_man_PROP_COMPANY_PREFIX))
        If String.IsNullOrEmpty(companyPrefixValStr) Then
            result = String.Empty
        Else
            ' When the caller passes no errors object, the messages appended by the validator and
            ' here go to locally created objects the caller never sees.
            If Not ValidateCompanyPrefix_SSCC96(companyPrefixValStr, errors) Then
                If errors Is Nothing Then errors = New ApplicationStateInfo
                result = String.Empty
                errors.AppendError(1, "RFID Unternehmens-Präfix ist ungültig!")
            Else
                ' Partitionswert als 3 stellige Zahl
                partitionValueStr = ConversionHelper.ToString(12 - Len(companyPrefixValStr))
                ' Partition = 12 minus prefix length, so a prefix of 6 to 12 digits gives one
                ' digit from 6 down to 0; the string is converted to Short for the call.
                Dim serialNumberStr As String = GetSerialNumber(palId, partitionValueStr, errors)
                ' Fills the code up to 28 digits after header, filter, partition, prefix and
                ' serial.
                Dim unallocated As String = "0000000"
                ' Die ersten 2 Zeichen fest = 49 reservierter Wert laut SSCC-96 Norm
                result = header100Str & filterValueStr & partitionValueStr & companyPrefixValStr & serialNumberStr & unallocated
            End If
        End If
        ' Empty when the prefix is missing or invalid; when the pallet id is too long, the serial
        ' part is empty and the code is shorter than 28 digits.
        Return result
    End Function

    ''' <summary>
    ''' Decodiert RFID-96SSCC Fehler wenn nicht ein von 28 Zeichen Langes reine Zahlenwert eingebaut ist
    ''' </summary>
    ''' <param name="RFID_SSCC96"></param>
    ''' <remarks></remarks>
    Public Sub ParseRFID_SSCC96(ByVal RFID_SSCC96 As String, ByRef header As String, ByRef filterValue As String, ByRef partition_renamed_reserved_word As String, ByRef companyPrefix As String, ByRef serialNumber As String, ByRef unallocated As String, Optional ByVal errors As ApplicationStateInfo = Nothing)
        ' Without a caller-supplied errors object, the appended messages cannot be seen by the
        ' caller.
        If errors Is Nothing Then errors = New ApplicationStateInfo
        ' A non-numeric input leaves every ByRef output unassigned.
        If Not IsNumeric(RFID_SSCC96) Then
            errors.AppendError(5, "RFID must be signed Integer Value")
        Else
            Select Case Len(RFID_SSCC96)

                ' Layout: 2-digit header, filter at position 3, partition at position 4, then
                ' prefix, serial and unallocated digits.
                Case 28
                    header = Left(RFID_SSCC96, 2)
                    filterValue = Mid(RFID_SSCC96, 3, 1)
                    ' Header and filter are already assigned when this check or the partition
                    ' check exits early.
                    If ConversionHelper.ToInt16(filterValue) > 8 Then
                        errors.AppendErrorWithSource(5, " RFID can not be decoded as an SSCC-96 (Invalid Filter Value)", RFID_SSCC96)
                        Exit Sub
                    End If
                    partition_renamed_reserved_word = Mid(RFID_SSCC96, 4, 1)
                    ' Partition 0 to 6 maps to prefix lengths 12 down to 6, matching the range
                    ' allowed by ValidateCompanyPrefix_SSCC96.
                    If ConversionHelper.ToInt16(partition_renamed_reserved_word) >= 7 Then
                        errors.AppendErrorWithSource(5, " RFID can not be decoded as an SSCC-96 (Invalid Partition Value)", RFID_SSCC96)
                        Exit Sub
                    End If
                    Dim companyPrefixLen As Integer = 12 - ConversionHelper.ToInt16(partition_renamed_reserved_word)
                    companyPrefix = Mid(RFID_SSCC96, 5, companyPrefixLen)
                    ' The serial always ends at position 21. Example: partition 3 gives a 9-digit
                    ' prefix at 5–13 and an 8-digit serial at 14–21.
                    serialNumber = Mid(RFID_SSCC96, 5 + companyPrefixLen, 17 - companyPrefixLen)
                    ' Takes the remaining seven digits, positions 22 to 28.
                    unallocated = Mid(RFID_SSCC96, 22)
                Case Else
                    ' Any length other than 28 is reported as an unknown format.
                    errors.AppendErrorWithSource(4, " Unknown format RFID $1", My.Application.Info.Title, RFID_SSCC96)
            End Select

        End If
    End Sub

    Public Function ValidateCompanyPrefix_SSCC96(ByVal companyPrefix As String, Optional ByVal errors As ApplicationStateInfo = Nothing) As Boolean
        Dim ret As Boolean
        If errors Is Nothing Then errors = New ApplicationStateInfo
        ' Both failure branches return False and append a message; the caller's errors object only
        ' receives it if one was passed.
        If Not (IsNumeric(companyPrefix)) Then
            ret = False
            errors.AppendError(1, "RFID Unternehmens-Präfix muss ein Zahlenwert sein!")
        ElseIf Len(companyPrefix) < 6 Or Len(companyPrefix) > 12 Then
            ret = False
            errors.AppendError(2, "RFID Unternehmens-Präfix muss mindestens 6 Zeichen enthalten (max. 12)!")
        Else
            ret = True
        End If
        Return ret
    End Function


    ''' <summary>
    ''' Returns the pallet id zero-padded to the width left after the prefix, or an empty string if
    ''' the id has too many digits.
    ''' </summary>
    Private Function GetSerialNumber(ByVal palId As Integer, ByVal partition_renamed_reserved_word As Short, ByVal errors As ApplicationStateInfo) As String
        Dim serialPart As String = String.Empty
        ' Start counting from 1, because 12-(13-1) = 0, 
        ' and that means that there is no char to take = EMPTY STRING - so we will
        ' have problem when we create serial number
        Dim charsForSerialNumber As Integer = 17 - (12 - partition_renamed_reserved_word)
        ' Example: with 5 free digits, pallet 123456 has 6 digits, so 1 more is reported as
        ' required.
        If charsForSerialNumber < Len(CStr(palId)) Then
            If errors Is Nothing Then errors = New ApplicationStateInfo
            errors.AppendError(3, "Not enougth bytes for serial number please check Company Name prefix. $1 more bytes required", Len(CStr(palId)) - charsForSerialNumber)
            Return String.Empty
        End If
        ' Builds a mask of zeros, for example "00000000" for 8 digits.
        For n As Integer = 1 To charsForSerialNumber
            serialPart = serialPart & "0"

        Next
        ' The custom numeric format left-pads with zeros, so 42 with mask "00000000" becomes
        ' "00000042".
        Return palId.ToString(serialPart)
    End Function
End Class
