''' <summary>
''' Holds one article's texts and XML import/export flags, as filled and cached by ArtikelCache.
''' </summary>
Public Class ArtikelXMLHelper
    Public Artikel As String
    Public Bezeichnung1 As String
    Public Matchcode As String
    Public IsXmlImport As Boolean
    Public IsXmlExport As Boolean
End Class
