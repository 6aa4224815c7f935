' The part of clsMain that no piece holds: the private fields the record builders use (currency of the SELNONIA
' variant, the INVRPT key/column table of FeldnamefuerSchlusselInTabelleErmitteln) and KonvertierterWert, which turns
' a value read for a mapping row into the text placed in the fixed-width record.
Imports System.Globalization
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Wawi.BelegEngine

Partial Public Class clsMain

    Private _wkzSELNONIA As String = String.Empty
    Private _KennungINVRP(11) As String
    Private _Spaltenname(11) As String

    ''' <summary>
    ''' The value as record text: dates as yyyyMMdd, numbers with a point and without grouping, True/False as 1/0,
    ''' everything else as its text; Nothing/DBNull give "". The caller pads or cuts it to the field width.
    ''' </summary>
    Public Function KonvertierterWert(ByVal Uebersetzung As String, ByVal art As Integer, ByVal ELBELORWertx As Object, ByVal beleg As Beleg, ByVal nLaenge As Integer) As String
        If ConversionHelper.IsNullValue(ELBELORWertx) Then Return String.Empty
        Select Case True
            Case TypeOf ELBELORWertx Is Date
                Return CDate(ELBELORWertx).ToString("yyyyMMdd", CultureInfo.InvariantCulture)
            Case TypeOf ELBELORWertx Is Boolean
                Return If(CBool(ELBELORWertx), "1", "0")
            Case TypeOf ELBELORWertx Is Decimal, TypeOf ELBELORWertx Is Double, TypeOf ELBELORWertx Is Single
                Return Convert.ToDecimal(ELBELORWertx).ToString(CultureInfo.InvariantCulture)
            Case Else
                Return Convert.ToString(ELBELORWertx, CultureInfo.InvariantCulture)
        End Select
    End Function

End Class
