' Adds customer-side release checks to the inherited document release and chooses which account a
' document goes to. CheckBelegFreigaben runs the base check first. For non-supplier capture it
' then runs the stock/reservation check, the credit-limit check and the delivery-block check in
' that order, and stops at the first one that fails. Failures go into the shared Errors collection
' under code 5405. Two dictionaries keep the user's dialog answer per customer account for the
' life of the instance, so an account that appears on several documents is asked only once.
' Dispose empties both dictionaries before the base Dispose runs.
Imports System.Text
Imports Renlarex.OfficeLine.Wawi.BelegEngine

Public Class MdeBelegConverterAbfBelege
    Inherits MdeBelegConverterBaseAbf


    Public Event MeterInit As EventHandler(Of Renlarex.OfficeLine.Engine.TaskMeterInitEventArgs)
    Public Event MeterUpdate As EventHandler(Of Renlarex.OfficeLine.Engine.TaskMeterUpdateEventArgs)
    Public Event MeterRemove As EventHandler(Of EventArgs)
    Public Event StatusSet As EventHandler(Of Renlarex.OfficeLine.Engine.TaskStatusSetEventArgs)
    Public Event StatusReset As EventHandler(Of EventArgs)
    ''' <summary>
    ''' Dialog answers from the credit-limit question, keyed by customer account (A0Konto).
    ''' CheckKreditlimit fills it and reads it back through getMsgResultKreditlimit, so later
    ''' documents for the same account reuse the first answer without asking again.
    ''' </summary>
    Private _msgResultKreditlimit As Dictionary(Of String, Short)
    ''' <summary>
    ''' Same per-account answer cache as the credit-limit one, used by checkLiefersperre and
    ''' getMsgResultLiefersperre.
    ''' </summary>
    Private _msgResultLiefersperre As Dictionary(Of String, Short)

    ''' <summary>
    ''' The caches are created here so they exist before any release check reads or writes them.
    ''' </summary>
    Public Sub New()
        InitializeObjects()
    End Sub

    ''' <summary>
    ''' Adds nothing to the base initialisation and returns its result unchanged.
    ''' </summary>
    Public Overrides Function Initialize(man As Renlarex.OfficeLine.Engine.Mandant,
                                          belegjahr As Short,
                                          mdeBelegart As String,
                                          erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart,
                                          modeAutoFreigabe As MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES,
                                          suppressMessages As Boolean,
                                          message As Renlarex.OfficeLine.Wawi.Basic.Message,
                                          errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo) As Boolean


        Return MyBase.Initialize(man, belegjahr, mdeBelegart, erfassungsart, modeAutoFreigabe, suppressMessages, message, errors)
    End Function

    ''' <summary>
    ''' Returns False as soon as one check rejects the document. Later checks, and any dialogs they
    ''' would show, are then skipped.
    ''' </summary>
    Public Overrides Function CheckBelegFreigaben(ByVal quellBeleg As Object,
                                            ByVal belId As Integer,
                                                  ByVal posIdList As String,
                                                  ByVal allBelege As Boolean) As Boolean
        Try
            ' quellBeleg must be a Beleg. DirectCast throws InvalidCastException for any other
            ' type, and that happens before even the base check runs.
            Dim beleg As Beleg = DirectCast(quellBeleg, Beleg)
            ' The base rules come first. If they reject the document, no stock queries, GARRITIX
            ' hooks or message boxes run.
            If Not MyBase.CheckBelegFreigaben(quellBeleg, belId, posIdList, allBelege) Then Return False

            ' Supplier capture is released on the base checks alone.
            If Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Lieferant Then Return True

            'Check: VK - Lagerbestand & Reservierungen  Kunde:
            If Not CheckLagerbestandReservierungenVk(belId, posIdList) Then Return False

            ' Check: Kreditlimit 
            If Not CheckKreditlimit(beleg, IstSammelbelegFreigabe) Then Return False

            ' Check: Liefersperre 
            If Not checkLiefersperre(beleg, IstSammelbelegFreigabe) Then Return False

            Return True

        Catch ex As Exception
            ' Rethrows with the original stack trace, so callers see the real failure point.
            Throw
        End Try
    End Function


    Public Overrides Function BelegFreigabeAbf(belIdList As String,
                                               posMode As MdeEnum.MDE_BELEGFREIGABE_POS_MODES,
                                               posIdList As String,
                                               allBelege As Boolean,
                                               mdeUser4Beleg As String) As Boolean

        ' Position mode and the MDE user are handled entirely by the base implementation.
        Return MyBase.BelegFreigabeAbf(belIdList, posMode, posIdList, allBelege, mdeUser4Beleg)
    End Function

    ''' <summary>
    ''' A collective account is used only when both IstSammelempfaenger and IstSammelbelegFreigabe
    ''' are True. Otherwise the document's own A0Konto is returned. For example, a collective
    ''' recipient in a non-collective release still gets beleg.A0Konto.
    ''' </summary>
    Public Overrides Function GetBelegEmpfaenger(quellBeleg As Object) As String
        Dim result As String = String.Empty
        Dim beleg As Beleg = DirectCast(quellBeleg, Beleg)

        Try

            If IstSammelempfaenger And IstSammelbelegFreigabe Then
                If Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Lieferant Then
                    'Abruf Pruef Sammellieferant
                    result = Renlarex.Core.Tools.ConversionHelper.ToString(Man.PropertyManager.GetValue(250200445, ""))
                    If Renlarex.Core.Tools.Info.IsNullOrEmpty(result) Then Throw New Renlarex.OfficeLine.Shared.OfficeLineException(My.Resources.Resources.errMdeSammellieferantNotdefined)
                Else
                    'Abruf Pruef Sammelkunde
                    result = Renlarex.Core.Tools.ConversionHelper.ToString(Man.PropertyManager.GetValue(250200446, ""))
                    If Renlarex.Core.Tools.Info.IsNullOrEmpty(result) Then Throw New Renlarex.OfficeLine.Shared.OfficeLineException(My.Resources.Resources.errMdeSammelkundeNotdefined)
                End If
            Else
                result = beleg.A0Konto
            End If

            Return result

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Each cache is cleared and released before the base Dispose runs. The Nothing checks let
    ''' Dispose run more than once without error.
    ''' </summary>
    Public Overrides Sub Dispose()
        If _msgResultKreditlimit IsNot Nothing Then
            _msgResultKreditlimit.Clear()
            _msgResultKreditlimit = Nothing
        End If

        If _msgResultLiefersperre IsNot Nothing Then
            _msgResultLiefersperre.Clear()
            _msgResultLiefersperre = Nothing
        End If

        MyBase.Dispose()
    End Sub

    Private Sub InitializeObjects()
        _msgResultKreditlimit = New Dictionary(Of String, Short)
        _msgResultLiefersperre = New Dictionary(Of String, Short)
    End Sub


    ''' <summary>
    ''' Returns True when release is allowed, and False when the whole-document check or any
    ''' position check reports insufficient stock. It builds a list of affected article numbers in
    ''' the form 'A1', 'A2' and reports it as one error in Errors.
    ''' </summary>
    Private Function CheckLagerbestandReservierungenVk(ByVal belId As Integer,
                                                       ByVal posIdListBeleg As String) As Boolean

        Dim sql As System.Text.StringBuilder
        Dim artNr As String
        Dim agId As Integer
        Dim anzBelPos As Short
        Dim i As Short
        Dim pos As Integer
        Dim strSql As System.Text.StringBuilder
        Dim stlType As Renlarex.OfficeLine.Wawi.Tools.Stuecklistentyp
        Dim anyNegativeStock As Boolean = False
        Dim artCsv As String = String.Empty
        Dim errorList As New Renlarex.OfficeLine.Shared.ApplicationStateInfo

        Try
            anyNegativeStock = False
            ' Supplier capture is also filtered out here, so the method is correct even when
            ' called without the guard in CheckBelegFreigaben.
            If Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Lieferant Then Return True


            ' A missing BehaviourConfiguration counts as False, so the check still runs.
            If If(BehaviourConfiguration?.KeinePruefungLagerbestandReservierungen, False) Then Return True

            ' When this mandant setting is off, the stock check passes without any database
            ' access.
            If Not Renlarex.Core.Tools.ConversionHelper.ToBoolean(Man.PropertyManager.GetValue(250200452)) Then Return True

            'VK-Belegfreigabe zulässig ?
            If Renlarex.Core.Tools.Info.IsNullOrEmpty(posIdListBeleg) Then
                ' 1. Check: Gesamt VK-Beleg
                sql = New StringBuilder
                ' An empty position list means the whole document is checked. A False result from
                ' this SQL function rejects the document but adds no article to the list.
                sql.AppendFormat("SELECT dbo.abaMdeGetIstFreigabeVkBelegZulaessig( {0}, {1} ) AS IstFreigabeVkBelegZulaessig", Man.Id, belId)
                Using rs As Renlarex.OfficeLine.Data.IGenericReader = Man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)
                    If rs.Read Then
                        If Not Renlarex.Core.Tools.ConversionHelper.ToBoolean(rs.GetValue("IstFreigabeVkBelegZulaessig")) Then
                            anyNegativeStock = True
                        End If
                    End If
                    rs.Close()
                End Using

                ' 2. Check: Einzelpositionen
                sql = New StringBuilder
                ' Each returned row marks the document as failing and adds its article number. The
                ' MdeMengeNochFreizugeben > 0 filter keeps out articles that have nothing left to
                ' reserve. DISTINCT stops an article from appearing twice.
                sql.Append("SELECT DISTINCT Artikelnummer FROM abaVwMdeFreigabeMengenVK WITH (ReadUnCommitted)")
                sql.AppendFormat(" WHERE Mandant = {0}", Man.Id)
                sql.AppendFormat("  AND BelID = {0} ", belId)
                sql.Append("  AND IstMdeFreigabeZulaessig = 0")
                sql.Append("  AND (MdeMengeNochFreizugeben > 0)") 'es sollen nur die Fälle als Fehler angezeigt werden, bei denen tatsächlich eine Reservierung vorhanden ist.

                Using rs As Renlarex.OfficeLine.Data.IGenericReader = Man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)
                    While rs.Read
                        anyNegativeStock = True
                        If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(artCsv) Then artCsv &= ", "
                        artCsv &= "'" & rs.GetString("Artikelnummer") & "'"
                    End While
                    rs.Close()
                End Using

            Else

                'Position ist Bestandteil einer einzelnen Abruf-Beleg-Position
                Dim anz As Integer
                ' Two list formats are accepted. If the list contains "::", it is split by commas
                ' and the second "::" field of each entry is the position ID. Otherwise it is
                ' split by semicolons and each entry's BelPosID parameter is read.
                If InStr(1, posIdListBeleg, "::") > 0 Then
                    anz = Renlarex.Core.Tools.Expression.Count(posIdListBeleg, ",")
                Else
                    anz = Renlarex.Core.Tools.Expression.Count(posIdListBeleg, ";")
                End If

                ' CShort throws OverflowException if the count is above 32767.
                anzBelPos = CShort(anz)
                For i = 1 To anzBelPos

                    If InStr(1, posIdListBeleg, "::") > 0 Then
                        pos = Renlarex.Core.Tools.ConversionHelper.ToInt32(
                            Renlarex.Core.Tools.Expression.Parse(Renlarex.Core.Tools.Expression.Parse(posIdListBeleg, i, ","), CShort(2), "::"))

                    Else
                        Dim pl As String = Renlarex.Core.Tools.Expression.Parse(posIdListBeleg, i, ";")
                        ' GetParameter falls back to "0" when BelPosID is missing, so such an
                        ' entry is looked up as position 0.
                        pl = Renlarex.Core.Tools.StringHelper.ReplaceString(pl, ";", ",")
                        pos = Renlarex.Core.Tools.ConversionHelper.ToInt32(
                            Renlarex.Core.Tools.Expression.GetParameter(pl, "BelPosID", "0"))
                    End If

                    strSql = New StringBuilder
                    strSql.AppendFormat("Mandant = {0}", Man.Id)
                    strSql.AppendFormat(" AND BelPosID = {0}", pos)
                    ' All three lookups share the same Mandant/BelPosID filter.
                    stlType = CType(Man.MainDevice.GenericConnection.Lookup.GetInt16("Stuecklistentyp ",
                                                                                          "KHKVKBelegePositionen WITH (ReadUnCommitted)",
                                                                                          strSql.ToString), Renlarex.OfficeLine.Wawi.Tools.Stuecklistentyp)

                    ' Positions of type VertriebStuecklistenkopf are skipped, so only positions of
                    ' any other type are checked against stock.
                    If stlType <> Renlarex.OfficeLine.Wawi.Tools.Stuecklistentyp.VertriebStuecklistenkopf Then
                        artNr = Man.MainDevice.GenericConnection.Lookup.GetString("Artikelnummer",
                                                                                  "KHKVKBelegePositionen WITH (ReadUnCommitted)",
                                                                                  strSql.ToString)
                        agId = Man.MainDevice.GenericConnection.Lookup.GetInt32("AuspraegungID",
                                                                                "KHKVKBelegePositionen WITH (ReadUnCommitted)",
                                                                                strSql.ToString)

                        sql = New StringBuilder
                        ' The article number is quoted with ToSqlString. The characteristic ID
                        ' (agId) is passed as is, so the check runs per article and
                        ' characteristic.
                        sql.AppendFormat("SELECT dbo.abaMdeGetIstFreigabeVkBelegPosZulaessig( {0}, {1}, {2}, {3}  ) AS IstFreigabeVkBelegPosZulaessig",
                                         Man.Id,
                                         belId,
                                         Renlarex.Core.Tools.SqlStrings.ToSqlString(artNr),
                                         agId)
                        Using rs As Renlarex.OfficeLine.Data.IGenericReader = Man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)
                            If rs.Read Then
                                If Not Renlarex.Core.Tools.ConversionHelper.ToBoolean(rs.GetValue("IstFreigabeVkBelegPosZulaessig")) Then
                                    anyNegativeStock = True
                                    'check if commalist contains artnr to take care of same lines after vkf-pos
                                    If InStr(1, artCsv, "'" & artNr & "'", CompareMethod.Text) = 0 Then
                                        If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(artCsv) Then artCsv &= ", "
                                        artCsv &= "'" & artNr & "'"
                                    End If
                                End If
                            End If
                            rs.Close()
                        End Using
                    End If
                Next i
            End If


            ' The error is added whenever the flag is set, even with an empty article list, which
            ' happens when only the whole-document check failed.
            If anyNegativeStock Then
                errorList.AppendError(5405, String.Format(My.Resources.Resources.errVerfuegbareLagerbestandArtikelX0, artCsv))
            Else
                If Not String.IsNullOrEmpty(artCsv) Then
                    errorList.AppendWarning(5405, String.Format(My.Resources.Resources.errVerfuegbareLagerbestandArtikelX0, artCsv))
                End If
            End If

            ' Messages are first gathered in a local ApplicationStateInfo, then copied into the
            ' shared Errors as one summary entry, so a single release adds at most one 5405 entry
            ' from this check.
            If errorList.NumberOfErrors > 0 Then
                Errors.AppendError(5405, errorList.GetDescriptionSummary())
            Else
                If errorList.NumberOfWarnings > 0 Then
                    Errors.AppendWarning(5405, errorList.GetDescriptionSummary())
                End If
            End If

            ' Only the flag decides the result. Warnings never block the release.
            Return Not anyNegativeStock

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the check is turned off in configuration, skipped by the GARRITIX hook,
    ''' run for non-customer capture, or the customer has no credit block. A blocked customer fails
    ''' straight away when messages are suppressed. Otherwise the user is asked once per account,
    ''' and any answer other than 6 rejects the document.
    ''' </summary>
    Private Function CheckKreditlimit(ByVal beleg As Beleg,
                                      ByVal istSammelbeleg As Boolean) As Boolean

        Dim msg As Short
        Dim msgText As String = String.Empty
        Dim isSkipped As Boolean = False

        Try

            If If(BehaviourConfiguration?.KeinePruefungKreditlimit, False) Then Return True

            ' The GARRITIX hook runs before the check. The context starts with SkipKreditlimit
            ' False, so only a hook can skip the check. Cancel returns False without adding an
            ' error here.
            Dim ctx As New GarritixContextMdeBelegConverterAbf(Me, Me.MdeBeleg, beleg, istSammelbeleg, Errors) With {.SkipKreditlimit = False}
            Man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBelegFreigabeAbfBeforeKreditlimit), ctx)
            ' The skip flag is read before the Cancel test and before ctx is released, because the
            ' hook can only pass its result back through the context.
            isSkipped = ctx.SkipKreditlimit

            If ctx.Cancel Then
                ctx = Nothing
                Return False
            End If
            ctx = Nothing

            ' Only customer capture reaches the credit check. Supplier documents and hook-skipped
            ' documents fall through to True.
            If Not isSkipped And Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Kunde Then

                ' Check: getestetes Kundenkonto
                If MdeBasicFunctions.KundenKreditSperre(Man, beleg, MdeBelegart.StandardBelegartKennzeichen) Then
                    msgText = String.Format(My.Resources.Resources.errKundeX0Kreditlimit, beleg.A0Konto)
                    If Not SuppressMessages Then
                        Dim alreadyProcessed As Boolean
                        msg = 0S
                        ' When an answer is cached, msgText keeps the short text. For example, the
                        ' first document for an account logs the wrapped "release anyway"
                        ' question, while a later rejected document for the same account logs only
                        ' the short credit-limit text.
                        alreadyProcessed = getMsgResultKreditlimit(beleg.A0Konto, msg)
                        If alreadyProcessed Then
                            'msg stays the Same
                        Else
                            msgText = String.Format(My.Resources.Resources.msgAchtungX0BelegTrotzdemFreigeben, msgText)
                            ' A literal backslash-n in the resource string is replaced by a real
                            ' line break before the text is shown.
                            msgText = msgText.Replace("\n", Environment.NewLine)
                            msg = _message.DoMessageBox(7, msgText)
                            Try
                                ' Any exception from Add is ignored, and the answer just given is
                                ' still applied to this document.
                                _msgResultKreditlimit.Add(beleg.A0Konto, msg)
                            Catch
                            End Try
                        End If

                        ' The answer is checked whether it came from the cache or from the dialog,
                        ' so a cached refusal rejects every later document for that account.
                        If msg <> 6 Then
                            Errors.AppendError(5405, msgText)
                            Return False
                        End If
                        msg = 0S
                    Else
                        ' With SuppressMessages set, a credit block always rejects the document,
                        ' without a dialog.
                        Errors.AppendError(5405, msgText)
                        Return False
                    End If
                End If
            End If

            Return True

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Follows the same steps as CheckKreditlimit, with a separate hook list, its own skip flag and
    ''' its own answer cache. The block is checked through KundenLiefersperre on the account rather
    ''' than on the whole document.
    ''' </summary>
    Private Function checkLiefersperre(ByVal beleg As Beleg,
                                       ByVal istSammelbeleg As Boolean) As Boolean

        Dim msg As Short
        Dim msgText As String = String.Empty
        Dim isSkipped As Boolean = False

        Try
            If If(BehaviourConfiguration?.KeinePruefungLiefersperre, False) Then Return True

            ' The GARRITIX hook can skip or cancel, the same way as for the credit limit.
            Dim ctx As New GarritixContextMdeBelegConverterAbf(Me, Me.MdeBeleg, beleg, istSammelbeleg, Errors) With {.SkipLiefersperre = False}
            Man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBelegFreigabeAbfBeforeLiefersperre), ctx)
            isSkipped = ctx.SkipLiefersperre

            If ctx.Cancel Then
                ctx = Nothing
                Return False
            End If
            ctx = Nothing

            ' As with the credit limit, the block check applies only to customer capture when no
            ' hook chose to skip it.
            If Not isSkipped And Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Kunde Then
                If MdeBasicFunctions.KundenLiefersperre(Man, beleg.A0Konto, MdeBelegart.StandardBelegartKennzeichen) Then
                    msgText = String.Format(My.Resources.Resources.errKundeX0Liefersperre, beleg.A0Konto)
                    If Not SuppressMessages Then
                        Dim alreadyProcessed As Boolean
                        msg = 0S
                        alreadyProcessed = getMsgResultLiefersperre(beleg.A0Konto, msg)
                        If alreadyProcessed Then
                            'msg stays the Same
                        Else
                            msgText = String.Format(My.Resources.Resources.msgAchtungX0BelegTrotzdemFreigeben, msgText)
                            msgText = msgText.Replace("\n", Environment.NewLine)
                            ' The answer goes into _msgResultLiefersperre, separate from the
                            ' credit-limit answers, so one account can be asked once for each of
                            ' the two blocks.
                            msg = _message.DoMessageBox(7, msgText)

                            Try
                                _msgResultLiefersperre.Add(beleg.A0Konto, msg)
                            Catch
                            End Try
                        End If

                        ' Any answer other than 6, new or cached, adds the error and stops the
                        ' release.
                        If msg <> 6 Then
                            Errors.AppendError(5405, msgText)
                            Return False
                        End If
                        msg = 0S
                    Else
                        Errors.AppendError(5405, msgText)
                        Return False
                    End If
                End If
            End If

            Return True

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' result is written only when the account is found, so the caller must set it beforehand
    ''' (CheckKreditlimit uses 0).
    ''' </summary>
    Private Function getMsgResultKreditlimit(ByVal kto As String, ByRef result As Short) As Boolean
        If _msgResultKreditlimit.ContainsKey(kto) Then
            result = _msgResultKreditlimit(kto)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Like getMsgResultKreditlimit: True means result holds the stored answer, and False leaves
    ''' result as it was.
    ''' </summary>
    Private Function getMsgResultLiefersperre(ByVal kto As String, ByRef result As Short) As Boolean
        If _msgResultLiefersperre.ContainsKey(kto) Then
            result = _msgResultLiefersperre(kto)
            Return True
        End If
        Return False
    End Function
End Class
