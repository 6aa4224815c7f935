Imports System
Imports System.Text
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine

''' <summary>
''' One colouring rule. When column Eigenschaft of a row from table ObjectName compares to Wert
''' by Bedingung, read as Type, that row gets FarbeId and FarbeIdHex.
''' </summary>
Public Class ColorDefinition
    Public Eigenschaft As String
    Public Bedingung As ColorDefinitionBedingung
    Public Wert As String
    Public Type As ColorDefinitionDataType
    Public FarbeId As Integer
    Public FarbeIdHex As String
    Public ObjectName As String
End Class

Public Class ColorDefinitionHelper
    Protected Friend _man As Mandant
    Private _colorDefinitions As List(Of ColorDefinition)

    Public Property ColorDefinitions() As List(Of ColorDefinition)
        Get
            If _colorDefinitions Is Nothing Then
                _colorDefinitions = New List(Of ColorDefinition)
            End If
            Return _colorDefinitions
        End Get
        Set(ByVal value As List(Of ColorDefinition))
            _colorDefinitions = value
        End Set
    End Property
    ''' <summary>
    ''' Rules are loaded once here, for this Mandant only. Later changes to the rule table are
    ''' not seen by an existing instance.
    ''' </summary>
    Public Sub New(man As Mandant)
        _man = man
        initColorDefinitions()
    End Sub

    ''' <summary>
    ''' Rules are appended in reader order. Without ORDER BY, the order among rules, which
    ''' decides which later match wins, is whatever the database returns.
    ''' </summary>
    Private Sub initColorDefinitions()
        Dim sql As New StringBuilder
        sql.AppendFormat("SELECT * FROM abaMdeFarbenSollBelege WHERE Mandant = {0} ", _man.Id)
        Using reader As IGenericReader = _man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)
            While reader.Read
                Dim _colorDefinition As New ColorDefinition
                ' Bedingung and Type are cast without a range check. An unknown Bedingung
                ' never matches, and an unknown Type falls through to text comparison.
                _colorDefinition.Bedingung = CType(ConversionHelper.ToInt32(reader("Bedingung")), ColorDefinitionBedingung)
                _colorDefinition.Eigenschaft = ConversionHelper.ToString(reader("Eigenschaft"))
                _colorDefinition.FarbeId = ConversionHelper.ToInt32(reader("FarbeId"))
                _colorDefinition.FarbeIdHex = ConversionHelper.ToString(reader("FarbeIdHex"))
                _colorDefinition.ObjectName = ConversionHelper.ToString(reader("ObjectName"))
                _colorDefinition.Type = CType(ConversionHelper.ToInt16(reader("Type")), ColorDefinitionDataType)
                _colorDefinition.Wert = ConversionHelper.ToString(reader("Wert"))
                ColorDefinitions.Add(_colorDefinition)
            End While
        End Using
    End Sub

    ''' <summary>
    ''' Converts both the row value and the rule value to the rule's type before comparing. Any
    ''' Bedingung other than the four handled leaves the result False.
    ''' </summary>
    Private Function conditionMet(value As Object, colorDefinition As ColorDefinition) As Boolean
        Dim result As Boolean
        Select Case colorDefinition.Type
            Case ColorDefinitionDataType.TypeBoolean
                Dim valueBoolean As Boolean = ConversionHelper.ToBoolean(value)
                Dim wertBoolean As Boolean = ConversionHelper.ToBoolean(colorDefinition.Wert)
                ' Boolean ordering follows VB, where True converts to -1 and so is less than
                ' False. BigerThan therefore matches only when the value is False and Wert is
                ' True.
                If colorDefinition.Bedingung = ColorDefinitionBedingung.BigerThan Then
                    result = valueBoolean > wertBoolean
                ElseIf colorDefinition.Bedingung = ColorDefinitionBedingung.SmallerThan Then
                    result = valueBoolean < wertBoolean
                ElseIf colorDefinition.Bedingung = ColorDefinitionBedingung.Equal Then
                    result = valueBoolean = wertBoolean
                ElseIf colorDefinition.Bedingung = ColorDefinitionBedingung.NotEqual Then
                    result = valueBoolean <> wertBoolean
                Else
                End If

            Case ColorDefinitionDataType.TypeInt16, ColorDefinitionDataType.TypeInt32, ColorDefinitionDataType.TypeDecimal

                ' Int16, Int32 and Decimal rules all compare as Decimal. For example, Wert
                ' "10" with BigerThan matches a value of 10.5.
                Dim valueNumric As Decimal = ConversionHelper.ToDecimal(value)
                Dim wertNumeric As Decimal = ConversionHelper.ToDecimal(colorDefinition.Wert)
                If colorDefinition.Bedingung = ColorDefinitionBedingung.BigerThan Then
                    result = valueNumric > wertNumeric
                ElseIf colorDefinition.Bedingung = ColorDefinitionBedingung.SmallerThan Then
                    result = valueNumric < wertNumeric
                ElseIf colorDefinition.Bedingung = ColorDefinitionBedingung.Equal Then
                    result = valueNumric = wertNumeric
                ElseIf colorDefinition.Bedingung = ColorDefinitionBedingung.NotEqual Then
                    result = valueNumric <> wertNumeric
                Else
                End If

            Case ColorDefinitionDataType.TypeDate
                Dim valueDate As DateTime = ConversionHelper.ToDateTime(value)
                Dim wertDate As DateTime = ConversionHelper.ToDateTime(colorDefinition.Wert)
                ' Dates compare to the tick, time of day included, so Equal needs an exact
                ' timestamp match.
                If colorDefinition.Bedingung = ColorDefinitionBedingung.BigerThan Then
                    result = valueDate > wertDate
                ElseIf colorDefinition.Bedingung = ColorDefinitionBedingung.SmallerThan Then
                    result = valueDate < wertDate
                ElseIf colorDefinition.Bedingung = ColorDefinitionBedingung.Equal Then
                    result = valueDate = wertDate
                ElseIf colorDefinition.Bedingung = ColorDefinitionBedingung.NotEqual Then
                    result = valueDate <> wertDate
                Else
                End If
            Case ColorDefinitionDataType.TypeString
                Dim valueString As String = ConversionHelper.ToString(value)
                Dim wertString As String = ConversionHelper.ToString(colorDefinition.Wert)
                ' Uses VB string operators, which follow Option Compare, Binary by default.
                ' Under that setting "10" < "9" is True, so numbers stored as text do not
                ' order numerically.
                If colorDefinition.Bedingung = ColorDefinitionBedingung.BigerThan Then
                    result = valueString > wertString
                ElseIf colorDefinition.Bedingung = ColorDefinitionBedingung.SmallerThan Then
                    result = valueString < wertString
                ElseIf colorDefinition.Bedingung = ColorDefinitionBedingung.Equal Then
                    result = valueString = wertString
                ElseIf colorDefinition.Bedingung = ColorDefinitionBedingung.NotEqual Then
                    result = valueString <> wertString
                Else
                End If
            ' Any other Type is compared as text, exactly like TypeString.
            Case Else
                Dim valueString As String = ConversionHelper.ToString(value)
                Dim wertString As String = ConversionHelper.ToString(colorDefinition.Wert)
                If colorDefinition.Bedingung = ColorDefinitionBedingung.BigerThan Then
                    result = valueString > wertString
                ElseIf colorDefinition.Bedingung = ColorDefinitionBedingung.SmallerThan Then
                    result = valueString < wertString
                ElseIf colorDefinition.Bedingung = ColorDefinitionBedingung.Equal Then
                    result = valueString = wertString
                ElseIf colorDefinition.Bedingung = ColorDefinitionBedingung.NotEqual Then
                    result = valueString <> wertString
                Else
                End If
        End Select

        Return result
    End Function

    ''' <summary>
    ''' Reads only the first row matching clause and checks every rule for objectName in list
    ''' order. Each match overwrites Color, so the last matching rule wins. Returns 0 when no
    ''' row exists, no rule matches, or any error occurs, since exceptions are swallowed.
    ''' </summary>
    Public Function GetColor(objectName As String, clause As String) As Integer
        Dim sql As New StringBuilder
        Dim Color As Integer = 0
        Try
            ' objectName and clause go into the SQL text as given, so clause must be a
            ' complete WHERE condition for that table.
            sql.AppendFormat("SELECT * FROM {0} WHERE {1}", objectName, clause)
            Using reader As IGenericReader = _man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)
                If reader.Read Then
                    For Each definition As ColorDefinition In ColorDefinitions.Where(Function(prop) prop.ObjectName = objectName)
                        If conditionMet(reader.GetValue(ConversionHelper.ToString(definition.Eigenschaft)), definition) Then
                            Color = definition.FarbeId
                        End If
                    Next
                End If
            End Using
        Catch ex As Exception
        End Try
        Return Color
    End Function
    ''' <summary>
    ''' Same evaluation as GetColor but yields FarbeIdHex, running its own query. It returns an
    ''' empty string when nothing matches or on error. A matching rule with an empty FarbeIdHex
    ''' still overwrites an earlier hex.
    ''' </summary>
    Public Function GetColorHex(objectName As String, clause As String) As String
        Dim sql As New StringBuilder
        Dim Color As String = ""
        Try
            sql.AppendFormat("SELECT * FROM {0} WHERE {1}", objectName, clause)
            Using reader As IGenericReader = _man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)
                If reader.Read Then
                    For Each definition As ColorDefinition In ColorDefinitions.Where(Function(prop) prop.ObjectName = objectName)
                        If conditionMet(reader.GetValue(ConversionHelper.ToString(definition.Eigenschaft)), definition) Then
                            Color = definition.FarbeIdHex
                        End If
                    Next
                End If
            End Using
        Catch ex As Exception
        End Try
        Return Color
    End Function

End Class
