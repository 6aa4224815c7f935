''' <summary>
''' Holds Verursacher entries in a list with linear lookups by VerursacherHandle. Exists reports
''' whether any entry matches, and Find returns the first match or Nothing when none does, including
''' on an empty list. Duplicates are allowed, so Find can hide later entries with the same handle.
''' </summary>
Public Class VerursacherCollection
    Inherits List(Of Verursacher)

    Friend Overloads Function Exists(ByVal verursacherHandle As Integer) As Boolean
        For Each VerursacherEntry As Verursacher In Me
            If VerursacherEntry.VerursacherHandle = verursacherHandle Then
                Return True
            End If
        Next
        Return False
    End Function

    Friend Overloads Function Find(ByVal verursacherHandle As Integer) As Verursacher
        For Each VerursacherEntry As Verursacher In Me
            If VerursacherEntry.VerursacherHandle = verursacherHandle Then
                Return VerursacherEntry
            End If
        Next
        Return Nothing
    End Function

End Class
