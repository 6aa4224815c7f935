' Turns a string naming document positions into a list of positive BelPosId values joined by a
' delimiter, with a comma as the default. It reads either BelegId::BelPosId pairs or entries that
' carry a BelPosID parameter, and returns an empty string on empty input.
Imports Renlarex.Core
Imports Renlarex.Core.Tools


Public Class BelegfreigabeHelper


    Public Shared Function GetBelPosIdList(setOfBelPosId As String, Optional del As String = ",") As String

        GetBelPosIdList = String.Empty

        If Info.IsNullOrEmpty(setOfBelPosId) Then
            Exit Function
        End If

        If InStr(1, setOfBelPosId, "::") > 0 Then
            ' this is a list of BelegId::BelPosId pairs

            Dim cBelPosIdList As Integer = Expression.Count(setOfBelPosId, ",")

            For i As Integer = 1 To cBelPosIdList

                Dim sBelegIdBelPosIdPair As String = Expression.Parse(setOfBelPosId, CShort(i), ",")

                If InStr(1, sBelegIdBelPosIdPair, "::") > 0 Then

                    ' The ID is the text after the first "::", so the pair "12::34" yields 34.
                    Dim BelPosId As Integer = ConversionHelper.ToInt32(Mid(sBelegIdBelPosIdPair, InStr(1, sBelegIdBelPosIdPair, "::") + 2))
                    ' IDs that are zero, negative or unparsable are skipped, so they never reach
                    ' the output.
                    If BelPosId > 0 Then
                        ' The delimiter goes only between values, so the result has no leading or
                        ' trailing delimiter.
                        If Len(GetBelPosIdList) > 0 Then GetBelPosIdList += del
                        GetBelPosIdList += BelPosId.ToString
                    End If

                End If

            Next i

        Else

            Dim c As Integer = Expression.Count(setOfBelPosId)

            For i As Integer = 1 To c

                Dim parameters As String = Expression.Parse(setOfBelPosId, CShort(i))
                ' Semicolons become commas before the parameter lookup.
                parameters = StringHelper.ReplaceString(parameters, ";", ",")

                ' When BelPosID is missing, the default "0" gives 0, and the check below then
                ' drops the entry.
                Dim BelPosId As Integer = CInt(Expression.GetParameter(parameters, "BelPosID", "0"))

                If BelPosId > 0 Then

                    If Len(GetBelPosIdList) > 0 Then GetBelPosIdList += del
                    GetBelPosIdList += BelPosId.ToString

                End If

            Next i

        End If

    End Function


End Class
