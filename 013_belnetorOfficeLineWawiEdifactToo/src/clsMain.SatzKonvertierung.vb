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

Partial Public Class clsMain

    ''' <summary>The customer account of a GLN (ILN), as KTO_aus_ILN finds it; "" when none.</summary>
    Public Function FKTILN(ByVal ILN As String) As String
        Dim kto As String = String.Empty
        Dim fehlernummer As Integer = 0
        KTO_aus_ILN(String.Empty, ILN, kto, fehlernummer)
        Return kto
    End Function

    ''' <summary>
    ''' Reads one incoming fixed-width record into the value fields (Wert1..10String, Wert1..3Integer, Wert1..3Decimal):
    ''' every row of EDI1[EDIBelegart]SA for record Tabellenname and version whose ELBELORTabelle is abaWert takes the
    ''' characters Pos..Pos+Lang-1 into the field khkfeldname names. False when the table has no row for the record.
    ''' </summary>
    Public Function EingabeSatzEDI1(ByVal eingabesatz As String, ByVal Tabellenname As String, ByVal version As Short, ByVal EDIBelegart As String) As Boolean
        Return SatzEinlesen("EDI1" & EDIBelegart & "SA", "Pos", "Lang", eingabesatz, Tabellenname, version)
    End Function

    ''' <summary>As EingabeSatzEDI1 with the table [EDI2[EDIBelegart]SA] and its columns Von and Laenge.</summary>
    Public Function EingabeSatzEDI2(ByVal eingabesatz As String, ByVal Tabellenname As String, ByVal version As Short, ByVal EDIBelegart As String) As Boolean
        Return SatzEinlesen("EDI2" & EDIBelegart & "SA", "Von", "Laenge", eingabesatz, Tabellenname, version)
    End Function

    Private Function SatzEinlesen(ByVal tabelle As String, ByVal spalteVon As String, ByVal spalteLaenge As String, ByVal satz As String, ByVal Tabellenname As String, ByVal version As Short) As Boolean
        Dim gefunden As Boolean = False
        Using cmd = Engine.Mandant.MainDevice.ConnectionAdoNet.RealConnection.CreateCommand()
            cmd.CommandText = "SELECT * FROM [" & tabelle.Replace("]", "]]") & "] WHERE sa = @sa AND Version = @version ORDER BY FeldID"
            Dim p = cmd.CreateParameter() : p.ParameterName = "@sa" : p.Value = Tabellenname : cmd.Parameters.Add(p)
            p = cmd.CreateParameter() : p.ParameterName = "@version" : p.Value = version : cmd.Parameters.Add(p)
            Using r = cmd.ExecuteReader()
                While r.Read()
                    gefunden = True
                    If UCase(ConversionHelper.ToString(r("ELBELORTabelle"))) <> "ABAWERT" Then Continue While
                    Dim wert As String = Mid(satz & String.Empty, ConversionHelper.ToInt32(r(spalteVon)), ConversionHelper.ToInt32(r(spalteLaenge))).Trim()
                    Select Case UCase(ConversionHelper.ToString(r("khkfeldname")))
                        Case "WERT1STRING" : _Wert1String = wert
                        Case "WERT2STRING" : _Wert2String = wert
                        Case "WERT3STRING" : _Wert3String = wert
                        Case "WERT4STRING" : _Wert4String = wert
                        Case "WERT5STRING" : _Wert5String = wert
                        Case "WERT6STRING" : _Wert6String = wert
                        Case "WERT7STRING" : _Wert7String = wert
                        Case "WERT8STRING" : _Wert8String = wert
                        Case "WERT9STRING" : _Wert9String = wert
                        Case "WERT10STRING" : _Wert10String = wert
                        Case "WERT1INTEGER" : _Wert1Integer = CShort(Val(wert))
                        Case "WERT2INTEGER" : _Wert2Integer = CShort(Val(wert))
                        Case "WERT3INTEGER" : _Wert3Integer = CShort(Val(wert))
                        Case "WERT1DECIMAL" : _Wert1Decimal = CDec(Val(wert))
                        Case "WERT2DECIMAL" : _Wert2Decimal = CDec(Val(wert))
                        Case "WERT3DECIMAL" : _Wert3Decimal = CDec(Val(wert))
                    End Select
                End While
            End Using
        End Using
        Return gefunden
    End Function

End Class
