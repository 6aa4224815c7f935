' Creates a batch (charge) record for an article and looks up the batch currently in use.
' CreateChargeInternal works in stages on one item. It merges user fields, then picks a numbering
' rule and builds the number. Extension hooks run next, with optional manual input. It then checks
' the number is not empty, not too long and not already stored, and sets release status, expiry,
' production and delivery dates. Inside one database transaction it saves the record, updates the
' production order's last expiry field and creates analyses, then runs a post-save hook.
' CurrentChargeIntern returns a batch number, taken from the production order's template field or
' else from the newest matching batch row.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports System.Text
Imports Renlarex.Core.Tools
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports belnetor.OfficeLine.Erweiterungen.Chargen

Partial Public Class ChargenFunctions

    ''' <summary>
    ''' Returns the same chargenItem object, filled in and possibly saved, or Nothing. Failure
    ''' handling depends on errors: if the caller passes Nothing, a local collection is made and
    ''' failures are rethrown; if the caller passes a collection, failures are recorded in it and
    ''' Nothing is returned. saveCharge controls whether a new record, its analyses and the save
    ''' hooks are written. noRecalc keeps the given number and skips generation, the create hook,
    ''' manual input and expiry calculation. etikettSpool is not read in the body.
    ''' </summary>
    Private Shared Function CreateChargenItemIntern(ByVal man As Mandant,
                                ByVal saveCharge As Boolean,
                                ByVal securityApp As abaEnum.SECURITY_APPS,
                                ByVal chargenItem As ChargenItem,
                                ByVal chargennummerDefault As String,
                                ByVal noRecalc As Boolean,
                                ByVal userProperties As UserDefinedFieldCollection,
                                ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo,
                                Optional ByVal etikettSpool As Boolean = True) As ChargenItem

        ' This check sits outside the Try, so the exception reaches the caller even when an errors
        ' collection was supplied.
        If chargenItem Is Nothing Then Throw New ArgumentNullException("chargenItem")

        Dim Retval As ChargenItem
        ' Marks the errors collection as local; the Catch and the cancel branch use it to choose
        ' between rethrowing and only recording the failure.
        Dim bMyErrors As Boolean = False
        Dim sMsg As String
        Dim sReturnMsg As String
        ' Once true, every guarded step below is skipped; it is also handed to
        ' CreateChargeNumerischeRegel together with bChargeExist.
        Dim bCancel As Boolean = False
        Dim bTransaction As Boolean = False
        Dim iChargenRegel As abaEnumChargen.ChargennummerRegelnArtikel
        Dim bChargeExist As Boolean = False
        ' True when the final number already exists in the database; this turns off saving, the
        ' check and save hooks and the analyses insert, and makes the stored expiry date be
        ' copied.
        Dim bChargeInDatenbank As Boolean = False
        ' Set when the creation date was defaulted to Now, so the production date is not later
        ' derived from the expiry date.
        Dim bGetErstelltDatum As Boolean = False
        Dim dtAuslieferterminHersteller As Date
        Dim dtAuslieferterminZentrallager As Date
        Dim dtAuslieferterminVerkaufsstelle As Date
        Dim dtAuslieferdatum As Date

        If errors Is Nothing Then
            errors = New Renlarex.OfficeLine.Shared.ApplicationStateInfo
            bMyErrors = True
        End If

        With chargenItem
            ' An item without an article number yields Nothing with no error recorded, even when
            ' errors is local.
            If Info.IsNullOrEmpty(.Artikelnummer) Then Return Nothing
        End With

        ' License check for the batch module; on failure the method returns Nothing before
        ' touching the item.
        If Not LicenseProvider.bLicValid(man, abaEnum.SECURITY_APPS.wawiChargen, Nothing, True, errors) Then Return Nothing

        Try
            ' Copies caller values onto the item's user fields with the same name. Only non-blank
            ' values overwrite, so a blank input keeps the item's own value. Names that are not on
            ' the item are not added, and an exception while reading or assigning one field is
            ' ignored so the loop continues.
            If userProperties IsNot Nothing Then
                For Each up As UserDefinedField In chargenItem.UserProperties
                    If userProperties.Contains(up.Name) Then
                        Try
                            If Not String.IsNullOrWhiteSpace(ConversionHelper.ToString(userProperties(up.Name).Value)) Then
                                up.Value = userProperties(up.Name).Value
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If

            bCancel = False
            bChargeExist = False
            bChargeInDatenbank = False
            ' Set only when the create hook asks to keep an existing batch; it then also switches
            ' on noRecalc and lets a number already in the database pass the duplicate check.
            Dim bChargeManuell As Boolean = False

            Dim oArtikel As New belnetor.OfficeLine.Integration.ArtikelHelperOL(man,
                                                                              chargenItem.Artikelnummer,
                                                                              chargenItem.AuspraegungID,
                                                                              Nothing)
            ' Any error while loading the article aborts through the Catch, so no later step runs
            ' for an unknown article or variant.
            If oArtikel.Errors.NumberOfErrors > 0 Then
                Throw New Renlarex.OfficeLine.Shared.OfficeLineException(oArtikel.Errors.GetDescriptionSummary)
            End If

            If Not DateTimeHelper.IsValidDate(chargenItem.ErstelltDatum) Then
                chargenItem.ErstelltDatum = Now
                bGetErstelltDatum = True
            End If
            ' The rule comes from the article's user field, and 0 means unset. With the mandant's
            ' old-style switch on, an unset rule is treated as Numerisch_Artikel_2.
            iChargenRegel = CType(ConversionHelper.ToInt32(oArtikel.UserDefinedProperty("USER_ChargennummerRegel")),
                                    abaEnumChargen.ChargennummerRegelnArtikel)
            If iChargenRegel = 0 Then
                If ConversionHelper.ToBoolean(man.PropertyManager.GetValue(abaEnum.MandantenProperty.abaGLOBAL_ChangeOldStyle)) Then
                    iChargenRegel = abaEnumChargen.ChargennummerRegelnArtikel.Numerisch_Artikel_2
                End If
            End If

            If iChargenRegel = abaEnumChargen.ChargennummerRegelnArtikel.Numerisch_Artikel_2 Or
            iChargenRegel = abaEnumChargen.ChargennummerRegelnArtikel.Numerisch_Artikel_1 Or
            iChargenRegel = abaEnumChargen.ChargennummerRegelnArtikel.Vorlage_Artikel Then
                'Farbrezeptur - Chargennummer Vorlage
                Dim strIndex As String
                Dim iIndex As Integer

                'Zählinhalt gelesen -----------------------------------------------
                If iChargenRegel <> abaEnumChargen.ChargennummerRegelnArtikel.Vorlage_Artikel Then
                    ' Numerisch_Artikel_2 uses one shared counter key "Charge_*", while
                    ' Numerisch_Artikel_1 uses a key per article; for article 4711 the key is
                    ' "Charge_4711".
                    If iChargenRegel = abaEnumChargen.ChargennummerRegelnArtikel.Numerisch_Artikel_2 Then
                        strIndex = "Charge_*"
                    Else
                        strIndex = "Charge_" & chargenItem.Artikelnummer
                    End If
                    ' -1 is passed as the default result, so a returned -1 means no counter was
                    ' read and GetChargenTan is called with 100000 as its start value.
                    iIndex = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.GetLastChargenTan(man, strIndex, -1)
                    If iIndex = -1 Then
                        iIndex = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.GetChargenTan(man, strIndex, 100000)
                    End If
                End If 'iChargenRegel <> abaEnumChargen.ChargennummerRegelnArtikel.Vorlage_Artikel Then

                ' The default number is set first. With noRecalc it stays as the final number;
                ' otherwise it is also passed to CreateChargeNumerischeRegel, whose result
                ' replaces it.
                If Not Info.IsNullOrEmpty(chargennummerDefault) Then
                    chargenItem.Charge = chargennummerDefault
                End If

                ' bCancel and bChargeExist still hold False from the resets above, so in practice
                ' only noRecalc decides whether a number is generated here.
                If Not bCancel And Not bChargeExist And Not noRecalc Then
                    'Chargenvorlage
                    Dim chargennummerPraefix As String = String.Empty
                    Dim chargennummerSuffix As String = String.Empty
                    chargennummerPraefix = ConversionHelper.ToString(oArtikel.UserDefinedProperty("USER_ChargennummerPraefix"))
                    chargennummerSuffix = ConversionHelper.ToString(oArtikel.UserDefinedProperty("USER_ChargennummerSuffix"))
                    ' The result replaces Charge even when empty. An empty number is then filled
                    ' only by the template fallback below or by the create hook, otherwise it
                    ' fails the empty check later.
                    chargenItem.Charge = CreateChargeNumerischeRegel(man, chargenItem.Artikelnummer, chargenItem.AuspraegungID, chargennummerDefault, iChargenRegel, chargennummerPraefix, chargennummerSuffix, bChargeExist, bCancel, errors)

                    If iChargenRegel = abaEnumChargen.ChargennummerRegelnArtikel.Vorlage_Artikel Then
                        ' Under the template rule an empty result falls back to the number and
                        ' expiry date returned by GetMaChargenForUebernahmeInFertigartikel for
                        ' production order FaBelID.
                        If String.IsNullOrWhiteSpace(chargenItem.Charge) Then
                            Dim TMp As ChargenItem
                            TMp = ChargenFunctions.GetMaChargenForUebernahmeInFertigartikel(man, chargenItem.FaBelID)
                            If Not TMp Is Nothing Then
                                chargenItem.Charge = TMp.Charge
                                chargenItem.Verfallsdatum = TMp.Verfallsdatum
                            End If
                        End If
                    End If

                End If 'Not bCancel And Not bChargeExist Then

            ElseIf iChargenRegel = abaEnumChargen.ChargennummerRegelnArtikel.kauf Then
                ' The purchase rule only takes the default number; without one, Charge keeps
                ' whatever the caller put on the item.
                If Not Info.IsNullOrEmpty(chargennummerDefault) Then
                    chargenItem.Charge = chargennummerDefault
                End If

            ElseIf iChargenRegel = abaEnumChargen.ChargennummerRegelnArtikel.KeineLogik Then
                ' Same as the purchase rule. If the number ends up empty, the error text also gets
                ' ErrKeineChargennummerRegel; rule values not handled by any branch leave Charge
                ' as it is.
                If Not Info.IsNullOrEmpty(chargennummerDefault) Then
                    chargenItem.Charge = chargennummerDefault
                End If

            End If 'ChargennummerRegel

            ' Hook Charge_CreateItemChargeCreate may set a number, change the item or cancel; its
            ' errors are copied into errors, and a cancel aborts with error 5100.
            If Not bCancel And Not bChargeExist And Not noRecalc Then
                Dim garritixContext As New GarritixContextChargen(chargenItem)
                garritixContext.Cancel = False
                garritixContext.NoRecalc = noRecalc
                garritixContext.Method = ""
                garritixContext.ChargenRegel = iChargenRegel

                man.ExecuteGARRITIX(RueckverfolgbarkeitGarritixHelper.GetDefinitionListname(belnetor.OfficeLine.Integration.abaEnum.abaGarritixListId.Charge_CreateItemChargeCreate), garritixContext)
                If garritixContext.Errors.Count > 0 Then
                    garritixContext.Errors.CopyTo(errors)
                End If
                If garritixContext.Cancel Then
                    bCancel = True
                    sMsg = My.Resources.ErrAbbruchAusCommonMethod
                    sMsg = String.Format(My.Resources.ErrCreateChargeFailedX0, sMsg)
                    Throw New Renlarex.OfficeLine.Shared.OfficeLineException(5100, sMsg)
                End If
                ' A non-blank number on the context's item marks the batch as existing and clears
                ' an invalid expiry date. UseOldCharge then sets bChargeManuell and noRecalc,
                ' which skips manual input and expiry calculation, lets a stored number pass the
                ' duplicate check and skips the production order update.
                If Not String.IsNullOrEmpty(garritixContext.ChargenItem.Charge) Then
                    bChargeExist = True
                    If DateTimeHelper.IsValidDate(garritixContext.ChargenItem.Verfallsdatum) Then
                    Else
                        garritixContext.ChargenItem.Verfallsdatum = Nothing
                    End If
                    If garritixContext.UseOldCharge Then bChargeManuell = garritixContext.UseOldCharge
                    If bChargeManuell Then noRecalc = True
                End If
            End If

            If errors Is Nothing Then errors = New Renlarex.OfficeLine.Shared.ApplicationStateInfo

            If Not bCancel And Not noRecalc Then
                ' With the article's manual-input flag, the user is asked for the number; a result
                ' that converts to False counts as a user cancel and aborts with 5100.
                Dim iChargennummerManuelleEingabe As Boolean = ConversionHelper.ToBoolean(oArtikel.UserDefinedProperty("USER_ChargennummerManuelleEingabe"))
                If iChargennummerManuelleEingabe Then
                    Dim oOldValue As Object
                    oOldValue = chargenItem.Charge
                    Dim nEingabeOk As Short = Bfct.InputChargennummer(chargenItem.Artikelnummer, chargenItem.Charge)
                    If Not ConversionHelper.ToBoolean(nEingabeOk) Then
                        bCancel = True
                        sMsg = My.Resources.ErrCancelByUser
                        sMsg = String.Format(My.Resources.ErrCreateChargeFailedX0, sMsg)
                        Throw New Renlarex.OfficeLine.Shared.OfficeLineException(5100, sMsg)
                    End If
                    oOldValue = VariantType.Empty
                End If
            End If

            If Not bCancel Then
                ' Every path must end with a number here; an empty one aborts with error 5100.
                If Info.IsNullOrEmpty(chargenItem.Charge) Then
                    bCancel = True

                    'There is no and we won't create charge
                    If iChargenRegel = abaEnumChargen.ChargennummerRegelnArtikel.KeineLogik Then
                        sMsg = String.Format("{0}{1}{2}", My.Resources.ErrChargeEmpty, Environment.NewLine, My.Resources.ErrKeineChargennummerRegel)
                    Else
                        sMsg = My.Resources.ErrChargeEmpty
                    End If
                    sMsg = String.Format(My.Resources.ErrCreateChargeFailedX0, sMsg)
                    Throw New Renlarex.OfficeLine.Shared.OfficeLineException(5100, sMsg)
                End If 'No charge
            End If


            If Not bCancel Then
                ' The limit is 50 characters: a 50-character number passes, a 51-character one
                ' aborts.
                If Len(chargenItem.Charge) > 50 Then
                    bCancel = True
                    sMsg = My.Resources.ErrMaxLengthCharge
                    sMsg = String.Format(My.Resources.ErrCreateChargeFailedX0, sMsg)
                    Throw New Renlarex.OfficeLine.Shared.OfficeLineException(5100, sMsg)
                End If
            End If

            If Not bCancel Then
                ' A number already stored is accepted only when the mandant setting
                ' abaPPS_Chargen_Palingen_WennVorhanden is on or the hook chose to keep the old
                ' batch; otherwise it aborts with ErrChargeX0Exists.
                If belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.ChargeExist(man, chargenItem.Artikelnummer, chargenItem.AuspraegungID, chargenItem.Charge) Then bChargeInDatenbank = True
                If bChargeInDatenbank Then
                    Dim paramChargenemuell As Boolean = ConversionHelper.ToBoolean(man.PropertyManager.GetValue(abaEnum.MandantenProperty.abaPPS_Chargen_Palingen_WennVorhanden, 0))
                    If paramChargenemuell = False And bChargeManuell = False Then
                        bCancel = True
                        sMsg = String.Format(My.Resources.ErrChargeX0Exists, chargenItem.Charge)
                        sMsg = String.Format(My.Resources.ErrCreateChargeFailedX0, sMsg)
                        Throw New Renlarex.OfficeLine.Shared.OfficeLineException(5100, sMsg)
                    End If
                End If
            End If

            If Not bCancel Then
                ' A batch that is not yet released is released by "<System>" when the article
                ' releases at once, or else when the mandant setting
                ' abaCharge_FreigeschaltetImPool is on. A batch already marked released records
                ' the current user as releaser.
                If chargenItem.FreigabeStatus <> belnetor.OfficeLine.Integration.abaEnum.abaFREIGABE_STATUS.CHARGE_FREIGEGEBEN Then
                    If ArtikelChargeSofortFreigeben(man,
                                                    chargenItem.Artikelnummer) Then
                        chargenItem.IstFreigegeben = True
                        chargenItem.FreigabeStatus = belnetor.OfficeLine.Integration.abaEnum.abaFREIGABE_STATUS.CHARGE_FREIGEGEBEN
                        chargenItem.FreigegebenVon = "<System>"
                    Else
                        If ConversionHelper.ToBoolean(man.PropertyManager.GetValue(abaEnum.MandantenProperty.abaCharge_FreigeschaltetImPool, 0)) Then
                            chargenItem.IstFreigegeben = True
                            chargenItem.FreigabeStatus = belnetor.OfficeLine.Integration.abaEnum.abaFREIGABE_STATUS.CHARGE_FREIGEGEBEN
                            chargenItem.FreigegebenVon = "<System>"
                        End If
                    End If
                Else
                    If chargenItem.FreigabeStatus = belnetor.OfficeLine.Integration.abaEnum.abaFREIGABE_STATUS.CHARGE_FREIGEGEBEN Then
                        chargenItem.FreigegebenVon = man.Benutzer.Name
                        chargenItem.FreigabeStatus = belnetor.OfficeLine.Integration.abaEnum.abaFREIGABE_STATUS.CHARGE_FREIGEGEBEN
                    End If
                End If
            End If

            If Not bCancel And Not noRecalc Then
                ' A reused charge keeps the expiry date stored in ELBELORChargen instead of
                ' calculating a new one.
                If bChargeInDatenbank Then
                    'Verfallsdatum den anderen Charge über nehmen
                    Dim clauseBuilder As New StringBuilder
                    clauseBuilder.Append(ChargenItemSql.ChargenItemClause(man, chargenItem.Artikelnummer, chargenItem.AuspraegungID, chargenItem.Charge, True))
                    ' The stored expiry of the existing batch row, selected through
                    ' ChargenItemClause, overwrites any expiry on the item.
                    chargenItem.Verfallsdatum = ConversionHelper.ToDateTime(man.MainDevice.Lookup.GetValue("Verfallsdatum", "ELBELORChargen", clauseBuilder.ToString))
                Else
                    ' For a new number, unless the article is excluded from expiry calculation,
                    ' ChargeCalcMHD runs only when the item has no valid expiry. It aborts only if
                    ' the date is still invalid and the calculation reported errors; otherwise the
                    ' item can go on without an expiry.
                    If Not BasicFunctions.ArtikelOhneMHDBerechnung(man, chargenItem.Artikelnummer) Then
                        Dim errStateInfoVerfallsdatum As New Renlarex.OfficeLine.Shared.ApplicationStateInfo
                        If Not DateTimeHelper.IsValidDate(chargenItem.Verfallsdatum) OrElse chargenItem.Verfallsdatum = Nothing Then chargenItem.Verfallsdatum = ChargeCalcMHD(man, chargenItem.Artikelnummer, chargenItem.ErstelltDatum, chargenItem.Verfallsdatum, chargenItem.FaBelID, errStateInfoVerfallsdatum)
                        If (Not DateTimeHelper.IsValidDate(chargenItem.Verfallsdatum) Or chargenItem.Verfallsdatum = Nothing) And errStateInfoVerfallsdatum.NumberOfErrors > 0 Then
                            bCancel = True
                            sMsg = String.Format("{0} {1}", My.Resources.ErrCalcVerfallsdatum, errStateInfoVerfallsdatum.GetDescriptionSummary)
                            sMsg = String.Format(My.Resources.ErrCreateChargeFailedX0, sMsg)
                            Throw New Renlarex.OfficeLine.Shared.OfficeLineException(5100, sMsg)
                        End If
                    End If
                End If
            End If

            ' With a valid expiry, and only when the creation date was not defaulted above, the
            ' production date is derived from the expiry if the creation date is not valid at this
            ' point.
            If Not bCancel And DateTimeHelper.IsValidDate(chargenItem.Verfallsdatum) Then
                If Not bGetErstelltDatum Then
                    If Not BasicFunctions.ArtikelOhneMHDBerechnung(man, chargenItem.Artikelnummer) Then
                        If Not DateTimeHelper.IsValidDate(chargenItem.ErstelltDatum) Then
                            chargenItem.ErstelltDatum = ChargeCalcProduktionsdatumFromMHD(man, chargenItem.Artikelnummer, chargenItem.Verfallsdatum)
                        End If
                    End If
                End If
            End If

            If Not bCancel And DateTimeHelper.IsValidDate(chargenItem.Verfallsdatum) Then
                ' Delivery dates are computed from creation date and expiry. Invalid results are
                ' reset to the empty Date value before they are copied to the item, so no invalid
                ' delivery date is stored.
                ChargeCalcAusliefertermine(man, chargenItem.Artikelnummer, chargenItem.ErstelltDatum,
                                           chargenItem.Verfallsdatum,
                                           dtAuslieferterminHersteller,
                                           dtAuslieferterminZentrallager,
                                           dtAuslieferterminVerkaufsstelle,
                                           dtAuslieferdatum)
                If Not DateTimeHelper.IsValidDate(dtAuslieferterminHersteller.Date) Then dtAuslieferterminHersteller = Nothing
                If Not DateTimeHelper.IsValidDate(dtAuslieferterminZentrallager.Date) Then dtAuslieferterminZentrallager = Nothing
                If Not DateTimeHelper.IsValidDate(dtAuslieferterminVerkaufsstelle.Date) Then dtAuslieferterminVerkaufsstelle = Nothing
                If Not DateTimeHelper.IsValidDate(dtAuslieferdatum.Date) Then dtAuslieferdatum = Nothing
                chargenItem.AuslieferterminHersteller = dtAuslieferterminHersteller
                chargenItem.AuslieferterminZentrallager = dtAuslieferterminZentrallager
                chargenItem.AuslieferterminVerkaufsstelle = dtAuslieferterminVerkaufsstelle

            End If

            ' Hook Charge_CreateItem_ChargeCheck runs only for new records that will be saved,
            ' with a fresh error collection. Its errors are copied and a cancel aborts before the
            ' transaction opens.
            If Not bCancel And saveCharge And Not bChargeInDatenbank Then
                Dim garritixContext As New GarritixContextChargen(chargenItem)
                garritixContext.Cancel = False
                garritixContext.Errors = New Renlarex.OfficeLine.Shared.ApplicationStateInfo
                man.ExecuteGARRITIX(RueckverfolgbarkeitGarritixHelper.GetDefinitionListname(belnetor.OfficeLine.Integration.abaEnum.abaGarritixListId.Charge_CreateItem_ChargeCheck), garritixContext)
                If garritixContext.Errors.Count > 0 Then
                    garritixContext.Errors.CopyTo(errors)
                End If
                If garritixContext.Cancel Then
                    bCancel = True
                    sMsg = My.Resources.ErrAbbruchAusCommonMethod
                    sMsg = String.Format(My.Resources.ErrCreateChargeFailedX0, sMsg)
                    Throw New Renlarex.OfficeLine.Shared.OfficeLineException(5100, sMsg)
                End If
                If DateTimeHelper.IsValidDate(chargenItem.Verfallsdatum) Then
                Else
                    ' A missing expiry is stored as OLE Automation date zero instead of an invalid
                    ' value.
                    chargenItem.Verfallsdatum = Date.FromOADate(0)
                End If

                garritixContext = Nothing
            End If

            If errors Is Nothing Then errors = New Renlarex.OfficeLine.Shared.ApplicationStateInfo

            ' All following writes share this transaction; bTransaction lets the Finally block
            ' roll back if any of them throws before the commit.
            If Not bCancel Then
                man.MainDevice.GenericConnection.BeginTransaction()
                bTransaction = True
            End If

            If Not bCancel And saveCharge And Not bChargeInDatenbank Then
                'Verwendete Schicht herausfinden
                Dim Schichtnummer As Short = 0
                ' The shift number is copied only when a shift ID is set and the shift loads;
                ' otherwise Schichtnummer on the item stays unchanged.
                If chargenItem.SchichtID > 0 Then
                    Dim oSchicht As New belnetor.OfficeLine.Wawi.RENROZO.Basic.Schicht
                    If oSchicht.bInit(man, chargenItem.SchichtID) Then
                        Schichtnummer = oSchicht.Schichtnummer
                        chargenItem.Schichtnummer = Schichtnummer
                    End If
                    oSchicht = Nothing
                End If

                ' Derives the nullable release flag from status: released and
                ' CHARGE_VERSCHROTTET_ZW_REJ give True, blocked gives False, and any other status
                ' gives Nothing.
                Select Case chargenItem.FreigabeStatus
                    Case belnetor.OfficeLine.Integration.abaEnum.abaFREIGABE_STATUS.CHARGE_FREIGEGEBEN
                        chargenItem.IstFreigegeben = True
                    Case belnetor.OfficeLine.Integration.abaEnum.abaFREIGABE_STATUS.CHARGE_VERSCHROTTET_ZW_REJ
                        chargenItem.IstFreigegeben = True
                    Case belnetor.OfficeLine.Integration.abaEnum.abaFREIGABE_STATUS.CHARGE_GESPERRT
                        chargenItem.IstFreigegeben = False
                    Case Else
                        If chargenItem.IstFreigegeben IsNot Nothing Then chargenItem.IstFreigegeben = Nothing
                End Select

                ' A released batch without a valid release date gets Now. Any other status gets
                ' date zero and an empty releaser, so status, date and releaser stay consistent.
                Select Case chargenItem.FreigabeStatus
                    Case belnetor.OfficeLine.Integration.abaEnum.abaFREIGABE_STATUS.CHARGE_FREIGEGEBEN
                        If Not (DateTimeHelper.IsValidDate(chargenItem.Freigabedatum.Date)) Then
                            chargenItem.Freigabedatum = Now
                        End If
                    Case Else
                        chargenItem.Freigabedatum = Date.FromOADate(0)
                        If Not Info.IsNullOrEmpty(chargenItem.FreigegebenVon) Then
                            chargenItem.FreigegebenVon = ""
                        End If
                End Select

                ' Keeps only the date part of the delivery dates, dropping any time of day.
                chargenItem.AuslieferterminHersteller = chargenItem.AuslieferterminHersteller.Date
                chargenItem.AuslieferterminZentrallager = chargenItem.AuslieferterminZentrallager.Date
                chargenItem.AuslieferterminVerkaufsstelle = chargenItem.AuslieferterminVerkaufsstelle.Date

                Dim bLockTableChargen As Boolean = False

                ' A save failure is wrapped into error 5100 with the original message, and the
                ' Finally block rolls the transaction back.
                Try
                    'Charge anlegen
                    ChargenItemDataProvider.Save(man, chargenItem)
                Catch ex As Exception
                    sMsg = String.Format(My.Resources.ErrCreateChargeFailedX0, ex.Message)
                    Throw New Renlarex.OfficeLine.Shared.OfficeLineException(5100, sMsg)
                End Try
            End If

            If Not bCancel And Not bChargeManuell Then
                ' Writes the expiry into the production order's USER_FALetztesMHD when the item
                ' belongs to an order and has a valid expiry. It runs even without saveCharge or
                ' for a batch already stored, but not when the hook kept an old batch.
                If chargenItem.FaBelID > 0 And DateTimeHelper.IsValidDate(chargenItem.Verfallsdatum) Then
                    Dim fertigungsauftraegeTable As String = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.TableFertigungsauftraege(man, Nothing)
                    Dim s1 As New StringBuilder
                    s1.AppendFormat("UPDATE {0}", fertigungsauftraegeTable)
                    s1.AppendFormat(" SET {0} = {1}", "USER_FALetztesMHD", DateTimeHelper.DateToAdo(chargenItem.Verfallsdatum))

                    s1.AppendFormat(" WHERE (Mandant = {0} AND BelID = {1})", man.Id, chargenItem.FaBelID)
                    Try
                        man.MainDevice.GenericConnection.ExecuteNonQuery(s1.ToString(), False, False)
                    Catch ex As Exception
                        sMsg = String.Format(My.Resources.ErrCreateChargeFailedX0, ex.Message)
                        Throw New Renlarex.OfficeLine.Shared.OfficeLineException(5100, sMsg)
                    End Try
                End If
            End If


            If Not bCancel And saveCharge And Not bChargeInDatenbank Then
                Dim s1 As New StringBuilder
                ' Creates the new batch's analyses from the article's analyses; the arguments are
                ' mandant, article, variant, batch number and -1.
                s1.AppendFormat("EXECUTE [dbo].[abaspInsertAnalysenByArtikelAnalysen] {0}, {1}, {2}, {3}, -1", _
                                         man.Id, SqlStrings.ToSqlString(chargenItem.Artikelnummer), chargenItem.AuspraegungID, SqlStrings.ToSqlString(chargenItem.Charge))
                Try
                    man.MainDevice.GenericConnection.ExecuteNonQuery(s1.ToString(), False, False)
                Catch ex As Exception
                    sMsg = String.Format(My.Resources.ErrCreateChargeFailedX0, ex.Message)
                    Throw New Renlarex.OfficeLine.Shared.OfficeLineException(5100, sMsg)
                End Try
            End If

            If Not bCancel Then
                If bTransaction Then
                    ' Clearing the flag after commit keeps the Finally block from rolling back the
                    ' committed work.
                    man.MainDevice.GenericConnection.CommitTransaction()
                    bTransaction = False
                End If
            End If

            If Not bCancel And saveCharge And Not bChargeInDatenbank Then
                ' Hook Charge_CreateItem_ChargeSaved runs after the commit, so its errors are only
                ' copied into errors and its Cancel is not read; neither undoes the save.
                Dim garritixContext As New GarritixContextChargen(chargenItem)
                man.ExecuteGARRITIX(RueckverfolgbarkeitGarritixHelper.GetDefinitionListname(belnetor.OfficeLine.Integration.abaEnum.abaGarritixListId.Charge_CreateItem_ChargeSaved), garritixContext)
                If garritixContext.Errors.Count > 0 Then
                    garritixContext.Errors.CopyTo(errors)
                End If
            End If

            If Not bCancel Then
                ' Success returns the caller's own object, now carrying number, dates and status.
                Retval = chargenItem
            Else
                ' Cancel branch: rolls back, builds the message from the error summary or the
                ' generic text, and throws only when errors is local; otherwise it returns
                ' Nothing.
                If bTransaction Then
                    man.MainDevice.GenericConnection.RollbackTransaction()
                    bTransaction = False
                End If
                If Info.IsNullOrEmpty(errors.GetDescriptionSummary) Then
                    sMsg = String.Format(My.Resources.ErrCreateChargeFailedX0, sMsg)
                Else
                    sMsg = errors.GetDescriptionSummary
                End If
                If bMyErrors Then Throw New Renlarex.OfficeLine.Shared.OfficeLineException(5100, sMsg)
                Retval = Nothing
            End If
        Catch ex As Exception
            ' With a local collection the original exception is rethrown after the rollback in
            ' Finally. With the caller's collection, the message is recorded as error 5100 with
            ' source "Class::Method" only when no error is recorded yet, so a more specific
            ' earlier error, for example from a hook, stays the only entry.
            If bMyErrors Then
                Throw
            Else
                If errors.NumberOfErrors = 0 Then
                    sMsg = ex.Message
                    errors.AppendErrorWithSource(5100, sMsg, System.Reflection.MethodBase.GetCurrentMethod.ReflectedType.Name & "::" & System.Reflection.MethodBase.GetCurrentMethod.Name)
                End If
            End If
            Retval = Nothing
        Finally
            ' Rolls back a transaction still open after an exception, so a failed save, update or
            ' analyses insert leaves no partial batch.
            If bTransaction Then
                man.MainDevice.GenericConnection.RollbackTransaction()
                bTransaction = False
            End If
        End Try

        Return Retval
    End Function

    ''' <summary>
    ''' Returns the batch number in current use for an article and variant, or an empty string when
    ''' the article is empty or nothing matches. A non-blank USER_ChargePalVorlage on production
    ''' order faID takes precedence over the batch table. Both reads use READUNCOMMITTED, so they do
    ''' not wait for locks and can see uncommitted rows.
    ''' </summary>
    Private Shared Function CurrentChargeIntern(ByVal man As Mandant,
                             ByVal artikel As String,
                             ByVal auspraegungId As Integer,
                             Optional ByVal maschinennummer As String = "",
                             Optional ByVal faID As Integer = 0,
                             Optional ByVal schichtID As Integer = 0) As String


        Dim clauseBuilder As StringBuilder
        Dim s As StringBuilder

        Dim strResult As String = String.Empty
        If Info.IsNullOrEmpty(artikel) Then Return String.Empty

        If faID > 0 Then
            clauseBuilder = New StringBuilder
            clauseBuilder.AppendFormat("Mandant = {0} AND BelId = {1}", man.Id, faID)
            strResult = man.MainDevice.GenericConnection.Lookup.GetString("USER_ChargePalVorlage", "ELBELORPpsFaBelege with (readuncommitted)", clauseBuilder.ToString)
            If Not String.IsNullOrWhiteSpace(strResult) Then Return strResult
        End If

        clauseBuilder = New StringBuilder
        ' Machine, order and shift filters are added only when given. faID must be positive, while
        ' any non-zero shift ID filters, including a negative one.
        clauseBuilder.AppendFormat("(Mandant = {0} AND Artikel = {1} AND AuspraegungID = {2})", man.Id, SqlStrings.ToSqlString(artikel), auspraegungId)

        If maschinennummer <> "" Then clauseBuilder.AppendFormat(" AND {0}", belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.GetClause4Maschinennummer(maschinennummer, "USER_MaschinenNr"))
        If faID > 0 Then clauseBuilder.AppendFormat(" AND ({0} = {1})", "USER_FaBelID", faID)
        If schichtID <> 0 Then clauseBuilder.AppendFormat(" AND ({0} = {1})", "USER_SchichtID", schichtID)

        s = New StringBuilder
        ' The newest USER_ErstelltDatum wins, then the later expiry, then the higher number as a
        ' text sort. For example, two batches with the same creation date and expiry, "A1" and
        ' "A2", return "A2".
        s.AppendFormat("SELECT TOP 1 Charge FROM ELBELORChargen WITH(READUNCOMMITTED) WHERE {0}", clauseBuilder.ToString())
        s.AppendFormat(" ORDER BY {0} DESC", "USER_ErstelltDatum")
        s.Append(", Verfallsdatum DESC")
        s.Append(", Charge DESC")
        Using dr As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(s.ToString())
            If dr.Read Then
                strResult = dr.GetString("Charge")
            End If
        End Using
        Return strResult

    End Function


End Class
