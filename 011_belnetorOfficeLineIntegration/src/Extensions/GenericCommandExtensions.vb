Imports Renlarex.OfficeLine.Data

Namespace Extensions
    Public Module GenericCommandExtensions
        ''' <summary>
        ''' fügt einen Datum Parameter als OA Datum ein
        ''' </summary>
        ''' <typeparam name="T">Command Typparameter</typeparam>
        ''' <param name="aCommand">Command</param>
        ''' <param name="parameterName">Paramater Name</param>
        ''' <param name="value">Wert</param>
        ''' <remarks>in OL wird nach 31.12. 9999 02:00 Uhr zu gerechnet, deshalb -2 Tage</remarks>
        <System.Runtime.CompilerServices.Extension()>
        Public Sub AppendOaDateTimeInParameter(Of T As IGenericCommand)(ByVal aCommand As T, ByVal parameterName As String, ByVal value As DateTime?)
            Dim val As Double?
            If value.HasValue Then
                ' Shifted back two days before conversion, per the remark above: a date D is
                ' written as the OA number of D minus 2.
                val = value.Value.AddDays(-2).ToOADate()
            End If
            ' A null value leaves val as Nothing, so the parameter is still appended but carries
            ' no value.
            aCommand.AppendInParameter(parameterName, GetType(Double), val)
        End Sub
    End Module
End Namespace
