' Reads single column values from ERP tables for the EDI processing and derives delivery dates,
' weeks and production order numbers for document positions. Each Wert lookup builds a SELECT of
' the caller's column name, filtered by the current Mandant from Engine.ManID plus a key. It opens
' the recordset on the main device's generic connection and returns the first row's value when it
' is not empty. On a runtime error, most lookups store a code in _mEDIFehler, call
' EDIFehlerZuweisen and return the column name or 0 instead of raising. The OhnePruefung variants
' end silently. GetLieferwoche builds on GetLiefertermin, which chooses between the fix date, the
' position date and the document date.
Option Explicit On
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Engine.Disposer
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.Core.Tools
Imports Renlarex.Core.Tools.Info
Imports Renlarex.Core.Tools.SqlStrings
Imports Renlarex.OfficeLine.Shared.Tools
Imports Renlarex.OfficeLine.Wawi
Imports Renlarex.OfficeLine.Data
Partial Public Class clsMain

    ''' <summary>
    ''' Returns column FeldnameInTabelle of ELBELORArtikelVarianten for the article and
    ''' AuspraegungID. The result is 0 when the article number is empty, no row matches or the value
    ''' is empty. It is also 0 after a runtime error, which records code 80891.
    ''' </summary>
    Public Function WertUserFeldArtikelvariantenVariant(ByRef artikelnummer As String, ByRef FeldnameInTabelle As String, ByVal ArtikelVariante As Integer) As Object

        On Error GoTo ExceptionHandler
        ' Presetting 0 means every path that finds nothing returns a number rather than Nothing.
        WertUserFeldArtikelvariantenVariant = 0

        If Not IsNullOrEmpty(artikelnummer) Then



            ' FeldnameInTabelle is inserted as raw SQL text and then reused to index the
            ' recordset, so it should be a plain column name that exists in the table. Only the
            ' article number goes through ToSqlString.
            Dim qry As String = "SELECT " & FeldnameInTabelle & "  FROM ELBELORArtikelVarianten WITH(Readuncommitted) where ELBELORArtikelVarianten.Mandant = " & Engine.ManID & " and ELBELORArtikelVarianten.Artikelnummer = " & ToSqlString(artikelnummer)
            qry &= " and ELBELORArtikelVarianten.AuspraegungID = " & ArtikelVariante
            Dim rs As IGenericRecordset
            rs = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(qry, False)
            ' EOF and BOF both false means at least one row came back. When several rows match,
            ' only the first is read.
            If Not rs.EOF And Not rs.BOF Then
                rs.MoveFirst()
                If Not rs.EOF Then
                    ' Null or empty field values are skipped, so the preset default remains the
                    ' result.
                    If Not IsNullOrEmpty(rs(FeldnameInTabelle)) Then
                        WertUserFeldArtikelvariantenVariant = rs(FeldnameInTabelle)
                    End If
                End If
            End If
            rs.Close()
            rs.Dispose()
        End If

        Exit Function
' Any runtime error in the lookup lands here. The result is reset to 0 and code 80891 goes to
' _mEDIFehler for EDIFehlerZuweisen, and the function returns normally instead of propagating the
' error.
ExceptionHandler:
        WertUserFeldArtikelvariantenVariant = 0
        _mEDIFehler = 80891
        Call EDIFehlerZuweisen()
    End Function
    ''' <summary>
    ''' Returns a column of ELBELORChargen for an article and charge as text. It builds the same
    ''' query as sWertELBELORChargen, but its parameters are ByRef. An empty article or charge gives
    ''' String.Empty without touching the database.
    ''' </summary>
    Public Function Wert_ELBELORChargen(ByRef artikelnummer As String, ByRef charge As String, ByRef FeldnameInTabelle As String) As String

        On Error GoTo ExceptionHandler
        Wert_ELBELORChargen = String.Empty

        ' VB's And evaluates both checks; either argument being empty skips the query.
        If Not IsNullOrEmpty(artikelnummer) And Not IsNullOrEmpty(charge) Then

            Dim qry As String = "SELECT " & FeldnameInTabelle & "  FROM ELBELORChargen WITH(Readuncommitted) where ELBELORChargen.Mandant = " & Engine.ManID & " and ELBELORChargen.Artikel = " & ToSqlString(artikelnummer) & " and ELBELORChargen.Charge = " & ToSqlString(charge)
            Dim rs As IGenericRecordset
            rs = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(qry, False)
            If Not rs.EOF And Not rs.BOF Then
                rs.MoveFirst()
                If Not rs.EOF Then
                    If Not IsNullOrEmpty(rs(FeldnameInTabelle)) Then
                        ' ConversionHelper.ToString turns the raw field value into the returned
                        ' text.
                        Wert_ELBELORChargen = ConversionHelper.ToString(rs(FeldnameInTabelle))
                    End If
                End If
            End If
            rs.Close()
            rs.Dispose()
        End If

        Exit Function
ExceptionHandler:
        ' After an error the column name itself becomes the result, so a return equal to
        ' FeldnameInTabelle marks a failed read rather than data. The code is the same 80891 used
        ' by the variant lookup.
        Wert_ELBELORChargen = FeldnameInTabelle
        _mEDIFehler = 80891
        Call EDIFehlerZuweisen()
    End Function
    ''' <summary>
    ''' Reads a column of abaVKPalettenPosChargen for one shipping unit of one document position.
    ''' The document is identified by pos.Parent.Handle and the position by pos.Handle. If pos or
    ''' its Parent is Nothing, the resulting error goes to the handler, which returns the column
    ''' name with code 80891.
    ''' </summary>
    Public Function sWertabaVKPalettenPosChargen(ByVal sVersandeinheit As String, ByVal FeldnameInTabelle As String, ByVal pos As BelegPosition) As String

        On Error GoTo ExceptionHandler
        sWertabaVKPalettenPosChargen = String.Empty

        If Not IsNullOrEmpty(sVersandeinheit) Then
            ' Example: Versandeinheit "V1", Parent.Handle 100 and pos.Handle 5 end the filter with
            ' "Versandeinheit = 'V1'-quoted value, BelID = 100 and BelPosID = 5".
            Dim qry As String = "SELECT " & FeldnameInTabelle & "  FROM abaVKPalettenPosChargen WITH(Readuncommitted) where abaVKPalettenPosChargen.Mandant = " & Engine.ManID & " and abaVKPalettenPosChargen.Versandeinheit = " & ToSqlString(sVersandeinheit) & " and abaVKPalettenPosChargen.BelID = " & pos.Parent.Handle & " and abaVKPalettenPosChargen.BelPosID = " & pos.Handle
            Dim rs As IGenericRecordset
            rs = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(qry, False)
            If Not rs.EOF And Not rs.BOF Then
                rs.MoveFirst()
                If Not rs.EOF Then
                    If Not IsNullOrEmpty(rs(FeldnameInTabelle)) Then
                        sWertabaVKPalettenPosChargen = ConversionHelper.ToString(rs(FeldnameInTabelle))
                    End If
                End If
            End If
            rs.Close()
            rs.Dispose()
        End If

        Exit Function
ExceptionHandler:
        sWertabaVKPalettenPosChargen = FeldnameInTabelle
        _mEDIFehler = 80891
        Call EDIFehlerZuweisen()
    End Function
    ''' <summary>
    ''' ByVal twin of Wert_ELBELORChargen with the identical query and error behaviour, so the
    ''' caller's variables are never reassigned.
    ''' </summary>
    Public Function sWertELBELORChargen(ByVal sArtikelnummer As String, ByVal sCharge As String, ByVal FeldnameInTabelle As String) As String

        On Error GoTo ExceptionHandler
        sWertELBELORChargen = String.Empty

        If Not IsNullOrEmpty(sArtikelnummer) And Not IsNullOrEmpty(sCharge) Then

            Dim qry As String = "SELECT " & FeldnameInTabelle & "  FROM ELBELORChargen WITH(Readuncommitted) where ELBELORChargen.Mandant = " & Engine.ManID & " and ELBELORChargen.Artikel = " & ToSqlString(sArtikelnummer) & " and ELBELORChargen.Charge = " & ToSqlString(sCharge)
            Dim rs As IGenericRecordset
            rs = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(qry, False)
            If Not rs.EOF And Not rs.BOF Then
                rs.MoveFirst()
                If Not rs.EOF Then
                    If Not IsNullOrEmpty(rs(FeldnameInTabelle)) Then
                        sWertELBELORChargen = ConversionHelper.ToString(rs(FeldnameInTabelle))
                    End If
                End If
            End If
            rs.Close()
            rs.Dispose()
        End If

        Exit Function
ExceptionHandler:
        sWertELBELORChargen = FeldnameInTabelle
        _mEDIFehler = 80891
        Call EDIFehlerZuweisen()
    End Function
    ''' <summary>
    ''' Reads a charge column of KHKVKBelegePositionenChargen for one position. Unlike the other
    ''' lookups, it checks how many charge rows the position has before reading.
    ''' </summary>
    Public Function sWertKHKVKBelegePositionenChargen(ByVal BelPosID As Integer, ByVal FeldnameInTabelle As String) As String

        On Error GoTo ExceptionHandler
        sWertKHKVKBelegePositionenChargen = String.Empty

        ' This lookup also requires a non-empty column name, unlike the others. If the column name
        ' is empty, the function returns String.Empty.
        If Not IsNullOrEmpty(BelPosID) And Not IsNullOrEmpty(FeldnameInTabelle) Then
            Dim qry As String = "SELECT " & FeldnameInTabelle & "  FROM KHKVKBelegePositionenChargen WITH(Readuncommitted) where KHKVKBelegePositionenChargen.Mandant = " & Engine.ManID & " and KHKVKBelegePositionenChargen.BelPosID = " & BelPosID
            Dim rs As IGenericRecordset
            rs = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(qry, False)
            If Not rs.EOF And Not rs.BOF Then
                ' Moving to the last row first lets RecordCount cover every returned row.
                ' MoveFirst then returns to the first row before the value is read.
                rs.MoveLast()
                ' Several charge rows for one position raise code 50119 and leave the result
                ' empty, unless Tabellenversion is 69. Example: two rows with Tabellenversion 68
                ' give 50119 and String.Empty. Two rows with version 69 return the first row's
                ' value.
                If rs.RecordCount > 1 And Tabellenversion <> 69 Then
                    _mEDIFehler = 50119
                    Call EDIFehlerZuweisen()
                Else
                    rs.MoveFirst()
                    If Not rs.EOF Then
                        If Not IsNullOrEmpty(rs(FeldnameInTabelle)) Then
                            sWertKHKVKBelegePositionenChargen = ConversionHelper.ToString(rs(FeldnameInTabelle))
                        End If
                    End If
                End If
            End If
            rs.Close()
            rs.Dispose()
        End If

        Exit Function
ExceptionHandler:
        sWertKHKVKBelegePositionenChargen = FeldnameInTabelle
        _mEDIFehler = 80891
        Call EDIFehlerZuweisen()
    End Function
    ''' <summary>
    ''' Reads a column of ELBELORArtikel for an article. It returns Nothing for an empty article
    ''' number, a missing row or an empty value. ignoreError decides whether a runtime error is
    ''' recorded or swallowed.
    ''' </summary>
    Public Function oWertELBELORArtikel(ByRef Artikelnummer As String, ByRef FeldnameInTabelle As String, ByVal ignoreError As Boolean) As Object
        On Error GoTo FehlerLabel

        If Not IsNullOrEmpty(Artikelnummer) Then
            Dim qry As String = "SELECT " & FeldnameInTabelle & "  FROM ELBELORArtikel WITH(Readuncommitted) where ELBELORArtikel.Mandant = " & Engine.ManID & " and ELBELORArtikel.Artikelnummer = " & ToSqlString(Artikelnummer)
            Dim rs As IGenericRecordset
            rs = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(qry, False)
            If Not rs.EOF And Not rs.BOF Then
                rs.MoveFirst()
                If Not rs.EOF Then
                    If Not IsNullOrEmpty(rs(FeldnameInTabelle)) Then
                        ' Returns the value after closing the recordset. Nothing is returned when there
                        ' is no row or the value is empty.
                        oWertELBELORArtikel = rs(FeldnameInTabelle)
                        rs.Close()
                        rs.Dispose()
                        Return oWertELBELORArtikel
                    End If
                End If
            End If
            rs.Close()
            rs.Dispose()
        End If
        ' This Return sits before the label so the normal path never falls into the error handling
        ' below.
        Return Nothing

FehlerLabel:
        ' With ignoreError False, the column name is returned and code 50891 is recorded. With
        ' ignoreError True, the error is dropped and Nothing is returned.
        If ignoreError = False Then
            oWertELBELORArtikel = FeldnameInTabelle
            _mEDIFehler = 50891
            Call EDIFehlerZuweisen()
        Else
            Return Nothing
        End If
        Return oWertELBELORArtikel
    End Function
    ''' <summary>
    ''' Same variant lookup as WertUserFeldArtikelvariantenVariant, but it defaults to Nothing
    ''' instead of 0. On error it returns the column name with code 50892.
    ''' </summary>
    Public Function oWertELBELORArtikelVarianten(ByRef Artikelnummer As String, ByRef AuspraegungID As Integer, ByRef FeldnameInTabelle As String) As Object
        On Error GoTo ExceptionHandler
        oWertELBELORArtikelVarianten = Nothing

        If Not IsNullOrEmpty(Artikelnummer) Then
            Dim qry As String = "SELECT " & FeldnameInTabelle & "  FROM ELBELORArtikelVarianten WITH(Readuncommitted) where ELBELORArtikelVarianten.Mandant = " & Engine.ManID & " and ELBELORArtikelVarianten.Artikelnummer = " & ToSqlString(Artikelnummer) & " and ELBELORArtikelVarianten.AuspraegungID =" & AuspraegungID
            Dim rs As IGenericRecordset
            rs = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(qry, False)
            If Not rs.EOF And Not rs.BOF Then
                rs.MoveFirst()
                If Not rs.EOF Then
                    If Not IsNullOrEmpty(rs(FeldnameInTabelle)) Then
                        oWertELBELORArtikelVarianten = rs(FeldnameInTabelle)
                    End If
                End If
            End If
            rs.Close()
            rs.Dispose()
        End If

        Exit Function
ExceptionHandler:
        oWertELBELORArtikelVarianten = FeldnameInTabelle
        _mEDIFehler = 50892
        Call EDIFehlerZuweisen()
    End Function
    ''' <summary>
    ''' Reads a column of KHKVKBelegepositionen. The Positionsnummer argument is compared with
    ''' BelPosID. It returns Nothing when there is no row or no value, and the column name plus code
    ''' 50893 on error.
    ''' </summary>
    Public Function oWertKHKVKBelegePositionen(ByRef Positionsnummer As Integer, ByRef FeldnameInTabelle As String) As Object
        On Error GoTo ExceptionHandler
        oWertKHKVKBelegePositionen = Nothing

        If Not IsNullOrEmpty(Positionsnummer) Then
            Dim qry As String = "SELECT " & FeldnameInTabelle & "  FROM KHKVKBelegepositionen WITH(Readuncommitted) where KHKVKBelegepositionen.Mandant = " & Engine.ManID & " and KHKVKBelegepositionen.BelPosID = " & Positionsnummer
            Dim rs As IGenericRecordset
            rs = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(qry, False)
            If Not rs.EOF And Not rs.BOF Then
                rs.MoveFirst()
                If Not rs.EOF Then
                    If Not IsNullOrEmpty(rs(FeldnameInTabelle)) Then
                        oWertKHKVKBelegePositionen = rs(FeldnameInTabelle)
                    End If
                End If
            End If
            rs.Close()
            rs.Dispose()
        End If

        Exit Function
ExceptionHandler:
        oWertKHKVKBelegePositionen = FeldnameInTabelle
        _mEDIFehler = 50893
        Call EDIFehlerZuweisen()
    End Function

    ''' <summary>
    ''' Same query as oWertKHKVKBelegePositionen, but the handler is empty. An error yields whatever
    ''' result was assigned by then, normally Nothing, and no error code is set.
    ''' </summary>
    Public Function oWertKHKVKBelegePositionenOhnePruefung(ByRef Positionsnummer As Integer, ByRef FeldnameInTabelle As String) As Object
        On Error GoTo ExceptionHandler
        oWertKHKVKBelegePositionenOhnePruefung = Nothing

        If Not IsNullOrEmpty(Positionsnummer) Then
            Dim qry As String = "SELECT " & FeldnameInTabelle & "  FROM KHKVKBelegepositionen WITH(Readuncommitted) where KHKVKBelegepositionen.Mandant = " & Engine.ManID & " and KHKVKBelegepositionen.BelPosID = " & Positionsnummer
            Dim rs As IGenericRecordset
            rs = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(qry, False)
            If Not rs.EOF And Not rs.BOF Then
                rs.MoveFirst()
                If Not rs.EOF Then
                    If Not IsNullOrEmpty(rs(FeldnameInTabelle)) Then
                        oWertKHKVKBelegePositionenOhnePruefung = rs(FeldnameInTabelle)
                    End If
                End If
            End If
            rs.Close()
            rs.Dispose()
        End If

        Exit Function
ExceptionHandler:
    End Function

    ''' <summary>
    ''' Silent lookup in KHKEKBelegepositionen by BelPosID. Errors return the result assigned so far
    ''' without recording a code.
    ''' </summary>
    Public Function oWertKHKEKBelegePositionenOhnePruefung(ByRef Positionsnummer As Integer, ByRef FeldnameInTabelle As String) As Object
        On Error GoTo ExceptionHandler
        oWertKHKEKBelegePositionenOhnePruefung = Nothing

        If Not IsNullOrEmpty(Positionsnummer) Then
            Dim qry As String = "SELECT " & FeldnameInTabelle & "  FROM KHKEKBelegepositionen WITH(Readuncommitted) where KHKEKBelegepositionen.Mandant = " & Engine.ManID & " and KHKEKBelegepositionen.BelPosID = " & Positionsnummer
            Dim rs As IGenericRecordset
            rs = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(qry, False)
            If Not rs.EOF And Not rs.BOF Then
                rs.MoveFirst()
                If Not rs.EOF Then
                    If Not IsNullOrEmpty(rs(FeldnameInTabelle)) Then
                        oWertKHKEKBelegePositionenOhnePruefung = rs(FeldnameInTabelle)
                    End If
                End If
            End If
            rs.Close()
            rs.Dispose()
        End If

        Exit Function
ExceptionHandler:
    End Function

    ''' <summary>
    ''' Checked lookup in KHKEKBelegepositionen. It shares error code 50893 with the KHKVK position
    ''' lookup, so the code alone does not tell which table failed.
    ''' </summary>
    Public Function oWertKHKEKBelegePositionen(ByRef Positionsnummer As Integer, ByRef FeldnameInTabelle As String) As Object
        On Error GoTo ExceptionHandler
        oWertKHKEKBelegePositionen = Nothing

        If Not IsNullOrEmpty(Positionsnummer) Then
            Dim qry As String = "SELECT " & FeldnameInTabelle & "  FROM KHKEKBelegepositionen WITH(Readuncommitted) where KHKEKBelegepositionen.Mandant = " & Engine.ManID & " and KHKEKBelegepositionen.BelPosID = " & Positionsnummer
            Dim rs As IGenericRecordset
            rs = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(qry, False)
            If Not rs.EOF And Not rs.BOF Then
                rs.MoveFirst()
                If Not rs.EOF Then
                    If Not IsNullOrEmpty(rs(FeldnameInTabelle)) Then
                        oWertKHKEKBelegePositionen = rs(FeldnameInTabelle)
                    End If
                End If
            End If
            rs.Close()
            rs.Dispose()
        End If

        Exit Function
ExceptionHandler:
        oWertKHKEKBelegePositionen = FeldnameInTabelle
        _mEDIFehler = 50893
        Call EDIFehlerZuweisen()
    End Function
    ''' <summary>
    ''' Reads a column of the KHKVKBelege header row by BelID. It returns Nothing when nothing is
    ''' found, and the column name with code 50895 on error.
    ''' </summary>
    Public Function oWertKHKVKBelege(ByRef Belid As Integer, ByRef FeldnameInTabelle As String) As Object
        On Error GoTo ExceptionHandler
        oWertKHKVKBelege = Nothing

        If Not IsNullOrEmpty(Belid) Then
            Dim qry As String = "SELECT " & FeldnameInTabelle & "  FROM KHKVKBelege WITH(Readuncommitted) where KHKVKBelege.Mandant = " & Engine.ManID & " and KHKVKBelege.BelID = " & Belid
            Dim rs As IGenericRecordset
            rs = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(qry, False)
            If Not rs.EOF And Not rs.BOF Then
                rs.MoveFirst()
                If Not rs.EOF Then
                    If Not IsNullOrEmpty(rs(FeldnameInTabelle)) Then
                        oWertKHKVKBelege = rs(FeldnameInTabelle)
                    End If
                End If
            End If
            rs.Close()
            rs.Dispose()
        End If

        Exit Function
ExceptionHandler:
        oWertKHKVKBelege = FeldnameInTabelle
        _mEDIFehler = 50895
        Call EDIFehlerZuweisen()
    End Function
    ''' <summary>
    ''' Silent counterpart of oWertKHKVKBelege: same query, and an error records nothing.
    ''' </summary>
    Public Function oWertKHKVKBelegeOhnePruefung(ByRef Belid As Integer, ByRef FeldnameInTabelle As String) As Object
        On Error GoTo ExceptionHandler
        oWertKHKVKBelegeOhnePruefung = Nothing

        If Not IsNullOrEmpty(Belid) Then
            Dim qry As String = "SELECT " & FeldnameInTabelle & "  FROM KHKVKBelege WITH(Readuncommitted) where KHKVKBelege.Mandant = " & Engine.ManID & " and KHKVKBelege.BelID = " & Belid
            Dim rs As IGenericRecordset
            rs = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(qry, False)
            If Not rs.EOF And Not rs.BOF Then
                rs.MoveFirst()
                If Not rs.EOF Then
                    If Not IsNullOrEmpty(rs(FeldnameInTabelle)) Then
                        oWertKHKVKBelegeOhnePruefung = rs(FeldnameInTabelle)
                    End If
                End If
            End If
            rs.Close()
            rs.Dispose()
        End If

        Exit Function
ExceptionHandler:
    End Function

    ''' <summary>
    ''' Silent lookup in KHKEKBelege by BelID; errors are neither recorded nor passed on.
    ''' </summary>
    Public Function oWertKHKEKBelegeOhnePruefung(ByRef Belid As Integer, ByRef FeldnameInTabelle As String) As Object
        On Error GoTo ExceptionHandler
        oWertKHKEKBelegeOhnePruefung = Nothing

        If Not IsNullOrEmpty(Belid) Then
            Dim qry As String = "SELECT " & FeldnameInTabelle & "  FROM KHKEKBelege WITH(Readuncommitted) where KHKEKBelege.Mandant = " & Engine.ManID & " and KHKEKBelege.BelID = " & Belid
            Dim rs As IGenericRecordset
            rs = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(qry, False)
            If Not rs.EOF And Not rs.BOF Then
                rs.MoveFirst()
                If Not rs.EOF Then
                    If Not IsNullOrEmpty(rs(FeldnameInTabelle)) Then
                        oWertKHKEKBelegeOhnePruefung = rs(FeldnameInTabelle)
                    End If
                End If
            End If
            rs.Close()
            rs.Dispose()
        End If

        Exit Function
ExceptionHandler:
    End Function

    ''' <summary>
    ''' Checked lookup in KHKEKBelege by BelID, recording code 50896 and returning the column name
    ''' on error.
    ''' </summary>
    Public Function oWertKHKEKBelege(ByRef Belid As Integer, ByRef FeldnameInTabelle As String) As Object
        On Error GoTo ExceptionHandler
        oWertKHKEKBelege = Nothing

        If Not IsNullOrEmpty(Belid) Then
            Dim qry As String = "SELECT " & FeldnameInTabelle & "  FROM KHKEKBelege WITH(Readuncommitted) where KHKEKBelege.Mandant = " & Engine.ManID & " and KHKEKBelege.BelID = " & Belid
            Dim rs As IGenericRecordset
            rs = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(qry, False)
            If Not rs.EOF And Not rs.BOF Then
                rs.MoveFirst()
                If Not rs.EOF Then
                    If Not IsNullOrEmpty(rs(FeldnameInTabelle)) Then
                        oWertKHKEKBelege = rs(FeldnameInTabelle)
                    End If
                End If
            End If
            rs.Close()
            rs.Dispose()
        End If

        Exit Function
ExceptionHandler:
        oWertKHKEKBelege = FeldnameInTabelle
        _mEDIFehler = 50896
        Call EDIFehlerZuweisen()
    End Function
    ''' <summary>
    ''' Finds the BelID in ELBELORPpsFaBelegeBedarfVerursacher whose ReferenzID equals the
    ''' position's VorgangspositionsHandle, with VerursacherTyp 0. It returns that BelID as text. A
    ''' position without a VorgangspositionsHandle gives String.Empty at once. There is no error
    ''' handler here, so failures reach the caller.
    ''' </summary>
    Private Function GetProdAuftragNr(ByRef pos As BelegPosition) As String
        If IsNullOrEmpty(pos.VorgangspositionsHandle) Then Return String.Empty
        Dim prodAuftragBelId As Long
        Dim BedarfsaufloesungCondition As String = "Mandant = " & Engine.ManID()
        BedarfsaufloesungCondition &= " AND VerursacherTyp = 0"
        BedarfsaufloesungCondition &= " AND ReferenzID = " & pos.VorgangspositionsHandle
        ' Example: handle 4711 produces the condition "Mandant = m AND VerursacherTyp = 0 AND
        ' ReferenzID = 4711". A found BelID 123 is converted with ToInt32 into the Long and
        ' returned as "123".
        prodAuftragBelId = ConversionHelper.ToInt32(Engine.Mandant.MainDevice.Lookup.GetValue("BelID", "ELBELORPpsFaBelegeBedarfVerursacher WITH (ReadUnCommitted)", BedarfsaufloesungCondition))

        If Not IsNullOrEmpty(prodAuftragBelId) Then
            Return ConversionHelper.ToString(prodAuftragBelId)
        Else
            Return String.Empty
        End If
    End Function

    Private Function GetLiefertermin(oBeleg As Beleg, belegPosition As BelegPosition, useFixtermin As Boolean) As Date
        ' wir nehmen die Termine aus der Position wenn es keine gibt aus dem Beleg
        Dim fixTermin As Date
        ' The fix date applies only when the caller asks for it, the document has the
        ' USER_Fixtermin user property and that value converts to a valid date. Otherwise
        ' fixTermin keeps its default and the code falls through to the position or document date.
        If useFixtermin Then
            If oBeleg.UserProperties.Contains("USER_Fixtermin") Then fixTermin = ConversionHelper.ToDateTime(oBeleg.UserProperties("USER_Fixtermin").Value)
            If DateTimeHelper.IsValidDate(fixTermin) Then
                Return fixTermin
            End If
        End If
        ' Passing Nothing for the position selects the document's own Liefertermin; the position
        ' date is otherwise taken as it is.
        If belegPosition IsNot Nothing Then
            Return belegPosition.Liefertermin
        Else
            Return oBeleg.Liefertermin
        End If
    End Function

    ''' <summary>
    ''' Converts the chosen delivery date into a calendar week number using the same fix-date,
    ''' position and document order as GetLiefertermin.
    ''' </summary>
    Private Function GetLieferwoche(oBeleg As Beleg, belegPosition As BelegPosition, useFixtermin As Boolean) As Long
        ' .Date drops the time part, so only the day decides the week.
        Dim lieferTermin As Date = GetLiefertermin(oBeleg, belegPosition, useFixtermin).Date
        ' CalendarWeekDIN1355 computes the week from the date, and ToInt32 supplies the value that
        ' is widened to the Long result.
        Return CalendarWeekDIN1355.FromDate(lieferTermin).ToInt32
    End Function

End Class
