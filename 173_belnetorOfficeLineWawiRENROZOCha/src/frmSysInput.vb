' Modal input dialog that asks for one value and hands it back through a shared ParameterBag. On
' Load it reads its caption, label, tag and expected value type from the "OpenArgs" string,
' pre-fills any given "KeyValue" and shows an optional "Status" text. Each text change re-runs
' ValidateInput to enable or disable OK. OK validates again, then writes "Pass", "KeyValue" and
' "PressOk" back into the bag. Cancel restores the original text and writes only "Pass", so the
' caller must assign ParameterBag before showing the form and read the bag after it closes.
Imports System.Windows.Forms
Imports belnetor.OfficeLine.basStandard
Imports Renlarex.OfficeLine.basNLSConst
Imports Renlarex.OfficeLine.Wawi.Basic.bfct
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Security
Imports Renlarex.Core.Tools
Imports Renlarex.Core.Tools.Expression
Imports Renlarex.Core.Tools.StringHelper
Imports Renlarex.Core.Tools.XmlHelper
Imports Renlarex.OfficeLine.basDefaultFormat
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports System.ComponentModel
Imports Renlarex.Core.Tools.ConversionHelper
Imports Renlarex.Core.Tools.DateTimeHelper
Imports System.Diagnostics

Friend Class frmSysInput
	Inherits System.Windows.Forms.Form

    Private Const _modulname As String = "frmSysInput"
    ''' <summary>
    ''' Holds the incoming "KeyValue" as text so Cancel can put it back into the text box; it stays
    ''' Nothing when no "KeyValue" was passed.
    ''' </summary>
    Private _mvntOldValue As String
    Private _dataFormat As String = String.Empty
    Private _mVarType As VariantType
    ''' <summary>
    ''' Starts False and nothing in this form sets it, so empty input always fails validation.
    ''' </summary>
    Private _leereEingabeZulaessig As Boolean = False

    ''' <summary>
    ''' Must be assigned by the caller before the form loads, because Load reads "OpenArgs" from it
    ''' without a null check.
    ''' </summary>
    Public ParameterBag As ParameterBag

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        txtKey.Text = _mvntOldValue
        ' Only "Pass" is written on cancel, so "KeyValue" in the bag keeps whatever value the
        ' caller put there.
        ParameterBag.ShortValues.Item("Pass") = ConversionHelper.ToInt16(False)
        Me.Hide()
        Me.Close()
    End Sub

    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
        Dim errorText As String

        ' Validation is repeated here even though OK is already disabled for invalid text, so the
        ' value is checked once more before it is written back.
        If ValidateInput() = False Then
            errorText = LoadResString(1107) & vbNewLine & vbNewLine
            errorText = errorText & ReplaceString(LoadResString(1108), lblKey.Text)
            Message(errorText, MessageBoxButtons.OK, Nothing)

            ' A failing Focus call is ignored here so the error message path cannot raise a second
            ' error.
            On Error Resume Next

            txtKey.Focus()

            'Kein Fehler
            On Error GoTo 0
            Exit Sub
        End If


        ParameterBag.ShortValues.Item("Pass") = ConversionHelper.ToInt16(True)
        ParameterBag.ObjectValues.Item("KeyValue") = txtKey.Text
        ' -1 is the numeric form of VB True; callers can test "PressOk" to tell OK apart from
        ' Cancel.
        ParameterBag.ObjectValues.Item("PressOk") = -1
        Me.Hide()
        Me.Close()
    End Sub

    Private Sub frmSysInput_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim s As String

        s = ParameterBag.StringValues.Item("OpenArgs")

        Me.Text = GetParameter(s, "Caption")
        lblKey.Text = GetParameter(s, "KeyLabel")
        txtKey.Tag = GetParameter(s, "KeyTag")

        On Error Resume Next


        'Fehlerbehandlung-------------------------------------------
        On Error GoTo 0
        If Err.Number Then
            Debug.Print("Fehler bei Format zuweisen: " & Err.Description)
        End If
        On Error GoTo 0

        Dim varType As String

        varType = GetParameter(s, "VarType")

        _mVarType = VariantType.String
        ' CStr of a VariantType gives its numeric code, so "VarType" must be passed as a number:
        ' for example "3" selects Integer and "11" selects Boolean. Any other text, including a
        ' missing parameter, falls back to String.
        Select Case varType
            Case CStr(VariantType.Boolean)
                _mVarType = VariantType.Boolean
            Case CStr(VariantType.Byte)
                _mVarType = VariantType.Byte
            Case CStr(VariantType.Decimal)
                _mVarType = VariantType.Decimal
            Case CStr(VariantType.Date)
                _mVarType = VariantType.Date
            Case CStr(VariantType.Short)
                _mVarType = VariantType.Short
            Case CStr(VariantType.Integer)
                _mVarType = VariantType.Integer
            Case CStr(VariantType.Decimal)
                _mVarType = VariantType.Decimal
            Case CStr(VariantType.Double)
                _mVarType = VariantType.Double
            Case Else
                _mVarType = VariantType.String
        End Select

        If ParameterBag.ExistParameter("KeyValue") = True Then
            txtKey.Text = ConversionHelper.ToString(ParameterBag.ObjectValues.Item("KeyValue"))
            _mvntOldValue = ConversionHelper.ToString(ParameterBag.ObjectValues.Item("KeyValue"))
        End If

        If ParameterBag.ExistParameter("Status") = True Then
            lblStatus.Text = ConversionHelper.ToString(ParameterBag.ObjectValues.Item("Status"))
            lblStatus.Visible = True
        Else
            lblStatus.Visible = False
        End If
        ' Called with showMessage False and the result is discarded, so no message box can appear
        ' while the form is loading.
        SilentatValue(False)
        ' Sets the OK button's initial state from the pre-filled text, so an empty or unparsable
        ' start value opens the dialog with OK disabled.
        enableOkButton()

    End Sub

    Private Function SilentatValue(ByRef showMessage As Boolean) As Boolean

        Dim errorText As String

        'Fehlerbehandlung-------------------------------------------
        On Error Resume Next
        Err.Clear()

        If Err.Number Then
            If showMessage Then
                errorText = LoadResString(1107) & vbNewLine & vbNewLine
                errorText = errorText & ReplaceString(LoadResString(1108), lblKey.Text)
                Message(errorText, MessageBoxButtons.OK, Nothing)
            End If
        Else
            SilentatValue = True
        End If


    End Function

    ''' <summary>
    ''' Returns True when the text converts to the type chosen in Load. Any conversion exception
    ''' counts as invalid: with type Short, "12" passes but "40000" overflows CShort and returns
    ''' False. A Byte value of "256" fails the same way.
    ''' </summary>
    Private Function ValidateInput() As Boolean

        Dim anyVal As Object

        ValidateInput = True

        anyVal = txtKey.Text
        If _leereEingabeZulaessig = False Then
            If String.IsNullOrEmpty(ConversionHelper.ToString(anyVal)) = True Then
                Return False
            End If
        End If

        Try
            Select Case _mVarType
                Case VariantType.Boolean
                    anyVal = ConversionHelper.ToBoolean(anyVal)
                Case VariantType.Byte
                    anyVal = CByte(anyVal)
                Case VariantType.Date
                    ' Date text is checked with IsValidDate before CDate, so a rejected date
                    ' returns False without relying on the conversion to throw.
                    If IsValidDate(anyVal) = True Then
                        anyVal = CDate(anyVal)
                    Else
                        Return False
                    End If
                Case VariantType.Short
                    anyVal = CShort(anyVal)
                Case VariantType.Integer
                    anyVal = CInt(anyVal)
                Case VariantType.Decimal
                    anyVal = CDec(anyVal)
                Case VariantType.Double
                    anyVal = CDbl(anyVal)
                Case Else
                    anyVal = CStr(anyVal)

            End Select
        Catch ex As Exception
            Return False
        End Try

    End Function

    Private Sub enableOkButton()
        ' Runs on every keystroke through TextChanged, so the button always matches the current
        ' text.
        cmdOk.Enabled = ValidateInput()
    End Sub


    Private Sub txtKey_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtKey.TextChanged
        enableOkButton()
    End Sub
    Private Sub txtKey_Validating(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles txtKey.Validating
        Dim Cancel As Boolean = eventArgs.Cancel
        eventArgs.Cancel = Cancel
    End Sub
    Private Sub txtKey_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtKey.Validated

    End Sub

End Class
