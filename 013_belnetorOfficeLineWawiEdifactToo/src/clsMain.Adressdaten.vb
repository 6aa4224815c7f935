' Reads address, account and EDI partner data for the current Mandant and returns single fields or
' preformatted text blocks as strings. Each query is built as a SQL string filtered by ManID() and
' opened through Mandant.MainDevice.GenericConnection. Only the first row is read, and the
' recordset is then closed and disposed. The address functions pick a column through a numeric
' Param code. Where a code appears in several of these functions it names the same column, except
' 14, and an unhandled code leaves String.Empty. Lookups by account or partner mostly fall back to
' a single space instead of String.Empty, so callers must allow for both. All queries use the
' READUNCOMMITTED table hint, so they read without waiting for locks and can see rows that are not
' yet committed.
Imports belnetor.OfficeLine.Wawi.abaTools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.Core.Tools
Imports Microsoft.VisualBasic.Compatibility

Partial Public Class clsMain


#Region "Member"

    'Interne Member für Schnittstelle
#End Region

#Region "Daten laden"

    'Adressdaten bertriebenen Mandanten
    Public Function eigeneAdresse(ByRef Param As Short) As String

        ' Returns the company's own address. It reads the address that ELBELORAdressenverweise links
        ' with Kategorie 1 and Verweis 'Mandant'. Only the first row is used. With no row, or with
        ' a Param outside 0 to 10, 12 and 13, the result is String.Empty.
        Dim sSql As String
        Dim rsAdr As IGenericRecordset

        eigeneAdresse = String.Empty
        ' The join is on both Mandant and Adresse, and both tables are filtered by ManID(). This
        ' keeps the reference and the address it points to within the current Mandant.
        sSql = "SELECT ELBELORAdressen.Anrede, ELBELORAdressen.Name1,ELBELORAdressen.Name2," & _
           "   ELBELORAdressen.LieferZusatz, ELBELORAdressen.matchcode, " & _
           "  ELBELORAdressen.LieferStrasse, ELBELORAdressen.LieferLand, " & _
           "  ELBELORAdressen.LieferPLZ, ELBELORAdressen.LieferOrt, " & _
           "  ELBELORAdressen.Telefon, ELBELORAdressen.Telefax, ELBELORAdressen.EMail " & _
           " FROM ELBELORAdressen WITH(Readuncommitted) INNER JOIN ELBELORAdressenverweise WITH(Readuncommitted)   " & _
           " ON (ELBELORAdressen.Mandant=ELBELORAdressenverweise.Mandant      " & _
           " AND ELBELORAdressen.Adresse=ELBELORAdressenverweise.Adresse) " & _
           " WHERE ELBELORAdressen.Mandant=" & ManID() & "  " & _
           " AND ELBELORAdressenverweise.Mandant=" & ManID() & "  " & _
           " AND ELBELORAdressenverweise.Kategorie=1   " & _
           " AND ELBELORAdressenverweise.Verweis='Mandant'"

        rsAdr = Mandant.MainDevice.GenericConnection.OpenRecordset(sSql, False)
        ' Only EOF is tested, and there is no MoveFirst. The fields are read from the row the
        ' recordset is positioned on after opening, unlike AdresseAusKonto, which moves to the
        ' first row explicitly.
        If Not rsAdr.EOF Then
            Select Case Param
                Case 0
                    ' Example: NAME1 "Firma", LieferStrasse "Weg 1", LieferPLZ "12345", LieferOrt
                    ' "Stadt" and Telefon "0123" give four lines: "Firma", "Weg 1", "12345 Stadt"
                    ' and "Tel.0123". No space follows "Tel.", and Name2, LieferLand and EMail are
                    ' not part of the block.
                    eigeneAdresse = ConversionHelper.ToString(rsAdr.Item("NAME1")) & ControlChars.NewLine & _
                       ConversionHelper.ToString(rsAdr.Item("LieferStrasse")) & ControlChars.NewLine & _
                       ConversionHelper.ToString(rsAdr.Item("LieferPLZ")) & " " & _
                       ConversionHelper.ToString(rsAdr.Item("LieferOrt")) & ControlChars.NewLine & "Tel." & _
                       ConversionHelper.ToString(rsAdr.Item("Telefon"))
                Case 1
                    eigeneAdresse = ConversionHelper.ToString(rsAdr.Item("NAME1"))
                Case 2
                    eigeneAdresse = ConversionHelper.ToString(rsAdr.Item("NAME2"))
                Case 3
                    eigeneAdresse = ConversionHelper.ToString(rsAdr.Item("Anrede"))
                Case 4
                    eigeneAdresse = ConversionHelper.ToString(rsAdr.Item("LieferStrasse"))
                Case 5
                    eigeneAdresse = ConversionHelper.ToString(rsAdr.Item("LieferLand"))
                Case 6
                    eigeneAdresse = ConversionHelper.ToString(rsAdr.Item("LieferPLZ"))
                Case 7
                    eigeneAdresse = ConversionHelper.ToString(rsAdr.Item("LieferOrt"))
                Case 8
                    eigeneAdresse = ConversionHelper.ToString(rsAdr.Item("Telefon"))
                Case 9
                    eigeneAdresse = ConversionHelper.ToString(rsAdr.Item("Telefax"))
                Case 10
                    eigeneAdresse = ConversionHelper.ToString(rsAdr.Item("EMail"))
                Case 12
                    eigeneAdresse = ConversionHelper.ToString(rsAdr.Item("LieferZusatz"))
                Case 13
                    eigeneAdresse = ConversionHelper.ToString(rsAdr.Item("Matchcode"))
            End Select
        End If
        ' Close and Dispose run on both the found and the not-found path. By this point the chosen
        ' column has already been converted to a string.
        rsAdr.Close()
        rsAdr.Dispose()

    End Function

    'Adresse aus KTO
    Public Function AdresseAusKonto(ByRef ktox As String, ByRef Param As Short) As String

        ' Returns one field of the address that account ktox points to through
        ' ELBELORKontokorrent.Adresse, chosen by Param 1 to 15. Param 0 is not handled here, so
        ' there is no multi-line block and the result is String.Empty. Codes 11, 14 and 15 add
        ' USER_ILN, the account's EUUStID and the address Referenz. ktox and Param are passed
        ' ByRef but are not changed.
        Dim sSql As String
        Dim rsAdr As IGenericRecordset

        AdresseAusKonto = String.Empty

        ' ktox is quoted through SqlStrings.ToSqlString. The join matches both Adresse and
        ' Mandant, so filtering ELBELORAdressen.Mandant by ManID() also restricts the account row
        ' to the current Mandant.
        sSql = "SELECT ELBELORAdressen.Adresse, ELBELORAdressen.Mandant, ELBELORAdressen.Anrede, ELBELORAdressen.Name1, ELBELORAdressen.Name2, " & _
              "ELBELORAdressen.LieferZusatz, ELBELORAdressen.LieferStrasse, " & _
              "ELBELORAdressen.LieferLand, ELBELORAdressen.LieferPLZ, " & _
              "ELBELORAdressen.LieferOrt, ELBELORAdressen.Telefon, " & _
              "ELBELORAdressen.Telefax, ELBELORAdressen.EMail, " & _
              "ELBELORAdressen.USER_ILN, ELBELORKontokorrent.EUUStID, ELBELORAdressen.matchcode  , ELBELORAdressen.Referenz  " & _
              "FROM ELBELORAdressen WITH(Readuncommitted) INNER JOIN ELBELORKontokorrent WITH(Readuncommitted)" & _
              " ON ELBELORAdressen.Adresse = ELBELORKontokorrent.Adresse" & _
              " AND ELBELORAdressen.Mandant = ELBELORKontokorrent.Mandant" & _
              " where ELBELORAdressen.Mandant = " & ManID() & _
              " and ELBELORKontokorrent.kto= " & SqlStrings.ToSqlString(ktox)

        rsAdr = Mandant.MainDevice.GenericConnection.OpenRecordset(sSql, False)

        ' Both EOF and BOF must be False before MoveFirst is called. With the non-short-circuit
        ' And, both properties are read. If the account matches several rows, only the first one
        ' is used.
        If Not rsAdr.EOF And Not rsAdr.BOF Then
            rsAdr.MoveFirst()
            Select Case Param
                Case 1
                    AdresseAusKonto = ConversionHelper.ToString(rsAdr.Item("NAME1"))
                Case 2
                    AdresseAusKonto = ConversionHelper.ToString(rsAdr.Item("NAME2"))
                Case 3
                    AdresseAusKonto = ConversionHelper.ToString(rsAdr.Item("Anrede"))
                Case 4
                    AdresseAusKonto = ConversionHelper.ToString(rsAdr.Item("LieferStrasse"))
                Case 5
                    AdresseAusKonto = ConversionHelper.ToString(rsAdr.Item("LieferLand"))
                Case 6
                    AdresseAusKonto = ConversionHelper.ToString(rsAdr.Item("LieferPLZ"))
                Case 7
                    AdresseAusKonto = ConversionHelper.ToString(rsAdr.Item("LieferOrt"))
                Case 8
                    AdresseAusKonto = ConversionHelper.ToString(rsAdr.Item("Telefon"))
                Case 9
                    AdresseAusKonto = ConversionHelper.ToString(rsAdr.Item("Telefax"))
                Case 10
                    AdresseAusKonto = ConversionHelper.ToString(rsAdr.Item("EMail"))
                Case 11
                    AdresseAusKonto = ConversionHelper.ToString(rsAdr.Item("USER_ILN"))
                Case 12
                    AdresseAusKonto = ConversionHelper.ToString(rsAdr.Item("LieferZusatz"))
                Case 13
                    AdresseAusKonto = ConversionHelper.ToString(rsAdr.Item("Matchcode"))
                ' Case 14 is the VAT ID from ELBELORKontokorrent here. In AdresseAusNummer the same
                ' code 14 returns Sprache instead.
                Case 14
                    AdresseAusKonto = ConversionHelper.ToString(rsAdr.Item("EUUStID"))
                Case 15
                    AdresseAusKonto = ConversionHelper.ToString(rsAdr.Item("Referenz"))
            End Select
        End If


        rsAdr.Close()
        rsAdr.Dispose()


    End Function

    'Adresse aus Adressen
    Public Function AdresseAusNummer(ByRef adresse As Integer, ByRef Param As Short) As String

        ' Reads an address directly by its number, without going through an account. Param codes 1
        ' to 13 match AdresseAusKonto, but 14 returns Sprache, and there is neither code 15 nor
        ' code 0. Example: adresse 42 with Param 7 gives LieferOrt of address 42 in the current
        ' Mandant, or String.Empty if no such address exists.
        Dim sSql As String
        Dim rsAdr As IGenericRecordset

        AdresseAusNummer = String.Empty

        ' adresse is an Integer, so it is concatenated into the SQL without quoting.
        sSql = "SELECT ELBELORAdressen.Adresse, ELBELORAdressen.Mandant, ELBELORAdressen.Anrede, ELBELORAdressen.Name1, ELBELORAdressen.Name2, " & _
              "ELBELORAdressen.LieferZusatz, ELBELORAdressen.LieferStrasse, " & _
              "ELBELORAdressen.LieferLand, ELBELORAdressen.LieferPLZ, " & _
              "ELBELORAdressen.LieferOrt, ELBELORAdressen.Telefon, " & _
              "ELBELORAdressen.Telefax, ELBELORAdressen.EMail, " & _
              "ELBELORAdressen.USER_ILN, ELBELORAdressen.matchcode ,ELBELORAdressen.Sprache " & _
              "FROM ELBELORAdressen WITH(Readuncommitted)" & _
              " where ELBELORAdressen.Mandant = " & ManID() & _
              " and ELBELORAdressen.Adresse= " & adresse


        rsAdr = Mandant.MainDevice.GenericConnection.OpenRecordset(sSql, False)

        If Not rsAdr.EOF And Not rsAdr.BOF Then
            rsAdr.MoveFirst()
            Select Case Param
                Case 1
                    AdresseAusNummer = ConversionHelper.ToString(rsAdr.Item("NAME1"))
                Case 2
                    AdresseAusNummer = ConversionHelper.ToString(rsAdr.Item("NAME2"))
                Case 3
                    AdresseAusNummer = ConversionHelper.ToString(rsAdr.Item("Anrede"))
                Case 4
                    AdresseAusNummer = ConversionHelper.ToString(rsAdr.Item("LieferStrasse"))
                Case 5
                    AdresseAusNummer = ConversionHelper.ToString(rsAdr.Item("LieferLand"))
                Case 6
                    AdresseAusNummer = ConversionHelper.ToString(rsAdr.Item("LieferPLZ"))
                Case 7
                    AdresseAusNummer = ConversionHelper.ToString(rsAdr.Item("LieferOrt"))
                Case 8
                    AdresseAusNummer = ConversionHelper.ToString(rsAdr.Item("Telefon"))
                Case 9
                    AdresseAusNummer = ConversionHelper.ToString(rsAdr.Item("Telefax"))
                Case 10
                    AdresseAusNummer = ConversionHelper.ToString(rsAdr.Item("EMail"))
                Case 11
                    AdresseAusNummer = ConversionHelper.ToString(rsAdr.Item("USER_ILN"))
                Case 12
                    AdresseAusNummer = ConversionHelper.ToString(rsAdr.Item("LieferZusatz"))
                Case 13
                    AdresseAusNummer = ConversionHelper.ToString(rsAdr.Item("Matchcode"))
                Case 14
                    AdresseAusNummer = ConversionHelper.ToString(rsAdr.Item("Sprache"))
            End Select
        End If


        rsAdr.Close()
        rsAdr.Dispose()


    End Function

    'Adresse Festwert
    Public Function AdresseFW(ByRef Param As Short) As String

        ' Reads the address behind the account held in _mKTO_FW, so the result depends on that
        ' field's value at call time. Codes 0 to 10 match eigeneAdresse, and 0 builds the same
        ' four-line block. Code 11 adds USER_ILN, while codes 12 and 13 are not handled and give
        ' String.Empty.
        Dim sSql As String
        Dim rsAdr As IGenericRecordset

        AdresseFW = String.Empty

        sSql = "SELECT ELBELORAdressen.Anrede, ELBELORAdressen.Name1,ELBELORAdressen.Name2,  " & _
              " ELBELORAdressen.LieferStrasse, ELBELORAdressen.LieferLand, " & _
              "  ELBELORAdressen.LieferPLZ, ELBELORAdressen.LieferOrt, " & _
              "  ELBELORAdressen.Telefon, ELBELORAdressen.Telefax, ELBELORAdressen.EMail, " & _
              "  ELBELORAdressen.USER_ILN  " & _
              " FROM ELBELORAdressen WITH(Readuncommitted) INNER JOIN ELBELORKontokorrent WITH(Readuncommitted) " & _
              "  ON ELBELORAdressen.Adresse = ELBELORKontokorrent.Adresse  " & _
              " AND ELBELORAdressen.Mandant = ELBELORKontokorrent.Mandant" & _
              " WHERE ELBELORKontokorrent.Mandant=" & ManID() & "  and ELBELORKontokorrent.kto = " & SqlStrings.ToSqlString(_mKTO_FW)

        rsAdr = Mandant.MainDevice.GenericConnection.OpenRecordset(sSql, False)

        If Not rsAdr.EOF Then
            Select Case Param
                Case 0
                    AdresseFW = ConversionHelper.ToString(rsAdr.Item("NAME1")) & ControlChars.NewLine & _
                       ConversionHelper.ToString(rsAdr.Item("LieferStrasse")) & ControlChars.NewLine & _
                       ConversionHelper.ToString(rsAdr.Item("LieferPLZ")) & " " & _
                       ConversionHelper.ToString(rsAdr.Item("LieferOrt")) & ControlChars.NewLine & "Tel." & _
                       ConversionHelper.ToString(rsAdr.Item("Telefon"))
                Case 1
                    AdresseFW = ConversionHelper.ToString(rsAdr.Item("NAME1"))
                Case 2
                    AdresseFW = ConversionHelper.ToString(rsAdr.Item("NAME2"))
                Case 3
                    AdresseFW = ConversionHelper.ToString(rsAdr.Item("Anrede"))
                Case 4
                    AdresseFW = ConversionHelper.ToString(rsAdr.Item("LieferStrasse"))
                Case 5
                    AdresseFW = ConversionHelper.ToString(rsAdr.Item("LieferLand"))
                Case 6
                    AdresseFW = ConversionHelper.ToString(rsAdr.Item("LieferPLZ"))
                Case 7
                    AdresseFW = ConversionHelper.ToString(rsAdr.Item("LieferOrt"))
                Case 8
                    AdresseFW = ConversionHelper.ToString(rsAdr.Item("Telefon"))
                Case 9
                    AdresseFW = ConversionHelper.ToString(rsAdr.Item("Telefax"))
                Case 10
                    AdresseFW = ConversionHelper.ToString(rsAdr.Item("EMail"))
                Case 11
                    AdresseFW = ConversionHelper.ToString(rsAdr.Item("USER_ILN"))
            End Select
        End If


        rsAdr.Close()
        rsAdr.Dispose()


    End Function

    'Referenz (aus der Adresse) aus Konto einlesen
    Public Function Referenz_Adresse(ByRef Kto_nr As String) As String

        ' Returns the Referenz stored on the address that account Kto_nr points to, through the
        ' same Kontokorrent join as AdresseAusKonto. Referenz_Kontokorrent instead reads the
        ' account's own Referenznummer.
        Dim sSql As String
        Dim rsAdr As IGenericRecordset


        sSql = "SELECT ELBELORAdressen.Referenz " & _
               " FROM ELBELORAdressen WITH(Readuncommitted) INNER JOIN ELBELORKontokorrent WITH(Readuncommitted) " & _
               " ON ELBELORAdressen.Adresse = ELBELORKontokorrent.Adresse " & _
               " AND ELBELORAdressen.Mandant = ELBELORKontokorrent.Mandant " & _
               " WHERE ELBELORKontokorrent.Mandant=" & ManID() & " and ELBELORKontokorrent.kto = " & SqlStrings.ToSqlString(Kto_nr)

        rsAdr = Mandant.MainDevice.GenericConnection.OpenRecordset(sSql, False)


        If Not rsAdr.EOF Then
            Referenz_Adresse = ConversionHelper.ToString(rsAdr.Item("Referenz"))
        Else
            ' A missing account yields a single space, not String.Empty. A caller that tests for
            ' an empty string will not detect this case.
            Referenz_Adresse = " "
        End If


        rsAdr.Close()
        rsAdr.Dispose()


    End Function

    'Referenz (aus dem Kontokorrent) aus Konto einlesen
    Public Function Referenz_Kontokorrent(ByRef Kto_nr As String) As String

        ' Reads Referenznummer straight from ELBELORKontokorrent, without joining the address
        ' tables. When no account row matches, the result is a single space.
        Dim sSql As String
        Dim rsAdr As IGenericRecordset


        sSql = "SELECT ELBELORKontokorrent.Referenznummer " & _
               " FROM ELBELORKontokorrent WITH(Readuncommitted) " & _
               " WHERE ELBELORKontokorrent.Mandant = " & ManID() & " and ELBELORKontokorrent.kto = " & SqlStrings.ToSqlString(Kto_nr)

        rsAdr = Mandant.MainDevice.GenericConnection.OpenRecordset(sSql, False)


        If Not rsAdr.EOF Then
            Referenz_Kontokorrent = ConversionHelper.ToString(rsAdr.Item("Referenznummer"))
        Else
            Referenz_Kontokorrent = " "
        End If

        rsAdr.Close()
        rsAdr.Dispose()

    End Function

    'Adresse aus Konto einlesen (Anschrift 1)
    Public Function Anschrift1(ByRef Kto_nr As String) As String

        ' Returns the account's address as eight lines in a fixed order: Anrede, Name1, Name2,
        ' LieferZusatz, LieferStrasse, LieferLand, LieferPLZ, LieferOrt. Empty fields still keep
        ' their line, so each field's position never shifts. Example: with only Name1 "A" and
        ' LieferOrt "B" filled, the first line is empty, "A" is the second line and "B" is the
        ' eighth.
        Dim sSql As String
        Dim rsAdr As IGenericRecordset


        sSql = "SELECT ELBELORAdressen.anrede, ELBELORAdressen.Name1, ELBELORAdressen.Name2, " & _
               " ELBELORAdressen.LieferZusatz, ELBELORAdressen.LieferStrasse, " & _
               " ELBELORAdressen.LieferLand, ELBELORAdressen.LieferPLZ, " & _
               " ELBELORAdressen.LieferOrt " & _
               " FROM ELBELORAdressen WITH(Readuncommitted) INNER JOIN ELBELORKontokorrent WITH(Readuncommitted) " & _
               " ON ELBELORAdressen.Adresse = ELBELORKontokorrent.Adresse " & _
               " AND ELBELORAdressen.Mandant = ELBELORKontokorrent.Mandant " & _
               " WHERE ELBELORKontokorrent.Mandant=" & ManID() & " and ELBELORKontokorrent.kto = " & SqlStrings.ToSqlString(Kto_nr)

        rsAdr = Mandant.MainDevice.GenericConnection.OpenRecordset(sSql, False)


        If Not rsAdr.EOF Then
            Anschrift1 = ConversionHelper.ToString(rsAdr.Item("Anrede")) & ControlChars.NewLine & ConversionHelper.ToString(rsAdr.Item("NAME1")) & ControlChars.NewLine & _
                        ConversionHelper.ToString(rsAdr.Item("NAME2")) & ControlChars.NewLine & _
                        ConversionHelper.ToString(rsAdr.Item("LieferZusatz")) & ControlChars.NewLine & ConversionHelper.ToString(rsAdr.Item("LieferStrasse")) & _
                        ControlChars.NewLine & ConversionHelper.ToString(rsAdr.Item("LieferLand")) & ControlChars.NewLine & _
                        ConversionHelper.ToString(rsAdr.Item("LieferPLZ")) & ControlChars.NewLine & _
                        ConversionHelper.ToString(rsAdr.Item("LieferOrt"))
        Else
            ' Here a missing account gives String.Empty, whereas Anschrift2 returns a single space
            ' in the same situation.
            Anschrift1 = String.Empty
        End If


        rsAdr.Close()
        rsAdr.Dispose()


    End Function

    'Adresse aus Konto einlesen (Anschrift 2)
    Public Function Anschrift2(ByRef Kto_nr As String) As String

        ' Works in two steps. First it finds the number of a linked address through
        ' ELBELORAdressenVerweise. Then it reads that address and formats it in the same
        ' eight-line layout as Anschrift1.
        Dim sSql As String
        Dim rsAdr As IGenericRecordset
        Dim KTO42 As String
        Dim sADR As Integer


        'Erst Nummer der Lieferanschrift suchen
        KTO42 = Kto_nr & "." & VB6.Format(1, "0000")
        ' The Verweis string is quoted through SqlStrings.ToSqlString, and Kategorie 41 is
        ' concatenated as a number. The value returned by GetValue is turned into a string and
        ' then into an Integer before it is used unquoted in the next query.
        sADR = CType(ConversionHelper.ToString(Mandant.MainDevice.Lookup.GetValue("Adresse", "ELBELORAdressenVerweise WITH(Readuncommitted)", "Mandant=" & ManID() & " And Verweis=" & SqlStrings.ToSqlString(KTO42) & " AND Kategorie = " & 41, 0)), Integer)
        'Jetzt die Adresse einlesen !
        sSql = "SELECT ELBELORAdressen.anrede, ELBELORAdressen.Name1, ELBELORAdressen.Name2, " & _
               " ELBELORAdressen.LieferZusatz, ELBELORAdressen.LieferStrasse, " & _
               " ELBELORAdressen.LieferLand, ELBELORAdressen.LieferPLZ, " & _
               " ELBELORAdressen.LieferOrt " & _
               " FROM ELBELORAdressen WITH(Readuncommitted) " & _
               " WHERE ELBELORAdressen.Mandant=" & ManID() & " and ELBELORAdressen.Adresse = " & sADR

        ' The address is read by the number found above, within the current Mandant. If no address
        ' with that number exists, the Else branch returns a single space.
        rsAdr = Mandant.MainDevice.GenericConnection.OpenRecordset(sSql, False)
        If Not rsAdr.EOF Then
            Anschrift2 = ConversionHelper.ToString(rsAdr.Item("Anrede")) & ControlChars.NewLine & _
                        ConversionHelper.ToString(rsAdr.Item("NAME1")) & ControlChars.NewLine & ConversionHelper.ToString(rsAdr.Item("NAME2")) & ControlChars.NewLine & _
                        ConversionHelper.ToString(rsAdr.Item("LieferZusatz")) & ControlChars.NewLine & ConversionHelper.ToString(rsAdr.Item("LieferStrasse")) & _
                        ControlChars.NewLine & ConversionHelper.ToString(rsAdr.Item("LieferLand")) & ControlChars.NewLine & _
                        ConversionHelper.ToString(rsAdr.Item("LieferPLZ")) & ControlChars.NewLine & _
                        ConversionHelper.ToString(rsAdr.Item("LieferOrt"))
        Else
            Anschrift2 = " "
        End If


        rsAdr.Close()
        rsAdr.Dispose()


    End Function

    'Adresse aus dem Partner einlesen 
    Public Function AnschriftNeu(ByRef Kto_nr As String, ByRef Protokollart As String) As String

        ' Reads Anschrift from the EDI2Partner row keyed by partner Kto_nr, Protokollart and the
        ' current Mandant. KundenNummer1_1, Kundennr2 and ILNKunde use the same key and the same
        ' fallback and differ only in the column they read. A missing row and a null or empty
        ' column both give a single space.
        Dim sSql As String
        Dim rsAdr As IGenericRecordset


        sSql = "SELECT EDI2Partner.Anschrift " & _
         " From EDI2Partner WITH(Readuncommitted) " & _
         " WHERE EDI2Partner.Partner = " & SqlStrings.ToSqlString(Kto_nr) & " and Protokollart = " & SqlStrings.ToSqlString(Protokollart) & " AND EDI2Partner.Mandant = " & ManID()

        rsAdr = Mandant.MainDevice.GenericConnection.OpenRecordset(sSql, False)

        If Not rsAdr.EOF Then

            If Not Info.IsNullOrEmpty(rsAdr.Item("Anschrift")) Then

                ' The value is assigned from rsAdr.Item without ConversionHelper, so it relies on
                ' implicit conversion to String. This line is only reached when Info.IsNullOrEmpty
                ' returned False for the field.
                AnschriftNeu = rsAdr.Item("Anschrift")
            Else
                AnschriftNeu = " "
            End If
        Else
            AnschriftNeu = " "
        End If


        rsAdr.Close()
        rsAdr.Dispose()


    End Function


    'Kundennummer aus dem Partner einlesen 
    Public Function KundenNummer1_1(ByRef Kto_nr As String, ByRef Protokollart As String) As String

        ' Returns KundenNr1 of the EDI partner, following the same key and fallback as
        ' AnschriftNeu.
        Dim sSql As String
        Dim rsAdr As IGenericRecordset


        sSql = "SELECT EDI2Partner.KundenNr1 " & _
         " From EDI2Partner WITH(Readuncommitted) " & _
         " WHERE EDI2Partner.Partner = " & SqlStrings.ToSqlString(Kto_nr) & " and Protokollart = " & SqlStrings.ToSqlString(Protokollart) & " AND EDI2Partner.Mandant = " & ManID()

        rsAdr = Mandant.MainDevice.GenericConnection.OpenRecordset(sSql, False)

        If Not rsAdr.EOF Then

            If Not Info.IsNullOrEmpty(rsAdr.Item("KundenNr1")) Then

                ' As in AnschriftNeu, the field goes through implicit conversion rather than
                ' ConversionHelper.
                KundenNummer1_1 = rsAdr.Item("KundenNr1")
            Else
                KundenNummer1_1 = " "
            End If
        Else
            KundenNummer1_1 = " "
        End If


        rsAdr.Close()
        rsAdr.Dispose()


    End Function

    'KundenNummer2 aus dem Partner einlesen 
    Public Function Kundennr2(ByRef Kto_nr As String, ByRef Protokollart As String) As String

        ' Returns KundenNr2 of the EDI partner. The query selects KundenNr2 and the field is read
        ' back as "Kundennr2".
        Dim sSql As String
        Dim rsAdr As IGenericRecordset


        sSql = "SELECT EDI2Partner.KundenNr2 " & _
         " From EDI2Partner WITH(Readuncommitted) " & _
         " WHERE EDI2Partner.Partner = " & SqlStrings.ToSqlString(Kto_nr) & " and Protokollart = " & SqlStrings.ToSqlString(Protokollart) & " AND EDI2Partner.Mandant = " & ManID()

        rsAdr = Mandant.MainDevice.GenericConnection.OpenRecordset(sSql, False)


        If Not rsAdr.EOF Then

            If Not Info.IsNullOrEmpty(rsAdr.Item("Kundennr2")) Then

                Kundennr2 = rsAdr.Item("Kundennr2")
            Else
                Kundennr2 = " "
            End If
        Else
            Kundennr2 = " "
        End If


        rsAdr.Close()
        rsAdr.Dispose()


    End Function

    'ILN-Nummer 
    Public Function ILNKunde(ByRef Kto_nr As String, ByRef Protokollart As String) As String

        ' Returns the ILN held in EDI2Partner for this partner and Protokollart. This is a
        ' different source from Param 11 of AdresseAusKonto and AdresseAusNummer, which read
        ' USER_ILN from the address.
        Dim sSql As String
        Dim rsAdr As IGenericRecordset


        sSql = "SELECT EDI2Partner.ILN " &
         " FROM EDI2Partner WITH(Readuncommitted) " &
         " WHERE EDI2Partner.Partner = " & SqlStrings.ToSqlString(Kto_nr) &
         " and Protokollart = " & SqlStrings.ToSqlString(Protokollart) &
         " AND EDI2Partner.Mandant = " & ManID()

        rsAdr = Mandant.MainDevice.GenericConnection.OpenRecordset(sSql, False)


        If Not rsAdr.EOF Then

            If Not Info.IsNullOrEmpty(rsAdr.Item("ILN")) Then

                ILNKunde = rsAdr.Item("ILN")
            Else
                ILNKunde = " "
            End If
        Else
            ILNKunde = " "
        End If


        rsAdr.Close()
        rsAdr.Dispose()


    End Function

    'Belegnummer aus Beleg holen
    'Vorgangsnummer
    Public Function Vorgangsnummer(ByRef Belegnummer As Integer) As Integer

        ' Maps Belegnummer, matched against BelID, to VorID in KHKVKBelegeVorgaenge for the
        ' current Mandant. The Integer result is assigned only when a row is found. When no row
        ' matches or the guard below skips the query, VB returns the default value 0.
        Dim sSql As String
        Dim rsAdr As IGenericRecordset


        ' Close and Dispose sit inside this block because no recordset is opened when the check
        ' fails.
        If Not Info.IsNullOrEmpty(Belegnummer) Then


            sSql = "SELECT KHKVKBelegeVorgaenge.VorID"
            sSql = sSql & " FROM KHKVKBelegeVorgaenge WITH(Readuncommitted)"
            ' Belegnummer is an Integer and is concatenated without quoting, and the query is
            ' built up in separate steps.
            sSql = sSql & " WHERE KHKVKBelegeVorgaenge.BelID=" & Belegnummer
            sSql = sSql & " AND KHKVKBelegeVorgaenge.Mandant=" & ManID()



            rsAdr = Mandant.MainDevice.GenericConnection.OpenRecordset(sSql, False)
            If Not rsAdr.EOF Then
                ' rsAdr("VorID") uses the recordset's default indexer, like Item elsewhere. If
                ' several rows match, the VorID of the first row is returned.
                Vorgangsnummer = ConversionHelper.ToInt32(rsAdr("VorID"))
            End If
            rsAdr.Close()
            rsAdr.Dispose()
        End If

    End Function

#End Region


End Class
