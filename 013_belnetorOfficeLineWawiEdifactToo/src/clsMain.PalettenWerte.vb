' Maps numeric menu modes to launch strings after a license check, and reads single column values
' from pallet tables for the current Mandant. OpenParameters first checks each mode with bLicValid
' against the module that mode belongs to, then picks a function/name string and appends the
' company name. The sWert, dWert and oWert helpers each build a one-column query from a
' caller-supplied column name, read only the first matching row and otherwise fall back to a
' default. On a runtime error all of them except sWertPalette dispose the recordset, set
' _mEDIFehler to 80891 and call EDIFehlerZuweisen. The Satz functions store incoming BE and IL
' segment records in fields of clsMain.
#Region "Imports"
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports belnetor.OfficeLine.Wawi.Edifact.ZA
Imports belnetor.OfficeLine.Wawi.Edifact.BE
Imports belnetor.OfficeLine.Wawi.Edifact.SR
Imports belnetor.OfficeLine.Wawi.Edifact.IL
Imports belnetor.OfficeLine.Wawi.Edifact.IO
Imports belnetor.OfficeLine.Wawi.Edifact.IV
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports System.Runtime.InteropServices
#End Region

Partial Public Class clsMain

#Region " AufrufModul "
    '+-------------------------------------------------------------+
    '| Rückgabestring beim O&ffnen der Funktionalität              |
    '+-------------------------------------------------------------+
    Public Function OpenParameters(ByRef mode As Short, ByRef oMandant As Mandant, ByRef addIn As Object) As String
        ' The result is a semicolon-separated key:=value string. It is String.Empty when the
        ' mode's license check fails; on every other path it ends with ;FirmaName:= followed by
        ' Engine._FirmaName.
        Dim retStr          As String = String.Empty

        ' One ApplicationStateInfo is created per call and handed to whichever bLicValid check
        ' runs; only the Boolean result of that check is used here.
        Dim info As New ApplicationStateInfo
        ' Mode 110 opens the license form itself and goes straight there without any bLicValid
        ' call, so it stays reachable whatever the license state.
        If mode = 110 Then
            retStr = "function:=2;name:=frmabaEDILizenz"
        Else
            ' This first Select only gates access. Each group of modes is checked against one
            ' SECURITY_APPS module, and a failed check leaves at once with an empty string,
            ' skipping the FirmaName suffix. Modes not listed here pass through without any check.
            Select Case mode
                Case 102, 103, 107, 108, 109, 111, 112
                    If Not bLicValid(oMandant, abaEnum.SECURITY_APPS.abaEDI_Grundlagen, Nothing, False, info) Then Return String.Empty
                Case 150, 151
                    If Not bLicValid(oMandant, abaEnum.SECURITY_APPS.abaEDI_Ausgang, Nothing, False, info) Then Return String.Empty
                Case 154, 155
                    If Not bLicValid(oMandant, abaEnum.SECURITY_APPS.abaEDI_Eingang, Nothing, False, info) Then Return String.Empty
                Case 152, 153
                    If Not bLicValid(oMandant, abaEnum.SECURITY_APPS.abaEDI_AU, Nothing, False, info) Then Return String.Empty
                ' Modes 140 and 141 share the abaEDI_Web license with 124 and 125, and further
                ' down they open the same IL forms.
                Case 124, 125, 140, 141
                    If Not bLicValid(oMandant, abaEnum.SECURITY_APPS.abaEDI_Web, Nothing, False, info) Then Return String.Empty
                Case 156, 157
                    If Not bLicValid(oMandant, abaEnum.SECURITY_APPS.abaEDI_BE040, Nothing, False, info) Then Return String.Empty
                Case 158, 159
                    If Not bLicValid(oMandant, abaEnum.SECURITY_APPS.abaEDI_OR, Nothing, False, info) Then Return String.Empty
                Case 122, 123, 209
                    If Not bLicValid(oMandant, abaEnum.SECURITY_APPS.abaEDI_Invoic_Ausgang, Nothing, False, info) Then Return String.Empty
                Case 215, 216
                    If Not bLicValid(oMandant, abaEnum.SECURITY_APPS.abaEDI_SR, Nothing, False, info) Then Return String.Empty
                Case 126, 127
                    If Not bLicValid(oMandant, abaEnum.SECURITY_APPS.abaEDI_PR, Nothing, False, info) Then Return String.Empty
                ' 207 and 210 are license-checked here but have no Case of their own in the next
                ' Select, so once they pass they receive the Case Else string.
                Case 128, 129, 207, 210
                    If Not bLicValid(oMandant, abaEnum.SECURITY_APPS.abaEDI_Li, Nothing, False, info) Then Return String.Empty
                Case 217, 218
                    If Not bLicValid(oMandant, abaEnum.SECURITY_APPS.abaEDI_IO, Nothing, False, info) Then Return String.Empty

                Case 119, 120
                    If Not bLicValid(oMandant, abaEnum.SECURITY_APPS.abaEDI_ZA, Nothing, False, info) Then Return String.Empty

                Case 219, 220
                    If Not bLicValid(oMandant, abaEnum.SECURITY_APPS.abaEDI_BiBo, Nothing, False, info) Then Return String.Empty

                Case 221, 222
                    If Not bLicValid(oMandant, abaEnum.SECURITY_APPS.abaEDI_BA, Nothing, False, info) Then Return String.Empty

                Case 223, 224
                    If Not bLicValid(oMandant, abaEnum.SECURITY_APPS.abaEDI_WE, Nothing, False, info) Then Return String.Empty

                Case 225, 226
                    If Not bLicValid(oMandant, abaEnum.SECURITY_APPS.abaEDI_AV, Nothing, False, info) Then Return String.Empty

                Case 230, 231
                    If Not bLicValid(oMandant, abaEnum.SECURITY_APPS.abaEDI_Remadv, Nothing, False, info) Then Return String.Empty

            End Select
            ' The second Select picks the target. function:=2 and function:=1 entries name forms,
            ' and function:=3 names a report plus a param query. For example, mode 109 yields
            ' "function:=3;name:=rptabaEDIPartner;param:=SELECT * FROM EDI2Partner;FirmaName:="
            ' followed by the company name.
            Select Case mode

                Case 102
                    retStr = "function:=2;name:=frmabaEDI2GrundlagenPartner"
                Case 109
                    retStr = "function:=3;name:=rptabaEDIPartner;param:=SELECT * FROM EDI2Partner"
                Case 103
                    retStr = "function:=2;name:=frmabaEDI2Konv"
                Case 107
                    retStr = "function:=2;name:=frmabaEDI2Grundlagen"
                Case 108
                    retStr = "function:=3;name:=rptabaEDIGrundlagen;param:=SELECT * FROM EDI2Grundlagen"
                Case 111
                    retStr = "function:=2;name:=frmabaEDI0Protokollauswertung"
                Case 112
                    retStr = "function:=2;name:=frmabaEDIBEZeitraum"
                Case 150
                    retStr = "function:=2;name:=frmabaEDIRG"
                Case 151
                    retStr = "function:=1;name:=frmabaEDIRGProtokolldruck"
                Case 154
                    retStr = "function:=2;name:=frmabaEDILS"
                Case 155
                    retStr = "function:=1;name:=frmabaEDILSProtokolldruck"
                Case 152
                    retStr = "function:=2;name:=frmabaEDIAU"
                Case 153
                    retStr = "function:=1;name:=frmabaEDIAUProtokolldruck"
                Case 124, 140
                    retStr = "function:=2;name:=frmabaEDI2IL"
                Case 125, 141
                    retStr = "function:=1;name:=frmabaEDI2ILProtokolldruck"
                Case 128
                    retStr = "function:=2;name:=frmabaEDILi"
                Case 129
                    retStr = "function:=1;name:=frmabaEDILiProtokolldruck"
                Case 156
                    retStr = "function:=2;name:=frmabaEDIBE"
                Case 157
                    retStr = "function:=1;name:=frmabaEDIBEProtokolldruck"
                Case 160
                    retStr = "function:=2;name:=frmabaEDIBEZeitraum"
                Case 158
                    retStr = "function:=2;name:=frmabaEDIOR"
                Case 159
                    retStr = "function:=1;name:=frmabaEDIORProtokolldruck"

                Case 122
                    retStr = "function:=2;name:=frmabaEDI2IV"
                Case 123
                    retStr = "function:=1;name:=frmabaEDI2IVProtokoll"
                Case 209
                    retStr = "function:=2;name:=frmabaEDI2IVAuswertung"
                Case 215
                    retStr = "function:=2;name:=frmabaEDISR"
                Case 216
                    retStr = "function:=1;name:=frmabaEDISRProtokoll"
                Case 126
                    retStr = "function:=1;name:=frmabaEDI1PR"
                Case 127
                    retStr = "function:=1;name:=frmabaEDI1PRProtokolldruck"

                Case 217
                    retStr = "function:=2;name:=frmabaEDI1IO"
                Case 218
                    retStr = "function:=1;name:=frmabaEDI1IOProtokolldruck"

                Case 119
                    retStr = "function:=2;name:=frmabaEDI1Zahlungsavis"


                Case 120
                    retStr = "function:=1;name:=frmabaEDI1ZAProtokolldruck"


                Case 219
                    retStr = "function:=2;name:=frmabaEDI1BI"

                Case 220
                    retStr = "function:=1;name:=frmabaEDI1BIProtokolldruck"


                Case 221
                    retStr = "function:=2;name:=frmabaEDIBA"
                Case 222
                    retStr = "function:=1;name:=frmabaEDIBAProtokolldruck"

                Case 223
                    retStr = "function:=2;name:=frmabaEDIWE"
                Case 224
                    retStr = "function:=1;name:=frmabaEDIWEProtokolldruck"

                Case 225
                    retStr = "function:=2;name:=frmabaEDIAR"
                Case 226
                    retStr = "function:=1;name:=frmabaEDIARProtokolldruck"


                Case 230
                    retStr = "function:=2;name:=frmabaEDIRI"
                Case 231
                    retStr = "function:=1;name:=frmabaEDIRIProtokolldruck"


                ' Any mode without its own Case, including numbers never listed above, gets this
                ' fixed string, and the FirmaName suffix is still appended to it.
                Case Else
                    retStr = "function:=4;name:=50099"
            End Select
        End If
        ' This runs after both branches, so the mode 110 result also carries the company name.
        retStr &= ";FirmaName:=" & Engine._FirmaName 'Firmenname übergeben
        OpenParameters = retStr
        Exit Function
    End Function

#End Region
    ''' <summary>
    ''' Returns the named column of the abaPalettenEtiketten row with PalID lPalID for Engine.ManID
    ''' as text. The result is String.Empty when Info.IsNullOrEmpty reports lPalID or the field
    ''' value as empty, or when no row matches. There is no On Error handler here, so a failing
    ''' query or unknown column raises to the caller instead of setting _mEDIFehler.
    ''' </summary>
    Function sWertPalette(ByRef lPalID As Integer, _
                          ByRef FeldnameInTabelle As String) As String
        Dim sMM_Inhalt As String = String.Empty

        Dim Rec2 As IGenericRecordset
        If Not Info.IsNullOrEmpty(lPalID) Then
            ' FeldnameInTabelle goes verbatim into the SELECT list and is also used to index the
            ' result, so it must be a single column name. Rows whose IstGeloescht is -1 are
            ' excluded. So are rows where it is NULL, because NULL <> -1 is not true in SQL. The
            ' ReadUncommitted table hint lets values from uncommitted transactions be read.
            Rec2 = CType(Engine.Mandant.MainDevice, GenericDevice).GenericConnection.OpenRecordset( _
                    "SELECT " & FeldnameInTabelle & " FROM abaPalettenEtiketten WITH(Readuncommitted) where abaPalettenEtiketten.Mandant = " & Engine.ManID & " and abaPalettenEtiketten.PalID = " & lPalID & " and abaPalettenEtiketten.IstGeloescht <> " & -1, False)
            With Rec2
                ' An empty result is skipped. Otherwise only the first row is read, and any
                ' further matches, such as a second row with the same PalID, are ignored.
                If Not (.EOF Or .BOF) Then

                    Rec2.MoveFirst()

                    If Not (.EOF) Then
                        If Not Info.IsNullOrEmpty(Rec2(FeldnameInTabelle)) Then
                            sMM_Inhalt = ConversionHelper.ToString(Rec2(FeldnameInTabelle))
                        End If
                    End If

                End If
                ' Close and Dispose run on every normal path that opened the recordset, whether or
                ' not a row was found.
                .Close()
                .Dispose()
            End With
        End If
        Return sMM_Inhalt
    End Function
    ''' <summary>
    ''' Reads one column of abaVKPalettenPos for the given Versandeinheit and position. The row is
    ''' keyed by Engine.ManID, the handle of pos.Parent and the handle of pos itself. Returns
    ''' String.Empty when the Versandeinheit or the field value is empty or no row matches.
    ''' </summary>
    Function sWertabaVKPalettenPos(ByRef sVersandeinheit As String, _
                                   ByRef FeldnameInTabelle As String, _
                                   ByVal pos As BelegPosition) As String
        ' Any runtime error goes to Err_sWert, including a bad column name or a pos whose Parent
        ' is Nothing. There is no Resume, so the function ends with the value set in the handler.
        On Error GoTo Err_sWert
        sWertabaVKPalettenPos = String.Empty

        Dim Rec2 As IGenericRecordset
        If Not Info.IsNullOrEmpty(sVersandeinheit) Then
            ' The numeric keys are concatenated directly, while the Versandeinheit text goes
            ' through ToSqlString before it is appended.
            Rec2 = CType(Engine.Mandant.MainDevice, GenericDevice).GenericConnection.OpenRecordset( _
                    "SELECT " & FeldnameInTabelle & "  FROM abaVKPalettenPos WITH(Readuncommitted) where abaVKPalettenPos.Mandant = " & Engine.ManID & " and abaVKPalettenPos.BelID = " & pos.Parent.Handle & " and abaVKPalettenPos.BelPosID = " & pos.Handle & " and abaVKPalettenPos.Versandeinheit = " + sVersandeinheit.ToSqlString, False)
            With Rec2
                If Not (.EOF Or .BOF) Then

                    Rec2.MoveFirst()

                    If Not (.EOF) Then
                        If Not Info.IsNullOrEmpty(Rec2(FeldnameInTabelle)) Then
                            sWertabaVKPalettenPos = ConversionHelper.ToString(Rec2(FeldnameInTabelle))
                        End If
                    End If

                End If
                ' The recordset is closed and disposed here on the normal path. The error path
                ' releases it in the handler.
                .Close()
                .Dispose()
            End With
        End If
        Exit Function
' On failure the result is the column name itself, not String.Empty, and 80891 is stored in
' _mEDIFehler before EDIFehlerZuweisen is called.
Err_sWert:
        ' Rec2 is still Nothing when the error came from OpenRecordset or from building its
        ' arguments, hence the check before Dispose.
        If Rec2 IsNot Nothing Then Rec2.Dispose()
        sWertabaVKPalettenPos = FeldnameInTabelle
        _mEDIFehler = 80891
        EDIFehlerZuweisen()

    End Function
    ''' <summary>
    ''' Runs the same query as sWertabaVKPalettenPos but returns a Double. An empty Versandeinheit,
    ''' an empty value, no row and any error all yield 0, so a stored 0 looks like a failure except
    ''' through _mEDIFehler.
    ''' </summary>
    Function dWertabaVKPalettenPos(ByRef sVersandeinheit As String, _
                                   ByRef FeldnameInTabelle As String, _
                                   ByVal pos As BelegPosition) As Double
        On Error GoTo Err_dWert
        dWertabaVKPalettenPos = 0

        Dim Rec2 As IGenericRecordset
        If Not Info.IsNullOrEmpty(sVersandeinheit) Then
            Rec2 = CType(Engine.Mandant.MainDevice, GenericDevice).GenericConnection.OpenRecordset( _
                    "SELECT " & FeldnameInTabelle & " FROM abaVKPalettenPos WITH(Readuncommitted) where abaVKPalettenPos.Mandant = " & Engine.ManID & " and abaVKPalettenPos.BelID = " & pos.Parent.Handle & " and abaVKPalettenPos.BelPosID = " & pos.Handle & " and abaVKPalettenPos.Versandeinheit = " + sVersandeinheit.ToSqlString, False)
            With Rec2
                If Not (.EOF Or .BOF) Then

                    Rec2.MoveFirst()

                    If Not (.EOF) Then
                        If Not Info.IsNullOrEmpty(Rec2(FeldnameInTabelle)) Then
                            dWertabaVKPalettenPos = ConversionHelper.ToDouble(CType(Rec2(FeldnameInTabelle), Object).ToString)
                        End If
                    End If

                End If
                .Close()
                .Dispose()
            End With
        End If
        Exit Function
Err_dWert:
        If Rec2 IsNot Nothing Then Rec2.Dispose()
        dWertabaVKPalettenPos = 0
        _mEDIFehler = 80891
        EDIFehlerZuweisen()

    End Function
    Function dWertPalette(ByRef lPalID As Integer, _
                                   ByRef FeldnameInTabelle As String) As Double
        On Error GoTo Err_dWert
        dWertPalette = 0

        Dim Rec2 As IGenericRecordset
        If Not Info.IsNullOrEmpty(lPalID) Then
            Rec2 = CType(Engine.Mandant.MainDevice, GenericDevice).GenericConnection.OpenRecordset( _
                    "SELECT " & FeldnameInTabelle & "   FROM abaPalettenEtiketten WITH(Readuncommitted) where abaPalettenEtiketten.Mandant = " & Engine.ManID & " and abaPalettenEtiketten.PalID = " & lPalID & " and abaPalettenEtiketten.IstGeloescht <> " & -1, False)
            With Rec2
                If Not (.EOF Or .BOF) Then

                    Rec2.MoveFirst()

                    If Not (.EOF) Then
                        If Not Info.IsNullOrEmpty(Rec2(FeldnameInTabelle)) Then
                            dWertPalette = ConversionHelper.ToDouble(Rec2(FeldnameInTabelle))
                        End If
                    End If

                End If
                .Close()
                .Dispose()
            End With
        End If
        Exit Function
' The error path returns 0 and records 80891, as dWertabaVKPalettenPos does.
Err_dWert:

        If Rec2 IsNot Nothing Then Rec2.Dispose()
        dWertPalette = 0
        _mEDIFehler = 80891
        EDIFehlerZuweisen()

    End Function
    ''' <summary>
    ''' Reads from abaVKPaletten with the same four keys as sWertabaVKPalettenPos: Mandant, BelID,
    ''' BelPosID and Versandeinheit. Empty input gives String.Empty, and an error gives the column
    ''' name.
    ''' </summary>
    Function sWertabaVKPaletten(ByRef sVersandeinheit As String, _
                                   ByRef FeldnameInTabelle As String, _
                                   ByVal pos As BelegPosition) As String
        On Error GoTo Err_sWert
        sWertabaVKPaletten = String.Empty

        Dim Rec2 As IGenericRecordset
        If Not Info.IsNullOrEmpty(sVersandeinheit) Then
            Rec2 = CType(Engine.Mandant.MainDevice, GenericDevice).GenericConnection.OpenRecordset( _
                    "SELECT " & FeldnameInTabelle & "   FROM abaVKPaletten WITH(Readuncommitted) where abaVKPaletten.Mandant = " & Engine.ManID & " and abaVKPaletten.BelID = " & pos.Parent.Handle & " and abaVKPaletten.BelPosID = " & pos.Handle & " and abaVKPaletten.Versandeinheit = " + sVersandeinheit.ToSqlString, False)
            With Rec2
                If Not (.EOF Or .BOF) Then

                    Rec2.MoveFirst()

                    If Not (.EOF) Then
                        If Not Info.IsNullOrEmpty(Rec2(FeldnameInTabelle)) Then
                            sWertabaVKPaletten = ConversionHelper.ToString(Rec2(FeldnameInTabelle))
                        End If
                    End If

                End If
                .Close()
                .Dispose()
            End With
        End If
        Exit Function
Err_sWert:

        If Rec2 IsNot Nothing Then Rec2.Dispose()
        sWertabaVKPaletten = FeldnameInTabelle
        _mEDIFehler = 80891
        EDIFehlerZuweisen()

    End Function
    ''' <summary>
    ''' Unlike the VK variants, abaPaletten is filtered only by Mandant and Versandeinheit, so no
    ''' document position is needed. If several rows share that Versandeinheit, the first row the
    ''' server returns is used, and without ORDER BY that row is not fixed.
    ''' </summary>
    Function sWertabaPaletten(ByRef sVersandeinheit As String, _
                                   ByRef FeldnameInTabelle As String) As String
        On Error GoTo Err_sWert
        sWertabaPaletten = String.Empty

        Dim Rec2 As IGenericRecordset
        If Not Info.IsNullOrEmpty(sVersandeinheit) Then
            Rec2 = CType(Engine.Mandant.MainDevice, GenericDevice).GenericConnection.OpenRecordset( _
                    "SELECT " & FeldnameInTabelle & "  FROM abaPaletten WITH(Readuncommitted) where abaPaletten.Mandant = " & Engine.ManID & " and abaPaletten.Versandeinheit = " + sVersandeinheit.ToSqlString, False)
            With Rec2
                If Not (.EOF Or .BOF) Then

                    Rec2.MoveFirst()

                    If Not (.EOF) Then
                        If Not Info.IsNullOrEmpty(Rec2(FeldnameInTabelle)) Then
                            sWertabaPaletten = ConversionHelper.ToString(Rec2(FeldnameInTabelle))
                        End If
                    End If

                End If
                .Close()
                .Dispose()
            End With
        End If
        Exit Function
Err_sWert:

        If Rec2 IsNot Nothing Then Rec2.Dispose()
        sWertabaPaletten = FeldnameInTabelle
        _mEDIFehler = 80891
        EDIFehlerZuweisen()

    End Function
    ''' <summary>
    ''' Returns the field as the raw object from the recordset, without conversion, or Nothing when
    ''' no value is found. The WHERE clause lists the same keys as sWertabaVKPaletten in a different
    ''' order, which does not change the matched rows.
    ''' </summary>
    Function oWertabaVKPaletten(ByRef sVersandeinheit As String, _
                                   ByRef FeldnameInTabelle As String, _
                                   ByVal pos As BelegPosition) As Object
        On Error GoTo Err_sWert
        oWertabaVKPaletten = Nothing

        Dim Rec2 As IGenericRecordset
        If Not Info.IsNullOrEmpty(sVersandeinheit) Then
            Rec2 = CType(Engine.Mandant.MainDevice, GenericDevice).GenericConnection.OpenRecordset( _
                    "SELECT " & FeldnameInTabelle & " FROM abaVKPaletten WITH(Readuncommitted) where abaVKPaletten.Mandant = " & Engine.ManID & " and abaVKPaletten.Versandeinheit = " + sVersandeinheit.ToSqlString & " and abaVKPaletten.BelID = " & pos.Parent.Handle & " and abaVKPaletten.BelPosID = " & pos.Handle, False)
            With Rec2
                If Not (.EOF Or .BOF) Then

                    Rec2.MoveFirst()

                    If Not (.EOF) Then
                        If Not Info.IsNullOrEmpty(Rec2(FeldnameInTabelle)) Then
                            oWertabaVKPaletten = Rec2(FeldnameInTabelle)
                        End If
                    End If

                End If
                .Close()
                .Dispose()
            End With
        End If
        Exit Function
Err_sWert:

        If Rec2 IsNot Nothing Then Rec2.Dispose()
        ' On error the Object result is the column name as a String, so its type then differs from
        ' that of a successfully read field.
        oWertabaVKPaletten = FeldnameInTabelle
        _mEDIFehler = 80891
        EDIFehlerZuweisen()

    End Function
    ''' <summary>
    ''' Object counterpart of sWertabaVKPalettenPos with the same keys. Here pos is passed ByRef,
    ''' but it is only read.
    ''' </summary>
    Function oWertabaVKPalettenPos(ByRef sVersandeinheit As String, _
                                   ByRef FeldnameInTabelle As String, _
                                   ByRef pos As BelegPosition) As Object
        On Error GoTo Err_sWert
        oWertabaVKPalettenPos = Nothing

        Dim Rec2 As IGenericRecordset
        If Not Info.IsNullOrEmpty(sVersandeinheit) Then
            Rec2 = CType(Engine.Mandant.MainDevice, GenericDevice).GenericConnection.OpenRecordset( _
                    "SELECT " & FeldnameInTabelle & "   FROM abaVKPalettenPos WITH(Readuncommitted) where abaVKPalettenPos.Mandant = " & Engine.ManID & " and abaVKPalettenPos.Versandeinheit = " + sVersandeinheit.ToSqlString & " and abaVKPalettenPos.BelID = " & pos.Parent.Handle & " and abaVKPalettenPos.BelPosID = " & pos.Handle, False)
            With Rec2
                If Not (.EOF Or .BOF) Then

                    Rec2.MoveFirst()

                    If Not (.EOF) Then
                        If Not Info.IsNullOrEmpty(Rec2(FeldnameInTabelle)) Then
                            oWertabaVKPalettenPos = Rec2(FeldnameInTabelle)
                        End If
                    End If

                End If
                .Close()
                .Dispose()
            End With
        End If
        Exit Function
Err_sWert:

        If Rec2 IsNot Nothing Then Rec2.Dispose()
        oWertabaVKPalettenPos = FeldnameInTabelle
        _mEDIFehler = 80891
        EDIFehlerZuweisen()

    End Function

    ''' <summary>
    ''' The Select holds only Case Else, so every vlngFunction value raises error 5 and the function
    ''' never returns a value.
    ''' </summary>
    Public Function vntUniversalclsMain(ByVal vlngFunction As Integer, _
                                        ByRef rvntParams() As Object) As Object

        Select Case vlngFunction
            Case Else
                ' Str puts a leading space before a non-negative number and LTrim removes it. For
                ' vlngFunction 7 the message reads "Nicht unterstützte Funktion 7!", while -3
                ' appears as "-3".
                Err.Raise(5, "abaEdi2Tools clsMain (vntUniversal)", "Nicht unterstützte Funktion " & LTrim(Str(vlngFunction)) & "!")
        End Select
    End Function
    '+-------------------------------------------------------------+
    '| Hochsetzen der Segefelder                                   |
    '+-------------------------------------------------------------+
#Region "Hochsetzen der Segmente"
    ''' <summary>
    ''' Each Satz function assigns its argument to the matching clsMain field, BE segments to the
    ''' BeNNNRecord fields and IL segments to the IlNNNRecord fields, replacing the previous value.
    ''' None of them assigns its Boolean result, so each call returns False.
    ''' </summary>
    Function SatzBE050(ByRef xbe050 As EDI_BE050) As Boolean
        Be050Record = xbe050
    End Function
    Function SatzBE100(ByRef xbe100 As EDI_BE100) As Boolean
        Be100Record = xbe100
    End Function
    Function SatzBE105(ByRef xbe105 As EDI_BE105) As Boolean
        Be105Record = xbe105
    End Function
    Function SatzBE120(ByRef xbe120 As EDI_BE120) As Boolean
        Be120Record = xbe120
    End Function
    Function SatzBE200(ByRef xbe200 As EDI_BE200) As Boolean
        Be200Record = xbe200
    End Function
    Function SatzBE205(ByRef xbe205 As EDI_BE205) As Boolean
        Be205Record = xbe205
    End Function
    Function SatzBE280(ByRef xbe280 As EDI_BE280) As Boolean
        Be280Record = xbe280
    End Function
    ''' <summary>
    ''' The IL setters follow the same pattern. A later call for the same segment overwrites the
    ''' earlier one, so each field holds only the last record passed to it.
    ''' </summary>
    Function SatzIL050(ByRef xIL050 As EDI_IL050) As Boolean
        Il050Record = xIL050
    End Function
    Function SatzIL100(ByRef xIL100 As EDI_IL100) As Boolean
        Il100Record = xIL100
    End Function
    Function SatzIL110(ByRef xIL110 As EDI_IL110) As Boolean
        Il110Record = xIL110
    End Function
    Function SatzIL120(ByRef xIL120 As EDI_IL120) As Boolean
        Il120Record = xIL120
    End Function
    Function SatzIL140(ByRef xIL140 As EDI_IL140) As Boolean
        Il140Record = xIL140
    End Function
    Function SatzIL145(ByRef xIL145 As EDI_IL145) As Boolean
        Il145Record = xIL145
    End Function

    Function SatzIL150(ByRef xIL150 As EDI_IL150) As Boolean
        Il150Record = xIL150
    End Function
    Function SatzIL190(ByRef xIL190 As EDI_IL190) As Boolean
        Il190Record = xIL190
    End Function

    Function SatzIL200(ByRef xIL200 As EDI_IL200) As Boolean
        Il200Record = xIL200
    End Function

    Function SatzIL210(ByRef xIL210 As EDI_IL210) As Boolean
        Il210Record = xIL210
    End Function

    Function SatzIL220(ByRef xIL220 As EDI_IL220) As Boolean
        Il220Record = xIL220
    End Function

    Function SatzIL240(ByRef xIL240 As EDI_IL240) As Boolean
        Il240Record = xIL240
    End Function

    Function SatzIL300(ByRef xIl300 As EDI_IL300) As Boolean
        Il300Record = xIl300
    End Function

#End Region

End Class
