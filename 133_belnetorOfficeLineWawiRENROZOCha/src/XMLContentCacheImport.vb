' Caches the import content of a charge tree by node key for articles marked for XML import, in
' two variants. InitFromNodeWithStatus walks top down and stores an entry for every such node,
' even when no content exists or loading fails, with the reason in Status. InitFromNode walks
' bottom up, stores only found content and reports missing content to the given errors, while load
' exceptions propagate to the caller.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared

Public Class XMLContentCacheImport
    Inherits Dictionary(Of String, XMLContentImport)

    Public Sub New()
        MyBase.New
    End Sub

    ''' <summary>
    ''' A missing lot is also reported on the node's own Errors, and a loading exception becomes the
    ''' entry's Status instead of being thrown. Existing keys are left unchanged.
    ''' </summary>
    Public Sub InitFromNodeWithStatus(man As Mandant, node As ChargeNode, artikelCache As ArtikelCache)
        If artikelCache.IsXmlImport(node.Artikel) And Not ContainsKey(node.ToString()) Then
            Dim importContent As XMLContentImport
            Try
                importContent = XMLContentImportData.getXMLContentImport(man, node.Artikel, node.AuspraegungId, node.Charge)
                If importContent Is Nothing Then
                    Dim c As New XMLContentImport
                    c.Artikel = node.Artikel
                    c.AuspraegungId = node.AuspraegungId
                    c.Charge = node.Charge
                    c.Status = String.Format(My.Resources.errNoSourceLot, node.Artikel, node.AuspraegungId, node.Charge)
                    importContent = c
                    node.Errors.AppendError(25020, importContent.Status)
                End If
            Catch ex As Exception
                importContent = New XMLContentImport With {.Artikel = node.Artikel, .AuspraegungId = node.AuspraegungId, .Charge = node.Charge, .Status = ex.Message}
            End Try

            Add(node.ToString(), importContent)
        End If

        For Each n In node.NestedChargen
            InitFromNodeWithStatus(man, n, artikelCache)
        Next
    End Sub

    Public Sub InitFromNode(man As Mandant, node As ChargeNode, artikelCache As ArtikelCache, errors As ApplicationStateInfo)
        For Each n In node.NestedChargen
            InitFromNode(man, n, artikelCache, errors)
        Next

        If artikelCache.IsXmlImport(node.Artikel) Then
            If Not ContainsKey(node.ToString()) Then

                Dim importContent As XMLContentImport = XMLContentImportData.getXMLContentImport(man, node.Artikel, node.AuspraegungId, node.Charge)

                If importContent Is Nothing Then
                    If errors IsNot Nothing Then
                        errors.AppendError(25020, String.Format(My.Resources.errNoSourceLot, node.Artikel, node.AuspraegungId, node.Charge))
                    End If
                    ' Children were already handled, so leaving here only skips this node.
                    Exit Sub
                End If

                Add(node.ToString(), importContent)
            End If
        End If
    End Sub

End Class
