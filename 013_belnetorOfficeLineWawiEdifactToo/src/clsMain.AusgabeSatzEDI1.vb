' Builds one fixed-width EDI output record for a record name (Tabellenname), a table version and a
' document type, and returns it as a string of Satzlaenge characters. It reads the type's EDI1…SA
' mapping rows in FeldID order and works out a value for each row, then writes that value at the
' row's Pos and Lang. A Konvertierung of 100 or more picks a fixed or precomputed value by code;
' otherwise the source table and khkfeldname read the passed Beleg, its positions, taxes, payment
' terms, surcharges, batches or article data, or preset price-list values. A present value is
' converted by KonvertierterWert and then placed; an empty value gets a space or zero fill chosen
' by Typ. The method reads class state that must be set before the call, such as aktuellePos, the
' tax arrays and the _PR values, and leaves state behind for later rows and calls, such as the
' licence flags, _mtestID, running totals and split text parts.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports belnetor.Sage100.Integration.Telrirel


Partial Public Class clsMain

#Region "oeffentliche Methoden"

    ''' <summary>
    ''' Ausgabe eines Satzes 
    ''' </summary>
    ''' <param name="version">Versionsnummer EDI</param>
    ''' <param name="Tabellenname">Saname</param>
    ''' <param name="Satzlaenge">Satzlaenge</param>
    ''' <param name="EDIBelegart">EDI Belegart</param>
    ''' <param name="beleg">VK-Beleg</param>
    ''' <returns>Ausgabesatz</returns>
    Public Function AusgabeSatzEDI1(ByRef version As Int16, ByRef Tabellenname As String, ByRef Satzlaenge As Int16, ByRef EDIBelegart As String, Optional ByRef beleg As Beleg = Nothing) As String
        ' ApplicationStateInfo is passed to every licence check.
        Dim asi As New Renlarex.OfficeLine.Shared.ApplicationStateInfo
        ' The record starts as Satzlaenge spaces. An unlicensed type returns it exactly like
        ' this, and any position that no mapping row fills, or whose empty value has a Typ
        ' other than SPACE/AN/FNLZ/N, stays a space.
        Dim Bs As String = Space(Satzlaenge) 'Ausgabesatz initialisieren
        Dim rsZeile As IGenericRecordset
        ' feld only counts passes of the loop; each mapping row is reached through MoveNext at the
        ' end of a pass, not by index.
        Dim feld As Int16
        ' Holds the recordset's RecordCount as Int16, so the loop bound and feld have the same
        ' type; a mapping table with more rows than Int16 can hold is outside what this method
        ' supports.
        Dim feldzahl As Int16
        ' Reused: first for the mapping-table query, then again inside codes 701 and 702 for the
        ' weight-sum query, so its value after the loop is not the mapping query.
        Dim Sql As String
        ' Receives the text that KonvertierterWert returns for the current row, before it is
        ' padded or cut to the row's Lang.
        Dim s As String
        ' Tabellenversion is set before the licence check, so it changes even for an
        ' unlicensed call.
        Tabellenversion = version
        ' Collects the test-report text of this one record, header included, so the file is
        ' written once at the end instead of once per field.
        Dim testreportGesamt As String
        ' Starting empty matters: the file write at the end is skipped when no field line was
        ' added, for example when TestreportSchreiben is off.
        testreportGesamt = String.Empty
        ' Filled only by code 500, where it turns the chosen tax code into a percentage for the
        ' document's currency and period.
        Dim ust As Umsatzsteuer
        Dim SteuerClause As String
        ' The licence is checked only while _mtestID is still 0. _mtestID grows with every
        ' field that gets a test-report line, so after the first such field the cached flags
        ' below are used instead of a new licence call. A PR call without a test report never
        ' raises _mtestID, so PR keeps checking on every call until some other field is
        ' counted.
        If _mtestID = 0 Then 'Lizenz einmalig pruefen
            ' Only the six listed type codes are checked; any other code passed as EDIBelegart
            ' gets no licence condition at all and goes on to build the record.
            Select Case EDIBelegart
                Case "RG"
                    ' A failed check stores False in _RGLizenz before returning the blank record,
                    ' so a later call for RG that takes the cached branch also returns blanks
                    ' without asking again.
                    If Not Security.bLicValid(Engine.Mandant, abaEnum.SECURITY_APPS.clsEDI_OutputAccount_RG, Nothing, True, asi) Then
                        _RGLizenz = False
                        Return Bs
                    Else
                        _RGLizenz = True
                    End If
                Case "LS"
                    ' Each type checks its own application entry and writes only its own flag; the
                    ' flags of the other five types are not touched by this call.
                    If Not Security.bLicValid(Engine.Mandant, abaEnum.SECURITY_APPS.clsEDI_OutputAccount_LS, Nothing, True, asi) Then
                        _LSLizenz = False
                        Return Bs
                    Else
                        _LSLizenz = True
                    End If
                Case "AU"
                    If Not Security.bLicValid(Engine.Mandant, abaEnum.SECURITY_APPS.clsEDI_OutputAccount_AU, Nothing, True, asi) Then
                        _AULizenz = False
                        Return Bs
                    Else
                        _AULizenz = True
                    End If
                Case "OR"
                    If Not Security.bLicValid(Engine.Mandant, abaEnum.SECURITY_APPS.clsEDI_OutputAccount_OR, Nothing, True, asi) Then
                        _ORLizenz = False
                        Return Bs
                    Else
                        _ORLizenz = True
                    End If
                Case "PR"
                    If Not Security.bLicValid(Engine.Mandant, abaEnum.SECURITY_APPS.clsEDI_OutputAccount_PR, Nothing, True, asi) Then
                        _PRLizenz = False
                        Return Bs
                    Else
                        _PRLizenz = True
                    End If
                Case "AR"
                    If Not Security.bLicValid(Engine.Mandant, abaEnum.SECURITY_APPS.clsEDI_OutputAccount_AR, Nothing, True, asi) Then
                        _ARLizenz = False
                        Return Bs
                    Else
                        _ARLizenz = True
                    End If
                ' An unknown type code sets no flag and does not return, so the record is built as
                ' for a licensed type.
                Case Else
                    'nix
            End Select
        Else
            ' Cached path: a flag is only ever set in the branch above, and only for the type
            ' that was checked there. If the first checked call was for a different type, the
            ' flag for this type keeps whatever value it had before this method ran.
            Select Case EDIBelegart
                ' Cached branch: no new licence call is made here; a False flag returns the record
                ' of spaces, a True flag lets the mapping rows be read.
                Case "RG"
                    If Not _RGLizenz Then Return Bs
                Case "LS"
                    If Not _LSLizenz Then Return Bs
                Case "AU"
                    If Not _AULizenz Then Return Bs
                Case "OR"
                    If Not _ORLizenz Then Return Bs
                Case "PR"
                    If Not _PRLizenz Then Return Bs
                Case "AR"
                    If Not _ARLizenz Then Return Bs
                ' Unknown type codes pass this branch too, again with no licence condition.
                Case Else
                    'nix
            End Select
        End If
        ' The version is stored for the test-report header only after the licence has passed.
        _globalVersion = version

        ' The mapping table name is built from the type code, so "RG" reads EDI1RGSA. Only
        ' rows for this record name and version are read. The FeldID order matters: rows are
        ' written in that order, a later row overwrites overlapping positions, and several
        ' codes depend on an earlier row in the same record (731 before 732–755, 764 before
        ' 765–767, Kopftext/FussText/Langtext/Dimensionstext before their numbered parts).
        Sql = "select * from EDI1" & EDIBelegart & "SA  WITH(Readuncommitted) where sa = " & SqlStrings.ToSqlString(Tabellenname) & " and Version = " & version & " order by FeldID"
        ' As a class field, _mRsZeile stays reachable from other members of clsMain while the loop
        ' runs; the Finally block closes and disposes it on exit. EDIBelegart becomes part of the
        ' table name, so a type code with no matching EDI1…SA table makes this query fail before
        ' the Try block starts.
        _mRsZeile = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(Sql, False)
        Try

        ' RecordCount is read only after MoveLast so that it covers all rows. With no rows,
        ' the EOF check skips the move, the count is 0, and the record is returned as spaces.
        If Not _mRsZeile.EOF Then _mRsZeile.MoveLast()
        feldzahl = _mRsZeile.RecordCount

        If feldzahl > 0 Then


            ' MoveLast left the cursor on the last row to get an exact count, so MoveFirst brings
            ' it back to the lowest FeldID before the first pass.
            _mRsZeile.MoveFirst()

            ' The loop runs exactly feldzahl times and advances with MoveNext only at the bottom,
            ' so every branch must fall through to the end of the pass; a Continue For or an early
            ' exit would skip MoveNext and misalign the rows.
            For feld = 1 To feldzahl
                ' Both are reset for every row. DBNull in _khkwert means "no value", and a
                ' code that assigns nothing falls through to the Typ fill below.
                _testreport = "" 'Initialisierung
                _khkwert = DBNull.Value
                ' A Konvertierung of 100 or more selects a fixed or computed value by code.
                ' Below 100, the value comes from the ELBELORTabelle/khkfeldname source, and the
                ' number only serves later as a conversion code. A null Konvertierung counts
                ' as 0.
                If ConversionHelper.ReplaceNullByArgument(Of Integer)(_mRsZeile("Konvertierung"), Nothing) >= 100 Then 'Konvertierung >=100 dann feste Werte
                    ' The codes below only assign _khkwert; reporting, conversion, placement and
                    ' the Typ fill are shared with the table-based branch and run after both
                    ' branches.
                    Select Case ConversionHelper.ReplaceNullByArgument(Of Integer)(_mRsZeile("Konvertierung"), Nothing)
                        Case 100
                            _khkwert = _mReliNummer
                        Case 101
                            ' Codes 101 and 105 both take the machine's current date and time at
                            ' the moment this row runs, so two such fields in one record are read
                            ' separately.
                            _khkwert = Now
                        Case 102
                            ' LTrim removes only leading spaces from the agreement number;
                            ' trailing spaces remain and are cut by Lang later if the value is too
                            ' long.
                            _khkwert = LTrim(ConversionHelper.ToString(_mAbkommensnummer))
                        Case 103
                            _khkwert = _mAbkommensdatum
                        Case 104
                            ' Several codes give identical values: 104 and 108 both read
                            ' _mILNRgEmpfaenger, 107 and 109 the document's USER_ILN, 205 and 212
                            ' PropertyManager value 12, and 201 and 213 PropertyManager value 13.
                            _khkwert = _mILNRgEmpfaenger
                        Case 105
                            _khkwert = Now
                        Case 107
                            ' Codes 107, 109, 145, 500 and 701/702 and all document-based
                            ' codes read beleg, so beleg must be passed for these mappings.
                            _khkwert = ConversionHelper.ToString(ConversionHelper.ReplaceNullByArgument(Of String)(beleg.UserProperty("USER_ILN"), String.Empty))
                        Case 108
                            _khkwert = _mILNRgEmpfaenger
                        Case 109
                            _khkwert = ConversionHelper.ToString(ConversionHelper.ReplaceNullByArgument(Of String)(beleg.UserProperty("USER_ILN"), String.Empty))
                        Case 200
                            _khkwert = _meigeneILN
                        Case 201
                            ' PropertyManager values are turned into text with
                            ' ConversionHelper.ToString before they reach KonvertierterWert.
                            _khkwert = ConversionHelper.ToString(Engine.Mandant.PropertyManager.GetValue(13))
                        Case 202
                            ' Code 202 counts all positions of the passed document, independent of
                            ' aktuellePos, so it is the same for every record built from that
                            ' document.
                            _khkwert = beleg.Positionen.Count
                        Case 203
                            ' A null supplier number becomes a single space here rather than
                            ' DBNull, so this code does not leave DBNull in _khkwert.
                            _khkwert = ConversionHelper.ReplaceNullByArgument(Of String)(_mLieferantenNR, " ")
                        Case 204
                            _khkwert = ConversionHelper.ReplaceNullByArgument(Of String)(_mLieferantenNRADR, " ")
                        Case 205
                            _khkwert = ConversionHelper.ToString(Engine.Mandant.PropertyManager.GetValue(12))
                        Case 206
                            _khkwert = _mILNZahlungsleistender
                        Case 207
                            _khkwert = _mUIDPartner
                        Case 208
                            _khkwert = _mBelegezaehler
                        ' Code 209 writes the magnitude and 210 the direction. For example,
                        ' _rabattstufe -3 gives 3 and "C", +3 gives 3 and "A", and 0 gives 0
                        ' and an empty value, which then gets the Typ fill.
                        Case 209 'Rabattart (Zuschlag/Abschlag)
                            _khkwert = Math.Abs(_rabattstufe)
                        Case 210 'Aufwertung oder Abwertung
                            If _rabattstufe > 0 Then
                                _khkwert = "A"
                            ElseIf _rabattstufe < 0 Then
                                _khkwert = "C"
                            Else
                                _khkwert = String.Empty
                            End If
                        Case 212
                            _khkwert = ConversionHelper.ToString(Engine.Mandant.PropertyManager.GetValue(12))
                        Case 213
                            _khkwert = ConversionHelper.ToString(Engine.Mandant.PropertyManager.GetValue(13))
                        Case 214 'Steuernummer vom Lieferanten
                            _khkwert = _mSteuernummerPartner

                        Case 250, 251 'Artikelkennzeichnung Kunde
                            ' Codes 250 and 251 give the same value from KundenNummer1_1; 252 and
                            ' 253 pass the same _kundennummer1 and type code to Kundennr2 and
                            ' ILNKunde, so _kundennummer1 must be set before any of these rows
                            ' run.
                            _khkwert = KundenNummer1_1(_kundennummer1, EDIBelegart)
                        Case 252
                            _khkwert = Kundennr2(_kundennummer1, EDIBelegart)
                        Case 253
                            _khkwert = ILNKunde(_kundennummer1, EDIBelegart)
                        ' The discount plus the position's summed conditions, as a negative
                        ' value. For example, RabattBetrag 5 and conditions 2 give -7, and
                        ' with Gesamtpreis 100, code 301 gives 93.
                        Case 300 'Summe Cash Diskonts negativ
                            _khkwert = -(_pos.RabattBetrag + _summeKonditionenJePosition)
                        Case 301 'Summe Netto-Warenwert Diskontbrutto in Cents
                            _khkwert = (_pos.Gesamtpreis) - (_pos.RabattBetrag + _summeKonditionenJePosition)
                        Case 302 'MwSt.-%-Satz Klasse 1
                            ' Class codes 302–311 and 401–433 only write when that class has a
                            ' tax code greater than 0. Otherwise the field stays empty and
                            ' gets its Typ fill.
                            If _RGSteuercode(1) > 0 Then _khkwert = _RGSteuercode(1)
                        Case 303 'MwSt.-%-Satz Klasse 2
                            If _RGSteuercode(2) > 0 Then _khkwert = _RGSteuercode(2)
                        Case 304 'MwSt.-%-Satz Klasse 3
                            If _RGSteuercode(3) > 0 Then _khkwert = _RGSteuercode(3)
                        Case 305 'Steuerpflichtiger Betrag MwSt./Klasse 1
                            ' Codes 305–307 use the same tax-code test as 302–304, so a class
                            ' without a tax code leaves both its rate field and its taxable-amount
                            ' field empty.
                            If _RGSteuercode(1) > 0 Then _khkwert = _RGRabattBetrag(1)
                        Case 306 'Steuerpflichtiger Betrag MwSt./Klasse 2
                            If _RGSteuercode(2) > 0 Then _khkwert = _RGRabattBetrag(2)
                        Case 307 'Steuerpflichtiger Betrag MwSt./Klasse 3
                            If _RGSteuercode(3) > 0 Then _khkwert = _RGRabattBetrag(3)

                        Case 308 'Zuschlag oder Abschlag in Cents
                            ' Code 308 has no tax-class condition; it writes _mRGRabattSatz
                            ' whenever a row uses it.
                            _khkwert = _mRGRabattSatz

                        Case 309 'Zuschlag oder Abschlag MwSt./Klasse 1 (Basiswert) in Cents 
                            ' Codes 309–311 follow the same per-class rule with the RG discount
                            ' base, so all RG class fields of a class appear or stay empty
                            ' together.
                            If _RGSteuercode(1) > 0 Then _khkwert = _RGRabattBasis(1)
                        Case 310 'Zuschlag oder Abschlag MwSt./Klasse 2 (Basiswert) in Cents
                            If _RGSteuercode(2) > 0 Then _khkwert = _RGRabattBasis(2)
                        Case 311 'Zuschlag oder Abschlag MwSt./Klasse 3 (Basiswert) in Cents
                            If _RGSteuercode(3) > 0 Then _khkwert = _RGRabattBasis(3)
                        Case 312 'Vom Rechnungsempfänger vereinbarter Text
                            _khkwert = _mRGRabatttext
                        Case 320 'Aktuelle Zuschlagebene
                            _khkwert = _konditionenStufe
                        Case 321 'Aktuelle Zuschlagebene + Rabattebene
                            _khkwert = _konditionenStufe + _rabatt
                        Case 401 'MwSt.-%-Satz Klasse 1
                            ' The _Reli arrays are read only at indexes 1 to 3 in this method, so
                            ' each needs at least four slots; index 0 is not read here.
                            If _ReliSteuercode(1) > 0 Then _khkwert = _ReliSteuercode(1)
                        Case 402 'MwSt.-%-Satz Klasse 2
                            If _ReliSteuercode(2) > 0 Then _khkwert = _ReliSteuercode(2)
                        Case 403 'MwSt.-%-Satz Klasse 3
                            If _ReliSteuercode(3) > 0 Then _khkwert = _ReliSteuercode(3)
                        Case 411 'Steuerpflichtiger Betrag MwSt./Klasse 1 in Cents
                            ' Worked case: taxable amounts 100, 50 and 0 with tax codes 7, 0 and 0
                            ' make 411 write 100, leave 412 and 413 to the Typ fill, and still
                            ' make 419 write 150.
                            If _ReliSteuercode(1) > 0 Then _khkwert = _ReliMwPflichtBetrag(1)
                        Case 412 'Steuerpflichtiger Betrag MwSt./Klasse 2 in Cents
                            If _ReliSteuercode(2) > 0 Then _khkwert = _ReliMwPflichtBetrag(2)
                        Case 413 'Steuerpflichtiger Betrag MwSt./Klasse 3 in Cents
                            If _ReliSteuercode(3) > 0 Then _khkwert = _ReliMwPflichtBetrag(3)
                        ' Unlike 411–413, the totals 419, 429 and 440 add all three classes
                        ' whether or not a tax code is set.
                        Case 419 'Summe von 411+412+413
                            _khkwert = _ReliMwPflichtBetrag(1) + _ReliMwPflichtBetrag(2) + _ReliMwPflichtBetrag(3)
                        Case 421 'Steuerbetrag MwSt./Klasse 1 in Cents
                            If _ReliSteuercode(1) > 0 Then _khkwert = _ReliMwBetrag(1)
                        Case 422 'Steuerbetrag MwSt./Klasse 2 in Cents
                            If _ReliSteuercode(2) > 0 Then _khkwert = _ReliMwBetrag(2)
                        Case 423 'Steuerbetrag MwSt./Klasse 3 in Cents
                            If _ReliSteuercode(3) > 0 Then _khkwert = _ReliMwBetrag(3)
                        Case 429 'Summe von 421+422+423 in Cents
                            _khkwert = _ReliMwBetrag(1) + _ReliMwBetrag(2) + _ReliMwBetrag(3)
                        Case 431 'Brutto-Warenwert  Klasse 1 in Cents
                            ' The gross value per class is tax plus taxable amount. For
                            ' example, 19 + 100 = 119.
                            If _ReliSteuercode(1) > 0 Then _khkwert = _ReliMwBetrag(1) + _ReliMwPflichtBetrag(1)
                        Case 432 'Brutto-Warenwert  Klasse 2 in Cents
                            If _ReliSteuercode(2) > 0 Then _khkwert = _ReliMwBetrag(2) + _ReliMwPflichtBetrag(2)
                        Case 433 'Brutto-Warenwert  Klasse 3 in Cents
                            If _ReliSteuercode(3) > 0 Then _khkwert = _ReliMwBetrag(3) + _ReliMwPflichtBetrag(3)
                        Case 440 'Total Warenwert brutto
                            ' Code 440 reads _Warenbetragswert, not the _Reli arrays, so it need
                            ' not equal 431 + 432 + 433.
                            _khkwert = _Warenbetragswert(1) + _Warenbetragswert(2) + _Warenbetragswert(3)
                        Case 499 'Summe Totalonal Rechnungsbetrag Brutto in Cents
                            _khkwert = _mReliEndbetrag
                        ' Starting at class 1, this keeps the class with the largest absolute
                        ' taxable amount. Because the comparison is strict, a tie stays with
                        ' the lower class. For example, amounts 100, -250 and 80 pick class 2.
                        ' The tax code is then replaced by the rate that UmsatzsteuerManager
                        ' returns for that code, the document currency and the document
                        ' period.
                        Case 500 ' finde die Steuerklasse mit dem groessten Steuerpflichtigen Betrag und schreibe deren Prozentsatz
                            Dim sIndex As Int16 = 1
                            Dim jj As Int16

                            ' The loop begins at class 1 although sIndex already starts there;
                            ' that first pass compares class 1 with itself and changes nothing.
                            For jj = 1 To 3
                                If Math.Abs(_ReliMwPflichtBetrag(jj)) > Math.Abs(_ReliMwPflichtBetrag(sIndex)) Then
                                    sIndex = jj
                                End If
                            Next

                            _khkwert = _ReliSteuercode(sIndex)
                            ' GetUmsatzsteuer gets the tax code and the document currency, and the
                            ' rate is then taken for beleg.Periode, so the same code can yield
                            ' different rates for documents in different currencies or periods.
                            ust = Engine.Mandant.UmsatzsteuerManager.GetUmsatzsteuer(_ReliSteuercode(sIndex), beleg.Wkz)
                            _khkwert = ust.GetSteuersatz(beleg.Periode)
                        Case 501 'SteuerKennzeichen bei Gutschrift S/R
                            _khkwert = _mUPOSKennzeichen
                        Case 502
                            _khkwert = _mPosIndex
                        Case 503
                            ' Quantity times the base-price conversion factor. For example,
                            ' Menge 3 and factor 0.5 give 1.5.
                            _khkwert = _pos.Menge * _pos.VKUmrechnungsfaktorGrundpreisME
                        Case 510
                            _khkwert = _mWKZRgListe




                        Case 600
                            ' Code 600 reads _mILNReliEmpfaenger, which is a different class field
                            ' from the _mILNRgEmpfaenger used by 104 and 108.
                            _khkwert = _mILNReliEmpfaenger 'ZE
                        Case 601
                            ' Codes 601–612 read eigeneAdresse by index, except 611, which takes
                            ' _mPartnerName; no code here reads eigeneAdresse(11).
                            _khkwert = eigeneAdresse(1)
                        Case 602
                            ' Second lines of names and addresses (602, 622, A0Name2, A1Name2,
                            ' Rechnungsadresse2, Bezeichnung2) are always prefixed with
                            ' _mNameRest1.
                            _khkwert = _mNameRest1 & eigeneAdresse(2)
                        Case 603
                            _khkwert = eigeneAdresse(3)

                        Case 604
                            _khkwert = eigeneAdresse(4)
                        Case 605
                            _khkwert = eigeneAdresse(5)
                        Case 606
                            _khkwert = eigeneAdresse(6)
                        Case 607
                            _khkwert = eigeneAdresse(7)
                        Case 608
                            _khkwert = eigeneAdresse(8)
                        Case 609
                            _khkwert = eigeneAdresse(9)
                        Case 610
                            _khkwert = eigeneAdresse(10)
                        Case 611
                            _khkwert = _mPartnerName
                        Case 612
                            _khkwert = eigeneAdresse(12)
                        Case 621
                            ' Codes 621–631 read AdresseFW with indexes 1 to 11 in order; only 622
                            ' adds the _mNameRest1 prefix.
                            _khkwert = AdresseFW(1)
                        Case 622
                            _khkwert = _mNameRest1 & AdresseFW(2)
                        Case 623
                            _khkwert = AdresseFW(3)
                        Case 624
                            _khkwert = AdresseFW(4)
                        Case 625
                            _khkwert = AdresseFW(5)
                        Case 626
                            _khkwert = AdresseFW(6)
                        Case 627
                            _khkwert = AdresseFW(7)
                        Case 628
                            _khkwert = AdresseFW(8)
                        Case 629
                            _khkwert = AdresseFW(9)
                        Case 630
                            _khkwert = AdresseFW(10)
                        Case 631
                            _khkwert = AdresseFW(11)
                        'Gewichtsangaben
                        Case 701
                            ' Codes 701/702 and 705/706 produce values only when
                            ' _mUSERGewichte is set. Otherwise they give an empty value.
                            If _mUSERGewichte Then
                                ' The brutto and netto weight sums come from one query over
                                ' this document's positions.
                                Sql = LS_Summen() & " And KHKVKBelegePositionen.BelID = " & SqlStrings.ToSqlString(beleg.Handle)
                                ' A fresh recordset is opened for every 701 or 702 row, so a
                                ' record holding both codes runs the sum query twice and uses one
                                ' column each time.
                                Dim SummenRs As IGenericRecordset = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(Sql, False)
                                SummenRs.MoveFirst()
                                ' Only the first row of the sum query is used; if the query gives
                                ' no row, the value becomes an empty string.
                                If Not SummenRs.EOF Then _khkwert = SummenRs("gsBrutto") Else _khkwert = String.Empty
                                SummenRs.Close()
                                SummenRs.Dispose()
                            Else
                                _khkwert = String.Empty
                            End If
                        Case 702
                            If _mUSERGewichte Then
                                Sql = LS_Summen() & " And KHKVKBelegePositionen.BelID = " & SqlStrings.ToSqlString(beleg.Handle)
                                Dim SummenRs As IGenericRecordset = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(Sql, False)
                                SummenRs.MoveFirst()
                                ' Code 702 runs the same query as 701 and takes gsNetto instead of
                                ' gsBrutto.
                                If Not SummenRs.EOF Then _khkwert = SummenRs("gsNetto") Else _khkwert = String.Empty
                                SummenRs.Close()
                                SummenRs.Dispose()
                            Else
                                _khkwert = String.Empty
                            End If
                        Case 705 'Paletten pro Packstueck
                            If _mUSERGewichte Then
                                ' Codes 705 and 706 reload _pos from aktuellePos, so later rows
                                ' that use _pos without setting it, such as
                                ' KHKVKBelegePositionen1, see this position.
                                _pos = beleg.Positionen(aktuellePos)

                                ' The user field is read only if it is registered for class
                                ' VKBelegPosition. A missing or empty field gives an empty
                                ' value and adds nothing to the total.
                                If Engine.Mandant.MainDevice.Lookup.RowExists("Field", "USysClassFields", "Field = " & SqlStrings.ToSqlString("USER_PalettenSumme") & " and Class = " & SqlStrings.ToSqlString("VKBelegPosition")) Then
                                    If Not Info.IsNullOrEmpty(_pos.UserProperty("USER_PalettenSumme")) Then
                                        _khkwert = ConversionHelper.ToDouble(_pos.UserProperty("USER_PalettenSumme"))
                                        ' The pallet total accumulates across calls and is
                                        ' never reset in this method. Code 708 outputs it, so
                                        ' 708 only covers the positions whose 705 rows ran
                                        ' before it.
                                        _mLiefListGesamtPaletten = _mLiefListGesamtPaletten + ConversionHelper.ToDouble(_khkwert)
                                    Else
                                        _khkwert = String.Empty
                                    End If
                                Else
                                    _khkwert = String.Empty
                                End If
                            Else
                                _khkwert = String.Empty
                            End If
                        Case 706
                            If _mUSERGewichte Then
                                _pos = beleg.Positionen(aktuellePos)

                                If Engine.Mandant.MainDevice.Lookup.RowExists("Field", "USysClassFields", "Field = " & SqlStrings.ToSqlString("USER_Bruttogewicht") & " and Class = " & SqlStrings.ToSqlString("VKBelegPosition")) Then
                                    ' A quantity of 0 gives an empty field instead of a weight
                                    ' of 0.
                                    If Not _pos.Menge = 0 Then
                                        _khkwert = _pos.Menge * ConversionHelper.ToDouble(_pos.UserProperty("USER_Bruttogewicht"))
                                        ' Gross weight is quantity times the position's
                                        ' USER_Bruttogewicht. For example, Menge 4 and 2.5
                                        ' give 10, which is also added to the running total
                                        ' output by 709. A zero quantity leaves the field
                                        ' empty and adds nothing.
                                        _mLiefListGesamtmenge = _mLiefListGesamtmenge + ConversionHelper.ToDouble(_khkwert)
                                    Else
                                        _khkwert = String.Empty
                                    End If
                                Else
                                    _khkwert = String.Empty
                                End If
                            Else
                                _khkwert = String.Empty
                            End If
                        Case 708
                            ' Worked case: if 705 rows for two positions with 2 and 3 pallets ran
                            ' earlier, code 708 writes 5; a 708 row that runs before them writes a
                            ' smaller total.
                            _khkwert = _mLiefListGesamtPaletten
                        Case 709
                            ' Code 709 writes the running gross-weight total built by earlier 706
                            ' rows, with the same order dependence as 708.
                            _khkwert = _mLiefListGesamtmenge
                        Case 710
                            _khkwert = _mLiefAnzPositionen

                        Case 721
                            _khkwert = _mLangtextRest1
                        Case 722
                            _khkwert = _mLangtextRest2
                        Case 723
                            _khkwert = _mLangtextRest3
                        Case 724
                            _khkwert = _mLangtextRest4

                        Case 731
                            ' The document's own user field wins. Otherwise the master-data
                            ' value is used, or a single space when that is null.
                            If Not Info.IsNullOrEmpty(ConversionHelper.ReplaceNullByArgument(Of String)(beleg.UserProperty("USER_EntgeltMinderungUst"), String.Empty)) Then
                                _entgeltMinderungUst = ConversionHelper.ToString(beleg.UserProperty("USER_EntgeltMinderungUst"))
                            Else
                                _entgeltMinderungUst = ConversionHelper.ReplaceNullByArgument(Of String)(_entgeltMinderungUstStammdaten, " ")
                            End If

                            ' All five parts are cleared before they are refilled, so a 731 row
                            ' always replaces the five parts of any earlier 731 row.
                            _entgeltMinderungUst1 = String.Empty
                            _entgeltMinderungUst2 = String.Empty
                            _entgeltMinderungUst3 = String.Empty
                            _entgeltMinderungUst4 = String.Empty
                            _entgeltMinderungUst5 = String.Empty

                            ' The text is padded with 350 spaces before it is cut into five
                            ' 70-character parts. Every part therefore has its full length
                            ' even for a short text. For example, a 100-character text gives
                            ' characters 1–70 in part 1, characters 71–100 plus 40 spaces in
                            ' part 2, and blanks in parts 3–5.
                            _entgeltMinderungUst = (((ConversionHelper.ToString(_entgeltMinderungUst)) + Space(350)).CustomReplace(" ", vbCrLf)).CustomReplace(" ", vbLf)
                            ' Trim drops leading and trailing spaces, and 350 new spaces follow;
                            ' 350 is five parts of 70, so the last part, characters 281 to 350, is
                            ' always fully available to Mid.
                            _msarb = Trim(_entgeltMinderungUst) & Space(350)
                            _entgeltMinderungUst1 = Mid(_msarb, 1, 70)
                            _entgeltMinderungUst2 = Mid(_msarb, 71, 70)
                            _entgeltMinderungUst3 = Mid(_msarb, 141, 70)
                            _entgeltMinderungUst4 = Mid(_msarb, 211, 70)
                            _entgeltMinderungUst5 = Mid(_msarb, 281, 70)
                            ' Part 1 goes into this field at once; parts 2 to 5 stay in the class
                            ' fields for the 732, 733, 744 and 755 rows.
                            _khkwert = ConversionHelper.ReplaceNullByArgument(Of String)(_entgeltMinderungUst1, " ")
                        ' Codes 732, 733, 744 and 755 only return what the last 731 row
                        ' stored. Without a 731 row earlier in the table, they repeat values
                        ' from an earlier record.
                        Case 732
                            ' After a 731 row every part is a 70-character string, so the
                            ' single-space replacement here only applies if no 731 row has run on
                            ' this instance yet.
                            _khkwert = ConversionHelper.ReplaceNullByArgument(Of String)(_entgeltMinderungUst2, " ")
                        Case 733
                            _khkwert = ConversionHelper.ReplaceNullByArgument(Of String)(_entgeltMinderungUst3, " ")
                        Case 744
                            _khkwert = ConversionHelper.ReplaceNullByArgument(Of String)(_entgeltMinderungUst4, " ")
                        Case 755
                            _khkwert = ConversionHelper.ReplaceNullByArgument(Of String)(_entgeltMinderungUst5, " ")
                        Case 760
                            ' Codes 760–763 only repeat values stored by earlier 764–767 rows,
                            ' possibly from an earlier record or document.
                            _khkwert = ConversionHelper.ToString(_MitarbeiterName)
                        Case 761
                            _khkwert = ConversionHelper.ToString(_MitarbeiterTel)
                        Case 762
                            _khkwert = ConversionHelper.ToString(_MitarbeiterFax)
                        Case 763
                            _khkwert = ConversionHelper.ToString(_MitarbeiterEmail)
                        Case 764
                            ' Code 764 turns the document's Bearbeiter into the Description of
                            ' that security user and keeps it in _MitarbeiterName. Codes
                            ' 765–767 look up the phone, fax and e-mail of the group "MA"
                            ' address whose Name1 equals that description, so 764 has to come
                            ' before them in the table.
                            _MitarbeiterName = ConversionHelper.ToString(beleg.Bearbeiter)
                            _MitarbeiterName = ConversionHelper.ToString(Engine.Mandant.MainDevice.Lookup.GetValue("Description", "USysSecurityUser WITH(ReadUncommitted)", "UserName = " & SqlStrings.ToSqlString(_MitarbeiterName)))
                            _khkwert = ConversionHelper.ToString(_MitarbeiterName)
                        Case 765
                            ' The lookup is limited to addresses of group MA for the current
                            ' Mandant (Engine.ManID), matched by Name1 against the description
                            ' that 764 stored.
                            _MitarbeiterTel = ConversionHelper.ToString(Engine.Mandant.MainDevice.Lookup.GetValue("Telefon", "ELBELORAdressen WITH(ReadUncommitted)", "Name1 = " & SqlStrings.ToSqlString(_MitarbeiterName) & " and Gruppe = " & SqlStrings.ToSqlString("MA") & " and Mandant =" & Engine.ManID))
                            _khkwert = ConversionHelper.ToString(_MitarbeiterTel)
                        Case 766
                            _MitarbeiterFax = ConversionHelper.ToString(Engine.Mandant.MainDevice.Lookup.GetValue("Telefax", "ELBELORAdressen WITH(ReadUncommitted)", "Name1 = " & SqlStrings.ToSqlString(_MitarbeiterName) & " and Gruppe = " & SqlStrings.ToSqlString("MA") & " and Mandant =" & Engine.ManID))
                            _khkwert = ConversionHelper.ToString(_MitarbeiterFax)
                        Case 767
                            _MitarbeiterEmail = ConversionHelper.ToString(Engine.Mandant.MainDevice.Lookup.GetValue("EMail", "ELBELORAdressen WITH(ReadUncommitted)", "Name1 = " & SqlStrings.ToSqlString(_MitarbeiterName) & " and Gruppe = " & SqlStrings.ToSqlString("MA") & " and Mandant =" & Engine.ManID))
                            _khkwert = ConversionHelper.ToString(_MitarbeiterEmail)

                        Case 801
                            ' This builds a 3-character order type. Each character is the
                            ' first character of the trimmed, upper-cased user field. An empty
                            ' first field gives "Z", and empty second and third fields give a
                            ' space. A user field that is not registered leaves its position
                            ' as a space, so "kostenlos" alone gives "K  ".
                            Dim Bestellart As String = Space(3)
                            ' The first character is checked against class VKBeleg, the other
                            ' two against class EKBeleg.
                            If Engine.Mandant.MainDevice.Lookup.RowExists("Field", "USysClassFields", "Field = " & SqlStrings.ToSqlString("USER_LanterexOrderTypeKostenlosZahlbar") & " and Class = " & SqlStrings.ToSqlString("VKBeleg")) Then
                                Mid(Bestellart, 1, 1) = Left(UCase(LTrim(ConversionHelper.ToString(beleg.UserProperty("USER_LanterexOrderTypeKostenlosZahlbar"))) & "Z"), 1)
                            End If
                            If Engine.Mandant.MainDevice.Lookup.RowExists("Field", "USysClassFields", "Field = " & SqlStrings.ToSqlString("USER_LanterexOrderTypeMoebelhaus") & " and Class = " & SqlStrings.ToSqlString("EKBeleg")) Then
                                Mid(Bestellart, 2, 1) = Left(UCase(LTrim(ConversionHelper.ToString(beleg.UserProperty("USER_LanterexOrderTypeMoebelhaus"))) & " "), 1)
                            End If
                            If Engine.Mandant.MainDevice.Lookup.RowExists("Field", "USysClassFields", "Field = " & SqlStrings.ToSqlString("USER_LanterexOrderTypeErsatzteilbestel") & " and Class = " & SqlStrings.ToSqlString("EKBeleg")) Then
                                Mid(Bestellart, 3, 1) = Left(UCase(LTrim(ConversionHelper.ToString(beleg.UserProperty("USER_LanterexOrderTypeErsatzteilbestel"))) & " "), 1)
                            End If
                            _khkwert = ConversionHelper.ToString(Bestellart)
                        Case 988
                            _khkwert = ConversionHelper.ToString(_referenzNummerAuftrag)
                        Case 989
                            _khkwert = ConversionHelper.ToString(_referenzBelegnummer)
                        Case 990
                            ' This writes 0 when no test mark is set and 1 otherwise.
                            If Info.IsNullOrEmpty(_testkennzeichen) Then
                                _khkwert = 0
                            Else
                                _khkwert = 1
                            End If

                        ' The raw constant still passes through KonvertierterWert, unlike 999,
                        ' which is sized here first.
                        Case 991, 993
                            _khkwert = _mRsZeile("Konstante")
                        Case 999
                            ' The constant is left-aligned and padded or cut to Lang. For
                            ' example, "ABC" with Lang 5 gives "ABC  ".
                            _khkwert = Left((ConversionHelper.ToString(_mRsZeile("Konstante"))) & Space(CInt(_mRsZeile("Lang"))), CInt(_mRsZeile("Lang")))

                        ' Unknown codes leave DBNull, so the field gets the Typ fill.
                        Case Else 'Konvertierungsnummer nicht bekannt 

                    End Select
                Else 'Werte aus EDIZAUG umsetzen

                    ' Price-list records (PR) take only the precomputed _PR... values by field
                    ' name. ELBELORTabelle is ignored for PR, and unknown names leave the field
                    ' empty.
                    Select Case EDIBelegart
                        Case "PR"
                            ' Names are compared after UCase, so mapping rows may use any case for
                            ' the names written with UCase below.
                            Select Case UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))
                                Case UCase("Artikelnummer")
                                    ' Every PR value is a class field filled before the call;
                                    ' nothing on this path reads beleg, so these names need no
                                    ' document.
                                    _khkwert = _PRArtikelnummer
                                Case UCase("Matchcode")
                                    _khkwert = _PRMatchcode
                                Case UCase("EANNummer")
                                    _khkwert = _PREANNummer
                                Case UCase("Auspraegung1")
                                    _khkwert = _PRAuspraegung1
                                Case UCase("Auspraegung2")
                                    _khkwert = _PRAuspraegung2
                                Case UCase("Auspraegung")
                                    ' The two variant parts are joined with one space, so two
                                    ' empty parts give a single space rather than an empty value.
                                    _khkwert = _PRAuspraegung1 & " " & _PRAuspraegung2
                                Case UCase("Bezeichnung1")
                                    _khkwert = _PRBezeichnung1
                                Case UCase("Bezeichnung2")
                                    _khkwert = _PRBezeichnung2
                                Case UCase("Bezeichnung")
                                    ' Bezeichnung joins both descriptions the same way, with one
                                    ' space between them even when the second is empty.
                                    _khkwert = _PRBezeichnung1 & " " & _PRBezeichnung2
                                Case UCase("Verkaufsmengeneinheit")
                                    _khkwert = _PRVerkaufsmengeneinheit
                                Case UCase("Mengenart")
                                    _khkwert = _PRMengenart
                                Case UCase("ArtikelgruppenBezeichnung")
                                    _khkwert = _PRArtikelgruppenBezeichnung
                                Case UCase("Artikelgruppe")
                                    _khkwert = _PRArtikelgruppe
                                Case UCase("EinzelpreisVK")
                                    _khkwert = cPREinzelpreisVK
                                ' These two names are compared as written, without UCase, so
                                ' they have to be upper case in the mapping table.
                                Case "WKZVK"
                                    _khkwert = PRCurrencyCodeSales
                                Case UCase("PreislisteVonVK")
                                    _khkwert = dPreislisteVonVK
                                Case UCase("PreislisteBisVK")
                                    ' Without an end date, the price list gets an empty "valid
                                    ' to" field.
                                    If bPreislisteBisVK Then
                                        _khkwert = dPreislisteBisVK
                                    Else
                                        _khkwert = ""
                                    End If
                                Case UCase("SteuerklasseVK")
                                    _khkwert = cSteuersatzcurVK
                                Case UCase("EinzelpreisENDV")
                                    _khkwert = cPREinzelpreisENDV
                                Case "WKZENDV"
                                    _khkwert = sPRWkzENDV
                                Case UCase("PreislisteVonENDV")
                                    _khkwert = dPreislisteVonENDV
                                Case UCase("PreislisteBisENDV")
                                    If bPreislisteBisENDV Then
                                        _khkwert = dPreislisteBisENDV
                                    Else
                                        _khkwert = ""
                                    End If
                                Case UCase("SteuerklasseENDV")
                                    _khkwert = cSteuersatzcurENDV
                                Case UCase("Ursprungsland")
                                    _khkwert = PRURSPRUNGLAND
                                Case UCase("PreiseinheitVK")
                                    _khkwert = _PRPreiseinheitVK
                                Case UCase("PRText1")
                                    _khkwert = PRText1
                                Case UCase("PRText2")
                                    _khkwert = PRText2
                                Case UCase("PRText3")
                                    _khkwert = PRText3
                                Case UCase("PRWert1")
                                    _khkwert = cPRWert1
                                Case UCase("PRWert2")
                                    _khkwert = cPRWert2

                            End Select

                        Case Else
                            ' AbaWert rows take the preset Wert... values. String values are
                            ' trimmed of white space and ASCII null. No table case below
                            ' matches AbaWert, so the value set here stays.
                            If Not Info.IsNullOrEmpty(_mRsZeile("ELBELORTabelle")) Then
                                If UCase(ConversionHelper.ToString(_mRsZeile("ELBELORTabelle"))) = UCase("AbaWert") Then
                                    Select Case UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))
                                        Case UCase("Wert1Integer")
                                            _khkwert = _Wert1Integer
                                        Case UCase("Wert2Integer")
                                            _khkwert = _Wert2Integer
                                        Case UCase("Wert3Integer")
                                            _khkwert = _Wert3Integer
                                        Case UCase("Wert1Decimal")
                                            _khkwert = _Wert1Decimal
                                        Case UCase("Wert2Decimal")
                                            _khkwert = _Wert2Decimal
                                        Case UCase("Wert3Decimal")
                                            _khkwert = _Wert3Decimal
                                        Case UCase("Wert1String")
                                            _khkwert = ConversionHelper.ToString(_Wert1String).TrimWhiteSpaceAndAsciiNull
                                        Case UCase("Wert2String")
                                            _khkwert = ConversionHelper.ToString(_Wert2String).TrimWhiteSpaceAndAsciiNull
                                        Case UCase("Wert3String")
                                            _khkwert = ConversionHelper.ToString(_Wert3String).TrimWhiteSpaceAndAsciiNull
                                        Case UCase("Wert4String")
                                            _khkwert = ConversionHelper.ToString(_Wert4String).TrimWhiteSpaceAndAsciiNull
                                        Case UCase("Wert5String")
                                            _khkwert = ConversionHelper.ToString(_Wert5String).TrimWhiteSpaceAndAsciiNull
                                        Case UCase("Wert6String")
                                            _khkwert = ConversionHelper.ToString(_Wert6String).TrimWhiteSpaceAndAsciiNull
                                        Case UCase("Wert7String")
                                            _khkwert = ConversionHelper.ToString(_Wert7String).TrimWhiteSpaceAndAsciiNull
                                        Case UCase("Wert8String")
                                            _khkwert = ConversionHelper.ToString(_Wert8String).TrimWhiteSpaceAndAsciiNull
                                        Case UCase("Wert9String")
                                            _khkwert = ConversionHelper.ToString(_Wert9String).TrimWhiteSpaceAndAsciiNull
                                        Case UCase("Wert10String")
                                            _khkwert = ConversionHelper.ToString(_Wert10String).TrimWhiteSpaceAndAsciiNull

                                    End Select
                                End If
                                ' The table name decides the source: the document head,
                                ' payment terms, taxes, positions, bill of materials,
                                ' surcharges, scale discounts, batches, or the article and
                                ' variant tables.
                                Select Case UCase(ConversionHelper.ToString(_mRsZeile("ELBELORTabelle")))
                                    ' VK and EK head tables share one list of names, and both read
                                    ' the same Beleg object that was passed in.
                                    Case UCase("KHKVKBelege"), UCase("KHKEKBelege")

                                        Select Case UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))
                                            Case UCase("Belegnummer") 'Belegnummer
                                                _khkwert = beleg.Belegnummer
                                            Case UCase("BelegnummerFormatiert") 'Belegnummer
                                                _khkwert = beleg.BelegnummerFormatiert
                                            Case UCase("Belegdatum") 'Belegnummer
                                                _khkwert = beleg.Belegdatum
                                            Case UCase("ReferenzBelID") 'Belegnummer
                                                _khkwert = beleg.HandleReferenzbeleg
                                            Case UCase("WKz")
                                                _khkwert = beleg.Wkz
                                            Case UCase("A0Anrede")
                                                _khkwert = beleg.A0Anrede
                                            Case UCase("A0Name1")
                                                _khkwert = beleg.A0Name1
                                            Case UCase("A0Name2")
                                                _khkwert = _mNameRest1 & beleg.A0Name2
                                            Case UCase("A0Strasse")
                                                _khkwert = beleg.A0Strasse
                                            Case UCase("A0Ort")
                                                _khkwert = beleg.A0Ort
                                            Case UCase("A0Plz")
                                                _khkwert = beleg.A0Postleitzahl
                                            Case UCase("A0Land")
                                                _khkwert = beleg.A0Land
                                            Case UCase("A0Zusatz")
                                                _khkwert = beleg.A0Zusatz
                                            Case UCase("Sprache")
                                                ' Columns 14 and 15 of the document address supply
                                                ' the language and A0 reference.
                                                _khkwert = AdresseAusNummer(beleg.VKA0AdressNummer, 14)
                                            Case UCase("A0Referenz")
                                                ' A0Referenz is looked up through the account
                                                ' A0Konto, while Sprache above uses the address
                                                ' number VKA0AdressNummer.
                                                _khkwert = AdresseAusKonto(beleg.A0Konto, 15)

                                            Case UCase("A1Adresse")
                                                _khkwert = ConversionHelper.ToInt32(beleg.A1AdressNummer)
                                            Case UCase("A1Anrede")
                                                _khkwert = ConversionHelper.ToString(beleg.A1Anrede)
                                            Case UCase("A1Name1")
                                                _khkwert = ConversionHelper.ToString(beleg.A1Name1)
                                            Case UCase("A1Name2")
                                                _khkwert = _mNameRest1 & ConversionHelper.ToString(beleg.A1Name2)
                                            Case UCase("A1Zusatz")
                                                _khkwert = ConversionHelper.ToString(beleg.A1Zusatz)
                                            Case UCase("A1Strasse")
                                                _khkwert = ConversionHelper.ToString(beleg.A1Strasse)
                                            Case UCase("A1Ort")
                                                _khkwert = ConversionHelper.ToString(beleg.A1Ort)
                                            Case UCase("A1Plz")
                                                _khkwert = ConversionHelper.ToString(beleg.A1Postleitzahl)
                                            Case UCase("A1Land")
                                                _khkwert = ConversionHelper.ToString(beleg.A1Land)
                                            Case UCase("Rechnungsadresse1") 'Rechnungsempfaenger
                                                ' Purchase orders (OR) use the EK invoice address
                                                ' number. All other types use the account of the VK
                                                ' invoice recipient.
                                                If EDIBelegart = "OR" Then
                                                    _khkwert = AdresseAusNummer(beleg.EKRechnungsAdressNummer, 1)
                                                Else
                                                    _khkwert = AdresseAusKonto(beleg.VKRechnungsempfaenger, 1)
                                                End If
                                            Case UCase("Rechnungsadresse2")
                                                If EDIBelegart = "OR" Then
                                                    _khkwert = _mNameRest1 & AdresseAusNummer(beleg.EKRechnungsAdressNummer, 2)
                                                Else
                                                    _khkwert = _mNameRest1 & AdresseAusKonto(beleg.VKRechnungsempfaenger, 2)
                                                End If
                                            Case UCase("Rechnungsadresse3") 'Rechnungsempfaenger
                                                If EDIBelegart = "OR" Then
                                                    _khkwert = AdresseAusNummer(beleg.EKRechnungsAdressNummer, 3)
                                                Else
                                                    _khkwert = AdresseAusKonto(beleg.VKRechnungsempfaenger, 3)
                                                End If
                                            Case UCase("Rechnungsadresse4") 'Rechnungsempfaenger
                                                If EDIBelegart = "OR" Then
                                                    _khkwert = AdresseAusNummer(beleg.EKRechnungsAdressNummer, 4)
                                                Else
                                                    _khkwert = AdresseAusKonto(beleg.VKRechnungsempfaenger, 4)
                                                End If

                                            Case UCase("Rechnungsadresse5") 'Rechnungsempfaenger
                                                If EDIBelegart = "OR" Then
                                                    _khkwert = AdresseAusNummer(beleg.EKRechnungsAdressNummer, 5)
                                                Else
                                                    _khkwert = AdresseAusKonto(beleg.VKRechnungsempfaenger, 5)
                                                End If
                                            Case UCase("Rechnungsadresse6") 'Rechnungsempfaenger
                                                If EDIBelegart = "OR" Then
                                                    _khkwert = AdresseAusNummer(beleg.EKRechnungsAdressNummer, 6)
                                                Else
                                                    _khkwert = AdresseAusKonto(beleg.VKRechnungsempfaenger, 6)
                                                End If
                                            Case UCase("Rechnungsadresse7") 'Rechnungsempfaenger
                                                If EDIBelegart = "OR" Then
                                                    _khkwert = AdresseAusNummer(beleg.EKRechnungsAdressNummer, 7)
                                                Else
                                                    _khkwert = AdresseAusKonto(beleg.VKRechnungsempfaenger, 7)
                                                End If
                                            Case UCase("Rechnungsadresse8") 'Rechnungsempfaenger
                                                If EDIBelegart = "OR" Then
                                                    _khkwert = AdresseAusNummer(beleg.EKRechnungsAdressNummer, 8)
                                                Else
                                                    _khkwert = AdresseAusKonto(beleg.VKRechnungsempfaenger, 8)
                                                End If
                                            Case UCase("Rechnungsadresse9") 'Rechnungsempfaenger
                                                If EDIBelegart = "OR" Then
                                                    _khkwert = AdresseAusNummer(beleg.EKRechnungsAdressNummer, 9)
                                                Else
                                                    _khkwert = AdresseAusKonto(beleg.VKRechnungsempfaenger, 9)
                                                End If
                                            Case UCase("Rechnungsadresse10") 'Rechnungsempfaenger
                                                If EDIBelegart = "OR" Then
                                                    _khkwert = AdresseAusNummer(beleg.EKRechnungsAdressNummer, 10)
                                                Else
                                                    _khkwert = AdresseAusKonto(beleg.VKRechnungsempfaenger, 10)
                                                End If
                                            Case UCase("Rechnungsadresse11") 'Rechnungsempfaenger
                                                If EDIBelegart = "OR" Then
                                                    _khkwert = AdresseAusNummer(beleg.EKRechnungsAdressNummer, 11)
                                                Else
                                                    _khkwert = AdresseAusKonto(beleg.VKRechnungsempfaenger, 11)
                                                End If

                                            Case UCase("Referenznummer") 'Referenznummer
                                                _khkwert = beleg.Referenznummer
                                            Case UCase("Referenzzeichen") 'Referenzzeichen
                                                _khkwert = beleg.Referenzzeichen
                                            Case UCase("Rabattbasis1") 'Rabattbasis1
                                                _khkwert = beleg.Rabattbasis1
                                            Case UCase("Rabattbetrag1")
                                                _khkwert = beleg.Rabattbetrag1
                                            Case UCase("Rabatt1")
                                                _khkwert = beleg.Rabatt1
                                            Case UCase("Rabattbasis2") 'Rabattbasis2
                                                _khkwert = beleg.Rabattbasis2
                                            Case UCase("Rabattbetrag2")
                                                _khkwert = beleg.Rabattbetrag2
                                            Case UCase("Rabatt2")
                                                _khkwert = beleg.Rabatt2
                                            Case UCase("Rabattbasis3") 'Rabattbasis3
                                                _khkwert = beleg.Rabattbasis3
                                            Case UCase("Rabattbetrag3")
                                                _khkwert = beleg.Rabattbetrag3
                                            Case UCase("Rabatt3")
                                                _khkwert = beleg.Rabatt3
                                            Case UCase("RabText1") 'Rabatttext1
                                                _khkwert = beleg.Rabatttext1
                                            Case UCase("RabText2") 'Rabatttext2
                                                _khkwert = beleg.Rabatttext2
                                            Case UCase("RabText3") 'Rabatttext3
                                                _khkwert = beleg.Rabatttext3
                                            Case UCase("Bruttobetrag") 'Bruttobetrag
                                                _khkwert = beleg.Bruttobetrag
                                            Case UCase("Nettobetrag") 'Nettobetrag
                                                _khkwert = beleg.Nettobetrag
                                            Case UCase("Steuerbetrag") 'Steuerbetrag
                                                _khkwert = beleg.Steuerbetrag

                                            Case UCase("A0Empfaenger") 'Empfaenger der Verwaltungsadresse (siehe Warendatei)
                                                _khkwert = beleg.A0Konto
                                            Case UCase("Belegkennzeichen") 'Belegkennzeichen (Wo Kennzeichen an VK-Beleg = PR3=OR / AU)
                                                _khkwert = beleg.Kennzeichen
                                            Case UCase("Fixtermin")
                                                ' Head dates call GetLiefertermin and GetLieferwoche
                                                ' with Nothing as position; True selects the fixed
                                                ' date for the Fixtermin names, False the delivery
                                                ' date for the others.
                                                _khkwert = GetLiefertermin(beleg, Nothing, True)
                                            Case UCase("FixterminWoche")
                                                _khkwert = GetLieferwoche(beleg, Nothing, True)
                                            Case UCase("Liefertermin")
                                                _khkwert = GetLiefertermin(beleg, Nothing, False)
                                            Case UCase("LieferWoche")
                                                _khkwert = GetLieferwoche(beleg, Nothing, False)

                                            Case UCase("BelID")
                                                _khkwert = beleg.Handle
                                            Case UCase("Rechnungsempfaenger")
                                                _khkwert = beleg.VKRechnungsempfaenger
                                            Case UCase("Versand")
                                                _khkwert = beleg.Versand
                                            Case UCase("Lieferbedingung")
                                                _khkwert = beleg.Lieferbedingung
                                            Case UCase("Tour")
                                                _khkwert = beleg.VKTour
                                            ' Kopftext, FussText, Dimensionstext and Langtext
                                            ' clear _mLangtextRest1–4 first, so rows that follow
                                            ' for the numbered parts do not carry over text from
                                            ' an earlier field. This method only reads these
                                            ' rest fields and never fills them.
                                            Case UCase("Kopftext")
                                                _mLangtextRest1 = String.Empty
                                                _mLangtextRest2 = String.Empty
                                                _mLangtextRest3 = String.Empty
                                                _mLangtextRest4 = String.Empty
                                                _khkwert = ((((beleg.Kopftext) & " ").CustomReplace("|", vbCrLf)).CustomReplace(" ", vbLf))
                                            Case UCase("Kopftext1")
                                                _khkwert = _mLangtextRest1
                                            Case UCase("Kopftext2")
                                                _khkwert = _mLangtextRest2
                                            Case UCase("Kopftext3")
                                                _khkwert = _mLangtextRest3
                                            Case UCase("Kopftext4")
                                                _khkwert = _mLangtextRest4
                                            Case UCase("FussText")
                                                _mLangtextRest1 = String.Empty
                                                _mLangtextRest2 = String.Empty
                                                _mLangtextRest3 = String.Empty
                                                _mLangtextRest4 = String.Empty
                                                ' FussText follows the same steps as Kopftext, with
                                                ' beleg.Fusstext as source.
                                                _khkwert = ((((beleg.Fusstext) & " ").CustomReplace("|", vbCrLf)).CustomReplace(" ", vbLf))
                                            Case UCase("FussText1")
                                                _khkwert = _mLangtextRest1
                                            Case UCase("FussText2")
                                                _khkwert = _mLangtextRest2
                                            Case UCase("FussText3")
                                                _khkwert = _mLangtextRest3
                                            Case UCase("FussText4")
                                                _khkwert = _mLangtextRest4
                                            Case UCase("EUUSTID")
                                                _khkwert = beleg.EUUmsatzsteuerId
                                            Case UCase("LVorID")
                                                _khkwert = ConversionHelper.ToInt32(beleg.VorgangsHandle)
                                            Case UCase("Gewicht")
                                                _khkwert = beleg.VKGewicht
                                            Case UCase("A2Anrede")
                                                _khkwert = beleg.A2Anrede
                                            Case UCase("A2Land")
                                                _khkwert = beleg.A2Land
                                            Case UCase("A2Name1")
                                                _khkwert = beleg.A2Name1
                                            Case UCase("A2Name2")
                                                _khkwert = beleg.A2Name2
                                            Case UCase("A2Ort")
                                                _khkwert = beleg.A2Ort
                                            Case UCase("A2Postleitzahl")
                                                _khkwert = beleg.A2Postleitzahl
                                            Case UCase("A2Strasse")
                                                _khkwert = beleg.A2Strasse
                                            Case UCase("A2Zusatz")
                                                _khkwert = beleg.A2Zusatz
                                            Case UCase("A3Anrede")
                                                _khkwert = beleg.A3Anrede
                                            Case UCase("A3Land")
                                                _khkwert = beleg.A3Land
                                            Case UCase("A3Name1")
                                                _khkwert = beleg.A3Name1
                                            Case UCase("A3Name2")
                                                _khkwert = beleg.A3Name2
                                            Case UCase("A3Ort")
                                                _khkwert = beleg.A3Ort
                                            Case UCase("A3Postleitzahl")
                                                _khkwert = beleg.A3Postleitzahl
                                            Case UCase("A3Strasse")
                                                _khkwert = beleg.A3Strasse
                                            Case UCase("A3Zusatz")
                                                _khkwert = beleg.A3Zusatz
                                            Case UCase("A4Anrede")
                                                _khkwert = beleg.A4Anrede
                                            Case UCase("A4Land")
                                                _khkwert = beleg.A4Land
                                            Case UCase("A4Name1")
                                                _khkwert = beleg.A4Name1
                                            Case UCase("A4Name2")
                                                _khkwert = beleg.A4Name2
                                            Case UCase("A4Ort")
                                                _khkwert = beleg.A4Ort
                                            Case UCase("A4Postleitzahl")
                                                _khkwert = beleg.A4Postleitzahl
                                            Case UCase("A4Strasse")
                                                _khkwert = beleg.A4Strasse
                                            Case UCase("A4Zusatz")
                                                _khkwert = beleg.A4Zusatz
                                            Case UCase("Aenderungsdatum")
                                                _khkwert = beleg.Aenderungsdatum
                                            Case UCase("AenderungsNummer")
                                                _khkwert = beleg.AenderungsNummer
                                            Case UCase("Auswertungskennzeichen")
                                                _khkwert = beleg.Auswertungskennzeichen
                                            Case UCase("BelegnummerFormatiert")
                                                _khkwert = beleg.BelegnummerFormatiert
                                            Case UCase("FusstextRtf")
                                                _khkwert = beleg.FusstextRtf
                                            Case UCase("Hauptvorgang")
                                                _khkwert = beleg.Hauptvorgang
                                            Case UCase("InventurJahr")
                                                _khkwert = beleg.InventurJahr
                                            Case UCase("Journal")
                                                _khkwert = beleg.Journal
                                            Case UCase("KopftextRtf")
                                                _khkwert = beleg.KopftextRtf
                                            Case UCase("VKA0AdressNummer")
                                                _khkwert = beleg.VKA0AdressNummer
                                            Case UCase("VKAbladestelle")
                                                _khkwert = beleg.VKAbladestelle
                                            Case UCase("Zwischensumme")
                                                _khkwert = beleg.Zwischensumme


                                                'Kundenfelder im Kopf
                                            Case Else

                                                Dim dieserArt As String
                                                ' Erfassungsart 4100 is looked up under class
                                                ' EKBeleg. All others use VKBeleg.
                                                If CInt(beleg.Erfassungsart) = 4100 Then dieserArt = "EKBeleg" Else dieserArt = "VKBeleg"
                                                ' A name containing "USER_" is treated as a user
                                                ' field. It is read only if it is registered for the
                                                ' class, and a field that is not registered leaves
                                                ' the value empty.
                                                If InStr(1, UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")) & "     "), "USER_") <> 0 Then
                                                    ' The registration is checked against dieserArt, so
                                                    ' a user field registered only for the other
                                                    ' document class gives no value here.
                                                    If Engine.Mandant.MainDevice.Lookup.RowExists("Field", "USysClassFields", "Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString(dieserArt)) Then
                                                        ' The registered Type decides the conversion: 8 to
                                                        ' date, 5 to Double, 3 to Int16, 4 to Int32.
                                                        ' Anything else is read as a string, with an empty
                                                        ' string for null. Each test runs its own lookup.
                                                        If ConversionHelper.ToInt16(Engine.Mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", "Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString(dieserArt))) = 8 Then
                                                            _khkwert = ConversionHelper.ToDateTime(beleg.UserProperty(ConversionHelper.ToString(_mRsZeile("khkfeldname"))))
                                                        Else
                                                            If ConversionHelper.ToInt16(Engine.Mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", "Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString(dieserArt))) = 5 Then
                                                                _khkwert = ConversionHelper.ToDouble(beleg.UserProperty(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))))
                                                            Else
                                                                If ConversionHelper.ToInt16(Engine.Mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", "Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString(dieserArt))) = 3 Then
                                                                    _khkwert = ConversionHelper.ToInt16(beleg.UserProperty(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))))
                                                                Else
                                                                    If ConversionHelper.ToInt16(Engine.Mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", "Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString(dieserArt))) = 4 Then
                                                                        _khkwert = ConversionHelper.ToInt32(beleg.UserProperty(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))))
                                                                    Else
                                                                        _khkwert = ConversionHelper.ReplaceNullByArgument(Of String)(beleg.UserProperty(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))), String.Empty)
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                Else
                                                    ' Head fields with no case of their own are read
                                                    ' straight from the document table by column name.
                                                    If UCase(ConversionHelper.ToString(_mRsZeile("ELBELORTabelle"))) = UCase("KHKVKBelege") Then
                                                        _Feldname = ConversionHelper.ToString(_mRsZeile("khkfeldname")).ToUpper
                                                        If Not Info.IsNullOrEmpty(_Feldname) Then
                                                            _khkwert = oWertKHKVKBelegeOhnePruefung(beleg.Handle, _Feldname)
                                                        End If
                                                    End If
                                                    If UCase(ConversionHelper.ToString(_mRsZeile("ELBELORTabelle"))) = UCase("KHKEKBelege") Then
                                                        _Feldname = ConversionHelper.ToString(_mRsZeile("khkfeldname")).ToUpper
                                                        If Not Info.IsNullOrEmpty(_Feldname) Then
                                                            _khkwert = oWertKHKEKBelegeOhnePruefung(beleg.Handle, _Feldname)
                                                        End If
                                                    End If
                                                End If

                                        End Select
                                    Case UCase("KHKVKBelegeZKD")
                                        ' Payment terms always come from the first ZKD entry,
                                        ' so a document needs at least one. _zkd_ausgeben is
                                        ' set just above, so its checks always pass here.
                                        _zkd = beleg.ZKDs(0)
                                        _zkd_ausgeben = True
                                        Select Case UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))
                                            Case UCase("Inkassoart") 'Inkassoart
                                                _khkwert = _zkd.Inkassoart
                                            Case UCase("Skontoprozent1") 'Skonto % absolut
                                                If _zkd_ausgeben Then
                                                    _khkwert = _zkd.SkontoProzent1
                                                End If
                                            Case UCase("Skontotage1")
                                                If _zkd_ausgeben Then
                                                    ' The discount date is computed from Faelligkeit and
                                                    ' Skontobedingung1, and only when the part read by
                                                    ' Expression.Parse from that condition is not empty.
                                                    If Not Info.IsNullOrEmpty(ConversionHelper.ToInt32(Expression.Parse(_zkd.Skontobedingung1, 2))) Then
                                                        _khkwert = Renlarex.OfficeLine.Shared.OpFaelligkeit.CalcFaelligkeit(_zkd.Faelligkeit, _zkd.Skontobedingung1)
                                                    End If
                                                End If
                                            Case UCase("Faelligkeit")
                                                _khkwert = _zkd.Faelligkeit
                                            Case UCase("Valutadatum") 'Valutadatum = Faelligkeitsdatum
                                                _khkwert = _zkd.Faelligkeit
                                            Case UCase("Nettodatum")
                                                ' Net date rules: an empty condition gives the due
                                                ' date. A condition starting with "1;" adds the
                                                ' number read from it as days, so 14 gives due date
                                                ' + 14 days and 0 gives the due date itself. Any
                                                ' other condition goes through CalcFaelligkeit.
                                                If _zkd.Nettobedingung = String.Empty Then
                                                    _khkwert = _zkd.Faelligkeit
                                                ElseIf Left(_zkd.Nettobedingung, 2) = "1;" Then
                                                    _khkwert = ConversionHelper.ToInt32(Expression.Parse(_zkd.Nettobedingung, 2))
                                                    If ConversionHelper.ToInt32(_khkwert) = 0 Then
                                                        _khkwert = _zkd.Faelligkeit
                                                    Else
                                                        _khkwert = DateAdd(DateInterval.Day, ConversionHelper.ToDouble(_khkwert), _zkd.Faelligkeit)
                                                    End If
                                                Else
                                                    _khkwert = Renlarex.OfficeLine.Shared.OpFaelligkeit.CalcFaelligkeit(_zkd.Faelligkeit, _zkd.Nettobedingung)
                                                End If
                                            ' The same rules as Nettodatum.
                                            Case UCase("SkontotageTORRAREX")
                                                If _zkd.Nettobedingung = String.Empty Then
                                                    _khkwert = _zkd.Faelligkeit
                                                ElseIf Left(_zkd.Nettobedingung, 2) = "1;" Then
                                                    _khkwert = ConversionHelper.ToInt32(Expression.Parse(_zkd.Nettobedingung, 2))
                                                    If ConversionHelper.ToInt32(_khkwert) = 0 Then
                                                        _khkwert = _zkd.Faelligkeit
                                                    Else
                                                        _khkwert = DateAdd(DateInterval.Day, ConversionHelper.ToDouble(_khkwert), _zkd.Faelligkeit)
                                                    End If
                                                Else
                                                    _khkwert = Renlarex.OfficeLine.Shared.OpFaelligkeit.CalcFaelligkeit(_zkd.Faelligkeit, _zkd.Nettobedingung)
                                                End If
                                        End Select
                                    Case UCase("KHKVKBelegeSteuern")
                                        Select Case UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))
                                            Case UCase("Steuercode")
                                                ' This takes the first tax code, so the document
                                                ' needs at least one tax entry. For record "100", a
                                                ' document with more than one distinct tax code gets
                                                ' an empty value, and the field is then filled by
                                                ' Typ.
                                                _steuer = beleg.Steuern(0)
                                                _khkwert = _steuer.Steuercode
                                                If Tabellenname = "100" Then
                                                    ' The loop reuses _steuer, so afterwards it holds
                                                    ' either the first entry whose code differs or the
                                                    ' last tax entry.
                                                    For Each _steuer In beleg.Steuern
                                                        ' Worked case: tax codes 1, 1, 1 keep 1; codes 1, 2
                                                        ' set DBNull at the second entry and stop, so the
                                                        ' field gets its Typ fill.
                                                        If ConversionHelper.ToInt32(_khkwert) <> _steuer.Steuercode Then
                                                            _khkwert = DBNull.Value
                                                            Exit For
                                                        End If

                                                    Next
                                                End If

                                            Case UCase("Steuercode1")
                                                ' Tax slots 1–3 are read only when that many tax
                                                ' entries exist. Missing slots get the Typ fill.
                                                If beleg.Steuern.Count >= 1 Then
                                                    _steuer = beleg.Steuern(0)
                                                    _khkwert = _steuer.Steuercode
                                                End If
                                            Case UCase("Steuerbetrag1")
                                                If beleg.Steuern.Count >= 1 Then
                                                    _steuer = beleg.Steuern(0)
                                                    _khkwert = _steuer.Steuerbetrag
                                                End If
                                            Case UCase("Steuerbasis1")
                                                If beleg.Steuern.Count >= 1 Then
                                                    _steuer = beleg.Steuern(0)
                                                    _khkwert = _steuer.Basisbetrag
                                                End If
                                            Case UCase("Steuercode2")
                                                If beleg.Steuern.Count >= 2 Then
                                                    ' Steuern is zero-based: slot 2 reads index 1, and
                                                    ' slot 3 below reads index 2.
                                                    _steuer = beleg.Steuern(1)
                                                    _khkwert = _steuer.Steuercode
                                                End If
                                            Case UCase("Steuerbetrag2")
                                                If beleg.Steuern.Count >= 2 Then
                                                    _steuer = beleg.Steuern(1)
                                                    _khkwert = _steuer.Steuerbetrag
                                                End If
                                            Case UCase("Steuerbasis2")
                                                If beleg.Steuern.Count >= 2 Then
                                                    _steuer = beleg.Steuern(1)
                                                    _khkwert = _steuer.Basisbetrag
                                                End If
                                            Case UCase("Steuercode3")
                                                If beleg.Steuern.Count >= 3 Then
                                                    _steuer = beleg.Steuern(2)
                                                    _khkwert = _steuer.Steuercode
                                                End If
                                            Case UCase("Steuerbetrag3")
                                                If beleg.Steuern.Count >= 3 Then
                                                    _steuer = beleg.Steuern(2)
                                                    _khkwert = _steuer.Steuerbetrag
                                                End If
                                            Case UCase("Steuerbasis3")
                                                If beleg.Steuern.Count >= 3 Then
                                                    _steuer = beleg.Steuern(2)
                                                    _khkwert = _steuer.Basisbetrag
                                                End If
                                        End Select

                                    Case UCase("KHKVKBelegePositionen"), UCase("KHKEKBelegePositionen")
                                        ' aktuellePos, aktuelleStk and aktuellerZuschlag are
                                        ' set by the caller and pick the position,
                                        ' bill-of-materials line and surcharge or
                                        ' scale-discount entry for the current record.
                                        _pos = beleg.Positionen(aktuellePos)
                                        Select Case UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))
                                            Case UCase("Bezeichnung1")
                                                _khkwert = _pos.Bezeichnung1
                                            Case UCase("Bezeichnung2")
                                                _khkwert = _mNameRest1 & _pos.Bezeichnung2
                                            Case UCase("Artikelnummer")
                                                _khkwert = _pos.Artikelnummer
                                            Case UCase("KDArtikelnummer")
                                                'Kundenartikelnummer aus dem Dimensionstext
                                                If Not Info.IsNullOrEmpty(_pos.Dimensionstext) Then
                                                    Dim AnfDESAN As Int16
                                                    ' This reads the customer article number from the
                                                    ' dimension text: the text after the marker "Ihre
                                                    ' Artikelnummer" up to the next CRLF, or to the end
                                                    ' of the text, trimmed. For example, "Ihre
                                                    ' Artikelnummer 4711" followed by CRLF gives "4711".
                                                    ' Without the marker the field stays empty.
                                                    AnfDESAN = InStr(1, _pos.Dimensionstext, "Ihre Artikelnummer")
                                                    If AnfDESAN > 0 Then
                                                        Dim EndeDESAN As Int16
                                                        ' The search for CRLF starts at the second character
                                                        ' after the marker, since the marker is 18
                                                        ' characters long and the start is AnfDESAN + 18 +
                                                        ' 1.
                                                        EndeDESAN = InStr(AnfDESAN + Len("Ihre Artikelnummer") + 1, _pos.Dimensionstext, vbCrLf)
                                                        If EndeDESAN > 0 Then
                                                            ' Worked case: text "Ihre Artikelnummer 4711" then
                                                            ' CRLF, marker at 1, CRLF at 24; Mid starts at 19
                                                            ' and takes 24 − 19 = 5 characters, " 4711", which
                                                            ' trims to "4711".
                                                            _khkwert = (Mid(_pos.Dimensionstext, AnfDESAN + Len("Ihre Artikelnummer"), EndeDESAN - (AnfDESAN + Len("Ihre Artikelnummer")))).TrimWhiteSpaceAndAsciiNull
                                                        Else
                                                            ' Without a CRLF the length runs to the end: for the
                                                            ' same 23-character text without CRLF, 23 − 19 + 1 =
                                                            ' 5 characters, again " 4711".
                                                            _khkwert = (Mid(_pos.Dimensionstext, AnfDESAN + Len("Ihre Artikelnummer"), Len(_pos.Dimensionstext) - (AnfDESAN + Len("Ihre Artikelnummer")) + 1)).TrimWhiteSpaceAndAsciiNull
                                                        End If
                                                    End If
                                                End If

                                            Case UCase("Mengeneinheit")
                                                _khkwert = _pos.Mengeneinheit
                                            Case UCase("Mengenart")
                                                _khkwert = _pos.Mengenart
                                            Case UCase("menge")
                                                _khkwert = _pos.Menge
                                            Case UCase("Einzelpreisbrutto")
                                                ' Each price field is filled only when the
                                                ' document's price basis matches (gross for
                                                ' Einzelpreisbrutto, net for Einzelpreisnetto). The
                                                ' other one gets the Typ fill.
                                                If beleg.HatBruttopreise Then _khkwert = _pos.Einzelpreis
                                            Case UCase("Einzelpreisnetto")
                                                If Not beleg.HatBruttopreise Then _khkwert = _pos.Einzelpreis
                                            Case UCase("Einzelpreis")
                                                ' Einzelpreis and EPreisBrutto write the unit price
                                                ' whatever HatBruttopreise says, unlike the two
                                                ' basis-dependent names above.
                                                _khkwert = _pos.Einzelpreis
                                            Case UCase("EPreisBrutto")
                                                _khkwert = _pos.Einzelpreis
                                            Case UCase("EPreisNetto")
                                                ' The discount per unit is rounded to 4 places
                                                ' before it is subtracted. For example, 19.99 at 10
                                                ' % gives 1.999, so the net price is 17.991.
                                                _khkwert = _pos.Einzelpreis - Mathematic.Round((_pos.Einzelpreis * _pos.Rabatt) / 100, 4)
                                            Case UCase("EPreisRabatt")
                                                ' EPreisRabatt is the same rounded amount that
                                                ' EPreisNetto subtracts, so EPreisNetto plus
                                                ' EPreisRabatt always equals Einzelpreis.
                                                _khkwert = Mathematic.Round((_pos.Einzelpreis * _pos.Rabatt) / 100, 4)
                                            Case UCase("Gesamtpreis")
                                                _khkwert = _pos.Gesamtpreis
                                            Case UCase("Steuercode")
                                                _khkwert = _pos.Steuercode
                                            Case UCase("Rabatt")
                                                _khkwert = _pos.Rabatt
                                            Case UCase("Rabattbetrag")
                                                _khkwert = _pos.RabattBetrag
                                            Case UCase("Preiseinheit")
                                                _khkwert = _pos.Preiseinheit
                                            Case UCase("index")
                                                ' index gives the position's Reihenfolge, while
                                                ' PosNr and Position both give Positionsnummer.
                                                _khkwert = _pos.Reihenfolge
                                            Case UCase("PosNr")
                                                _khkwert = _pos.Positionsnummer
                                            Case UCase("Position")
                                                _khkwert = _pos.Positionsnummer
                                            Case UCase("Dimensionstext")
                                                _mLangtextRest1 = String.Empty
                                                _mLangtextRest2 = String.Empty
                                                _mLangtextRest3 = String.Empty
                                                _mLangtextRest4 = String.Empty
                                                ' Unlike Kopftext and FussText, the position texts
                                                ' are passed on as they are, without the appended
                                                ' space or the character replacements.
                                                _khkwert = _pos.Dimensionstext
                                            Case UCase("Dimensionstext1")
                                                _khkwert = _mLangtextRest1
                                            Case UCase("Dimensionstext2")
                                                _khkwert = _mLangtextRest2
                                            Case UCase("Dimensionstext3")
                                                _khkwert = _mLangtextRest3
                                            Case UCase("Dimensionstext4")
                                                _khkwert = _mLangtextRest4
                                            Case UCase("Langtext")
                                                _mLangtextRest1 = String.Empty
                                                _mLangtextRest2 = String.Empty
                                                _mLangtextRest3 = String.Empty
                                                _mLangtextRest4 = String.Empty
                                                _khkwert = _pos.Langtext
                                            Case UCase("Langtext1")
                                                _khkwert = _mLangtextRest1
                                            Case UCase("Langtext2")
                                                _khkwert = _mLangtextRest2
                                            Case UCase("Langtext3")
                                                _khkwert = _mLangtextRest3
                                            Case UCase("Langtext4")
                                                _khkwert = _mLangtextRest4
                                            Case UCase("Artikelart")
                                                _khkwert = _pos.Artikelart
                                            Case UCase("Artikelgruppe")
                                                _khkwert = _pos.Artikelgruppe
                                            Case UCase("Artikeltyp")
                                                _khkwert = _pos.Artikeltyp
                                            Case UCase("Gesamteigenmasse")
                                                _khkwert = _pos.Gesamteigenmasse
                                            Case UCase("Hauptartikelgruppe")
                                                _khkwert = _pos.Hauptartikelgruppe
                                            Case UCase("Kostentraeger")
                                                _khkwert = _pos.Kostentraeger
                                            Case UCase("LangtextRtf")
                                                _khkwert = _pos.LangtextRtf
                                            Case UCase("Steuerperiode")
                                                _khkwert = _pos.Steuerperiode
                                            Case UCase("VKZubehoertext")
                                                _khkwert = _pos.VKZubehoertext
                                            Case UCase("VKZubehoertextRtf")
                                                _khkwert = _pos.VKZubehoertextRtf
                                            Case UCase("VKZubehoertextRtf")
                                                _khkwert = _pos.VKZubehoertextRtf

                                            Case UCase("USER_EANEinzel")
                                                ' This name has its own Case, so it never reaches
                                                ' the mvntGetUserFeld fallback in Case Else; when
                                                ' the field is not registered for VKBelegPosition
                                                ' the value stays empty.
                                                If Engine.Mandant.MainDevice.Lookup.RowExists("Field", "USysClassFields", "Field = " & SqlStrings.ToSqlString("USER_EANEinzel") & " and Class = " & SqlStrings.ToSqlString("VKBelegPosition")) Then
                                                    _khkwert = ConversionHelper.ToString(_pos.UserProperty("USER_EANEinzel"))
                                                End If

                                            Case UCase("lEbene")
                                                ' The condition fields lEbene to cBasis are filled
                                                ' only while _konditionenExistMerken is set;
                                                ' otherwise they all get the Typ fill.
                                                If _konditionenExistMerken Then _khkwert = _KondEbene
                                            Case UCase("sKonditionGruppe")
                                                If _konditionenExistMerken Then _khkwert = _KonditionGruppe
                                            Case UCase("sBezeichnungListe")
                                                If _konditionenExistMerken Then _khkwert = _KondBezeichnungListe
                                            Case UCase("sBezeichnungGruppe")
                                                If _konditionenExistMerken Then _khkwert = _KondBezeichnungGruppe
                                            Case UCase("cKonditionSatz")
                                                If _konditionenExistMerken Then _khkwert = _KonditionSatz
                                            Case UCase("cBetrag")
                                                If _konditionenExistMerken Then _khkwert = _KondBetrag
                                            Case UCase("cBasis")
                                                If _konditionenExistMerken Then _khkwert = _KondBasis
                                            Case UCase("MengeVPUmrechnung")
                                                _khkwert = _pos.VKUmrechnungsfaktorVerpackungsME
                                            Case UCase("MengeVPEinheit")
                                                ' The Menge… names each copy one unit or conversion
                                                ' factor of the position without any arithmetic;
                                                ' only mengeCU below multiplies.
                                                _khkwert = _pos.VKVerpackungsMengeneinheit
                                            Case UCase("MengeVKUmrechnung")
                                                _khkwert = _pos.UmrechnungsfaktorHandelME
                                            Case UCase("MengeVKEinheit")
                                                _khkwert = _pos.HandelMengeneinheit
                                            Case UCase("MengeVKDimensionen")
                                                _khkwert = _pos.HandelsmengeDimensionen
                                            Case UCase("MengeVKBerechnung")
                                                _khkwert = _pos.HandelsmengeBerechnung
                                            Case UCase("MengeGPUmrechnung")
                                                _khkwert = _pos.VKUmrechnungsfaktorGrundpreisME
                                            Case UCase("MengeGPEinheit")
                                                _khkwert = _pos.VKGrundpreisMengeneinheit
                                            Case UCase("MengeGPBasis")
                                                _khkwert = _pos.VKMengeBasisGrundpreis
                                            Case UCase("mengeCU")
                                                ' The CU factor comes from the position user field
                                                ' if one is registered, otherwise from the article
                                                ' master. The quantity is multiplied by it, so 5 ×
                                                ' 12 gives 60. Without a factor the field stays
                                                ' empty.
                                                If Not Info.IsNullOrEmpty("USER_CUinVKME") Then
                                                    If Engine.Mandant.MainDevice.Lookup.RowExists("Field", "USysClassFields", "Field = " & SqlStrings.ToSqlString("USER_CUinVKME") & " and Class = " & SqlStrings.ToSqlString("VKBelegPosition")) Then
                                                        _khkwert = ConversionHelper.ToDouble(_pos.UserProperty("USER_CUinVKME"))
                                                    ElseIf Engine.Mandant.MainDevice.Lookup.RowExists("Field", "USysClassFields", "Field = " & SqlStrings.ToSqlString("USER_CUinVKME") & " and Class = " & SqlStrings.ToSqlString("Artikel")) Then
                                                        _khkwert = dWertUserFeldArtikelstamm(_pos.Artikelnummer, "USER_CUinVKME")
                                                    End If
                                                End If
                                                If Not Info.IsNullOrEmpty(_khkwert) Then _khkwert = _pos.Menge * ConversionHelper.ToDecimal(_khkwert)
                                            Case UCase("EinzelpreisbruttoCU")
                                                ' The CU unit price is the unit price divided by the
                                                ' CU factor, so 24 / 12 gives 2. The gross variant
                                                ' is written only when Besteuerung is set, and the
                                                ' net variant only when it is not.
                                                If beleg.Besteuerung Then
                                                    ' The field name is kept in the class field
                                                    ' _mUSER_FeldnameInTabelle, so it still holds
                                                    ' "USER_CUinVKME" after this row.
                                                    _mUSER_FeldnameInTabelle = "USER_CUinVKME"
                                                    If Not Info.IsNullOrEmpty(_mUSER_FeldnameInTabelle) Then
                                                        If Engine.Mandant.MainDevice.Lookup.RowExists("Field", "USysClassFields", "Field = " & SqlStrings.ToSqlString(_mUSER_FeldnameInTabelle) & " and Class = " & SqlStrings.ToSqlString("VKBelegPosition")) Then
                                                            _khkwert = ConversionHelper.ToDouble(_pos.UserProperty(_mUSER_FeldnameInTabelle))
                                                        ElseIf Engine.Mandant.MainDevice.Lookup.RowExists("Field", "USysClassFields", "Field = " & SqlStrings.ToSqlString(_mUSER_FeldnameInTabelle) & " and Class = " & SqlStrings.ToSqlString("Artikel")) Then
                                                            _khkwert = dWertUserFeldArtikelstamm(_pos.Artikelnummer, _mUSER_FeldnameInTabelle)
                                                        End If
                                                    End If
                                                    ' No factor or a factor of 0 sets DBNull explicitly,
                                                    ' so the field gets the Typ fill and no division by
                                                    ' zero happens.
                                                    If Not Info.IsNullOrEmpty(_khkwert) AndAlso ConversionHelper.ToDecimal(_khkwert) <> 0 Then _khkwert = _pos.Einzelpreis / ConversionHelper.ToDecimal(_khkwert) Else _khkwert = DBNull.Value
                                                End If
                                            Case UCase("EinzelpreisnettoCU")
                                                If Not beleg.Besteuerung Then
                                                    _mUSER_FeldnameInTabelle = "USER_CUinVKME"
                                                    If Not Info.IsNullOrEmpty(_mUSER_FeldnameInTabelle) Then
                                                        If Engine.Mandant.MainDevice.Lookup.RowExists("Field", "USysClassFields", "Field = " & SqlStrings.ToSqlString(_mUSER_FeldnameInTabelle) & " and Class = " & SqlStrings.ToSqlString("VKBelegPosition")) Then
                                                            _khkwert = ConversionHelper.ToDouble(_pos.UserProperty(_mUSER_FeldnameInTabelle))
                                                        ElseIf Engine.Mandant.MainDevice.Lookup.RowExists("Field", "USysClassFields", "Field = " & SqlStrings.ToSqlString(_mUSER_FeldnameInTabelle) & " and Class = " & SqlStrings.ToSqlString("Artikel")) Then
                                                            _khkwert = dWertUserFeldArtikelstamm(_pos.Artikelnummer, _mUSER_FeldnameInTabelle)
                                                        End If
                                                    End If
                                                    If Not Info.IsNullOrEmpty(_khkwert) AndAlso ConversionHelper.ToDecimal(_khkwert) <> 0 Then _khkwert = _pos.Einzelpreis / ConversionHelper.ToDecimal(_khkwert) Else _khkwert = DBNull.Value
                                                End If
                                            Case UCase("Einzelgewicht")
                                                _khkwert = _pos.VKEinzelgewicht
                                            Case UCase("Gesamtgewicht")
                                                _khkwert = _pos.VKGesamtgewicht
                                            Case UCase("Fixtermin")
                                                ' The position variants pass _pos.Parent and _pos,
                                                ' where the head variants pass beleg and Nothing.
                                                _khkwert = GetLiefertermin(_pos.Parent, _pos, True)
                                            Case UCase("FixterminWoche")
                                                _khkwert = GetLieferwoche(_pos.Parent, _pos, True)
                                            Case UCase("Liefertermin")
                                                _khkwert = GetLiefertermin(_pos.Parent, _pos, False)
                                            Case UCase("Lieferwoche")
                                                _khkwert = GetLieferwoche(_pos.Parent, _pos, False)

                                            Case UCase("GesamtpreisInternBrutto")
                                                _khkwert = _pos.GesamtpreisInternBrutto
                                            Case UCase("GesamtpreisInternEW")
                                                _khkwert = _pos.GesamtpreisInternEW
                                            Case UCase("GesamtpreisIntern")
                                                _khkwert = _pos.GesamtpreisIntern
                                            Case UCase("USER_LanterexNeuerArtikel")
                                                ' This flag is checked against class
                                                ' EKBelegPosition, not VKBelegPosition like most
                                                ' position user fields here.
                                                If Engine.Mandant.MainDevice.Lookup.RowExists("Field", "USysClassFields", "Field = " & SqlStrings.ToSqlString("USER_LanterexNeuerArtikel") & " and Class = " & SqlStrings.ToSqlString("EKBelegPosition")) Then
                                                    ' "N" is appended before Left takes one character,
                                                    ' so an empty or missing value gives "N" and "ja"
                                                    ' gives "J".
                                                    _khkwert = Left(UCase(LTrim(ConversionHelper.ToString(_pos.UserProperty("USER_LanterexNeuerArtikel"))) & "N"), 1)
                                                End If
                                            Case UCase("ProdAuftragNr") 'Fertigungsauftrag
                                                _khkwert = GetProdAuftragNr(_pos)

                                            Case Else
                                                ' Other position fields try mvntGetUserFeld first.
                                                ' Only an empty result falls back to the
                                                ' USysClassFields type lookup for VKBelegPosition,
                                                ' or to reading the position table column directly.
                                                _khkwert = mvntGetUserFeld(Engine.Mandant, _pos, ConversionHelper.ToString(_mRsZeile("khkfeldname")))
                                                If Info.IsNullOrEmpty(_khkwert) Then
                                                    If InStr(1, UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")) & "     "), "USER_") <> 0 Then
                                                        If Engine.Mandant.MainDevice.Lookup.RowExists("Field", "USysClassFields", "Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString("VKBelegPosition")) Then
                                                            If ConversionHelper.ToInt16(Engine.Mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", "Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString("VKBelegPosition"))) = 8 Then
                                                                _khkwert = ConversionHelper.ToDateTime(_pos.UserProperty(ConversionHelper.ToString(_mRsZeile("khkfeldname"))))
                                                            Else
                                                                If ConversionHelper.ToInt16(Engine.Mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", "Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString("VKBelegPosition"))) = 5 Then
                                                                    _khkwert = ConversionHelper.ToDouble(_pos.UserProperty(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))))
                                                                Else
                                                                    If ConversionHelper.ToInt16(Engine.Mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", "Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString("VKBelegPosition"))) = 3 Then
                                                                        _khkwert = ConversionHelper.ToInt16(_pos.UserProperty(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))))
                                                                    Else
                                                                        If ConversionHelper.ToInt16(Engine.Mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", "Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString("VKBelegPosition"))) = 4 Then
                                                                            _khkwert = ConversionHelper.ToInt32(_pos.UserProperty(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))))
                                                                        Else
                                                                            _khkwert = ConversionHelper.ReplaceNullByArgument(Of String)(_pos.UserProperty(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))), String.Empty)

                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    Else
                                                        If UCase(ConversionHelper.ToString(_mRsZeile("ELBELORTabelle"))) = UCase("KHKVKBelegePositionen") Then
                                                            _Feldname = ConversionHelper.ToString(_mRsZeile("khkfeldname")).ToUpper
                                                            If Not Info.IsNullOrEmpty(_Feldname) Then
                                                                _khkwert = oWertKHKVKBelegePositionenOhnePruefung(_pos.Handle, _Feldname)
                                                            End If
                                                        End If
                                                        If UCase(ConversionHelper.ToString(_mRsZeile("ELBELORTabelle"))) = UCase("KHKEKBelegePositionen") Then
                                                            _Feldname = ConversionHelper.ToString(_mRsZeile("khkfeldname")).ToUpper
                                                            If Not Info.IsNullOrEmpty(_Feldname) Then
                                                                _khkwert = oWertKHKEKBelegePositionenOhnePruefung(_pos.Handle, _Feldname)
                                                            End If
                                                        End If
                                                    End If

                                                End If
                                        End Select
                                    ' _pos is reset from aktuellePos first and _stck is taken from
                                    ' it, so the bill-of-materials line always belongs to the
                                    ' current position.
                                    Case UCase("Stueckliste")
                                        _pos = beleg.Positionen(aktuellePos)
                                        _stck = _pos.Stueckliste(aktuelleStk)
                                        Select Case UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))
                                            Case UCase("Bezeichnung1")
                                                _khkwert = _stck.Bezeichnung1
                                            Case UCase("Bezeichnung2")
                                                _khkwert = _mNameRest1 & _stck.Bezeichnung2
                                            Case UCase("Artikelnummer")
                                                _khkwert = _stck.Artikelnummer
                                            Case UCase("Mengeneinheit")
                                                ' Mengeneinheit always gives the component's base
                                                ' unit; MengeneinheitMitPosMengenart may give its
                                                ' sales unit instead.
                                                _khkwert = _stck.MengeneinheitBasis
                                            Case UCase("MengeneinheitMitPosMengenart")
                                                Dim mengeEinheit As String = _stck.MengeneinheitBasis
                                                Dim mengenart = _pos.Mengenart
                                                ' With a packaging quantity type, the component's
                                                ' sales unit is used, falling back to its base unit
                                                ' when that is blank. All other quantity types keep
                                                ' the base unit.
                                                Select Case mengenart
                                                    Case ArtikelMengenart.Ohne
                                                        mengeEinheit = _stck.MengeneinheitBasis
                                                    Case ArtikelMengenart.Verpackung
                                                        mengeEinheit = _stck.ArtikelItem(Engine.Mandant).Verkaufsmengeneinheit
                                                        If String.IsNullOrWhiteSpace(mengeEinheit) Then
                                                            mengeEinheit = _stck.MengeneinheitBasis
                                                        End If
                                                End Select
                                                _khkwert = mengeEinheit

                                            Case UCase("Mengenart")
                                                ' A bill-of-materials line always reports quantity
                                                ' type 0.
                                                _khkwert = 0
                                            Case UCase("MengenartMitPosMengenart")
                                                ' -1 means "not determined". It ends up as Ohne,
                                                ' which also covers a packaging position whose
                                                ' component has no sales unit.
                                                Dim mengenart As belnetor.Shared.FromSage.ArtikelMengenart = -1
                                                Select Case _pos.Mengenart
                                                    Case ArtikelMengenart.Ohne
                                                        ' A position with quantity type Ohne is reported as
                                                        ' BasisME of the shared enum, and the −1 fallback
                                                        ' below also becomes BasisME.
                                                        mengenart = belnetor.Shared.FromSage.ArtikelMengenart.BasisME
                                                    Case ArtikelMengenart.Verpackung
                                                        If Not String.IsNullOrWhiteSpace(_stck.ArtikelItem(Engine.Mandant).Verkaufsmengeneinheit) Then
                                                            mengenart = belnetor.Shared.FromSage.ArtikelMengenart.Verpackung
                                                        End If
                                                End Select
                                                If mengenart = -1 Then mengenart = belnetor.Shared.FromSage.ArtikelMengenart.BasisME
                                                ' The enum is written as its Int16 number, so the
                                                ' field receives the numeric code of BasisME or
                                                ' Verpackung.
                                                _khkwert = ConversionHelper.ToInt16(mengenart)
                                            Case UCase("Menge")
                                                ' Menge writes MengeFaktor unchanged;
                                                ' MengeMitPosMengenart below converts it when the
                                                ' units differ.
                                                _khkwert = _stck.MengeFaktor
                                            Case UCase("MengeMitPosMengenart")
                                                Dim menge As Decimal = _stck.MengeFaktor
                                                ' The factor is converted only when the component
                                                ' and position units differ, ignoring case.
                                                ' Otherwise MengeFaktor is written unchanged.
                                                If _stck.MengeneinheitBasis.ToLower <> _pos.Mengeneinheit.ToLower Then
                                                    Dim cal = New belnetor.Shared.Data.MengenCalculator(_stck.ArtikelItem(Engine.Mandant))
                                                    If cal IsNot Nothing Then
                                                        ' The position's Mengenart is cast through Int16 to
                                                        ' the shared ArtikelMengenart type that
                                                        ' MengenCalculator.GetMenge takes.
                                                        menge = cal.GetMenge(menge, CType(ConversionHelper.ToInt16(_pos.Mengenart), belnetor.Shared.FromSage.ArtikelMengenart), False)
                                                    End If
                                                End If

                                                _khkwert = menge
                                        End Select
                                    Case UCase("KHKVKBelegeZuschlaege")
                                        ' Surcharges and scale discounts share the index
                                        ' aktuellerZuschlag. An empty list leaves the field to
                                        ' the Typ fill.
                                        If beleg.Zuschlaege.Count > 0 Then
                                            ' The Count check only guards against an empty list;
                                            ' aktuellerZuschlag must still be a valid index into
                                            ' Zuschlaege.
                                            _zuschlag = beleg.Zuschlaege(aktuellerZuschlag)
                                            Select Case UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))
                                                Case UCase("Steuercode")
                                                    _khkwert = _zuschlag.Steuercode
                                                Case UCase("Zuschlag")
                                                    _khkwert = _zuschlag.Zuschlagsbetrag
                                                Case UCase("Zuschlagsart")
                                                    _khkwert = _zuschlag.Zuschlagsart
                                            End Select
                                        End If

                                    Case UCase("KHKVKBelegeStaffelrabatt")
                                        If beleg.Staffelrabatte.Count > 0 Then
                                            ' The shared index must also fit Staffelrabatte, which
                                            ' can hold a different number of entries than
                                            ' Zuschlaege.
                                            _Staffelrabatt = beleg.Staffelrabatte(aktuellerZuschlag)
                                            Select Case UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))
                                                Case UCase("Rabattbasis")
                                                    _khkwert = _Staffelrabatt.Rabattbasis
                                                Case UCase("Rabattwert")
                                                    _khkwert = _Staffelrabatt.Rabattwert
                                                Case UCase("RabattProzent")
                                                    _khkwert = _Staffelrabatt.RabattProzent
                                                Case UCase("StaffelWert")
                                                    _khkwert = _Staffelrabatt.StaffelWert
                                                Case UCase("Rabattart")
                                                    _khkwert = _Staffelrabatt.Rabattart
                                            End Select
                                        End If

                                    Case UCase("ELBELORChargen")
                                        _pos = beleg.Positionen(aktuellePos)


                                        ' Names here are matched with ToUpper on both sides
                                        ' instead of UCase; the effect for these names is the
                                        ' same.
                                        Select Case ConversionHelper.ToString(_mRsZeile("khkfeldname")).ToUpper
                                            Case "charge".ToUpper
                                                ' Batch lookup order: Wert2String, then the pallet
                                                ' batch for the shipping unit, then the position's
                                                ' batch record. The user fields and Verfallsdatum
                                                ' then use the batch found this way to read the
                                                ' batch master.
                                                If Not String.IsNullOrWhiteSpace(Wert2String) Then
                                                    _khkwert = Wert2String
                                                Else
                                                    ' The pallet lookup gets the shipping unit held in
                                                    ' _globalVersandeinheit, the column name "Charge"
                                                    ' and the current position.
                                                    _khkwert = sWertabaVKPalettenPosChargen(_globalVersandeinheit, "Charge", _pos)
                                                End If
                                                If Info.IsNullOrEmpty(_khkwert) Then
                                                    _khkwert = sWertKHKVKBelegePositionenChargen(_pos.Handle, "Charge")
                                                End If
                                            Case "USER_AuslieferterminVerkaufsstelle".ToUpper
                                                ' The two Auslieferungstermin fields are read only
                                                ' when registered for class Charge; Verfallsdatum
                                                ' below needs no such registration.
                                                If Engine.Mandant.MainDevice.Lookup.RowExists("Field", "USysClassFields", "Field = " & SqlStrings.ToSqlString("USER_AuslieferterminVerkaufsstelle") & " and Class = " & SqlStrings.ToSqlString("Charge")) Then
                                                    If Not String.IsNullOrWhiteSpace(Wert2String) Then
                                                        _khkwert = Wert2String
                                                    Else
                                                        _khkwert = sWertabaVKPalettenPosChargen(GlobalVersandeinheit, "Charge", _pos)
                                                    End If
                                                    If Info.IsNullOrEmpty(_khkwert) Then
                                                        _khkwert = sWertKHKVKBelegePositionenChargen(_pos.Handle, "Charge")
                                                    End If
                                                    _khkwert = sWertELBELORChargen(_pos.Artikelnummer, ConversionHelper.ToString(_khkwert), "USER_AuslieferterminVerkaufsstelle")
                                                End If
                                            Case "USER_AuslieferterminZentrallager".ToUpper
                                                If Engine.Mandant.MainDevice.Lookup.RowExists("Field", "USysClassFields", "Field = " & SqlStrings.ToSqlString("USER_AuslieferterminZentrallager") & " and Class = " & SqlStrings.ToSqlString("Charge")) Then
                                                    If Not String.IsNullOrWhiteSpace(Wert2String) Then
                                                        _khkwert = Wert2String
                                                    Else
                                                        _khkwert = sWertabaVKPalettenPosChargen(GlobalVersandeinheit, "Charge", _pos)
                                                    End If
                                                    If Info.IsNullOrEmpty(_khkwert) Then
                                                        _khkwert = sWertKHKVKBelegePositionenChargen(_pos.Handle, "Charge")
                                                    End If
                                                    _khkwert = sWertELBELORChargen(_pos.Artikelnummer, ConversionHelper.ToString(_khkwert), "USER_AuslieferterminZentrallager")
                                                End If
                                            Case "Verfallsdatum".ToUpper
                                                If Not String.IsNullOrWhiteSpace(Wert2String) Then
                                                    _khkwert = Wert2String
                                                Else
                                                    _khkwert = sWertabaVKPalettenPosChargen(GlobalVersandeinheit, "Charge", _pos)
                                                End If
                                                If Info.IsNullOrEmpty(_khkwert) Then
                                                    _khkwert = sWertKHKVKBelegePositionenChargen(_pos.Handle, "Charge")
                                                End If
                                                _khkwert = sWertELBELORChargen(_pos.Artikelnummer, ConversionHelper.ToString(_khkwert), "Verfallsdatum")
                                            ' Other batch field names leave the value empty, so
                                            ' they get the Typ fill.
                                            Case Else
                                        End Select

                                    Case UCase("KHKVKBelegePositionen1")
                                        ' These tables use _pos without setting it, so it
                                        ' holds the position from the last row or call that
                                        ' set it.
                                        _Feldname = ConversionHelper.ToString(_mRsZeile("khkfeldname")).ToUpper
                                        If Not Info.IsNullOrEmpty(_Feldname) Then
                                            _khkwert = oWertKHKVKBelegePositionen(_pos.Handle, _Feldname)
                                        End If
                                    Case UCase("KHKEKBelegePositionen1")
                                        _Feldname = ConversionHelper.ToString(_mRsZeile("khkfeldname")).ToUpper
                                        If Not Info.IsNullOrEmpty(_Feldname) Then
                                            _khkwert = oWertKHKEKBelegePositionen(_pos.Handle, _Feldname)
                                        End If

                                    ' KHKVKBelege1 and KHKEKBelege1 read the column straight from
                                    ' the head table by document handle, without the user-field
                                    ' handling and named cases of KHKVKBelege.
                                    Case UCase("KHKVKBelege1")
                                        _Feldname = ConversionHelper.ToString(_mRsZeile("khkfeldname")).ToUpper
                                        If Not Info.IsNullOrEmpty(_Feldname) Then
                                            _khkwert = oWertKHKVKBelege(beleg.Handle, _Feldname)
                                        End If

                                    Case UCase("KHKEKBelege1")
                                        _Feldname = ConversionHelper.ToString(_mRsZeile("khkfeldname")).ToUpper
                                        If Not Info.IsNullOrEmpty(_Feldname) Then
                                            _khkwert = oWertKHKEKBelege(beleg.Handle, _Feldname)
                                        End If

                                    ' _pos is reloaded from aktuellePos only when a field name is
                                    ' present; an empty khkfeldname leaves both _pos and the value
                                    ' unchanged.
                                    Case UCase("ELBELORArtikel")
                                        _Feldname = ConversionHelper.ToString(_mRsZeile("khkfeldname")).ToUpper
                                        If Not Info.IsNullOrEmpty(_Feldname) Then
                                            _pos = beleg.Positionen(aktuellePos)
                                            Select Case _Feldname
                                                Case "USER_Pharmazentralnummer".ToUpper
                                                    ' Each PZN name falls back to the other field name
                                                    ' when the first one gives Nothing.
                                                    _khkwert = oWertELBELORArtikel(_pos.Artikelnummer, "USER_Pharmazentralnummer".ToUpper, True)
                                                    If _khkwert Is Nothing Then
                                                        _khkwert = oWertELBELORArtikel(_pos.Artikelnummer, "USER_PZN".ToUpper, True)
                                                    End If
                                                Case "USER_PZN".ToUpper
                                                    _khkwert = oWertELBELORArtikel(_pos.Artikelnummer, "USER_PZN".ToUpper, True)
                                                    If _khkwert Is Nothing Then
                                                        _khkwert = oWertELBELORArtikel(_pos.Artikelnummer, "USER_Pharmazentralnummer".ToUpper, True)
                                                    End If
                                                Case Else
                                                    ' Other article fields use the same helper with
                                                    ' False as third argument, where the PZN names pass
                                                    ' True.
                                                    _khkwert = oWertELBELORArtikel(_pos.Artikelnummer, _Feldname, False)
                                            End Select
                                        End If

                                    Case UCase("ELBELORArtikelVarianten")
                                        _Feldname = ConversionHelper.ToString(_mRsZeile("khkfeldname")).ToUpper
                                        If Not Info.IsNullOrEmpty(_Feldname) Then
                                            _pos = beleg.Positionen(aktuellePos)
                                            ' Variant fields need the position's
                                            ' AuspraegungsHandle besides the article number.
                                            _khkwert = oWertELBELORArtikelVarianten(_pos.Artikelnummer, _pos.AuspraegungsHandle, _Feldname)
                                        End If

                                End Select

                            End If
                    End Select

                End If 'Konvertierung >=100

                ' Test-report columns are a running number, "Pos n" and "SA x" (each padded or
                ' cut to 10), and the field name (padded or cut to 30), separated by tabs.
                ' They are written for every type except PR, where they are written only with
                ' TestreportSchreiben. _mtestID is raised only here, and the licence cache
                ' depends on it.
                If EDIBelegart <> "PR" Or (EDIBelegart = "PR" And TestreportSchreiben) Then 'nur beim Testreport generieren
                    _mtestID = _mtestID + 1
                    _testreport = _testreport & ConversionHelper.ToString(_mtestID) & vbTab
                    ' Worked case: Pos 12 gives "Pos 12" plus four spaces, exactly 10 characters;
                    ' a longer text is cut at 10.
                    _testreport = _testreport & Mid("Pos " & ConversionHelper.ToString(_mRsZeile("Pos")) & Space(10), 1, 10) & vbTab
                    _testreport = _testreport & Mid("SA " & ConversionHelper.ToString(_mRsZeile("SA")) & Space(10), 1, 10) & vbTab
                    ' The Feld column of the mapping row is shown padded or cut to 30 characters,
                    ' followed by a tab like the other columns.
                    _testreport = _testreport & Mid(ConversionHelper.ToString(_mRsZeile("Feld")) & Space(30), 1, 30) & vbTab
                End If

                ' A field is converted when it has a value, or when its Uebersetzung starts
                ' with FKTRBELEG or FKTSTEUERSATZ (compared without regard to case). Those two
                ' translations therefore reach KonvertierterWert even with an empty value. The
                ' Uebersetzung is padded before Left so that shorter or null entries compare
                ' as a prefix without matching.
                If Not Info.IsNullOrEmpty(_khkwert) Or UCase(Left(ConversionHelper.ToString(_mRsZeile("Uebersetzung")) & Space(9), 9)) = "FKTRBELEG" Or UCase(Left(ConversionHelper.ToString(_mRsZeile("Uebersetzung")) & Space(13), 13)) = "FKTSTEUERSATZ" Then
                    'Umwandeln des _khkwertes in das Ziel
                    'Hier muessen die Umwandlungen fuer die Konvertierung - Werte 1-99 sowie die eventuelle Uebersetzung eingebaut werden

                    s = KonvertierterWert(ConversionHelper.ReplaceNullByArgument(Of String)(_mRsZeile("Uebersetzung"), " "),
                            ConversionHelper.ReplaceNullByArgument(Of Int32)(ConversionHelper.ToInt32(_mRsZeile("Konvertierung")), 0),
                            _khkwert, beleg, ConversionHelper.ToInt32(_mRsZeile("Lang")))

                    ' The value is padded with spaces and cut to exactly Lang characters, then
                    ' written at Pos, so every field is left-aligned at its fixed width. For
                    ' example, s = "12" with Lang 5 writes "12   ". Any right alignment or
                    ' zero padding has to come from KonvertierterWert. The Mid statement never
                    ' changes the length of Bs, so a field that runs past Satzlaenge is cut
                    ' off at the record end. Pos has to lie inside the record.
                    Mid(Bs, ConversionHelper.ToInt32(_mRsZeile("Pos")), ConversionHelper.ToInt32(_mRsZeile("Lang"))) = Left((s & Space(ConversionHelper.ToInt32(_mRsZeile("Lang")))), ConversionHelper.ToInt32(_mRsZeile("Lang")))


                    ' The report shows the value exactly as placed in the record, padded or
                    ' cut to Lang.
                    If EDIBelegart <> "PR" Or (EDIBelegart = "PR" And TestreportSchreiben) Then
                        _testreport = _testreport & Left(ConversionHelper.ToString(s) & Space(ConversionHelper.ToInt32(_mRsZeile("Lang"))), ConversionHelper.ToInt32(_mRsZeile("Lang"))) & vbTab
                    End If

                Else
                    'Typ bestimmen und eventuell Zeichen fuellen
                    Select Case UCase(ConversionHelper.ToString(_mRsZeile("Typ")))
                        ' Writing Lang spaces also clears anything an earlier overlapping row
                        ' wrote at these positions.
                        Case "SPACE", "AN"
                            'Ausgabesatz an Stelle ,Pos und Laenge Spaces einsetzen
                            Mid(Bs, ConversionHelper.ToInt32(_mRsZeile("Pos")), ConversionHelper.ToInt32(_mRsZeile("Lang"))) = Space(ConversionHelper.ToInt32(_mRsZeile("Lang")))
                            If EDIBelegart <> "PR" Or (EDIBelegart = "PR" And TestreportSchreiben) Then
                                _testreport = _testreport & Space(ConversionHelper.ToInt32(_mRsZeile("Lang"))) & vbTab
                            End If

                        ' Worked case: an empty numeric field with Lang 4 becomes "0000", again
                        ' overwriting any earlier overlapping row.
                        Case "FNLZ", "N" 'Numerische Werte mit 0
                            'Ausgabesatz an Stelle, Pos und Laenge nullen einsetzen
                            Mid(Bs, ConversionHelper.ToInt32(_mRsZeile("Pos")), ConversionHelper.ToInt32(_mRsZeile("Lang"))) = New String("0"c, ConversionHelper.ToInt32(_mRsZeile("Lang")))
                            If EDIBelegart <> "PR" Or (EDIBelegart = "PR" And TestreportSchreiben) Then
                                _testreport = _testreport & New String("0"c, ConversionHelper.ToInt32(_mRsZeile("Lang"))) & vbTab
                            End If
                        ' Any other Typ writes nothing, so the positions keep what an earlier
                        ' overlapping row wrote there.
                        Case Else
                    End Select
                End If
                If TestreportSchreiben Then
                    If EDIBelegart <> "PR" Or (EDIBelegart = "PR" And TestreportSchreiben) Then
                        ' The header is added only when _mtestID is 1, which is the first
                        ' counted field of this instance. Later records append field lines
                        ' without a header.
                        If _mtestID = 1 Then
                            ' _globalVersion was set after the licence check passed, so the header
                            ' shows this call's table version next to _programmversion.
                            testreportGesamt = ConversionHelper.ToString(DateinameTestreport) & vbCrLf
                            testreportGesamt = testreportGesamt & ConversionHelper.ToString(_AddInRevision) & vbCrLf
                            testreportGesamt = testreportGesamt & "Programm/Tabellenversion = " & ConversionHelper.ToString(_programmversion) & "/" & ConversionHelper.ToString(_globalVersion) & vbCrLf
                            testreportGesamt = testreportGesamt & "Mandant                  = " & ConversionHelper.ToString(Engine.Mandant.DatasetName) & vbCrLf
                            testreportGesamt = testreportGesamt & "Bearbeiter               = " & ConversionHelper.ToString(Engine.Mandant.Benutzer.Name) & vbCrLf
                            testreportGesamt = testreportGesamt & "Computer                 = " & ConversionHelper.ToString(SystemInfoApi.ComputerName()) & vbCrLf
                            testreportGesamt = testreportGesamt & vbCrLf
                        End If
                        ' Every field line ends with CRLF and carries a trailing tab after its
                        ' last column.
                        testreportGesamt = testreportGesamt & ConversionHelper.ToString(_testreport) & vbCrLf
                    End If
                End If

                _mRsZeile.MoveNext()
            Next
            ' The report for this record is built in a local string and appended to the file
            ' once, after all its fields. The file is never overwritten.
            If TestreportSchreiben And Not Info.IsNullOrEmpty(testreportGesamt) Then
                ' The extra vbCrLf after the last field line leaves one empty line between records
                ' in the file.
                My.Computer.FileSystem.WriteAllText(DateinameTestreport, testreportGesamt & vbCrLf, True)
            End If
        End If
        ' The recordset is closed on every path that opened it. The licence returns happen
        ' before it is opened.
        Finally
            _mRsZeile.Close()
            _mRsZeile.Dispose()
        End Try

        ' Mid statements only replace characters, so the returned record always has exactly
        ' Satzlaenge characters, whatever the mapping rows contain.
        Return Bs

    End Function

#End Region

End Class
