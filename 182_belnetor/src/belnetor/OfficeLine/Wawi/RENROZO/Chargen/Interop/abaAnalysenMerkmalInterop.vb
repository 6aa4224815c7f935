Imports System.Runtime.InteropServices

Namespace belnetor.OfficeLine.Wawi.RENROZO.Chargen.Interop

    ''' <summary>
    ''' COM face of a quality characteristic (173's abaAnalysenMerkmal), as dalnoViaAnalyse, abaAnalysenMerkmalKto and
    ''' abaArtikelAnalysenMerkmal hand it out.
    ''' </summary>
    <ProgId("obdeDor.abaAnalysenMerkmal")>
    <ClassInterface(ClassInterfaceType.None)>
    Public Class abaAnalysenMerkmal
        Implements obdeDor.abaAnalysenMerkmal

        Private ReadOnly _realObject As Chargen.abaAnalysenMerkmal

        Public Sub New()
            _realObject = New Chargen.abaAnalysenMerkmal
        End Sub

        Public Sub New(realObject As Chargen.abaAnalysenMerkmal)
            _realObject = realObject
        End Sub

        Public Function GetRealObject() As Chargen.abaAnalysenMerkmal
            Return _realObject
        End Function

    End Class

    ''' <summary>
    ''' COM face of the quality characteristics of a document position (173's abaAnalysenMerkmaleKto), as
    ''' BasicFunctions.goGetAnalysenMerkmaleKto hands them out and abaAnalysenMerkmalKtoDtPr takes them back.
    ''' </summary>
    <ProgId("obdeDor.abaAnalysenMerkmaleKto")>
    <ClassInterface(ClassInterfaceType.None)>
    Public Class abaAnalysenMerkmaleKto
        Implements obdeDor.abaAnalysenMerkmaleKto

        Private ReadOnly _realObject As Chargen.abaAnalysenMerkmaleKto

        Public Sub New()
            _realObject = New Chargen.abaAnalysenMerkmaleKto
        End Sub

        Public Sub New(realObject As Chargen.abaAnalysenMerkmaleKto)
            _realObject = realObject
        End Sub

        Public Function GetRealObject() As Chargen.abaAnalysenMerkmaleKto
            Return _realObject
        End Function

    End Class

End Namespace
