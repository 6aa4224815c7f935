' Builds one fixed-width EDI output record for a document by walking a field layout that is read
' from a database table chosen by document type, record name and layout version. Each layout row
' gives a source table and field name or a numeric Konvertierung code, and a start column, a
' length, a type and a translation. The value is resolved from the Beleg object, its positions,
' taxes, bill of materials, surcharges, pallets and batches, from direct table reads, or from
' class fields that the caller prepared, such as aktuellePos, _rabattstufe and
' _globalVersandeinheit. KonvertierterWert formats the value, and the result is written into a
' space-filled string at its column. A licence check runs per document type, and a tab-separated
' test report can be appended to a file.
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.Compatibility
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data.Devices.Main
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.Core.Tools

Imports belnetor.OfficeLine.Wawi.Edifact.IL
Imports belnetor.OfficeLine.Wawi.Edifact.IV
Imports belnetor.OfficeLine.Wawi.Edifact.BE
Imports belnetor.OfficeLine.Wawi.Edifact.IO
Imports belnetor.OfficeLine.Wawi.Edifact.SR
Imports belnetor.OfficeLine.Wawi.Edifact.ZA

Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports belnetor.Sage100.Integration.Telrirel
Imports belnetor.Shared.Data


Partial Public Class clsMain
	
	''' <summary>
	''' Returns a string of Satzlaenge characters in every case. When the licence for EDIBelegart is
	''' missing, the string is still all spaces, and it stays all spaces when the layout has no
	''' rows. The field writes use the Mid statement, which never changes the string's length, so a
	''' field that reaches past Satzlaenge is cut off at the end of the record. Tabellenname selects
	''' the record within the layout table and is also compared with "100" in the tax branch.
	''' </summary>
	Function AusgabeSatzEDI2(ByRef beleg As Beleg, ByRef version As Short, ByRef Tabellenname As String, ByRef Satzlaenge As Short, ByRef EDIBelegart As String) As String
		' Passed to every bLicValid call. Its contents are not read afterwards.
		Dim appState As New ApplicationStateInfo()
		' Starts as spaces so that any columns no layout row writes remain blank in the returned
		' record.
		Dim rec As String = Space(Satzlaenge)
		
		' ust, posWaehrung, besteuerungNetto and the two position amounts are used only by the
		' computed codes 350 and 500, and rsSummen and sqlSummen only by 701 and 702.
		Dim ust As Umsatzsteuer
		Dim posWaehrung As Waehrung
		Dim besteuerungNetto As Short
		Dim steuerbetragPos As Decimal
		Dim nettobetragPos As Decimal
		Dim rsSummen As IGenericRecordset
		Dim sqlSummen As String
		' Holds the tax slot (1 to 3) with the largest liable amount for computed code 500.
		Dim maxIndex As Short
		
		' Stored in the class field before the licence check, so it is set even when the method
		' returns early.
		Tabellenversion = version
		' Collects the test report lines of this call only. It is written to the file once, after
		' the loop.
		Dim testReportProtokollKopf As String = String.Empty
		Dim sql As String
		
		' A zero _mtestID makes this call ask bLicValid for the licence of the given document type
		' and cache the answer in the matching flag. Once _mtestID is nonzero, only the cached
		' flag is consulted. _mtestID also grows by one per field while test reports are written,
		' and an LS licence failure advances it here.
		If _mtestID = 0 Then
			
			' Document types other than RG, LS, AU, OR and WE match no Case and go on without any
			' licence check, both here and in the cached branch.
			Select Case EDIBelegart
				Case "RG"
					' A failed check jumps straight to the return label and skips the recordset
					' cleanup, because no recordset has been opened yet.
					If bLicValid(Engine.Mandant, abaEnum.SECURITY_APPS.EDIRGAusgang, Nothing, True, appState) = False Then
						_RGLizenz = False
						GoTo BeendeAusgabeSatz2
					End If
					_RGLizenz = True
					
				Case "LS"
					If bLicValid(Engine.Mandant, abaEnum.SECURITY_APPS.EDILSAusgang, Nothing, True, appState) = False Then
						_LSLizenz = False
						_mtestID += 1
						GoTo BeendeAusgabeSatz2
					End If
					_LSLizenz = True
					
				Case "AU"
					If bLicValid(Engine.Mandant, abaEnum.SECURITY_APPS.EDIAUAusgang, Nothing, True, appState) = False Then
						_AULizenz = False
						GoTo BeendeAusgabeSatz2
					End If
					_AULizenz = True
				Case "OR"
					If bLicValid(Engine.Mandant, abaEnum.SECURITY_APPS.EDIBSAusgang, Nothing, True, appState) = False Then
						_ORLizenz = False
						GoTo BeendeAusgabeSatz2
					End If
					_ORLizenz = True
					
				Case "WE"
					If bLicValid(Engine.Mandant, abaEnum.SECURITY_APPS.EDIWEAusgang, Nothing, True, appState) = False Then
						_WELizenz = False
						GoTo BeendeAusgabeSatz2
					End If
					_WELizenz = True
			End Select
			
		Else
			
			' Uses only the flags cached by an earlier call. A flag that was never set keeps its
			' default False, so that type returns a blank record.
			Select Case EDIBelegart
				Case "RG"
					If _RGLizenz = False Then
						GoTo BeendeAusgabeSatz2
					End If
					Exit Select
				Case "LS"
					If _LSLizenz = False Then
						GoTo BeendeAusgabeSatz2
					End If
					Exit Select
				Case "AU"
					If _AULizenz = False Then
						GoTo BeendeAusgabeSatz2
					End If
					Exit Select
				Case "OR"
					If _ORLizenz = False Then
						GoTo BeendeAusgabeSatz2
					End If
					Exit Select
				Case "WE"
					If _WELizenz = False Then
						GoTo BeendeAusgabeSatz2
					End If
			End Select
		End If
		' Read back only by the test report header, which prints programme and table version.
		_globalVersion = version
		
		' The table name is built as EDI2 + type + SA, so "RG" gives [EDI2RGSA]. Any "]" is
		' doubled so it stays inside the brackets. Tabellenname is quoted by SqlStrings and
		' version is appended as a number. Ordering by FeldID fixes the order in which fields are
		' written, and a later row that overlaps an earlier row's columns overwrites it.
		sql = "select * from " & "[EDI2" & Replace(EDIBelegart, "]", "]]") & "SA] WITH(Readuncommitted) " & "where sa = " & SqlStrings.ToSqlString(Tabellenname) & " and Version = " & version & " order by FeldID"
		' Kept in a class field. It is opened outside the Try, so a failure to open has nothing to
		' close.
		_mRsZeile = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(sql, False)
		Try
		
		' Moving to the last row first lets RecordCount report every row. MoveFirst then rewinds
		' before the loop.
		If _mRsZeile.EOF = False Then
			_mRsZeile.MoveLast()
		End If
		' A count that does not fit a Short would overflow here. An empty layout jumps to
		' ErrorExit, which closes the recordset and returns the blank record.
		Dim recznr As Short = CShort(_mRsZeile.RecordCount)
		If recznr <= 0 Then GoTo ErrorExit
		_mRsZeile.MoveFirst()
		
		Dim i As Short = 1
		' Derives a suffix from the discount level: level 2 gives "R2", any negative level gives
		' "Z" and zero gives an empty string. The method sets this class field but does not read
		' it itself.
		If _rabattstufe > 0 Then
			_satzartergaenzung = "R" & ConversionHelper.ToString(_rabattstufe)
		ElseIf _rabattstufe < 0 Then 
			_satzartergaenzung = "Z"
		Else
			_satzartergaenzung = String.Empty
		End If
		
		' Each pass handles one layout row, and i counts from 1 to the row count taken above.
		' _khkwert is reset to DBNull so that a row whose lookup finds nothing falls to the blank
		' or zero fill below. Without this reset, it would repeat the previous field's value.
		Do Until i > recznr
			_testreport = String.Empty
			_khkwert = DBNull.Value
			
			' A Konvertierung below 100 (NULL counts as 0) reads the value from
			' ELBELORTabelle/khkfeldname. A Konvertierung of 100 or more computes it in the Else
			' branch.
			If CInt(ConversionHelper.ReplaceNullByArgument(_mRsZeile("Konvertierung"), 0)) < 100 Then
				' A row with no source table gets no value in this branch, so only its Typ default
				' fill applies.
				If Not Info.IsNullOrEmpty(_mRsZeile("ELBELORTabelle")) Then
					' ABAWERT rows take one of the caller-filled _WertN fields named by
					' khkfeldname, with string values trimmed of white space and ASCII nulls. No
					' Case below matches ABAWERT, so the value set here survives. An unknown name
					' leaves DBNull.
					If UCase(ConversionHelper.ToString(_mRsZeile("ELBELORTabelle"))) = "ABAWERT" Then
						
						Dim sqlSpalteWert As String = UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))
						Select Case sqlSpalteWert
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
								_khkwert = ConversionHelper.ToString(_Wert1String).TrimWhiteSpaceAndAsciiNull()
							Case UCase("Wert2String")
								_khkwert = ConversionHelper.ToString(_Wert2String).TrimWhiteSpaceAndAsciiNull()
							Case UCase("Wert3String")
								_khkwert = ConversionHelper.ToString(_Wert3String).TrimWhiteSpaceAndAsciiNull()
							Case UCase("Wert4String")
								_khkwert = ConversionHelper.ToString(_Wert4String).TrimWhiteSpaceAndAsciiNull()
							Case UCase("Wert5String")
								_khkwert = ConversionHelper.ToString(_Wert5String).TrimWhiteSpaceAndAsciiNull()
							Case UCase("Wert6String")
								_khkwert = ConversionHelper.ToString(_Wert6String).TrimWhiteSpaceAndAsciiNull()
							Case UCase("Wert7String")
								_khkwert = ConversionHelper.ToString(_Wert7String).TrimWhiteSpaceAndAsciiNull()
							Case UCase("Wert8String")
								_khkwert = ConversionHelper.ToString(_Wert8String).TrimWhiteSpaceAndAsciiNull()
							Case UCase("Wert9String")
								_khkwert = ConversionHelper.ToString(_Wert9String).TrimWhiteSpaceAndAsciiNull()
							Case UCase("Wert10String")
								_khkwert = ConversionHelper.ToString(_Wert10String).TrimWhiteSpaceAndAsciiNull()
						End Select
						
					End If
					
					' Dispatches on the upper-cased source table. All comparisons below are made
					' on upper-cased names, so the layout's spelling of table and field names does
					' not matter.
					Select Case UCase(ConversionHelper.ToString(_mRsZeile("ELBELORTabelle")))
						Case UCase("KHKVKBelege"), UCase("KHKEKBelege")
							
							Dim sqlSpalte As String = UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))
							
							' Header fields are mapped by name onto properties of the Beleg
							' object. A name without a mapping falls through to the final Else,
							' which handles user fields and reads the column directly.
							If sqlSpalte = UCase("Belegnummer") Then
								_khkwert = beleg.Belegnummer
							ElseIf sqlSpalte = UCase("BelegnummerFormatiert") Then
								_khkwert = beleg.BelegnummerFormatiert
							ElseIf sqlSpalte = UCase("Belegdatum") Then
								_khkwert = beleg.Belegdatum
							ElseIf sqlSpalte = UCase("ReferenzBelID") Then
								_khkwert = beleg.HandleReferenzbeleg
								' An empty reference document handle is replaced by the document's
								' own handle only when the upper-cased _mProtokollkopf1 contains
								' the marker text tested here.
								If Info.IsNullOrEmpty(_khkwert) And InStr(1, UCase(Trim(_mProtokollkopf1)), "ARAL") > 0 Then
									_khkwert = beleg.Handle
								End If
							ElseIf sqlSpalte = UCase("WKz") Then
								_khkwert = beleg.Wkz
							ElseIf sqlSpalte = UCase("A0Anrede") Then
								_khkwert = beleg.A0Anrede
							ElseIf sqlSpalte = UCase("A0Name1") Then
								_khkwert = beleg.A0Name1
							ElseIf sqlSpalte = UCase("A0Name2") Then
								' Every Name2-style field, here and in the address and position
								' branches, gets _mNameRest1 put in front of it. That class field
								' is set outside this method.
								_khkwert = _mNameRest1 & beleg.A0Name2
							ElseIf sqlSpalte = UCase("A0Strasse") Then
								_khkwert = beleg.A0Strasse
							ElseIf sqlSpalte = UCase("A0Ort") Then
								_khkwert = beleg.A0Ort
							ElseIf sqlSpalte = UCase("A0Plz") Then
								_khkwert = beleg.A0Postleitzahl
							ElseIf sqlSpalte = UCase("A0Land") Then
								_khkwert = beleg.A0Land
							ElseIf sqlSpalte = UCase("A0Zusatz") Then
								_khkwert = beleg.A0Zusatz
							ElseIf sqlSpalte = UCase("Sprache") Then
								_khkwert = AdresseAusNummer(beleg.VKA0AdressNummer, 14)
							ElseIf sqlSpalte = UCase("A0Referenz") Then
								_khkwert = AdresseAusKonto(beleg.A0Konto, 15)
							ElseIf sqlSpalte = UCase("A1Adresse") Then
								_khkwert = ConversionHelper.ToInt32(beleg.A1AdressNummer)
							ElseIf sqlSpalte = UCase("A1Anrede") Then
								_khkwert = ConversionHelper.ToString(beleg.A1Anrede)
							ElseIf sqlSpalte = UCase("A1Name1") Then
								_khkwert = ConversionHelper.ToString(beleg.A1Name1)
							ElseIf sqlSpalte = UCase("A1Name2") Then
								_khkwert = _mNameRest1 & ConversionHelper.ToString(beleg.A1Name2)
							ElseIf sqlSpalte = UCase("A1Zusatz") Then
								_khkwert = ConversionHelper.ToString(beleg.A1Zusatz)
							ElseIf sqlSpalte = UCase("A1Strasse") Then
								_khkwert = ConversionHelper.ToString(beleg.A1Strasse)
							ElseIf sqlSpalte = UCase("A1Ort") Then
								_khkwert = ConversionHelper.ToString(beleg.A1Ort)
							ElseIf sqlSpalte = UCase("A1Plz") Then
								_khkwert = ConversionHelper.ToString(beleg.A1Postleitzahl)
							ElseIf sqlSpalte = UCase("A1Land") Then
								_khkwert = ConversionHelper.ToString(beleg.A1Land)
							ElseIf sqlSpalte = UCase("Referenznummer") Then
								_khkwert = beleg.Referenznummer
							ElseIf sqlSpalte = UCase("Referenzzeichen") Then
								_khkwert = beleg.Referenzzeichen
							ElseIf sqlSpalte = UCase("Rechnungsadresse1") Then
								' Purchase orders (OR) take billing address lines from the
								' purchase billing address number. All other types take them from
								' the sales invoice recipient account. The number passed is the
								' address line index, from 1 to 11.
								If EDIBelegart = "OR" Then
									_khkwert = AdresseAusNummer(beleg.EKRechnungsAdressNummer, 1)
								Else
									_khkwert = AdresseAusKonto(beleg.VKRechnungsempfaenger, 1)
								End If
							ElseIf sqlSpalte = UCase("Rechnungsadresse2") Then
								If EDIBelegart = "OR" Then
									_khkwert = _mNameRest1 & AdresseAusNummer(beleg.EKRechnungsAdressNummer, 2)
								Else
									_khkwert = _mNameRest1 & AdresseAusKonto(beleg.VKRechnungsempfaenger, 2)
								End If
							ElseIf sqlSpalte = UCase("Rechnungsadresse3") Then
								If EDIBelegart = "OR" Then
									_khkwert = AdresseAusNummer(beleg.EKRechnungsAdressNummer, 3)
								Else
									_khkwert = AdresseAusKonto(beleg.VKRechnungsempfaenger, 3)
								End If
							ElseIf sqlSpalte = UCase("Rechnungsadresse4") Then
								If EDIBelegart = "OR" Then
									_khkwert = AdresseAusNummer(beleg.EKRechnungsAdressNummer, 4)
								Else
									_khkwert = AdresseAusKonto(beleg.VKRechnungsempfaenger, 4)
								End If
							ElseIf sqlSpalte = UCase("Rechnungsadresse5") Then
								If EDIBelegart = "OR" Then
									_khkwert = AdresseAusNummer(beleg.EKRechnungsAdressNummer, 5)
								Else
									_khkwert = AdresseAusKonto(beleg.VKRechnungsempfaenger, 5)
								End If
							ElseIf sqlSpalte = UCase("Rechnungsadresse6") Then
								If EDIBelegart = "OR" Then
									_khkwert = AdresseAusNummer(beleg.EKRechnungsAdressNummer, 6)
								Else
									_khkwert = AdresseAusKonto(beleg.VKRechnungsempfaenger, 6)
								End If
							ElseIf sqlSpalte = UCase("Rechnungsadresse7") Then
								If EDIBelegart = "OR" Then
									_khkwert = AdresseAusNummer(beleg.EKRechnungsAdressNummer, 7)
								Else
									_khkwert = AdresseAusKonto(beleg.VKRechnungsempfaenger, 7)
								End If
							ElseIf sqlSpalte = UCase("Rechnungsadresse8") Then
								If EDIBelegart = "OR" Then
									_khkwert = AdresseAusNummer(beleg.EKRechnungsAdressNummer, 8)
								Else
									_khkwert = AdresseAusKonto(beleg.VKRechnungsempfaenger, 8)
								End If
							ElseIf sqlSpalte = UCase("Rechnungsadresse9") Then
								If EDIBelegart = "OR" Then
									_khkwert = AdresseAusNummer(beleg.EKRechnungsAdressNummer, 9)
								Else
									_khkwert = AdresseAusKonto(beleg.VKRechnungsempfaenger, 9)
								End If
							ElseIf sqlSpalte = UCase("Rechnungsadresse10") Then
								If EDIBelegart = "OR" Then
									_khkwert = AdresseAusNummer(beleg.EKRechnungsAdressNummer, 10)
								Else
									_khkwert = AdresseAusKonto(beleg.VKRechnungsempfaenger, 10)
								End If
							ElseIf sqlSpalte = UCase("Rechnungsadresse11") Then
								If EDIBelegart = "OR" Then
									_khkwert = AdresseAusNummer(beleg.EKRechnungsAdressNummer, 11)
								Else
									_khkwert = AdresseAusKonto(beleg.VKRechnungsempfaenger, 11)
								End If
							ElseIf sqlSpalte = UCase("Rabattbasis") Then
								' The invoice discount fields pick set 1, 2 or 3 by _rabattstufe.
								' Any other level, including negative ones and zero, leaves the
								' value DBNull.
								If _rabattstufe = 1 Then _khkwert = beleg.Rabattbasis1
								If _rabattstufe = 2 Then _khkwert = beleg.Rabattbasis2
								If _rabattstufe = 3 Then _khkwert = beleg.Rabattbasis3
							ElseIf sqlSpalte = UCase("Rabattbetrag") Then
								If _rabattstufe = 1 Then _khkwert = beleg.Rabattbetrag1
								If _rabattstufe = 2 Then _khkwert = beleg.Rabattbetrag2
								If _rabattstufe = 3 Then _khkwert = beleg.Rabattbetrag3
							ElseIf sqlSpalte = UCase("Rabatt") Then
								If _rabattstufe = 1 Then _khkwert = beleg.Rabatt1
								If _rabattstufe = 2 Then _khkwert = beleg.Rabatt2
								If _rabattstufe = 3 Then _khkwert = beleg.Rabatt3
							ElseIf sqlSpalte = UCase("RabText") Then
								If _rabattstufe = 1 Then _khkwert = beleg.Rabatttext1
								If _rabattstufe = 2 Then _khkwert = beleg.Rabatttext2
								If _rabattstufe = 3 Then _khkwert = beleg.Rabatttext3
							ElseIf sqlSpalte = UCase("Bruttobetrag") Then
								_khkwert = beleg.Bruttobetrag
							ElseIf sqlSpalte = UCase("Nettobetrag") Then
								_khkwert = beleg.Nettobetrag
							ElseIf sqlSpalte = UCase("Steuerbetrag") Then
								_khkwert = beleg.Steuerbetrag
							ElseIf sqlSpalte = UCase("A0Empfaenger") Then
								_khkwert = beleg.A0Konto
							ElseIf sqlSpalte = UCase("Belegkennzeichen") Then
								_khkwert = beleg.Kennzeichen
							ElseIf sqlSpalte = UCase("Fixtermin") Then 
								_khkwert = GetLiefertermin(beleg, Nothing, True)
							ElseIf sqlSpalte = UCase("FixterminWoche") Then 
								_khkwert = GetLieferwoche(beleg, Nothing, True)
							ElseIf sqlSpalte = UCase("Liefertermin") Then 
								_khkwert = GetLiefertermin(beleg, Nothing, False)
							ElseIf sqlSpalte = UCase("Lieferwoche") Then 
								_khkwert = GetLieferwoche(beleg, Nothing, False)
							ElseIf sqlSpalte = UCase("Zwischensumme") Then
								_khkwert = beleg.Zwischensumme
							ElseIf sqlSpalte = UCase("BelID") Then
								_khkwert = beleg.Handle
							ElseIf sqlSpalte = UCase("Rechnungsempfaenger") Then
								_khkwert = beleg.VKRechnungsempfaenger
							ElseIf sqlSpalte = UCase("Versand") Then
								_khkwert = beleg.Versand
							ElseIf sqlSpalte = UCase("Lieferbedingung") Then
								_khkwert = beleg.Lieferbedingung
							ElseIf sqlSpalte = UCase("Tour") Then
								_khkwert = beleg.VKTour
							ElseIf sqlSpalte = UCase("Kopftext") Then
								' Clearing the four rest fields means that rows Kopftext1 to
								' Kopftext4, which simply read those fields, are empty unless
								' something fills them after this row and before they are reached
								' in FeldID order. The header text itself gets "|" turned into
								' line breaks, followed by a second character replacement.
								_mLangtextRest1 = String.Empty
								_mLangtextRest2 = String.Empty
								_mLangtextRest3 = String.Empty
								_mLangtextRest4 = String.Empty
								_khkwert = StringExtensions.CustomReplace(StringExtensions.CustomReplace(beleg.Kopftext, "|", vbNewLine), " ", vbLf)
							ElseIf sqlSpalte = UCase("Kopftext1") Then
								_khkwert = _mLangtextRest1
							ElseIf sqlSpalte = UCase("Kopftext2") Then
								_khkwert = _mLangtextRest2
							ElseIf sqlSpalte = UCase("Kopftext3") Then
								_khkwert = _mLangtextRest3
							ElseIf sqlSpalte = UCase("Kopftext4") Then
								_khkwert = _mLangtextRest4
							ElseIf sqlSpalte = UCase("FussText") Then
								_mLangtextRest1 = String.Empty
								_mLangtextRest2 = String.Empty
								_mLangtextRest3 = String.Empty
								_mLangtextRest4 = String.Empty
								' Works like Kopftext: it clears the same four rest fields that
								' FussText1 to FussText4 read back.
								_khkwert = StringExtensions.CustomReplace(StringExtensions.CustomReplace(beleg.Fusstext, "|", vbNewLine), " ", vbLf)
							ElseIf sqlSpalte = UCase("FussText1") Then
								_khkwert = _mLangtextRest1
							ElseIf sqlSpalte = UCase("FussText2") Then
								_khkwert = _mLangtextRest2
							ElseIf sqlSpalte = UCase("FussText3") Then
								_khkwert = _mLangtextRest3
							ElseIf sqlSpalte = UCase("FussText4") Then
								_khkwert = _mLangtextRest4
							ElseIf sqlSpalte = UCase("LVorID") Then
								_khkwert = ConversionHelper.ToInt32(beleg.VorgangsHandle)
							ElseIf sqlSpalte = UCase("Gewicht") Then
								_khkwert = beleg.VKGewicht
							ElseIf sqlSpalte = UCase("EUUSTID") Then
								_khkwert = beleg.EUUmsatzsteuerId
							ElseIf sqlSpalte = UCase("A2Anrede") Then
								_khkwert = beleg.A2Anrede
							ElseIf sqlSpalte = UCase("A2Land") Then
								_khkwert = beleg.A2Land
							ElseIf sqlSpalte = UCase("A2Name1") Then
								_khkwert = beleg.A2Name1
							ElseIf sqlSpalte = UCase("A2Name2") Then
								_khkwert = beleg.A2Name2
							ElseIf sqlSpalte = UCase("A2Ort") Then
								_khkwert = beleg.A2Ort
							ElseIf sqlSpalte = UCase("A2Postleitzahl") Then
								_khkwert = beleg.A2Postleitzahl
							ElseIf sqlSpalte = UCase("A2Strasse") Then
								_khkwert = beleg.A2Strasse
							ElseIf sqlSpalte = UCase("A2Zusatz") Then
								_khkwert = beleg.A2Zusatz
							ElseIf sqlSpalte = UCase("A3Anrede") Then
								_khkwert = beleg.A3Anrede
							ElseIf sqlSpalte = UCase("A3Land") Then
								_khkwert = beleg.A3Land
							ElseIf sqlSpalte = UCase("A3Name1") Then
								_khkwert = beleg.A3Name1
							ElseIf sqlSpalte = UCase("A3Name2") Then
								_khkwert = beleg.A3Name2
							ElseIf sqlSpalte = UCase("A3Ort") Then
								_khkwert = beleg.A3Ort
							ElseIf sqlSpalte = UCase("A3Postleitzahl") Then
								_khkwert = beleg.A3Postleitzahl
							ElseIf sqlSpalte = UCase("A3Strasse") Then
								_khkwert = beleg.A3Strasse
							ElseIf sqlSpalte = UCase("A3Zusatz") Then
								_khkwert = beleg.A3Zusatz
							ElseIf sqlSpalte = UCase("A4Anrede") Then
								_khkwert = beleg.A4Anrede
							ElseIf sqlSpalte = UCase("A4Land") Then
								_khkwert = beleg.A4Land
							ElseIf sqlSpalte = UCase("A4Name1") Then
								_khkwert = beleg.A4Name1
							ElseIf sqlSpalte = UCase("A4Name2") Then
								_khkwert = beleg.A4Name2
							ElseIf sqlSpalte = UCase("A4Ort") Then
								_khkwert = beleg.A4Ort
							ElseIf sqlSpalte = UCase("A4Postleitzahl") Then
								_khkwert = beleg.A4Postleitzahl
							ElseIf sqlSpalte = UCase("A4Strasse") Then
								_khkwert = beleg.A4Strasse
							ElseIf sqlSpalte = UCase("A4Zusatz") Then
								_khkwert = beleg.A4Zusatz
							ElseIf sqlSpalte = UCase("Aenderungsdatum") Then
								_khkwert = beleg.Aenderungsdatum
							ElseIf sqlSpalte = UCase("AenderungsNummer") Then
								_khkwert = beleg.AenderungsNummer
							ElseIf sqlSpalte = UCase("Auswertungskennzeichen") Then
								_khkwert = beleg.Auswertungskennzeichen
							ElseIf sqlSpalte = UCase("BelegnummerFormatiert") Then
								_khkwert = beleg.BelegnummerFormatiert
							ElseIf sqlSpalte = UCase("FusstextRtf") Then
								_khkwert = beleg.FusstextRtf
							ElseIf sqlSpalte = UCase("Hauptvorgang") Then
								_khkwert = beleg.Hauptvorgang
							ElseIf sqlSpalte = UCase("InventurJahr") Then
								_khkwert = beleg.InventurJahr
							ElseIf sqlSpalte = UCase("Journal") Then
								_khkwert = beleg.Journal
							ElseIf sqlSpalte = UCase("KopftextRtf") Then
								_khkwert = beleg.KopftextRtf
							ElseIf sqlSpalte = UCase("VKA0AdressNummer") Then
								_khkwert = beleg.VKA0AdressNummer
							ElseIf sqlSpalte = UCase("VKAbladestelle") Then
								_khkwert = beleg.VKAbladestelle
							Else
								'Belegausgaben, sofern kein Wert, freilassen
								
								Dim ProgrammteilBezeichnung As String
								' Input type 4100 marks a purchase document, so user fields are
								' looked up under class EKBeleg. Every other input type uses
								' VKBeleg.
								If beleg.Erfassungsart = 4100 Then
									ProgrammteilBezeichnung = "EKBeleg"
								Else
									ProgrammteilBezeichnung = "VKBeleg"
								End If
								
								' A field counts as a user field when its upper-cased name
								' contains "USER_" anywhere. Padding with spaces changes nothing
								' in the search.
								If InStr(1, UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")) & "     "), "USER_") <> 0 Then
									
									' Only fields registered in USysClassFields for that class are
									' read. The registered Type then picks the conversion: 8 to
									' DateTime, 5 to Double, 3 to Int16, 4 to Int32, and anything
									' else to the raw value with null replaced by an empty string.
									' An unregistered name leaves DBNull.
									If _
										Engine.Mandant.MainDevice.Lookup.RowExists("Field", "USysClassFields", 
										"Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString(ProgrammteilBezeichnung)) Then
										If ConversionHelper.ToInt16(Engine.Mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", "Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString(ProgrammteilBezeichnung))) = 8 Then
											_khkwert = ConversionHelper.ToDateTime(beleg.UserProperty(ConversionHelper.ToString(_mRsZeile("khkfeldname"))))
										ElseIf ConversionHelper.ToInt16(Engine.Mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", "Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString(ProgrammteilBezeichnung))) = 5 Then
											_khkwert = ConversionHelper.ToDouble(beleg.UserProperty(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))))
										ElseIf ConversionHelper.ToInt16(Engine.Mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", "Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString(ProgrammteilBezeichnung))) = 3 Then
											_khkwert = ConversionHelper.ToInt16(beleg.UserProperty(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))))
										ElseIf ConversionHelper.ToInt16(Engine.Mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", "Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString(ProgrammteilBezeichnung))) = 4 Then
											_khkwert = ConversionHelper.ToInt32(beleg.UserProperty(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))))
										Else
											_khkwert = ConversionHelper.ReplaceNullByArgument(beleg.UserProperty(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))), String.Empty)
										End If
										
									End If
									
								Else
									' A non-user field with no property mapping is read as a
									' column of the header table by document handle, through the
									' helper that matches the source table.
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
							End If
					
						Case UCase("KHKVKBelegeZKD")
							' Always uses the first payment condition of the document. The
							' discount and net days are taken as integers from the condition
							' expressions, parsed with argument 2.
							_zkd = beleg.ZKDs(0)
							_zkd_ausgeben = True
							
							Select Case UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))
								Case UCase("Inkassoart")
									_khkwert = _zkd.Inkassoart
								Case UCase("Skontoprozent1")
									If _zkd_ausgeben = True Then
										_khkwert = _zkd.SkontoProzent1
									End If
								Case UCase("Skontotage1")
									If _zkd_ausgeben = True Then
										_khkwert = ConversionHelper.ToInt32(Expression.Parse(_zkd.Skontobedingung1, 2))
									End If
								Case UCase("Nettotage1")
									If _zkd_ausgeben = True Then
										_khkwert = ConversionHelper.ToInt32(Expression.Parse(_zkd.Nettobedingung, 2))
									End If
								Case UCase("Faelligkeit")
									_khkwert = _zkd.Faelligkeit
							End Select
							
						Case UCase("KHKVKBelegeSteuern")
							Dim khkfeldnameGross As String = UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))
							' For the record named "100", a tax code is sent only when all tax
							' lines share it. For example, codes 1 and 1 give 1, while codes 1 and
							' 2 give DBNull, so the field is blank. Other records send the first
							' line's code.
							If khkfeldnameGross = UCase("Steuercode") Then 
								_steuer = beleg.Steuern(0)
								_khkwert = _steuer.Steuercode
								If Tabellenname = "100" Then
									For Each _steuer In beleg.Steuern
										If ConversionHelper.ToInt32(_khkwert) <> _steuer.Steuercode Then
											_khkwert = DBNull.Value
											Exit For
										End If
									Next
								End If
							ElseIf khkfeldnameGross = UCase("Steuercode1") Then
								If beleg.Steuern.Count >= 1 Then
									_steuer = beleg.Steuern(0)
									_khkwert = _steuer.Steuercode
								End If
							ElseIf khkfeldnameGross = UCase("Steuerbetrag1") Then
								If beleg.Steuern.Count >= 1 Then
									_steuer = beleg.Steuern(0)
									_khkwert = _steuer.Steuerbetrag
								End If
							ElseIf khkfeldnameGross = UCase("Steuerbasis1") Then
								If beleg.Steuern.Count >= 1 Then
									_steuer = beleg.Steuern(0)
									_khkwert = _steuer.Basisbetrag
								End If
								
							ElseIf khkfeldnameGross = UCase("Steuercode2") Then
								If beleg.Steuern.Count >= 2 Then
									_steuer = beleg.Steuern(1)
									_khkwert = _steuer.Steuercode
								End If
							ElseIf khkfeldnameGross = UCase("Steuerbetrag2") Then
								If beleg.Steuern.Count >= 2 Then
									_steuer = beleg.Steuern(1)
									_khkwert = _steuer.Steuerbetrag
								End If
							ElseIf khkfeldnameGross = UCase("Steuerbasis2") Then
								If beleg.Steuern.Count >= 2 Then
									_steuer = beleg.Steuern(1)
									_khkwert = _steuer.Basisbetrag
								End If
								
							ElseIf khkfeldnameGross = UCase("Steuercode3") Then
								If beleg.Steuern.Count >= 3 Then
									_steuer = beleg.Steuern(2)
									_khkwert = _steuer.Steuercode
								End If
							ElseIf khkfeldnameGross = UCase("Steuerbetrag3") Then
								If beleg.Steuern.Count >= 3 Then
									_steuer = beleg.Steuern(2)
									_khkwert = _steuer.Steuerbetrag
								End If
							ElseIf khkfeldnameGross = UCase("Steuerbasis3") Then
								If beleg.Steuern.Count >= 3 Then
									_steuer = beleg.Steuern(2)
									_khkwert = _steuer.Basisbetrag
								End If
								
							End If
							
							
						Case UCase("KHKVKBelegePositionen"), UCase("KHKEKBelegePositionen")
							' The position is chosen by the class field aktuellePos, which the
							' caller advances. _pos stays set after this row and is used by later
							' rows and by the computed codes 300, 301, 350 and 503.
							_pos = beleg.Positionen(aktuellePos)
							
							Dim khkfeldnameGross As String = UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))
							
							If khkfeldnameGross = UCase("Bezeichnung1") Then
								_khkwert = _pos.Bezeichnung1
							ElseIf khkfeldnameGross = UCase("Bezeichnung2") Then
								_khkwert = _mNameRest1 & _pos.Bezeichnung2
							ElseIf khkfeldnameGross = UCase("Artikelnummer") Then
								_khkwert = _pos.Artikelnummer
							ElseIf khkfeldnameGross = UCase("KDArtikelnummer") Then
								' Finds the customer's article number in the dimension text: it is
								' the text after "Ihre Artikelnummer" up to the next line break,
								' or to the end. For example, with "Ihre Artikelnummer 4711"
								' followed by a line break, the marker is at 1 and copying starts
								' at 19. The line break is at 24, so 5 characters, " 4711", are
								' copied and trimmed to "4711".
								If Not Info.IsNullOrEmpty(_pos.Dimensionstext) Then
									Dim suche As Short = InStr(1, ConversionHelper.ToString(_pos.Dimensionstext), "Ihre Artikelnummer")
									If suche > 0 Then
										Dim suchende As Short = InStr(suche + Len(ConversionHelper.ToString("Ihre Artikelnummer")) + 1, ConversionHelper.ToString(_pos.Dimensionstext), vbNewLine)
										If suchende > 0 Then
											_khkwert = Mid(_pos.Dimensionstext, suche + Len("Ihre Artikelnummer"), suchende - (suche + Len("Ihre Artikelnummer"))).TrimWhiteSpaceAndAsciiNull()
										Else
											_khkwert = Mid(_pos.Dimensionstext, suche + Len("Ihre Artikelnummer"), Len(_pos.Dimensionstext) - (suche + Len("Ihre Artikelnummer")) + 1).TrimWhiteSpaceAndAsciiNull()
										End If
									End If
								End If
								
							ElseIf khkfeldnameGross = UCase("Mengeneinheit") Then
								_khkwert = _pos.Mengeneinheit
							ElseIf khkfeldnameGross = UCase("Mengenart") Then
								_khkwert = _pos.Mengenart
							ElseIf khkfeldnameGross = UCase("Menge") Then
								_khkwert = _pos.Menge
							ElseIf khkfeldnameGross = UCase("mengeCU") Then
								' The conversion factor is read from USER_CUinVKME. The position
								' user field is tried first, then the article master field of the
								' same name. The factor is multiplied by the quantity, so a
								' quantity of 10 with a factor of 6 gives 60. If neither field is
								' registered, the value stays DBNull.
								_mUSER_FeldnameInTabelle = "USER_CUinVKME"
								If Not Info.IsNullOrEmpty(_mUSER_FeldnameInTabelle) Then
									If Engine.Mandant.MainDevice.Lookup.RowExists(
				"Field", "USysClassFields",
				"Field = " & SqlStrings.ToSqlString(_mUSER_FeldnameInTabelle) & " and " & "Class = " & SqlStrings.ToSqlString("VKBelegPosition")) Then
										_khkwert = ConversionHelper.ToDouble(_pos.UserProperty(_mUSER_FeldnameInTabelle))
									ElseIf Engine.Mandant.MainDevice.Lookup.RowExists(
				"Field", "USysClassFields",
				"Field = " & SqlStrings.ToSqlString(_mUSER_FeldnameInTabelle) & " and " & "Class = " & SqlStrings.ToSqlString("Artikel")) Then
										_khkwert = dWertUserFeldArtikelstamm(_pos.Artikelnummer, _mUSER_FeldnameInTabelle)
									End If
								End If
								If Not Info.IsNullOrEmpty(_khkwert) Then
									_khkwert = _pos.Menge * ConversionHelper.ToDecimal(_khkwert)
								End If
							ElseIf khkfeldnameGross = UCase("EinzelpreisbruttoCU") Then
								' Only for documents whose Besteuerung is nonzero: the unit price
								' is divided by the same factor. For example, a price of 12 with a
								' factor of 6 gives 2.
								If beleg.Besteuerung <> 0 Then
									_mUSER_FeldnameInTabelle = "USER_CUinVKME"
									If Not Info.IsNullOrEmpty(_mUSER_FeldnameInTabelle) Then
										If Engine.Mandant.MainDevice.Lookup.RowExists(
				"Field", "USysClassFields",
				"Field = " & SqlStrings.ToSqlString(_mUSER_FeldnameInTabelle) & " and " & "Class = " & SqlStrings.ToSqlString("VKBelegPosition")) Then
											_khkwert = ConversionHelper.ToDouble(_pos.UserProperty(_mUSER_FeldnameInTabelle))
										ElseIf Engine.Mandant.MainDevice.Lookup.RowExists(
				"Field", "USysClassFields",
				"Field = " & SqlStrings.ToSqlString(_mUSER_FeldnameInTabelle) & " and " & "Class = " & SqlStrings.ToSqlString("Artikel")) Then
											_khkwert = dWertUserFeldArtikelstamm(_pos.Artikelnummer, _mUSER_FeldnameInTabelle)
										End If
									End If
									If Not Info.IsNullOrEmpty(_khkwert) Then
										_khkwert = _pos.Einzelpreis / ConversionHelper.ToDecimal(_khkwert)
									End If
								End If 
							ElseIf khkfeldnameGross = UCase("EinzelpreisnettoCU") Then
								' Not is applied to Besteuerung before the comparison with zero.
								' With Besteuerung 0, this net branch runs and the gross branch
								' above does not.
								If (Not beleg.Besteuerung) <> 0 Then
									_mUSER_FeldnameInTabelle = "USER_CUinVKME"
									If Not Info.IsNullOrEmpty(_mUSER_FeldnameInTabelle) Then
										If Engine.Mandant.MainDevice.Lookup.RowExists(
				"Field", "USysClassFields",
				"Field = " & SqlStrings.ToSqlString(_mUSER_FeldnameInTabelle) & " and " & "Class = " & SqlStrings.ToSqlString("VKBelegPosition")) Then
											_khkwert = ConversionHelper.ToDouble(_pos.UserProperty(_mUSER_FeldnameInTabelle))
										ElseIf Engine.Mandant.MainDevice.Lookup.RowExists(
				"Field", "USysClassFields",
				"Field = " & SqlStrings.ToSqlString(_mUSER_FeldnameInTabelle) & " and " & "Class = " & SqlStrings.ToSqlString("Artikel")) Then
											_khkwert = dWertUserFeldArtikelstamm(_pos.Artikelnummer, _mUSER_FeldnameInTabelle)
										End If
									End If
									If Not Info.IsNullOrEmpty(_khkwert) Then
										_khkwert = _pos.Einzelpreis / ConversionHelper.ToDecimal(_khkwert)
									End If
								End If 
							ElseIf khkfeldnameGross = UCase("Einzelpreisbrutto") Then
								If beleg.Besteuerung <> 0 Then
									_khkwert = _pos.Einzelpreis
								End If
							ElseIf khkfeldnameGross = UCase("Einzelpreisnetto") Then
								If (Not beleg.Besteuerung) <> 0 Then
									_khkwert = _pos.Einzelpreis
								End If
							ElseIf khkfeldnameGross = UCase("Einzelpreis") Then
								
								_khkwert = _pos.Einzelpreis
							ElseIf khkfeldnameGross = UCase("Gesamtpreis") Then
								_khkwert = _pos.Gesamtpreis
							ElseIf khkfeldnameGross = UCase("Steuercode") Then
								_khkwert = _pos.Steuercode
							ElseIf khkfeldnameGross = UCase("Rabatt") Then
								_khkwert = _pos.Rabatt
							ElseIf khkfeldnameGross = UCase("Rabattbetrag") Then
								_khkwert = _pos.RabattBetrag
							ElseIf khkfeldnameGross = UCase("Preiseinheit") Then
								_khkwert = _pos.Preiseinheit
							ElseIf khkfeldnameGross = UCase("index") Then
								_khkwert = _pos.Reihenfolge
							ElseIf khkfeldnameGross = UCase("PosNr") Or khkfeldnameGross = UCase("Position") Then
								_khkwert = _pos.Positionsnummer
							ElseIf khkfeldnameGross = UCase("Dimensionstext") Then
								' Dimension text and long text clear the four rest fields, as the
								' header text does. The numbered variants then read whatever those
								' fields hold when their rows are reached.
								_mLangtextRest1 = String.Empty
								_mLangtextRest2 = String.Empty
								_mLangtextRest3 = String.Empty
								_mLangtextRest4 = String.Empty
								_khkwert = _pos.Dimensionstext
							ElseIf khkfeldnameGross = UCase("Dimensionstext1") Then
								_khkwert = _mLangtextRest1
							ElseIf khkfeldnameGross = UCase("Dimensionstext2") Then
								_khkwert = _mLangtextRest2
							ElseIf khkfeldnameGross = UCase("Dimensionstext3") Then
								_khkwert = _mLangtextRest3
							ElseIf khkfeldnameGross = UCase("Dimensionstext4") Then
								_khkwert = _mLangtextRest4
							ElseIf khkfeldnameGross = UCase("Langtext") Then
								_mLangtextRest1 = String.Empty
								_mLangtextRest2 = String.Empty
								_mLangtextRest3 = String.Empty
								_mLangtextRest4 = String.Empty
								_khkwert = _pos.Langtext
							ElseIf khkfeldnameGross = UCase("Langtext1") Then
								_khkwert = _mLangtextRest1
							ElseIf khkfeldnameGross = UCase("Langtext2") Then
								_khkwert = _mLangtextRest2
							ElseIf khkfeldnameGross = UCase("Langtext3") Then
								_khkwert = _mLangtextRest3
							ElseIf khkfeldnameGross = UCase("Langtext4") Then
								_khkwert = _mLangtextRest4
							ElseIf khkfeldnameGross = UCase("USER_EDIEANEinzel") Then
								' Reads the position user field whose name is held in
								' _mNameUserEDIEANEinzel, not the name given in the layout row. It
								' is read only if that field is registered for VKBelegPosition.
								If Engine.Mandant.MainDevice.Lookup.RowExists("Field", "USysClassFields", "Field = " & SqlStrings.ToSqlString(_mNameUserEDIEANEinzel) & " and Class = " & SqlStrings.ToSqlString("VKBelegPosition")) Then
									_khkwert = ConversionHelper.ToString(_pos.UserProperty(_mNameUserEDIEANEinzel))
								End If
							ElseIf khkfeldnameGross = UCase("PosWarenwert") Then
								' The goods value is the total price less the discount amount, for
								' example 100 − 5 = 95.
								_khkwert = _pos.Gesamtpreis - _pos.RabattBetrag
							ElseIf khkfeldnameGross = UCase("Einzelgewicht") Then
								_khkwert = _pos.VKEinzelgewicht
							ElseIf khkfeldnameGross = UCase("Gesamtgewicht") Then
								_khkwert = _pos.VKGesamtgewicht
							ElseIf khkfeldnameGross = UCase("Fixtermin") Then 
								_khkwert = GetLiefertermin(_pos.Parent, _pos, True)
							ElseIf khkfeldnameGross = UCase("FixterminWoche") Then 
								_khkwert = GetLieferwoche(_pos.Parent, _pos, True)
							ElseIf khkfeldnameGross = UCase("Liefertermin") Then 
								_khkwert = GetLiefertermin(_pos.Parent, _pos, False)
							ElseIf khkfeldnameGross = UCase("Lieferwoche") Then 
								_khkwert = GetLieferwoche(_pos.Parent, _pos, False)						
							ElseIf khkfeldnameGross = UCase("PalettenID") Then
								' Pallet and SSCC values come from the shipping unit in
								' _globalVersandeinheit. The helpers are called with that unit,
								' the column name and the current position, and the s and d
								' helpers return text and numbers.
								_khkwert = _palIDGlobal
							ElseIf khkfeldnameGross = UCase("SSCCCODE") Then
								_khkwert = _globalVersandeinheit
							ElseIf khkfeldnameGross = UCase("PalArtikelnummer") Then
								_khkwert = sWertabaVKPalettenPos(_globalVersandeinheit, "Artikelnummer", _pos)
							ElseIf khkfeldnameGross = UCase("PalBruttogewicht") Then
								_khkwert = dWertabaVKPalettenPos(_globalVersandeinheit, "Bruttogewicht", _pos)
							ElseIf khkfeldnameGross = UCase("MengeHandelseinheiten") Then
								_khkwert = dWertabaVKPalettenPos(_globalVersandeinheit, "MengeHandelseinheiten", _pos)
							ElseIf khkfeldnameGross = UCase("MEHandelseinheit") Then
								_khkwert = sWertabaVKPalettenPos(_globalVersandeinheit, "MEHandelseinheit", _pos)
							ElseIf khkfeldnameGross = UCase("MengeVerbrauchereinheiten") Then
								_khkwert = dWertabaVKPalettenPos(_globalVersandeinheit, "MengeVerbrauchereinheiten", _pos)
							ElseIf khkfeldnameGross = UCase("MEVerbrauchereinheit") Then
								_khkwert = sWertabaVKPalettenPos(_globalVersandeinheit, "MEVerbrauchereinheit", _pos)
							ElseIf khkfeldnameGross = UCase("PalMenge") Then
								_khkwert = dWertabaVKPalettenPos(_globalVersandeinheit, "Menge", _pos)
							ElseIf khkfeldnameGross = UCase("PalME") Then
								_khkwert = sWertabaVKPalettenPos(_globalVersandeinheit, "Mengeneinheit", _pos)
							ElseIf khkfeldnameGross = UCase("EANHandelseinheit") Then
								_khkwert = sWertabaVKPalettenPos(_globalVersandeinheit, "EANHandelseinheit", _pos)
							ElseIf khkfeldnameGross = UCase("USER_PreisHandelseinheit1") Then
								_mUSER_FeldnameInTabelle = "USER_PreisHandelseinheit1"
								If Engine.Mandant.MainDevice.Lookup.RowExists(
			"Field", "USysClassFields",
			"Field = " & SqlStrings.ToSqlString(_mUSER_FeldnameInTabelle) & " and " & "Class = " & SqlStrings.ToSqlString("Artikel")) Then
									_khkwert = WertUserFeldArtikelstamm(_pos.Artikelnummer, _mUSER_FeldnameInTabelle)
								End If
							ElseIf khkfeldnameGross = UCase("HerstellungsdatumALT") Then
								' HerstellungsdatumALT reads the pallet record through a
								' position-aware helper. Herstellungsdatum reads it by shipping
								' unit alone.
								_khkwert = sWertabaVKPaletten(_globalVersandeinheit, "Herstellungsdatum", _pos)
							ElseIf khkfeldnameGross = UCase("Herstellungsdatum") Then
								_khkwert = sWertabaPaletten(_globalVersandeinheit, "Herstellungsdatum")
							ElseIf khkfeldnameGross = UCase("Einzelgewicht") Then
								_khkwert = _pos.VKEinzelgewicht
							ElseIf khkfeldnameGross = UCase("Gesamtgewicht") Then
								_khkwert = _pos.VKGesamtgewicht
							ElseIf khkfeldnameGross = UCase("Fixtermin") Then 
								_khkwert = GetLiefertermin(_pos.Parent, _pos, True)
							ElseIf khkfeldnameGross = UCase("FixterminWoche") Then 
								_khkwert = GetLieferwoche(_pos.Parent, _pos, True)
							ElseIf khkfeldnameGross = UCase("Liefertermin") Then 
								_khkwert = GetLiefertermin(_pos.Parent, _pos, False)
							ElseIf khkfeldnameGross = UCase("Lieferwoche") Then 
								_khkwert = GetLieferwoche(_pos.Parent, _pos, False)
							ElseIf khkfeldnameGross = UCase("USER_LanterexNeuerArtikel") Then
								If Engine.Mandant.MainDevice.Lookup.RowExists(
			"Field", "USysClassFields",
			"Field = " & SqlStrings.ToSqlString("USER_LanterexNeuerArtikel") & " and " & "Class = " & SqlStrings.ToSqlString("EKBelegPosition")) Then
									' Sends the first character of the left-trimmed, upper-cased
									' user field value. An empty value gives "N", so "  ja" gives
									' "J".
									_khkwert = Left(UCase(LTrim(ConversionHelper.ToString(_pos.UserProperty("USER_LanterexNeuerArtikel"))) & "N"), 1)
								End If
							ElseIf khkfeldnameGross = UCase("GesamtpreisInternBrutto") Then
								_khkwert = _pos.GesamtpreisInternBrutto
							ElseIf khkfeldnameGross = UCase("GesamtpreisInternEW") Then
								_khkwert = _pos.GesamtpreisInternEW
							ElseIf khkfeldnameGross = UCase("GesamtpreisIntern") Then
								_khkwert = _pos.GesamtpreisIntern
							ElseIf khkfeldnameGross = UCase("Artikelart") Then
								_khkwert = _pos.Artikelart
							ElseIf khkfeldnameGross = UCase("Artikelgruppe") Then
								_khkwert = _pos.Artikelgruppe
							ElseIf khkfeldnameGross = UCase("Artikeltyp") Then
								_khkwert = _pos.Artikeltyp
							ElseIf khkfeldnameGross = UCase("Gesamteigenmasse") Then
								_khkwert = _pos.Gesamteigenmasse
							ElseIf khkfeldnameGross = UCase("Hauptartikelgruppe") Then
								_khkwert = _pos.Hauptartikelgruppe
							ElseIf khkfeldnameGross = UCase("Kostentraeger") Then
								_khkwert = _pos.Kostentraeger
							ElseIf khkfeldnameGross = UCase("LangtextRtf") Then
								_khkwert = _pos.LangtextRtf
							ElseIf khkfeldnameGross = UCase("Steuerperiode") Then
								_khkwert = _pos.Steuerperiode
							ElseIf khkfeldnameGross = UCase("VKZubehoertext") Then
								_khkwert = _pos.VKZubehoertext
							ElseIf khkfeldnameGross = UCase("VKZubehoertextRtf") Then
								_khkwert = _pos.VKZubehoertextRtf
							ElseIf khkfeldnameGross = UCase("VKZubehoertextRtf") Then
								_khkwert = _pos.VKZubehoertextRtf
							Else
								' An unmapped position field is first tried through
								' mvntGetUserFeld. Only when that yields nothing does the code use
								' the USysClassFields type conversion for USER_ names, with class
								' VKBelegPosition, or read the column directly by position handle.
								_khkwert = mvntGetUserFeld(Engine.Mandant, _pos, ConversionHelper.ToString(_mRsZeile("khkfeldname")))
								If Info.IsNullOrEmpty(_khkwert) Then
									If InStr(1, UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")) & "     "), "USER_") <> 0 Then
										
										If _
											Engine.Mandant.MainDevice.Lookup.RowExists("Field", "USysClassFields", 
											"Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString("VKBelegPosition")) Then
											If ConversionHelper.ToInt16(Engine.Mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", 
											"Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString("VKBelegPosition"))) = 8 Then
												_khkwert = ConversionHelper.ToDateTime(_pos.UserProperty(ConversionHelper.ToString(_mRsZeile("khkfeldname"))))
											ElseIf ConversionHelper.ToInt16(Engine.Mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", 
											"Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString("VKBelegPosition"))) = 5 Then
												_khkwert = ConversionHelper.ToDouble(_pos.UserProperty(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))))
											ElseIf ConversionHelper.ToInt16(Engine.Mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", 
											"Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString("VKBelegPosition"))) = 3 Then
												_khkwert = ConversionHelper.ToInt16(_pos.UserProperty(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))))
											ElseIf ConversionHelper.ToInt16(Engine.Mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", 
											"Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString("VKBelegPosition"))) = 4 Then
												_khkwert = ConversionHelper.ToInt32(_pos.UserProperty(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))))
											Else
												_khkwert = ConversionHelper.ReplaceNullByArgument(_pos.UserProperty(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))), String.Empty)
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
							End If
							
							
						Case UCase("Stueckliste")
							_pos = beleg.Positionen(aktuellePos)
							' Component rows use the bill-of-materials entry aktuelleStk of the
							' current position. Both indexes come from the caller.
							_stck = _pos.Stueckliste(aktuelleStk)

							Dim khkfeldnameGross As String = UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))
							If khkfeldnameGross = UCase("Bezeichnung1") Then
								_khkwert = _stck.Bezeichnung1
							ElseIf khkfeldnameGross = UCase("Bezeichnung2") Then
								_khkwert = _mNameRest1 & _stck.Bezeichnung2
							ElseIf khkfeldnameGross = UCase("Artikelnummer") Then
								_khkwert = _stck.Artikelnummer
							ElseIf khkfeldnameGross = UCase("Mengeneinheit") Then
								_khkwert = _stck.MengeneinheitBasis
							ElseIf khkfeldnameGross = UCase("MengeneinheitMitPosMengenart") Then
								' Sends the component's base unit unless the position uses the
								' sales unit and the component's article has a non-blank sales
								' unit.
								Dim strMe As String = _stck.MengeneinheitBasis
								Select Case _pos.Mengenart
									Case ArtikelMengenart.BasisME
										strMe = _stck.MengeneinheitBasis
									Case ArtikelMengenart.Verkaufsmengeneinheit
										strMe = _stck.ArtikelItem(Engine.Mandant).Verkaufsmengeneinheit
										If String.IsNullOrWhiteSpace(strMe) Then strMe = _stck.MengeneinheitBasis
								End Select
								_khkwert = strMe
							ElseIf khkfeldnameGross = UCase("Mengenart") Then
								' Plain Mengenart is always sent as 0 for components.
								_khkwert = 0
							ElseIf khkfeldnameGross = UCase("MengenartMitPosMengenart") Then
								' The value −1 marks that no choice was made yet. Any case that
								' does not set a unit type, including a blank sales unit, ends as
								' BasisME before the value is converted to Int16.
								Dim ma As belnetor.Shared.FromSage.ArtikelMengenart = CType(-1, belnetor.Shared.FromSage.ArtikelMengenart)
								Select Case _pos.Mengenart
									Case ArtikelMengenart.BasisME
										ma = belnetor.Shared.FromSage.ArtikelMengenart.BasisME
									Case ArtikelMengenart.Verkaufsmengeneinheit
										If Not String.IsNullOrWhiteSpace(_stck.ArtikelItem(Engine.Mandant).Verkaufsmengeneinheit) Then ma = belnetor.Shared.FromSage.ArtikelMengenart.Verkaufsmengeneinheit
								End Select
								If ma = -1 Then ma = belnetor.Shared.FromSage.ArtikelMengenart.BasisME
								_khkwert = ConversionHelper.ToInt16(ma)
							ElseIf khkfeldnameGross = UCase("Menge") Then
								_khkwert = _stck.MengeFaktor
							ElseIf khkfeldnameGross = UCase("MengeMitPosMengenart") Then
								Dim menge As Decimal = _stck.MengeFaktor
								' The component factor is converted only when its base unit
								' differs from the position's unit, compared without regard to
								' case. The conversion uses the position's unit type. Otherwise
								' the factor is sent unchanged.
								If _stck.MengeneinheitBasis.ToLower <> _pos.Mengeneinheit.ToLower Then
									Dim calculator As New MengenCalculator(_stck.ArtikelItem(Engine.Mandant))
									If Not calculator Is Nothing Then
										menge = calculator.GetMenge(menge, CType(ConversionHelper.ToInt16(_pos.Mengenart), belnetor.Shared.FromSage.ArtikelMengenart), False)
									End If
								End If
								_khkwert = menge
							End If							
						
						Case UCase("KHKVKBelegeZuschlaege")
							' Surcharge rows are skipped when the document has none. Otherwise the
							' surcharge at aktuellerZuschlag, an index set by the caller, is used.
							If beleg.Zuschlaege.Count > 0 Then
								_zuschlag = beleg.Zuschlaege(aktuellerZuschlag)
								
								Dim khkfeldnameGross As String = UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))
								If khkfeldnameGross = UCase("Steuercode") Then
									_khkwert = _zuschlag.Steuercode
								ElseIf khkfeldnameGross = UCase("Zuschlag") Then
									_khkwert = _zuschlag.Zuschlagsbetrag
								ElseIf khkfeldnameGross = UCase("Zuschlagsart") Then
									_khkwert = _zuschlag.Zuschlagsart
								End If
							End If
						
						Case UCase("KHKVKBelegeStaffelrabatt")
							' Tiered discounts are indexed with the same aktuellerZuschlag counter
							' as surcharges.
							If beleg.Staffelrabatte.Count > 0 Then
								_Staffelrabatt = beleg.Staffelrabatte(aktuellerZuschlag)
								
								Dim khkfeldnameGross As String = UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))
								If khkfeldnameGross = UCase("Rabattbasis") Then
									_khkwert = _Staffelrabatt.Rabattbasis
								ElseIf khkfeldnameGross = UCase("Rabattwert") Then
									_khkwert = _Staffelrabatt.Rabattwert
								ElseIf khkfeldnameGross = UCase("RabattProzent") Then
									_khkwert = _Staffelrabatt.RabattProzent
								ElseIf khkfeldnameGross = UCase("StaffelWert") Then
									_khkwert = _Staffelrabatt.StaffelWert
								ElseIf khkfeldnameGross = UCase("Rabattart") Then
									_khkwert = _Staffelrabatt.Rabattart
								End If
							End If
						Case UCase("ELBELORChargen")
							_pos = beleg.Positionen(aktuellePos)
							
							Select Case ConversionHelper.ToString(_mRsZeile("khkfeldname")).ToUpper()
								Case "charge".ToUpper()
									' The batch number comes first from Wert2String. If that is
									' blank, it comes from the pallet position of the shipping
									' unit, and if that is empty too, from the position's batch
									' record.
									If Not String.IsNullOrWhiteSpace(Wert2String) Then
										_khkwert = Wert2String
									Else
										
										_khkwert = sWertabaVKPalettenPosChargen(_globalVersandeinheit, "Charge", _pos)
									End If
									
									If Info.IsNullOrEmpty(_khkwert) Then
										_khkwert = sWertKHKVKBelegePositionenChargen(_pos.Handle, "Charge")
									End If
								
								Case "USER_AuslieferterminVerkaufsstelle".ToUpper()
									' The delivery date fields resolve the batch number the same
									' way, then read the named field for that article and batch
									' through sWertELBELORChargen. This happens only when the
									' field is registered for class Charge, and otherwise the
									' value stays DBNull.
									If Engine.Mandant.MainDevice.Lookup.RowExists(
			"Field", "USysClassFields",
			"Field = " & SqlStrings.ToSqlString("USER_AuslieferterminVerkaufsstelle") & " and " & "Class = " & SqlStrings.ToSqlString("Charge")) Then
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
								Case "USER_AuslieferterminZentrallager".ToUpper()
									If Engine.Mandant.MainDevice.Lookup.RowExists(
			"Field", "USysClassFields",
			"Field = " & SqlStrings.ToSqlString("USER_AuslieferterminZentrallager") & " and " & "Class = " & SqlStrings.ToSqlString("Charge")) Then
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
								Case "Verfallsdatum".ToUpper()
									
									' The expiry date uses the same batch resolution and lookup,
									' with no registration check.
									If Not String.IsNullOrWhiteSpace(Wert2String) Then
										_khkwert = Wert2String
									Else
										_khkwert = sWertabaVKPalettenPosChargen(GlobalVersandeinheit, "Charge", _pos)
									End If
									If Info.IsNullOrEmpty(_khkwert) Then
										_khkwert = sWertKHKVKBelegePositionenChargen(_pos.Handle, "Charge")
									End If
									_khkwert = sWertELBELORChargen(_pos.Artikelnummer, ConversionHelper.ToString(_khkwert), "Verfallsdatum")
								Case Else
									
							End Select
						
						Case UCase("abaVKPaletten")
							' The pallet tables, the suffix-1 tables and the article tables read
							' the named column directly. The suffix-1 position tables use _pos as
							' left by an earlier row or call, because they do not reselect it.
							_Feldname = ConversionHelper.ToString(_mRsZeile("khkfeldname")).ToUpper
							If Not Info.IsNullOrEmpty(_Feldname) Then
								_pos = beleg.Positionen(aktuellePos)
								_khkwert = oWertabaVKPaletten(_globalVersandeinheit, _Feldname, _pos)
							End If
						Case UCase("abaVKPalettenpos")
							_Feldname = ConversionHelper.ToString(_mRsZeile("khkfeldname")).ToUpper
							If Not Info.IsNullOrEmpty(_Feldname) Then
								_pos = beleg.Positionen(aktuellePos)
								_khkwert = oWertabaVKPalettenPos(_globalVersandeinheit, _Feldname, _pos)
							End If
						Case UCase("KHKVKBelegePositionen1")
							_Feldname = ConversionHelper.ToString(_mRsZeile("khkfeldname")).ToUpper
							If Not Info.IsNullOrEmpty(_Feldname) Then
								_khkwert = oWertKHKVKBelegePositionen(_pos.Handle, _Feldname)
							End If
						Case UCase("KHKEKBelegePositionen1")
							_Feldname = ConversionHelper.ToString(_mRsZeile("khkfeldname")).ToUpper
							If Not Info.IsNullOrEmpty(_Feldname) Then
								_khkwert = oWertKHKEKBelegePositionen(_pos.Handle, _Feldname)
							End If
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
						Case UCase("ELBELORArtikel")
							_Feldname = ConversionHelper.ToString(_mRsZeile("khkfeldname")).ToUpper
							If Not Info.IsNullOrEmpty(_Feldname) Then
								_pos = beleg.Positionen(aktuellePos)
								' The two pharmacy number fields fall back to each other when the
								' first lookup returns Nothing. Both are called with True as the
								' third argument, while other article fields are called with
								' False.
								Select Case _Feldname
									Case "USER_Pharmazentralnummer".ToUpper()
										_khkwert = oWertELBELORArtikel(_pos.Artikelnummer, "USER_Pharmazentralnummer".ToUpper(), True)
										If _khkwert Is Nothing Then
											_khkwert = oWertELBELORArtikel(_pos.Artikelnummer, "USER_PZN".ToUpper(), True)
										End If
									Case "USER_PZN".ToUpper()
										_khkwert = oWertELBELORArtikel(_pos.Artikelnummer, "USER_PZN".ToUpper(), True)
										If _khkwert Is Nothing Then
											_khkwert = oWertELBELORArtikel(_pos.Artikelnummer, "USER_Pharmazentralnummer".ToUpper(), True)
										End If
									Case Else
										_khkwert = oWertELBELORArtikel(_pos.Artikelnummer, _Feldname, False)
								End Select
							End If
						Case UCase("ELBELORArtikelVarianten")
							_Feldname = ConversionHelper.ToString(_mRsZeile("khkfeldname")).ToUpper
							If Not Info.IsNullOrEmpty(_Feldname) Then
								_pos = beleg.Positionen(aktuellePos)
								_khkwert = oWertELBELORArtikelVarianten(_pos.Artikelnummer, _pos.AuspraegungsHandle, _Feldname)
							End If
					End Select
				End If
			Else
				' Codes of 100 and above ignore the source table and take their value from class
				' fields prepared by the caller, from fixed lookups, or from the computation
				' shown. A code with no Case leaves DBNull, so the field gets the Typ default
				' fill.
				Select Case ConversionHelper.ReplaceNullByArgument(_mRsZeile("Konvertierung"), 0)
					Case 100
						_khkwert = _mReliNummer
					Case 101
						_khkwert = Now
					Case 102
						_khkwert = LTrim(CStr(_mAbkommensnummer))
					Case 103
						_khkwert = _mAbkommensdatum
					Case 104
						_khkwert = _mILNRgEmpfaenger
					Case 105
						_khkwert = Now
					Case 200
						_khkwert = _meigeneILN
					Case 202
						_khkwert = beleg.Positionen.Count
					Case 203
						_khkwert = ConversionHelper.ReplaceNullByArgument(_mLieferantenNR, " ")
					Case 204
						_khkwert = ConversionHelper.ReplaceNullByArgument(_mLieferantenNRADR, " ")
					Case 205
						_khkwert = _mSteuernummerPartner
					Case 206
						_khkwert = _mILNZahlungsleistender
					Case 207
						_khkwert = _mUIDPartner
					Case 208
						_khkwert = _mBelegezaehler
					Case 209
						' Code 209 sends the discount level without its sign. Code 210 sends "A"
						' for a positive level, "C" for a negative level and an empty string for
						' zero.
						_khkwert = Math.Abs(_rabattstufe)
					Case 210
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
					Case 214
						_khkwert = _mSteuernummerPartner
					Case 250, 251
						' Codes 250 and 251 produce the same value. All three customer number
						' codes pass _kundennummer1 with the document type.
						_khkwert = KundenNummer1_1(_kundennummer1, EDIBelegart)
					Case 252
						_khkwert = Kundennr2(_kundennummer1, EDIBelegart)
					Case 253
						_khkwert = ILNKunde(_kundennummer1, EDIBelegart)
					Case 300
						' Code 300 sends the position discount negated. Code 301 subtracts the
						' discount and the per-position conditions from the total price, so 100 −
						' (5 + 3) = 92.
						_khkwert = -_pos.RabattBetrag
					Case 301
						_khkwert = _pos.Gesamtpreis - (_pos.RabattBetrag + _summeKonditionenJePosition)
					Case 302
						' Tax slot values for codes 302 to 311 are sent only when that slot's tax
						' code is above zero. An unused slot stays DBNull and is filled by Typ.
						If _RGSteuercode(1) > 0 Then _khkwert = _RGSteuercode(1)
					Case 303
						If _RGSteuercode(2) > 0 Then _khkwert = _RGSteuercode(2)
					Case 304
						If _RGSteuercode(3) > 0 Then _khkwert = _RGSteuercode(3)
					Case 305
						If _RGSteuercode(1) > 0 Then _khkwert = _RGRabattBetrag(1)
					Case 306
						If _RGSteuercode(2) > 0 Then _khkwert = _RGRabattBetrag(2)
					Case 307
						If _RGSteuercode(3) > 0 Then _khkwert = _RGRabattBetrag(3)
					Case 308
						_khkwert = _mRGRabattSatz
					Case 309
						If _RGSteuercode(1) > 0 Then _khkwert = _RGRabattBasis(1)
					Case 310
						If _RGSteuercode(2) > 0 Then _khkwert = _RGRabattBasis(2)
					Case 311
						If _RGSteuercode(3) > 0 Then _khkwert = _RGRabattBasis(3)
					Case 312
						_khkwert = _mRGRabatttext
					Case 320
						_khkwert = _konditionenStufe
					Case 321
						_khkwert = CShort(_konditionenStufe + _rabatt)
					Case 350
						' The currency is fixed to EUR. For net documents, tax is computed on the
						' position value after discount and rounded. For gross documents, the
						' GetSteuerBrutto result is taken off that value and tax is recomputed
						' with GetSteuerNetto on the rest. For example, if 119 yields 19, the net
						' is 100 and the tax is recomputed on 100.
						_wkzSELNONIA = "EUR"
						besteuerungNetto = Not beleg.Besteuerung
						posWaehrung = Engine.Mandant.WaehrungsManager.GetWaehrung(_wkzSELNONIA)
						ust = Engine.Mandant.UmsatzsteuerManager.GetUmsatzsteuer(_pos.Steuercode, _wkzSELNONIA)
						If ConversionHelper.ToBoolean(besteuerungNetto) Then
							steuerbetragPos = posWaehrung.RoundCash(ust.GetSteuerNetto(_pos.Gesamtpreis - _pos.RabattBetrag, beleg.Periode))
						Else
							steuerbetragPos = posWaehrung.RoundCash(ust.GetSteuerBrutto(_pos.Gesamtpreis - _pos.RabattBetrag, beleg.Periode))
							nettobetragPos = _pos.Gesamtpreis - _pos.RabattBetrag - steuerbetragPos
							steuerbetragPos = posWaehrung.RoundCash(ust.GetSteuerNetto(nettobetragPos, beleg.Periode))
						End If
						_khkwert = steuerbetragPos
					Case 401
						If _ReliSteuercode(1) > 0 Then _khkwert = _ReliSteuercode(1)
					Case 402
						If _ReliSteuercode(2) > 0 Then _khkwert = _ReliSteuercode(2)
					Case 403
						If _ReliSteuercode(3) > 0 Then _khkwert = _ReliSteuercode(3)
					Case 411
						' List totals for codes 411 to 433 are per slot. Codes 419 and 429 add all
						' three slots whatever their codes, and codes 431 to 433 add the tax
						' amount to the liable amount, so 100 + 19 = 119.
						If _ReliSteuercode(1) > 0 Then _khkwert = _ReliMwPflichtBetrag(1)
					Case 412
						If _ReliSteuercode(2) > 0 Then _khkwert = _ReliMwPflichtBetrag(2)
					Case 413
						If _ReliSteuercode(3) > 0 Then _khkwert = _ReliMwPflichtBetrag(3)
					Case 419
						_khkwert = _ReliMwPflichtBetrag(1) + _ReliMwPflichtBetrag(2) + _ReliMwPflichtBetrag(3)
					Case 421
						If _ReliSteuercode(1) > 0 Then _khkwert = _ReliMwBetrag(1)
					Case 422
						If _ReliSteuercode(2) > 0 Then _khkwert = _ReliMwBetrag(2)
					Case 423
						If _ReliSteuercode(3) > 0 Then _khkwert = _ReliMwBetrag(3)
					Case 429
						_khkwert = _ReliMwBetrag(1) + _ReliMwBetrag(2) + _ReliMwBetrag(3)
					Case 431
						If _ReliSteuercode(1) > 0 Then _khkwert = _ReliMwBetrag(1) + _ReliMwPflichtBetrag(1)
					Case 432
						If _ReliSteuercode(2) > 0 Then _khkwert = _ReliMwBetrag(2) + _ReliMwPflichtBetrag(2)
					Case 433
						If _ReliSteuercode(3) > 0 Then _khkwert = _ReliMwBetrag(3) + _ReliMwPflichtBetrag(3)
					Case 499
						_khkwert = _mReliEndbetrag
					Case 500
						' Picks the slot with the largest absolute liable amount. Because the
						' comparison is strict, a tie keeps the lower slot, so amounts 50, −200
						' and 100 pick slot 2. The tax rate of that slot's code, in the document
						' currency and period, replaces the code assigned just before.
						maxIndex = 1
						For steuerIndex As Short = 1 To 3
							If Math.Abs(_ReliMwPflichtBetrag(steuerIndex)) > Math.Abs(_ReliMwPflichtBetrag(maxIndex)) Then maxIndex = steuerIndex
						Next
						_khkwert = _ReliSteuercode(maxIndex)
						ust = Engine.Mandant.UmsatzsteuerManager.GetUmsatzsteuer(CShort(_ReliSteuercode(maxIndex)), beleg.Wkz)
						_khkwert = ust.GetSteuersatz(beleg.Periode)
					Case 501
						_khkwert = _mUPOSKennzeichen
					Case 502
						_khkwert = _mPosIndex
					Case 503
						_khkwert = _pos.VKUmrechnungsfaktorGrundpreisME
					Case 510
						_khkwert = _mWKZRgListe
					Case 600
						_khkwert = _mILNReliEmpfaenger
					Case 601
						_khkwert = eigeneAdresse(1)
					Case 602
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
					Case 701
						' Runs the LS_Summen query limited to this document and sends gsBrutto or
						' gsNetto from the first row. With no row, or with mUSERGewichte off, it
						' sends an empty string. The recordset is closed on each use.
						If mUSERGewichte Then
							sqlSummen = LS_Summen() & " And KHKVKBelegePositionen.BelID = " & SqlStrings.ToSqlString(beleg.Handle)
							rsSummen = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(sqlSummen, False)
							If Not rsSummen.EOF Then
								rsSummen.MoveFirst()
								_khkwert = rsSummen("gsBrutto")
							Else
								_khkwert = String.Empty
							End If
							rsSummen.Close()
							rsSummen.Dispose()
						Else
							_khkwert = String.Empty
						End If
					Case 702
						If mUSERGewichte Then
							sqlSummen = LS_Summen() & " And KHKVKBelegePositionen.BelID = " & SqlStrings.ToSqlString(beleg.Handle)
							rsSummen = Engine.Mandant.MainDevice.GenericConnection.OpenRecordset(sqlSummen, False)
							If Not rsSummen.EOF Then
								rsSummen.MoveFirst()
								_khkwert = rsSummen("gsNetto")
							Else
								_khkwert = String.Empty
							End If
							rsSummen.Close()
							rsSummen.Dispose()
						Else
							_khkwert = String.Empty
						End If
					Case 705
						' Code 705 adds each position's pallet sum to _mLiefListGesamtPaletten,
						' and code 708 sends that running total. Rows with code 705 must therefore
						' be output, in this call or earlier ones, before the row with code 708.
						If _mUSERGewichte Then
							_pos = beleg.Positionen(aktuellePos)
							If Engine.Mandant.MainDevice.Lookup.RowExists("Field", "USysClassFields", "Field = " & SqlStrings.ToSqlString("USER_PalettenSumme") & " and Class = " & SqlStrings.ToSqlString("VKBelegPosition")) Then
								If Not Info.IsNullOrEmpty(_pos.UserProperty("USER_PalettenSumme")) Then
									_khkwert = ConversionHelper.ToDouble(_pos.UserProperty("USER_PalettenSumme"))
									_mLiefListGesamtPaletten += ConversionHelper.ToDouble(_khkwert)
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
								' Gross weight is the quantity times the position's unit weight,
								' so 4 × 2.5 = 10. It is added to the running total that code 709
								' sends. A zero quantity sends an empty string and adds nothing.
								If _pos.Menge <> 0 Then
									_khkwert = CDbl(_pos.Menge) * ConversionHelper.ToDouble(_pos.UserProperty("USER_Bruttogewicht"))
									_mLiefListGesamtmenge += ConversionHelper.ToDouble(_khkwert)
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
						_khkwert = _mLiefListGesamtPaletten
					Case 709
						_khkwert = _mLiefListGesamtmenge
					Case 710
						_khkwert = _mLiefAnzPositionen
					Case 711
						_khkwert = _mAnzahlPalettenfuerArtikel
					Case 712
						_khkwert = _mGesamtAnzahlPalettenListe
					Case 713
						_khkwert = _mGesamtAnzahlPalettenLieferschein
					Case 714
						_khkwert = _mPositionsnummerTeilcharge
					Case 721
						_khkwert = _mLangtextRest1
					Case 722
						_khkwert = _mLangtextRest2
					Case 723
						_khkwert = _mLangtextRest3
					Case 724
						_khkwert = _mLangtextRest4
					Case 731
						' Takes the text from the document's user field, or else from the master
						' data default. After padding, character replacement and trimming, the
						' text is cut into five 70-character slices starting at columns 1, 71,
						' 141, 211 and 281. Codes 732 to 735 read the later slices, so code 731
						' must come first. For example, a 100-character text fills slice 1 and
						' part of slice 2, and leaves slices 3 to 5 blank.
						If Not Info.IsNullOrEmpty(ConversionHelper.ReplaceNullByArgument(beleg.UserProperty("USER_EntgeltMinderungUst"), String.Empty)) Then
							_entgeltMinderungUst = ConversionHelper.ToString(beleg.UserProperty("USER_EntgeltMinderungUst"))
						Else
							_entgeltMinderungUst = ConversionHelper.ReplaceNullByArgument(_entgeltMinderungUstStammdaten, " ")
						End If
						_entgeltMinderungUst1 = String.Empty
						_entgeltMinderungUst2 = String.Empty
						_entgeltMinderungUst3 = String.Empty
						_entgeltMinderungUst4 = String.Empty
						_entgeltMinderungUst5 = String.Empty
						_entgeltMinderungUst = StringExtensions.CustomReplace(StringExtensions.CustomReplace(ConversionHelper.ToString(_entgeltMinderungUst) & Space(350), " ", vbNewLine), " ", vbLf)
						_msarb = Trim(_entgeltMinderungUst) & Space(350)
						_entgeltMinderungUst1 = Mid(_msarb, 1, 70)
						_entgeltMinderungUst2 = Mid(_msarb, 71, 70)
						_entgeltMinderungUst3 = Mid(_msarb, 141, 70)
						_entgeltMinderungUst4 = Mid(_msarb, 211, 70)
						_entgeltMinderungUst5 = Mid(_msarb, 281, 70)
						_khkwert = ConversionHelper.ReplaceNullByArgument(_entgeltMinderungUst1, " ")
					Case 732
						_khkwert = ConversionHelper.ReplaceNullByArgument(_entgeltMinderungUst2, " ")
					Case 733
						_khkwert = ConversionHelper.ReplaceNullByArgument(_entgeltMinderungUst3, " ")
					Case 734
						_khkwert = ConversionHelper.ReplaceNullByArgument(_entgeltMinderungUst4, " ")
					Case 735
						_khkwert = ConversionHelper.ReplaceNullByArgument(_entgeltMinderungUst5, " ")
					Case 760
						' Codes 760 to 763 only repeat what codes 764 to 767 stored. Code 764
						' looks up the editor's description in USysSecurityUser, and codes 765 to
						' 767 find phone, fax and email by that name in group "MA" for the current
						' Mandant. Code 764 must therefore run before them.
						_khkwert = ConversionHelper.ToString(_MitarbeiterName)
					Case 761
						_khkwert = ConversionHelper.ToString(_MitarbeiterTel)
					Case 762
						_khkwert = ConversionHelper.ToString(_MitarbeiterFax)
					Case 763
						_khkwert = ConversionHelper.ToString(_MitarbeiterEmail)
					Case 764
						_MitarbeiterName = ConversionHelper.ToString(beleg.Bearbeiter)
						_MitarbeiterName = ConversionHelper.ToString(Engine.Mandant.MainDevice.Lookup.GetValue("Description", "USysSecurityUser WITH(ReadUncommitted)", "UserName = " & SqlStrings.ToSqlString(_MitarbeiterName)))
						_khkwert = ConversionHelper.ToString(_MitarbeiterName)
					Case 765
						_MitarbeiterTel = ConversionHelper.ToString(Engine.Mandant.MainDevice.Lookup.GetValue("Telefon", "ELBELORAdressen WITH(ReadUncommitted)", "Name1 = " & SqlStrings.ToSqlString(_MitarbeiterName) & " and Gruppe = " & SqlStrings.ToSqlString("MA") & " and Mandant =" & Engine.ManID()))
						_khkwert = ConversionHelper.ToString(_MitarbeiterTel)
					Case 766
						_MitarbeiterFax = ConversionHelper.ToString(Engine.Mandant.MainDevice.Lookup.GetValue("Telefax", "ELBELORAdressen WITH(ReadUncommitted)", "Name1 = " & SqlStrings.ToSqlString(_MitarbeiterName) & " and Gruppe = " & SqlStrings.ToSqlString("MA") & " and Mandant =" & Engine.ManID()))
						_khkwert = ConversionHelper.ToString(_MitarbeiterFax)
					Case 767
						_MitarbeiterEmail = ConversionHelper.ToString(Engine.Mandant.MainDevice.Lookup.GetValue("EMail", "ELBELORAdressen WITH(ReadUncommitted)", "Name1 = " & SqlStrings.ToSqlString(_MitarbeiterName) & " and Gruppe = " & SqlStrings.ToSqlString("MA") & " and Mandant =" & Engine.ManID()))
						_khkwert = ConversionHelper.ToString(_MitarbeiterEmail)
					Case 770
						_khkwert = _mddBestellmenge
					Case 771
						_khkwert = _kennzeichenTeillieferung
					Case 801
						' Builds a three-character order type. Each character is taken from its
						' user field only if that field is registered: the first under VKBeleg,
						' the other two under EKBeleg. An empty value defaults to "Z" for the
						' first character and to a space for the others.
						Dim orderType As String = Space(3)
						If Engine.Mandant.MainDevice.Lookup.RowExists("Field", "USysClassFields", "Field = " & SqlStrings.ToSqlString("USER_LanterexOrderTypeKostenlosZahlbar") & " and Class = " & SqlStrings.ToSqlString("VKBeleg")) Then Mid(orderType, 1, 1) = Left(UCase(LTrim(ConversionHelper.ToString(beleg.UserProperty("USER_LanterexOrderTypeKostenlosZahlbar"))) & "Z"), 1)
						If Engine.Mandant.MainDevice.Lookup.RowExists("Field", "USysClassFields", "Field = " & SqlStrings.ToSqlString("USER_LanterexOrderTypeMoebelhaus") & " and Class = " & SqlStrings.ToSqlString("EKBeleg")) Then Mid(orderType, 2, 1) = Left(UCase(LTrim(ConversionHelper.ToString(beleg.UserProperty("USER_LanterexOrderTypeMoebelhaus"))) & " "), 1)
						If Engine.Mandant.MainDevice.Lookup.RowExists("Field", "USysClassFields", "Field = " & SqlStrings.ToSqlString("USER_LanterexOrderTypeErsatzteilbestel") & " and Class = " & SqlStrings.ToSqlString("EKBeleg")) Then Mid(orderType, 3, 1) = Left(UCase(LTrim(ConversionHelper.ToString(beleg.UserProperty("USER_LanterexOrderTypeErsatzteilbestel"))) & " "), 1)
						_khkwert = ConversionHelper.ToString(orderType)
					Case 988
						_khkwert = ConversionHelper.ToString(_referenzNummerAuftrag)
					Case 989
						_khkwert = ConversionHelper.ToString(_referenzBelegnummer)
					Case 990
						' Sends 0 when no test flag is set and 1 otherwise.
						If Info.IsNullOrEmpty(_testkennzeichen) Then
							_khkwert = 0
						Else
							_khkwert = 1
						End If
					Case 991, 993
						' Codes 991 and 993 send the layout constant as stored. Code 999 pads it
						' with spaces or cuts it to the field length, so "ABC" with length 5 gives
						' "ABC  ".
						_khkwert = _mRsZeile("Konstante")
					Case 999
						_khkwert = Left(ConversionHelper.ToString(_mRsZeile("Konstante")) & Space(ConversionHelper.ToInt32(_mRsZeile("Laenge"))), CInt(_mRsZeile("Laenge")))
				End Select
			End If				
			If TestreportSchreiben = True Then
				' Each reported field gets the next value of _mtestID, which is not reset per
				' call. The report line begins with that counter, the start column, the record
				' name and the field name, each in a fixed-width tab-separated column.
				_mtestID += 1
				_testreport &= ConversionHelper.ToString(_mtestID) & vbTab
				
				_testreport &= Mid("Von " & ConversionHelper.ToString(_mRsZeile("Von")) & Space(10), 1, 10) & vbTab
				_testreport &= Mid("SA " & ConversionHelper.ToString(_mRsZeile("SA")) & Space(10), 1, 10) & vbTab
				_testreport &= Mid(ConversionHelper.ToString(_mRsZeile("Feldname")) & Space(30), 1, 30) & vbTab
			End If
			
			' A value is formatted and written when it is not empty. Translations beginning with
			' FKTRBELEG or FKTSTEUERSATZ, matched without regard to case, are run even without a
			' value.
			If Not Info.IsNullOrEmpty(_khkwert) Or UCase(Left(ConversionHelper.ToString(_mRsZeile("Uebersetzung")) & Space(9), 9)) = "FKTRBELEG" Or UCase(Left(ConversionHelper.ToString(_mRsZeile("Uebersetzung")) & Space(13), 13)) = "FKTSTEUERSATZ" Then
				' KonvertierterWert receives the translation (a space when null), the code (0 when
				' null), the raw value, the document and the length.
				Dim s As String = KonvertierterWert(ConversionHelper.ReplaceNullByArgument(_mRsZeile("Uebersetzung"), " "), CShort(ConversionHelper.ReplaceNullByArgument(_mRsZeile("Konvertierung"), 0)), _khkwert, beleg, CShort(_mRsZeile("Laenge")))
				' The formatted text is padded or cut to exactly Laenge and written from the
				' 1-based column Von. For example, with Von 10 and Laenge 5, "AB" fills columns 10
				' to 14 with "AB   ".
				Mid(rec, CInt(_mRsZeile("Von")), CInt(_mRsZeile("Laenge"))) = Left(s & Space(CInt(_mRsZeile("Laenge"))), CInt(_mRsZeile("Laenge")))
				If TestreportSchreiben = True Then
					_testreport &= Left(ConversionHelper.ToString(s) & Space(CInt(_mRsZeile("Laenge"))), CInt(_mRsZeile("Laenge"))) & vbTab
				End If
			Else
				' Empty fields are filled by type: SPACE and AN with spaces, FNLZ and N with
				' zeros. Any other type writes nothing, so those columns keep the initial spaces
				' or an earlier overlapping field.
				Select Case UCase(ConversionHelper.ToString(_mRsZeile("Typ")))
					Case "SPACE", "AN"
						Mid(rec, CInt(_mRsZeile("Von")), CInt(_mRsZeile("Laenge"))) = Space(CInt(_mRsZeile("Laenge")))
						If TestreportSchreiben = True Then
							_testreport &= Space(CInt(_mRsZeile("Laenge"))) & vbTab
						End If
					Case "FNLZ", "N"
						Mid(rec, CInt(_mRsZeile("Von")), CInt(_mRsZeile("Laenge"))) = New String("0"c, CInt(_mRsZeile("Laenge")))
						If TestreportSchreiben = True Then
							_testreport &= New String("0"c, CInt(_mRsZeile("Laenge"))) & vbTab
						End If
					Case Else
						
				End Select
			End If
			If TestreportSchreiben = True Then
				' The header with file name, revision, versions, Mandant, user and computer is
				' added only when the counter is 1. That happens in the first reported field of a
				' run, not in every call.
				If _mtestID = 1 Then
					testReportProtokollKopf = ConversionHelper.ToString(DateinameTestreport) & vbNewLine
					testReportProtokollKopf &= ConversionHelper.ToString(_AddInRevision) & vbNewLine
					testReportProtokollKopf &= "Programm/Tabellenversion = " & ConversionHelper.ToString(_programmversion) & "/" & ConversionHelper.ToString(_globalVersion) & vbNewLine
					testReportProtokollKopf &= "Mandant                  = " & ConversionHelper.ToString(Engine.Mandant.DatasetName) & vbNewLine
					testReportProtokollKopf &= "Bearbeiter               = " & ConversionHelper.ToString(Engine.Mandant.Benutzer.Name) & vbNewLine
					testReportProtokollKopf &= "Computer                 = " & ConversionHelper.ToString(SystemInfoApi.ComputerName()) & vbNewLine
					testReportProtokollKopf &= vbNewLine
				End If
				
				testReportProtokollKopf &= ConversionHelper.ToString(_testreport) & vbNewLine
			End If
			i += 1
			_mRsZeile.MoveNext()
		Loop
		' Appends this call's report lines to the report file.
		If TestreportSchreiben And Not Info.IsNullOrEmpty(testReportProtokollKopf) Then My.Computer.FileSystem.WriteAllText(DateinameTestreport, testReportProtokollKopf & vbNewLine, True)
		Catch
			' On any exception inside the loop, the layout recordset is closed and disposed before
			' the exception is passed on. The normal path closes it at ErrorExit instead.
			_mRsZeile.Close()
			_mRsZeile.Dispose()
			Throw
		End Try
		
' Reached after the loop ends and also when the layout has no rows.
ErrorExit:
		_mRsZeile.Close()
		_mRsZeile.Dispose()
		
' The licence jumps land here directly and return the record that is still all spaces.
BeendeAusgabeSatz2:
		AusgabeSatzEDI2 = rec
	End Function
	
End Class
