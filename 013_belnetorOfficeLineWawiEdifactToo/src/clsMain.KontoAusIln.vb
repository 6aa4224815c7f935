' Resolves trading-partner identifiers from EDI data against the mandant's address and account
' tables, reads single columns from the article master, and converts amounts between currencies.
' Each lookup procedure receives its values ByRef, runs a read query limited to the mandant in
' ManID, and writes Kto, ILN or Adressnummer back only when exactly one row is found. Otherwise it
' stores a numeric code in Fehlernummer, but only when no earlier code is present, so the first
' failure in a chain of calls is the one that is kept. The shared fields _programmversion,
' _globalVersion, _adressgruppe and _crossdocking choose which query runs and whether an ambiguous
' hit is accepted. The article readers report failures through _mEDIFehler and EDIFehlerZuweisen.
Imports System.Runtime.InteropServices
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports belnetor.OfficeLine.Wawi.Edifact.Shared
Imports belnetor.Shared

Partial Public Class clsMain

    ''' <summary>
    ''' Builds SQL that totals the weights and quantity over sales document positions, each weight
    ''' multiplied by Menge. For example, a position with USER_Bruttogewicht 2.5 and Menge 4 adds 10
    ''' to gsBrutto. The text ends with the mandant filter, so more conditions can be appended with
    ''' "and".
    ''' </summary>
    Public Function LS_Summen() As String
        Return "SELECT convert(money,sum(KHKVKBelegePositionen.USER_Bruttogewicht*KHKVKBelegePositionen.Menge)) AS gsBrutto," & _
               " convert(money,sum(KHKVKBelegePositionen.USER_Nettogewicht*KHKVKBelegePositionen.Menge)) AS gsNetto," & _
               " convert(money,sum(KHKVKBelegePositionen.USER_Taragewicht*KHKVKBelegePositionen.Menge)) AS gsTara," & _
               " convert(money,sum(KHKVKBelegePositionen.Menge*1)) AS gsMenge" & _
               " FROM KHKVKBelegePositionen WITH(Readuncommitted)" & _
               " WHERE KHKVKBelegePositionen.Mandant = " & ManID
    End Function


    ''' <summary>
    ''' Looks up the stored account and its address ILN for a given account number. With one hit,
    ''' Kto is replaced by the stored value and ILN is overwritten only when the stored ILN is not
    ''' empty. With several hits nothing is changed and no code is set.
    ''' </summary>
    Public Sub ILN_AUS_KTO(ByRef ADRCode As String, ByRef ILN As String, ByRef Kto As String, ByRef Fehlernummer As Integer)
        If ADRCode = "BY" Then
        End If

        ' With no account number the procedure returns at once and leaves ILN and Fehlernummer
        ' untouched.
        If IsNullOrEmpty(Kto) Then
            Return
        End If

        ' The trimmed value is written back to the caller's variable even if no row is found
        ' later.
        Kto = Trim(Kto)
        Dim rs As IGenericRecordset
        Dim str As String

        ' Kto is used as a LIKE pattern without added wildcards, so it acts as an exact match
        ' unless it contains wildcard characters itself.
        str = "SELECT ELBELORKontokorrent.kto, ELBELORAdressen.USER_ILN, " & _
              " ELBELORAdressen.matchcode, ELBELORAdressen.Adresse " & _
              " FROM ELBELORKontokorrent  WITH(Readuncommitted)" & _
              " INNER JOIN ELBELORAdressen WITH(Readuncommitted)" & _
              " ON (ELBELORAdressen.Adresse = ELBELORKontokorrent.Adresse and ELBELORAdressen.Mandant =  ELBELORKontokorrent.Mandant) where " & _
              " ELBELORKontokorrent.Mandant = " & ManID & " and ELBELORKontokorrent.kto like " & ToSqlString(Kto)

        rs = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(str)

        If rs.EOF = False And rs.BOF = False Then
            If rs.RecordCount() > 1 Then
            Else
                rs.MoveFirst()
                If Not IsNullOrEmpty(rs.Item("Kto")) Then
                    Kto = CStr(rs.Item("Kto")).TrimWhiteSpaceAndAsciiNull
                    If Not IsNullOrEmpty(rs.Item("USER_ILN")) Then
                        ILN = rs.Item("USER_ILN")
                    End If
                End If
            End If
        Else
            ' 50130 is set only when no earlier code is present. This check compares with 0
            ' directly, while the other lookups use IsNullOrEmpty.
            If Fehlernummer = 0 Then Fehlernummer = 50130
        End If
        rs.Close()
        rs.Dispose()
    End Sub

    ''' <summary>
    ''' Finds the debtor account whose address ILN contains the given ILN. It returns the address
    ''' number instead when _programmversion is 14. Several hits give 50155, no hit gives 50120 and
    ''' an empty ILN gives 50149.
    ''' </summary>
    Public Sub KTO_aus_ILN(ByRef ADRCode As String, ByRef ILN As String, ByRef Kto As String, ByRef Fehlernummer As Integer)
        Dim rs As IGenericRecordset
        Dim str As String

        ' Appending a space before trimming turns a Nothing ILN into an empty string as well, so
        ' null and blank input both clear Kto and return without a query.
        If IsNullOrEmpty(Trim(ILN & " ")) Then
            If IsNullOrEmpty(Fehlernummer) Then Fehlernummer = 50149
            Kto = String.Empty
            Return
        End If

        ' Sonderversion sucht über Adressgruppe nach EXP 
        If _programmversion = 14 And Not IsNullOrEmpty(_adressgruppe) Then
            ' In this variant only the addresses are queried, with the group matched by LIKE. No
            ' account is joined, which is why the single-hit branch reads the "adresse" column.
            str = "SELECT USER_ILN, matchcode, Adresse, Gruppe " & _
                  "FROM ELBELORAdressen " & _
                  "WHERE " & _
                  "(USER_ILN like" & ToSqlString("%%%%%%%%%" & ILN & "%%%%%%%%%%") & ")" & _
                  " and (Gruppe like" & ToSqlString(_adressgruppe) & ")" & _
                  " AND (Mandant=" & ManID & ")"
        Else

            ' The ILN is framed by runs of %, which LIKE treats like a single %, so this is a
            ' substring match. For example, ILN 4012345 also matches a stored value of 04012345-1.
            ' Only active debtor accounts (KtoArt D, Aktiv -1) qualify.
            str = "SELECT ELBELORKontokorrent.kto, ELBELORKontokorrent.Aktiv, ELBELORAdressen.USER_ILN, " & _
                  " ELBELORAdressen.matchcode, ELBELORAdressen.Adresse" & _
                  " FROM ELBELORKontokorrent WITH(Readuncommitted)" & _
                  " INNER JOIN ELBELORAdressen WITH(Readuncommitted)" & _
                  " ON (ELBELORAdressen.Adresse = ELBELORKontokorrent.Adresse and " & _
                  " ELBELORAdressen.Mandant =  ELBELORKontokorrent.Mandant) where " & _
                  " ELBELORKontokorrent.Mandant = " & ManID & _
                  " and ELBELORKontokorrent.KtoArt = " & ToSqlString("D") & _
                  " and ELBELORAdressen.USER_ILN like " & ToSqlString("%%%%%%%%%" & ILN & "%%%%%%%%%%") & _
                  " and ELBELORKontokorrent.Aktiv = " & -1
        End If

        ' The active-address condition is added to both query variants. In the address-only
        ' variant ELBELORAdressen is the only table, so the qualified name still resolves.
        str = str & " and ELBELORAdressen.Aktiv = " & -1

        rs = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(str)

        If rs.EOF = False And rs.BOF = False Then
            ' Moves to the last row before RecordCount is read. MoveFirst below returns to the
            ' first row.
            rs.MoveLast()
            ' More than one match is treated as ambiguous, and Kto keeps its incoming value. When
            ' _globalVersion is 60, the first row is taken instead of reporting 50155.
            If rs.RecordCount() > 1 And Not _globalVersion = 60 Then

                If IsNullOrEmpty(Fehlernummer) Then Fehlernummer = 50155

                '               Kreditoren / Debitoren Adresse, aber als BY
            Else
                ' When _programmversion is 14 but no address group is set, the join query ran. The
                ' address number is then taken from its Adresse column, not from Kto.
                rs.MoveFirst()
                If _programmversion = 14 Then
                    Kto = CStr(rs("adresse")).TrimWhiteSpaceAndAsciiNull
                Else
                    Kto = CStr(rs("Kto")).TrimWhiteSpaceAndAsciiNull
                End If

                If ADRCode = "BY" Then
                    If Not _programmversion = 14 Then
                    End If
                End If
            End If

        Else
            ' No matching active address or account gives 50120, provided no earlier code exists.
            If IsNullOrEmpty(Fehlernummer) Then Fehlernummer = 50120

        End If
        rs.Close()
        rs.Dispose()
    End Sub

    ''' <summary>
    ''' Creditor counterpart of KTO_aus_ILN, limited to KtoArt K, with no empty-ILN check and no
    ''' Aktiv filters. An empty ILN leaves a pattern of only % signs, which matches every creditor
    ''' with a non-null ILN. That usually ends in 50154.
    ''' </summary>
    Public Sub KTO_aus_ILN_Kred(ByRef ADRCode As String, ByRef ILN As String, ByRef Kto As String, ByRef Fehlernummer As Integer)
        Dim rs As IGenericRecordset
        Dim str As String
        str = "SELECT ELBELORKontokorrent.kto, ELBELORAdressen.USER_ILN, " & _
                     " ELBELORAdressen.matchcode, ELBELORAdressen.Adresse" & _
                     " FROM ELBELORKontokorrent WITH(Readuncommitted)" & _
                     " INNER JOIN ELBELORAdressen WITH(Readuncommitted)" & _
                     " ON (ELBELORAdressen.Adresse = ELBELORKontokorrent.Adresse and " & _
                     " ELBELORAdressen.Mandant =  ELBELORKontokorrent.Mandant) where " & _
                     " ELBELORKontokorrent.Mandant = " & ManID & _
                     " and ELBELORKontokorrent.KtoArt = " & ToSqlString("K") & _
                     " and ELBELORAdressen.USER_ILN like " & ToSqlString("%%%%%%%%%" & ILN & "%%%%%%%%%%")

        rs = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(str)

        If rs.EOF = False And rs.BOF = False Then
            If rs.RecordCount() > 1 Then
                ' An ambiguous creditor match sets 50154 and leaves Kto unchanged.
                If IsNullOrEmpty(Fehlernummer) Then Fehlernummer = 50154
            Else
                rs.MoveFirst()
                Kto = CStr(rs.Item("Kto")).TrimWhiteSpaceAndAsciiNull

            End If
        Else
            If IsNullOrEmpty(Fehlernummer) Then Fehlernummer = 50120
        End If
        rs.Close()
        rs.Dispose()
    End Sub

    ''' <summary>
    ''' Works like KTO_aus_ILN, but when several debtors match it tries to narrow the result by
    ''' supplier number and then by the cross-docking value. Each stage has its own codes.
    ''' </summary>
    Public Sub KTO_aus_ILN_LiefnrNeu(ByRef ADRCode As String, ByRef ILN As String, ByRef Kto As String, ByRef Fehlernummer As Integer, ByRef liefNR100 As String)
        Dim rs As IGenericRecordset
        Dim str As String

        If IsNullOrEmpty(Trim(ILN & " ")) Then
            If IsNullOrEmpty(Fehlernummer) Then Fehlernummer = 50149
            Kto = String.Empty
            Return
        End If

        ' Sonderversion sucht über Adressgruppe nach EXP 
        If _programmversion = 14 And Not IsNullOrEmpty(_adressgruppe) Then
            str = "SELECT USER_ILN, matchcode, Adresse, Gruppe " & _
                  "FROM ELBELORAdressen WITH(Readuncommitted) " & _
                  "WHERE " & _
                  "(USER_ILN like" & ToSqlString("%%%%%%%%%" & ILN & "%%%%%%%%%%") & ")" & _
                  " and (Gruppe like" & ToSqlString(_adressgruppe) & ")" & _
                  " AND (Mandant=" & ManID & ")"
        Else

            str = "SELECT ELBELORKontokorrent.kto, ELBELORKontokorrent.Aktiv, ELBELORAdressen.USER_ILN, " & _
                  " ELBELORAdressen.matchcode, ELBELORAdressen.Adresse" & _
                  " FROM ELBELORKontokorrent WITH(Readuncommitted)" & _
                  " INNER JOIN ELBELORAdressen WITH(Readuncommitted)" & _
                  " ON (ELBELORAdressen.Adresse = ELBELORKontokorrent.Adresse and " & _
                  " ELBELORAdressen.Mandant =  ELBELORKontokorrent.Mandant) where " & _
                  " ELBELORKontokorrent.Mandant = " & ManID & _
                  " and ELBELORKontokorrent.KtoArt = " & ToSqlString("D")
            ' For _globalVersion 37 and 34, the ILN is the whole pattern without % framing. The
            ' stored ILN must then equal it unless it contains wildcards.
            If (_globalVersion = 37) Or (_globalVersion = 34) Then
                str = str & " and ELBELORAdressen.USER_ILN like " & ToSqlString(ILN) & _
                      " and ELBELORKontokorrent.Aktiv = " & -1
            Else
                str = str & " and ELBELORAdressen.USER_ILN like " & ToSqlString("%%%%%%%%%" & ILN & "%%%%%%%%%%") & _
                      " and ELBELORKontokorrent.Aktiv = " & -1
            End If
        End If

        str = str & " and ELBELORAdressen.Aktiv = " & -1


        rs = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(str)

        If rs.EOF = False And rs.BOF = False Then

            ' RecordCount is read here without a prior MoveLast. Version 60 again takes the first
            ' row.
            If rs.RecordCount() > 1 And Not _globalVersion = 60 Then

                '  Prüfen, ob Liefernummer vorhanden und dann weitersuchen

                If Engine.Mandant.MainDevice.Lookup.RowExists("Field", "USysClassFields", "Field = " & ToSqlString("USER_LieferantenNR") & _
                                                              " and Class = " & ToSqlString("Kontokorrent")) _
                    And Not IsNullOrEmpty(liefNR100) Then
                    ' Only runs when USysClassFields registers USER_LieferantenNR for the
                    ' Kontokorrent class and a supplier number was passed. The follow-up query
                    ' always uses the substring ILN pattern and does not filter on Aktiv.
                    str = "SELECT ELBELORKontokorrent.kto, ELBELORAdressen.USER_ILN, " & _
                          " ELBELORAdressen.matchcode, ELBELORAdressen.Adresse" & _
                          " FROM ELBELORKontokorrent WITH(Readuncommitted)" & _
                          " INNER JOIN ELBELORAdressen WITH(Readuncommitted)" & _
                          " ON (ELBELORAdressen.Adresse = ELBELORKontokorrent.Adresse and " & _
                          " ELBELORAdressen.Mandant =  ELBELORKontokorrent.Mandant) where " & _
                          " ELBELORKontokorrent.Mandant = " & ManID & _
                          " and ELBELORKontokorrent.KtoArt = " & ToSqlString("D") & _
                          " and ELBELORAdressen.USER_ILN like " & ToSqlString("%%%%%%%%%" & ILN & "%%%%%%%%%%") & _
                          " and ELBELORKontokorrent.USER_LieferantenNR like " & ToSqlString("%%%%" & liefNR100 & "%%")

                    Dim rs1 As IGenericRecordset = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(str)

                    If rs1.EOF = False And rs1.BOF = False Then
                        If rs1.RecordCount() > 1 Then
                            ' Still ambiguous after matching the supplier number as a substring
                            ' gives 50153.
                            If IsNullOrEmpty(Fehlernummer) Then Fehlernummer = 50153
                        Else
                            rs1.MoveFirst()
                            Kto = CStr(rs1.Item("Kto")).TrimWhiteSpaceAndAsciiNull
                            If ADRCode = "BY" Then
                                If Not _globalVersion = 14 Then
                                End If
                            End If
                        End If
                    Else
                        ' No row for ILN plus supplier number gives 50165.
                        If IsNullOrEmpty(Fehlernummer) Then Fehlernummer = 50165
                    End If
                    rs1.Close()
                    rs1.Dispose()

                ElseIf Engine.Mandant.MainDevice.Lookup.RowExists("Field", "USysClassFields", "Field = " & ToSqlString("USER_Crossdocking") & _
                                                               " and Class = " & ToSqlString("Kontokorrent")) _
                      And Not IsNullOrEmpty(_crossdocking) Then
                    ' Kreuzdocking
                    str = "SELECT ELBELORKontokorrent.kto, ELBELORAdressen.USER_ILN, " & _
                          " ELBELORAdressen.matchcode, ELBELORAdressen.Adresse" & _
                          " FROM ELBELORKontokorrent WITH(Readuncommitted)" & _
                          " INNER JOIN ELBELORAdressen WITH(Readuncommitted)" & _
                          " ON (ELBELORAdressen.Adresse = ELBELORKontokorrent.Adresse and " & _
                          " ELBELORAdressen.Mandant =  ELBELORKontokorrent.Mandant) where " & _
                          " ELBELORKontokorrent.Mandant = " & ManID & _
                          " and ELBELORKontokorrent.KtoArt = " & ToSqlString("D") & _
                          " and ELBELORAdressen.USER_ILN like " & ToSqlString("%%%%%%%%%" & ILN & "%%%%%%%%%%") & _
                          " and ELBELORKontokorrent.USER_Crossdocking like " & ToSqlString("%%%%" & _crossdocking & "%%")

                    Dim rs1 As IGenericRecordset = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(str)
                    If rs1.EOF = False And rs1.BOF = False Then
                        If rs1.RecordCount() > 1 Then
                            ' Several rows for ILN plus cross-docking value give 50188, and no row
                            ' gives 50189.
                            If IsNullOrEmpty(Fehlernummer) Then Fehlernummer = 50188
                        Else
                            rs1.MoveFirst()
                            Kto = CStr(rs1.Item("Kto")).TrimWhiteSpaceAndAsciiNull
                            If ADRCode = "BY" Then
                                If Not _globalVersion = 14 Then
                                End If
                            End If
                        End If
                    Else
                        If IsNullOrEmpty(Fehlernummer) Then Fehlernummer = 50189
                    End If
                    rs1.Close()
                    rs1.Dispose()

                Else
                    ' Ambiguous ILN with neither narrowing option available gives 50165, the same
                    ' code as a supplier-number query that finds nothing.
                    If IsNullOrEmpty(Fehlernummer) Then Fehlernummer = 50165
                End If

                'Kreditoren / Debitoren Adresse, aber als BY 
            Else
                ' A single row, or any row count under version 60, is read the same way as in
                ' KTO_aus_ILN.
                rs.MoveFirst()
                If _programmversion = 14 Then
                    Kto = CStr(rs("adresse")).TrimWhiteSpaceAndAsciiNull

                Else
                    Kto = CStr(rs("Kto")).TrimWhiteSpaceAndAsciiNull
                End If

                If ADRCode = "BY" Then
                    If Not _programmversion = 14 Then
                    End If
                End If
            End If

        Else
            If IsNullOrEmpty(Fehlernummer) Then Fehlernummer = 50120

        End If
        rs.Close()
        rs.Dispose()
    End Sub

    ''' <summary>
    ''' Requires the USER_LieferantenNR column on ELBELORKontokorrent. The supplier number is matched as
    ''' a substring.
    ''' </summary>
    Public Sub KTO_aus_ILN_Liefnr(ByRef ADRCode As String, ByRef ILN As String, ByRef Kto As String, ByRef Fehlernummer As Integer, ByRef liefNR100 As String)
        Dim rs As IGenericRecordset
        Dim str As String
        ' Debtor-only query that always matches both the ILN and the supplier number as
        ' substrings. There is no empty-input check and no Aktiv filter, so an empty ILN or
        ' supplier number constrains nothing.
        str = "SELECT ELBELORKontokorrent.kto, ELBELORAdressen.USER_ILN, " & _
                         " ELBELORAdressen.matchcode, ELBELORAdressen.Adresse" & _
                         " FROM ELBELORKontokorrent WITH(Readuncommitted)" & _
                         " INNER JOIN ELBELORAdressen WITH(Readuncommitted)" & _
                         " ON (ELBELORAdressen.Adresse = ELBELORKontokorrent.Adresse and " & _
                         " ELBELORAdressen.Mandant =  ELBELORKontokorrent.Mandant) where " & _
                         " ELBELORKontokorrent.Mandant = " & ManID & _
                         " and ELBELORKontokorrent.KtoArt = " & ToSqlString("D") & _
                         " and ELBELORAdressen.USER_ILN like " & ToSqlString("%%%%%%%%%" & ILN & "%%%%%%%%%%") & _
                         " and ELBELORKontokorrent.USER_LieferantenNR like " & ToSqlString("%%%%" & liefNR100 & "%%")
        rs = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(str)

        If rs.EOF = False And rs.BOF = False Then

            If rs.RecordCount() > 1 Then

                ' Several hits give 50153, and Kto keeps its incoming value.
                If IsNullOrEmpty(Fehlernummer) Then Fehlernummer = 50153

            Else
                rs.MoveFirst()
                Kto = CStr(rs.Item("Kto")).TrimWhiteSpaceAndAsciiNull

                If ADRCode = "BY" Then
                    If Not _globalVersion = 14 Then
                    End If
                End If
            End If

        Else
            If IsNullOrEmpty(Fehlernummer) Then Fehlernummer = 50165
        End If
        rs.Close()
        rs.Dispose()
    End Sub

    ''' <summary>
    ''' Resolves an account by ILN substring alone, with no KtoArt and no Aktiv condition. Debtor
    ''' and creditor accounts can therefore both match and make the result ambiguous.
    ''' </summary>
    Public Sub KTO_aus_ILNohneKennung(ByRef ADRCode As String, ByRef ILN As String, ByRef Kto As String, ByRef Fehlernummer As Integer)
        Dim rs As IGenericRecordset
        Dim str As String

        If IsNullOrEmpty(Trim(ILN & " ")) Then
            If IsNullOrEmpty(Fehlernummer) Then Fehlernummer = 50149
            Kto = String.Empty
            Return
        End If


        str = "SELECT ELBELORKontokorrent.kto, ELBELORAdressen.USER_ILN, " & _
                      " ELBELORAdressen.matchcode, ELBELORAdressen.Adresse" & _
                      " FROM ELBELORKontokorrent WITH(Readuncommitted)" & _
                      " INNER JOIN ELBELORAdressen WITH(Readuncommitted)" & _
                      " ON (ELBELORAdressen.Adresse = ELBELORKontokorrent.Adresse and " & _
                      " ELBELORAdressen.Mandant =  ELBELORKontokorrent.Mandant) where " & _
                      " ELBELORKontokorrent.Mandant = " & ManID & _
                      " and ELBELORAdressen.USER_ILN like " & ToSqlString("%%%%%%%%%" & ILN & "%%%%%%%%%%")

        rs = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(str)

        ' Only EOF is checked here, unlike the other lookups, which also check BOF.
        If rs.EOF = False Then
            If rs.RecordCount() > 1 Then

                ' Ambiguous hits give 50156, and Kto is left as passed in.
                If IsNullOrEmpty(Fehlernummer) Then Fehlernummer = 50156

            Else
                rs.MoveFirst()
                Kto = CStr(rs.Item("Kto")).TrimWhiteSpaceAndAsciiNull

            End If

        Else
            If IsNullOrEmpty(Fehlernummer) Then Fehlernummer = 50120

        End If
        rs.Close()
        rs.Dispose()
    End Sub

    ''' <summary>
    ''' Finds the address number for an ILN substring without joining accounts, so addresses without
    ''' an account also match. Several hits give 50121 unless _globalVersion is 60, and no hit gives
    ''' 50120.
    ''' </summary>
    Public Sub AdresseNummer_aus_ILN(ByRef ILN As String, ByRef Adressnummer As String, ByRef Fehlernummer As Integer)
        Dim rs As IGenericRecordset
        Dim str As String

        str = "SELECT ELBELORAdressen.USER_ILN, " & _
                      " ELBELORAdressen.Adresse" & _
                      " FROM ELBELORAdressen WITH(Readuncommitted) " & _
                      " where" & _
                      " ELBELORAdressen.Mandant = " & ManID & _
                      " and ELBELORAdressen.USER_ILN like " & ToSqlString("%%%%%%%%%" & ILN & "%%%%%%%%%%")
        rs = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(str)

        If rs.EOF = False Then

            If rs.RecordCount() > 1 And Not _globalVersion = 60 Then

                If IsNullOrEmpty(Fehlernummer) Then Fehlernummer = 50121
            Else
                rs.MoveFirst()
                Adressnummer = CStr(rs("adresse")).TrimWhiteSpaceAndAsciiNull
            End If

        Else
            If IsNullOrEmpty(Fehlernummer) Then Fehlernummer = 50120

        End If
        rs.Close()
        rs.Dispose()
    End Sub

    ''' <summary>
    ''' Turns a time of up to four digits into HH:MM. The value is left-padded with zeros and the
    ''' last four characters are kept: "930" gives "0930", then "09:30". "12345" keeps "2345" and
    ''' gives "23:45", and an empty string gives "00:00".
    ''' </summary>
    Private Shared Function TimeAusString4(ByRef abatimestring As String) As String
        'wandelt "HHMM" wieder in "HH:MM" um
        Dim strzeit As String
        strzeit = abatimestring

        strzeit = Right("0000" & strzeit, 4)
        strzeit = Mid(strzeit, 1, 2) & ":" & Mid(strzeit, 3, 2)
        TimeAusString4 = strzeit
    End Function

    ''' <summary>
    ''' Keeps only the characters 0 to 9, in their order, so "40-12 345" gives "4012345". An empty
    ''' or Nothing ILN gives an empty string. The Short counter limits the loop to 32767 characters.
    ''' </summary>
    Public Function ExtractDigitsFromIln(ByRef ILN As String) As String
        Dim sResult As String = String.Empty

        For iCount As Short = 1 To Len(ILN)
            If (Mid(ILN, iCount, 1) >= "0" And Mid(ILN, iCount, 1) <= "9") Then
                sResult = sResult & Mid(ILN, iCount, 1)
            End If
        Next

        ExtractDigitsFromIln = sResult
    End Function


    ''' <summary>
    ''' Converts an amount in currency wkz into the mandant's own currency. The period is derived
    ''' from the date. If the currency is EUR-compatible in that period, the manager converts
    ''' without an explicit rate. Otherwise the currency's rate for this mandant and period is
    ''' passed in.
    ''' </summary>
    Public Function dUmrechnungCalcEW(ByRef wkz As String, ByRef dBetrag As Decimal, ByRef datum As Date) As Decimal
        Dim dErgebnis As Decimal
        Dim periode As Integer

        dErgebnis = dBetrag
        periode = Engine.Mandant.PeriodenManager.Perioden.Date2Periode(datum).Value
        If Engine.Mandant.WaehrungsManager.GetWaehrung(wkz).IsEURCompatible(periode) = True Then
            dErgebnis = Engine.Mandant.WaehrungsManager.ConvertToEigenwaehrung(dBetrag, Engine.Mandant.WaehrungsManager.GetWaehrung(wkz))
        Else
            dErgebnis = Engine.Mandant.WaehrungsManager.ConvertToEigenwaehrung(dBetrag, Engine.Mandant.WaehrungsManager.GetWaehrung(wkz), Engine.Mandant.WaehrungsManager.GetWaehrung(wkz).GetRate(Engine.Mandant.Id, periode), periode)
        End If
        dUmrechnungCalcEW = dErgebnis

    End Function

    ''' <summary>
    ''' Converts between two currencies in two steps. The amount is first turned from saktWKz into
    ''' own currency with dUmrechnungCalcEW, then from own currency into wkzfw, with the same
    ''' EUR-compatibility check made for wkzfw in the date's period.
    ''' </summary>
    Public Function dUmrechnungCalcFW(ByRef wkzfw As String, ByRef saktWKz As String, ByRef dBetrag As Decimal, ByRef datum As Date, ByRef rate_renamed_reserved_word As Decimal) As Decimal

        Dim dErgebnis As Decimal
        Dim nBetragEW As Decimal
        Dim periode As Integer

        dErgebnis = dBetrag
        nBetragEW = dUmrechnungCalcEW(saktWKz, dBetrag, datum)
        periode = Engine.Mandant.PeriodenManager.Perioden.Date2Periode(datum).Value
        If Engine.Mandant.WaehrungsManager.GetWaehrung(wkzfw).IsEURCompatible(periode) = True Then
            dErgebnis = Engine.Mandant.WaehrungsManager.ConvertToFremdwaehrung(nBetragEW, Engine.Mandant.WaehrungsManager.GetWaehrung(wkzfw))
        Else
            dErgebnis = Engine.Mandant.WaehrungsManager.ConvertToFremdwaehrung(nBetragEW, Engine.Mandant.WaehrungsManager.GetWaehrung(wkzfw), Engine.Mandant.WaehrungsManager.GetWaehrung(wkzfw).GetRate(Engine.Mandant.Id, periode), periode)
        End If

        dUmrechnungCalcFW = dErgebnis
    End Function

    ''' <summary>
    ''' Linear search over indices 0 to 11 of _KennungINVRP. It returns the _Spaltenname entry at
    ''' the index of the first equal key, so both arrays must hold at least 12 entries. An unknown
    ''' key gives an empty string.
    ''' </summary>
    Public Function FeldnamefuerSchlusselInTabelleErmitteln(ByRef SchluesselProgramm As String) As String
        Dim ZaehlGrenze As Short
        Dim zaehler As Short
        Dim ErgebnisFeldname As String
        Dim gefunden As Boolean
        ErgebnisFeldname = String.Empty
        gefunden = False
        ZaehlGrenze = 11
        zaehler = 0
        Do While zaehler <= ZaehlGrenze
            If SchluesselProgramm = _KennungINVRP(zaehler) Then
                ErgebnisFeldname = _Spaltenname(zaehler)
                Exit Do
            End If
            zaehler = zaehler + 1
        Loop

        FeldnamefuerSchlusselInTabelleErmitteln = ErgebnisFeldname
    End Function

    Public Function WertUserFeldArtikelstamm(ByRef artikelnummer As String, ByRef FeldnameInTabelle As String) As String
        On Error GoTo L0


        ' An empty article number returns an empty string without running a query or setting an
        ' error.
        WertUserFeldArtikelstamm = String.Empty
        Dim rs As IGenericRecordset
        If IsNullOrEmpty(artikelnummer) Then
            Exit Function
        End If


        ' The field name goes into the SELECT as it is, so it must be a column of ELBELORArtikel. An
        ' empty name makes the query fail and leads to L0.
        Dim str As String = "SELECT " & FeldnameInTabelle & " FROM ELBELORArtikel WITH(Readuncommitted)" & _
                            " where ELBELORArtikel.Mandant = " & ManID & _
                            " and ELBELORArtikel.Artikelnummer = " & ToSqlString(artikelnummer)

        rs = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(str)
        If (Not rs.EOF) And (Not rs.BOF) Then
            rs.MoveFirst()

            If Not rs.EOF Then
                ' A missing row, or a null or empty value, leaves the empty string as the result.
                If Not IsNullOrEmpty(rs.Item(FeldnameInTabelle)) Then
                    WertUserFeldArtikelstamm = rs.Item(FeldnameInTabelle)
                End If

            End If
        End If
        rs.Close()
        rs.Dispose()

        Exit Function


L0:
        ' Any runtime error, such as an unknown column, ends here. The caller gets the field name
        ' instead of a value, and 80891 is passed on through EDIFehlerZuweisen.
        WertUserFeldArtikelstamm = FeldnameInTabelle
        ' nur als Kontrolle wird hier das Feld ausgegeben
        _mEDIFehler = 80891
        EDIFehlerZuweisen()

    End Function

    ''' <summary>
    ''' Same lookup as WertUserFeldArtikelstamm, but it returns a Double. An empty article number, a
    ''' missing row or an empty value give 0.
    ''' </summary>
    Public Function dWertUserFeldArtikelstamm(ByRef artikelnummer As String, ByRef FeldnameInTabelle As String) As Double
        On Error GoTo L0


        dWertUserFeldArtikelstamm = 0
        ' Starting as Nothing lets the error handler tell whether a recordset was opened before it
        ' closes it.
        Dim rs As IGenericRecordset = Nothing
        If IsNullOrEmpty(artikelnummer) Then
            Exit Function
        End If

        Dim str As String = "SELECT " & FeldnameInTabelle & "  FROM ELBELORArtikel WITH(Readuncommitted)" & _
                            " where ELBELORArtikel.Mandant = " & ManID & _
                            " and ELBELORArtikel.Artikelnummer = " & ToSqlString(artikelnummer)

        rs = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(str)
        If (Not rs.EOF) And (Not rs.BOF) Then
            rs.MoveFirst()


            If Not rs.EOF Then
                If Not IsNullOrEmpty(rs.Item(FeldnameInTabelle)) Then
                    ' The field value is converted implicitly to Double. A non-numeric value
                    ' raises an error and leads to L0, which returns 0 and sets 80891.
                    dWertUserFeldArtikelstamm = rs.Item(FeldnameInTabelle)
                End If

            End If
        End If
        rs.Close()
        rs.Dispose()


        Exit Function

L0:
        dWertUserFeldArtikelstamm = 0
        If rs IsNot Nothing Then
            rs.Close()
            rs.Dispose()
        End If
        ' nur als Kontrolle wird hier das Feld ausgegeben
        _mEDIFehler = 80891
        EDIFehlerZuweisen()
    End Function

    ''' <summary>
    ''' Returns the raw field value as Object, with no conversion. The default for an empty article
    ''' number, a missing row, an empty value or an error is 0, not an empty string.
    ''' </summary>
    Public Function WertUserFeldArtikelstammVariant(ByRef artikelnummer As String, ByRef FeldnameInTabelle As String) As Object
        On Error GoTo L0


        WertUserFeldArtikelstammVariant = 0
        Dim rs As IGenericRecordset
        If IsNullOrEmpty(artikelnummer) Then
            Exit Function
        End If

        Dim str As String = "SELECT " & FeldnameInTabelle & "  FROM ELBELORArtikel WITH(Readuncommitted)" & _
                            " where ELBELORArtikel.Mandant = " & ManID & _
                            " and ELBELORArtikel.Artikelnummer = " & ToSqlString(artikelnummer)

        rs = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(str)
        If (Not rs.EOF) And (Not rs.BOF) Then
            rs.MoveFirst()

            If Not rs.EOF Then
                If Not IsNullOrEmpty(rs.Item(FeldnameInTabelle)) Then
                    WertUserFeldArtikelstammVariant = rs.Item(FeldnameInTabelle)
                End If

            End If
        End If
        rs.Close()
        rs.Dispose()

        Exit Function

L0:
        ' Errors return 0 and report 80891. The recordset is not closed here, unlike in
        ' dWertUserFeldArtikelstamm.
        WertUserFeldArtikelstammVariant = 0
        ' nur als Kontrolle wird hier das Feld ausgegeben
        _mEDIFehler = 80891
        EDIFehlerZuweisen()
    End Function
End Class
