' Reads two print-mode settings of a Mandant through its PropertyManager and turns the stored
' numbers into print-mode enum values.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.Core.Tools

Imports belnetor.OfficeLine.Integration

#Region "Namespace Imports"

#End Region

Public Class BasicFunctions

    Public Shared Function DruckModusBerichte(ByVal man As Mandant) As abaEnum.DruckModusBerichte

        Dim tmp As Integer = ConversionHelper.ToInt16(man.PropertyManager.GetValue(40039))

        ' Only -1, the Visual Basic value of True, selects Excel; any other number gives Standard.
        If tmp = -1 Then
            Return abaEnum.DruckModusBerichte.Excel
        Else
            Return abaEnum.DruckModusBerichte.Standard
        End If

    End Function

    Public Shared Function DruckModusBelegdruck(ByVal man As Mandant) As abaEnum.DruckModusAbf

        Return ConversionHelper.ToInt16(man.PropertyManager.GetValue(40029))

    End Function

End Class
