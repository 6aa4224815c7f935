' Reads the value of a user-defined field for a sales document position and keeps a small log of
' EDI error codes. The field is looked up in USysClassFields under class VKBelegPosition first,
' then Artikel, then Artikelvarianten, and only the first class that defines it is used; the
' numeric Type found there picks the conversion. Reads rely on class state: the field name kept in
' _mUSER_FeldnameInTabelle, the current row _mRsZeile and the position _pos. For errors,
' EDIFehlerLoeschenAlle resets the counters, and then _mEDIFehler is set before each
' EDIFehlerZuweisen call.
Option Strict On
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine

Partial Public Class clsMain



    ''' <summary>
    ''' Returns String.Empty when no class defines the field, or when the class defines it with a
    ''' Type code that no branch handles.
    ''' </summary>
    Private Function mvntGetUserFeld(ByRef mandant As Mandant, ByRef pos As BelegPosition, ByRef elbelorFeldName As String) As Object

        ' String.Empty is the default result, returned unchanged if no branch below assigns a
        ' value.
        Dim vntUser As Object = String.Empty
        Dim strCriteria As String
        strCriteria = "Mandant = " & mandant.Id & " AND Artikelnummer = " & SqlStrings.ToSqlString(pos.Artikelnummer) & " AND AuspraegungID = " & ConversionHelper.ToInt32(pos.AuspraegungsHandle)
        Dim elbelorFeldnameUCase As String = UCase(elbelorFeldName)

        ' The name stays in the class field after return, so other members see the last field that
        ' was asked for.
        _mUSER_FeldnameInTabelle = elbelorFeldName

        ' Only the first class that lists the field is used: if VKBelegPosition has it, the
        ' Artikel and Artikelvarianten branches are never tried, even when the position value is
        ' empty.
        If mandant.MainDevice.Lookup.RowExists("Field", "USysClassFields", "Field = " & SqlStrings.ToSqlString(_mUSER_FeldnameInTabelle) & " and Class = " & SqlStrings.ToSqlString("VKBelegPosition")) Then
            ' The Type code comes from the uppercased khkfeldname column of the current row in
            ' _mRsZeile, not from elbelorFeldName, and the value comes from _pos. Each ElseIf runs
            ' its own GetValue query, so a field of type 4 costs four lookups. Example: Type 8
            ' gives a DateTime, and 5 gives a Double.
            If ConversionHelper.ToInt16(mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", "Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString("VKBelegPosition"))) = 8 Then ' 8|Dat
                ' Only this read passes the khkfeldname value without UCase; the other branches
                ' uppercase it.
                vntUser = ConversionHelper.ToDateTime(_pos.UserProperty(ConversionHelper.ToString(_mRsZeile("khkfeldname"))))
            ElseIf ConversionHelper.ToInt16(mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", "Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString("VKBelegPosition"))) = 5 Then ' 5|DbL
                vntUser = ConversionHelper.ToDouble(_pos.UserProperty(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))))
            ElseIf ConversionHelper.ToInt16(mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", "Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString("VKBelegPosition"))) = 3 Then ' 3|Int
                vntUser = ConversionHelper.ToInt16(_pos.UserProperty(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))))
            ElseIf ConversionHelper.ToInt16(mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", "Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString("VKBelegPosition"))) = 4 Then ' 4|Lng
                vntUser = ConversionHelper.ToInt32(_pos.UserProperty(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))))
            Else ' 1|Bol 2|Byt 6|Mon 7|Sng 10|Txt 
                ' Catches every code not matched above, including 1 (Boolean) and any unknown
                ' code. A null property value becomes String.Empty, so the result here is always a
                ' String.
                vntUser = ConversionHelper.ReplaceNullByArgument(Of String)(_pos.UserProperty(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))), String.Empty)
            End If
        ElseIf Info.IsNullOrEmpty(vntUser) = True And mandant.MainDevice.Lookup.RowExists("Field", "USysClassFields", "Field = " & SqlStrings.ToSqlString(_mUSER_FeldnameInTabelle) & " and Class = " & SqlStrings.ToSqlString("Artikel")) Then
            ' The value comes from the article master through WertUserFeldArtikelstammVariant,
            ' keyed by the position's article number and the stored field name. Type codes not
            ' listed in this chain, such as 2, 6 or 7, leave the empty string.
            If ConversionHelper.ToInt16(mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", "Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString("Artikel"))) = 8 Then ' 8 = Date
                vntUser = ConversionHelper.ToDateTime(WertUserFeldArtikelstammVariant(pos.Artikelnummer, _mUSER_FeldnameInTabelle))
            ElseIf ConversionHelper.ToInt16(mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", "Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString("Artikel"))) = 5 Then ' 5 = Double
                vntUser = ConversionHelper.ToDouble(WertUserFeldArtikelstammVariant(pos.Artikelnummer, _mUSER_FeldnameInTabelle))
            ElseIf ConversionHelper.ToInt16(mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", "Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString("Artikel"))) = 3 Then ' 3 = Integer
                vntUser = ConversionHelper.ToInt16(WertUserFeldArtikelstammVariant(pos.Artikelnummer, _mUSER_FeldnameInTabelle))
            ElseIf ConversionHelper.ToInt16(mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", "Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString("Artikel"))) = 4 Then ' 4 = Long
                vntUser = ConversionHelper.ToInt32(WertUserFeldArtikelstammVariant(pos.Artikelnummer, _mUSER_FeldnameInTabelle))
            ElseIf ConversionHelper.ToInt16(mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", "Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString("Artikel"))) = 10 Then ' 10 = Memo
                vntUser = ConversionHelper.ToString(WertUserFeldArtikelstammVariant(pos.Artikelnummer, _mUSER_FeldnameInTabelle))
            ElseIf ConversionHelper.ToInt16(mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", "Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString("Artikel"))) = 1 Then '1 = Boolean
                ' Unlike the position branch, Boolean (1) is returned here as an Int16, not as a
                ' String.
                vntUser = ConversionHelper.ToInt16(WertUserFeldArtikelstammVariant(pos.Artikelnummer, _mUSER_FeldnameInTabelle))
            End If
        ElseIf Info.IsNullOrEmpty(vntUser) = True And mandant.MainDevice.Lookup.RowExists("Field", "USysClassFields", "Field = " & SqlStrings.ToSqlString(_mUSER_FeldnameInTabelle) & " and Class = " & SqlStrings.ToSqlString("Artikelvarianten")) Then
            If ConversionHelper.ToInt16(mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", "Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString("Artikelvarianten"))) = 8 Then ' 8 = Date
                vntUser = ConversionHelper.ToDateTime(WertUserFeldArtikelvariantenVariant(pos.Artikelnummer, _mUSER_FeldnameInTabelle, pos.AuspraegungsHandle))
            ElseIf ConversionHelper.ToInt16(mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", "Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString("Artikelvarianten"))) = 5 Then ' 5 = Double
                vntUser = ConversionHelper.ToDouble(WertUserFeldArtikelvariantenVariant(pos.Artikelnummer, _mUSER_FeldnameInTabelle, pos.AuspraegungsHandle))
            ElseIf ConversionHelper.ToInt16(mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", "Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString("Artikelvarianten"))) = 3 Then ' 3 = Integer
                vntUser = ConversionHelper.ToInt16(WertUserFeldArtikelvariantenVariant(pos.Artikelnummer, _mUSER_FeldnameInTabelle, pos.AuspraegungsHandle))
            ElseIf ConversionHelper.ToInt16(mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", "Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString("Artikelvarianten"))) = 4 Then ' 4 = Long
                vntUser = ConversionHelper.ToInt32(WertUserFeldArtikelvariantenVariant(pos.Artikelnummer, _mUSER_FeldnameInTabelle, pos.AuspraegungsHandle))
            ElseIf ConversionHelper.ToInt16(mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", "Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString("Artikelvarianten"))) = 10 Then ' 10 = Memo
                vntUser = ConversionHelper.ToString(WertUserFeldArtikelvariantenVariant(pos.Artikelnummer, _mUSER_FeldnameInTabelle, pos.AuspraegungsHandle))
            ElseIf ConversionHelper.ToInt16(mandant.MainDevice.Lookup.GetValue("Type", "USysClassFields WITH(Readuncommitted)", "Field = " & SqlStrings.ToSqlString(UCase(ConversionHelper.ToString(_mRsZeile("khkfeldname")))) & " and Class = " & SqlStrings.ToSqlString("Artikelvarianten"))) = 1 Then '1 = Boolean
                vntUser = ConversionHelper.ToInt16(WertUserFeldArtikelvariantenVariant(pos.Artikelnummer, _mUSER_FeldnameInTabelle, pos.AuspraegungsHandle))
            End If
        End If

        ' Depending on the branch, the result is a DateTime, Double, Int16, Int32 or String, so
        ' callers must handle Object.
        Return vntUser
    End Function

    ''' <summary>
    ''' Clears the current code, the slot index and the stored count. Call it before a new run so
    ''' that EDIFehlerZuweisen starts again at slot 1.
    ''' </summary>
    Public Sub EDIFehlerLoeschenAlle()
        _mEDIFehler = 0
        _mEDIFehlerIndex = 0
        _mEDIFehlerSumme = 0
    End Sub
    ''' <summary>
    ''' Copies the code now in _mEDIFehler into the next free slot of _EDIFehlerVektor. Zero or
    ''' negative codes are ignored. _mEDIFehler is not cleared, so a second call without a new code
    ''' records the same code again.
    ''' </summary>
    Public Sub EDIFehlerZuweisen()
        If _mEDIFehler > 0 Then

            ' The index is raised before the store, so the first code goes to slot 1 and slot 0 is
            ' never written.
            _mEDIFehlerIndex = CShort(_mEDIFehlerIndex + 1)
            ' The index keeps counting past 20, but only the first 20 codes are stored. Example:
            ' after 22 nonzero calls the index is 22, slots 1 to 20 are filled and
            ' _mEDIFehlerSumme is 20, so the sum counts stored codes and the index counts all
            ' recorded ones.
            If _mEDIFehlerIndex <= 20 Then
                _EDIFehlerVektor(_mEDIFehlerIndex) = _mEDIFehler
                _mEDIFehlerSumme = _mEDIFehlerSumme + 1
            End If
        End If
    End Sub
End Class
