' Builds a BehaviorConfiguration that tells the pallet integration how a tracking event affects
' stock: the stock effect, whether pallets split, how pallet stock is checked and whether blocked
' pallets are allowed. Create dispatches on the event type to one builder per source. MDE events
' first read their row from abaMdeBelegArten, choose a target document code, reuse the voucher,
' stock movement, picking or PPS builder, and then lay the MDE row's own flags over the result.
' Voucher and stock movement codes are resolved through the OfficeLine Belegarten and
' Lagerbewegungsart classes, while PPS codes map to fixed profiles. All builders are shared
' functions that keep no state; the Mandant carries the only context.
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.[Shared]
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.OfficeLine.Wawi.Tools

Public Class BehaviourConfigurationDataProvider
    Implements IBehaviourConfigurationDataProvider

    ''' <summary>
    ''' Forwards its arguments unchanged to the shared Create, so the interface path and the shared
    ''' path use the same dispatch and error handling.
    ''' </summary>
    Public Function Create1(man As Mandant, eventType As TrackingEventType, actionKennzeichen As String, errors As ApplicationStateInfo, actionKennzeichenZiel As String) As BehaviorConfiguration Implements IBehaviourConfigurationDataProvider.Create
        Return Create(man, eventType, actionKennzeichen, errors, actionKennzeichenZiel)
    End Function

    Public Shared Function Create(ByVal man As Mandant,
                                ByVal eventType As TrackingEventType,
                                ByVal actionKennzeichen As String, ByVal errors As ApplicationStateInfo, actionKennzeichenZiel As String) As BehaviorConfiguration
        Try
            ' A null or empty code returns a default-constructed configuration before any lookup
            ' can throw.
            If String.IsNullOrEmpty(actionKennzeichen) = True Then
                Return New BehaviorConfiguration
            End If

            ' Event types that are not listed here leave the Select without returning and reach
            ' Return Nothing at the end. PPS passes the code as a String, so the String overload
            ' of getBehaviourConfig4PPSRueckMeldung is the one that gets bound.
            Select Case eventType
                Case TrackingEventType.MDE
                    Return getBehaviourConfig4Mde(man, actionKennzeichen, actionKennzeichenZiel)
                Case TrackingEventType.ArbeitsbelegVK
                    Return getBehaviourConfig4AbfBelege(man, actionKennzeichen, Erfassungsart.VK_Bereich)
                Case TrackingEventType.ArbeitsbelegEK
                    Return getBehaviourConfig4AbfBelege(man, actionKennzeichen, Erfassungsart.EK_Bereich)
                Case TrackingEventType.Lager, TrackingEventType.Packmittel
                    Return getBehaviourConfig4Lager(man, actionKennzeichen)
                Case TrackingEventType.PPS
                    Return getBehaviourConfig4PPSRueckMeldung(man, actionKennzeichen)
            End Select

        Catch ex As Exception
            ' Without an error collector the exception goes back to the caller. With one, the
            ' error is logged into errors and the function returns Nothing, so callers that pass
            ' errors must handle a Nothing result.
            If errors Is Nothing = True Then
                Throw
            End If

            LogError(ex, errors)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Resolves a stock movement type by its code and maps it to a stock effect. Umbuchung is
    ''' tested before Abgang, so a type flagged as both counts as a transfer.
    ''' </summary>
    Private Shared Function getBehaviourConfig4Lager(ByVal man As Mandant, actionKennzeichen As String) As BehaviorConfiguration

        ' TFS 12210

        ' Kennzeichen mit vorgegebener Belegart anlegen und direkt per Kennzeichen abfragen
        ' Keine direkte Belegart mehr abfragen und die Kizeich/Vors-Kenn kontruieren

        Dim lbwArt = New Renlarex.OfficeLine.Wawi.LagerEngine.Lagerbewegungsart(man, BasicFunctions.AppDate)
        ' Assigning the code is the lookup step; the check below treats an empty Bewegungsart read
        ' back afterwards as an unknown code.
        lbwArt.Bewegungsart = actionKennzeichen

        ' End Of TFS 12210

        If String.IsNullOrEmpty(lbwArt.Bewegungsart) = True Then
            ' The failure carries the code in its message; Create then rethrows or logs it,
            ' depending on errors.
            Throw New NullReferenceException($"Lager-Bewegungsart {actionKennzeichen}")
        End If

        Dim config = New BehaviorConfiguration
        ' Transfers and outgoing movements allow pallet splitting, while incoming movements keep
        ' the default Split value.
        If lbwArt.IstUmbuchung = True Then
            config.LagerWirkung = PalettenEnum.PalLagerWirkung.Umbuchung
            config.Split = True

        ElseIf lbwArt.IstAbgang = True Then
            config.LagerWirkung = PalettenEnum.PalLagerWirkung.Abgang
            config.Split = True

        Else
            config.LagerWirkung = PalettenEnum.PalLagerWirkung.Zugang

        End If

        ' Blocked pallets are accepted for every stock movement type, whatever its direction.
        config.GesperrtePalettenZulaessig = True

        Return config

    End Function

    ''' <summary>
    ''' Looks up a sales or purchase voucher type by code within the given entry area and maps the
    ''' sign of its LagerbuchungWirkung to a stock effect: -1 is outgoing, 1 is incoming, and any
    ''' other value, for example 0, means no booking.
    ''' </summary>
    Private Shared Function getBehaviourConfig4AbfBelege(
                                ByVal man As Mandant,
                                actionKennzeichen As String,
                                erfassungsBereich As Erfassungsart) As BehaviorConfiguration

        Dim config = New BehaviorConfiguration

        Dim abfbelBA As Belegarten = New Belegarten()
        Dim abfBelegart As Belegart = abfbelBA.Belegart(man, erfassungsBereich, actionKennzeichen)
        abfbelBA = Nothing

        If abfBelegart.LagerbuchungWirkung = -1 Then
            config.LagerWirkung = PalettenEnum.PalLagerWirkung.Abgang
            config.Split = True
            ' Only outgoing vouchers set a check mode. If the all-users negative-stock setting
            ' returns 0, pallet stock is checked once (Einmalig); any other value checks it every
            ' time (Immer).
            If man.PropertyManager.PropertiesAllUsers.GetLagerwirtschaftLagerbestandNegativ(0) = 0 Then
                config.PalettePruefBestand = PalettenEnum.PalettenBestandCheck.Einmalig
            Else
                config.PalettePruefBestand = PalettenEnum.PalettenBestandCheck.Immer
            End If
        ElseIf abfBelegart.LagerbuchungWirkung = 1 Then
            config.LagerWirkung = PalettenEnum.PalLagerWirkung.Zugang

        Else
            config.LagerWirkung = PalettenEnum.PalLagerWirkung.KeineBuchung

        End If

        config.GesperrtePalettenZulaessig = True

        Return config
    End Function

    ''' <summary>
    ''' Picking uses a fixed transfer profile: no blocked or missing pallets, no negative
    ''' quantities, no splitting or merging, an editable pallet quantity and no storage location
    ''' update. Only the stock check mode follows the negative-stock setting.
    ''' </summary>
    Private Shared Function getBehaviourConfig4Kommisionierung(
                                ByVal man As Mandant) As BehaviorConfiguration

        Dim config = New BehaviorConfiguration


        config.GesperrtePalettenZulaessig = False
        config.IstMengePalettenAenderbar = True
        config.IstPalettenLagerplatzAktualisieren = False
        config.IstVerteiltePalettenZusammenfassen = False
        config.LagerWirkung = PalettenEnum.PalLagerWirkung.Umbuchung
        config.NichtVorhandenePalettenZulaessig = False
        config.PaletteNegativeMengeZulassig = False
        If man.PropertyManager.PropertiesAllUsers.GetLagerwirtschaftLagerbestandNegativ(0) = 0 Then
            config.PalettePruefBestand = PalettenEnum.PalettenBestandCheck.Einmalig
        Else
            config.PalettePruefBestand = PalettenEnum.PalettenBestandCheck.Immer
        End If
        config.Split = False

        Return config
    End Function

    ''' <summary>
    ''' Maps a numeric feedback type. Storno only switches off the stock check, and Baugruppen books
    ''' an outgoing movement without splitting. Any number not listed throws NotSupportedException.
    ''' </summary>
    Private Shared Function getBehaviourConfig4PPSRueckMeldung(
                                ByVal man As Mandant,
                                rueckmeldungsTyp As Short) As BehaviorConfiguration

        Const Storno As Short = 6
        Const SnrEntnahme As Short = 8
        Const WarenZugang As Short = 3
        Const KoppRückmeldung As Short = 5
        Const Baugruppen As Short = 2 ' Artikel-Serienummern -> das ist nicht geschützt

        Dim config = New BehaviorConfiguration

        Select Case rueckmeldungsTyp
            Case Storno ' 6
                config.PalettePruefBestand = PalettenEnum.PalettenBestandCheck.KeinePruefung

            ' These types, like KoppRückmeldung and the literal cases 1, 4 and 7, return the
            ' configuration with its default values.
            Case WarenZugang, SnrEntnahme

            Case Baugruppen
                If man.PropertyManager.PropertiesAllUsers.GetLagerwirtschaftLagerbestandNegativ(0) = 0 Then
                    config.PalettePruefBestand = PalettenEnum.PalettenBestandCheck.Einmalig
                Else
                    config.PalettePruefBestand = PalettenEnum.PalettenBestandCheck.Immer
                End If
                config.LagerWirkung = PalettenEnum.PalLagerWirkung.Abgang
                config.Split = False

            Case KoppRückmeldung

            Case 1, 4

            Case 7

            Case Else
                Throw New NotSupportedException($"RuckmeldungTyp {rueckmeldungsTyp}")
        End Select

        Return config
    End Function

    ''' <summary>
    ''' This String variant is the one reached from Create and from the MDE path. FM and VS book an
    ''' incoming movement without a stock check. MA books an outgoing movement whose check mode
    ''' follows the negative-stock setting. GF1, GF2, AG, SS, WZ and FF neither book nor check.
    ''' </summary>
    Private Shared Function getBehaviourConfig4PPSRueckMeldung(
                        ByVal man As Mandant,
                        rueckmeldungsTyp As String) As BehaviorConfiguration

        Const FinishOrder As String = "FM"
        Const DecrementAsAconsequence As String = "MA"
        Const GF1 As String = "GF1"
        Const GF2 As String = "GF2"
        Const GF3 As String = "AG"
        Const Wiedereinlagerung As String = "SS"
        Const WE As String = "WZ"
        Const decrementOrder As String = "VS"
        Const Freie As String = "FF"

        Dim config = New BehaviorConfiguration

        Select Case rueckmeldungsTyp

            Case FinishOrder
                config.PalettePruefBestand = PalettenEnum.PalettenBestandCheck.KeinePruefung
                config.LagerWirkung = PalettenEnum.PalLagerWirkung.Zugang

            Case DecrementAsAconsequence
                If man.PropertyManager.PropertiesAllUsers.GetLagerwirtschaftLagerbestandNegativ(0) = 0 Then
                    config.PalettePruefBestand = PalettenEnum.PalettenBestandCheck.Einmalig
                Else
                    config.PalettePruefBestand = PalettenEnum.PalettenBestandCheck.Immer
                End If
                config.LagerWirkung = PalettenEnum.PalLagerWirkung.Abgang
                config.Split = False

            Case decrementOrder


                config.PalettePruefBestand = PalettenEnum.PalettenBestandCheck.KeinePruefung
                config.LagerWirkung = PalettenEnum.PalLagerWirkung.Zugang

            Case GF1,
                 GF2


                config.PalettePruefBestand = PalettenEnum.PalettenBestandCheck.KeinePruefung
                config.LagerWirkung = PalettenEnum.PalLagerWirkung.KeineBuchung

            Case GF3, Wiedereinlagerung, WE


                config.PalettePruefBestand = PalettenEnum.PalettenBestandCheck.KeinePruefung
                config.LagerWirkung = PalettenEnum.PalLagerWirkung.KeineBuchung


            Case Freie


                config.PalettePruefBestand = PalettenEnum.PalettenBestandCheck.KeinePruefung
                config.LagerWirkung = PalettenEnum.PalLagerWirkung.KeineBuchung


            ' From Create this exception is rethrown or logged according to errors; from the MDE
            ' path it always propagates.
            Case Else
                Throw New NotSupportedException($"PPS-RückmeldungsTyp '{rueckmeldungsTyp}' wird nicht unterstützt.")
        End Select

        Return config
    End Function

    ''' <summary>
    ''' Reads the MDE document type row with one query. The target voucher code is
    ''' actionKennzeichenZiel, or StandardBelegartKennzeichen when that is empty. The method then
    ''' delegates to the builder of the first true flag, in this fixed order: EK, VK, Lagerbewegung,
    ''' Lagerumbuchung, Kommissionierung, PPS.
    ''' </summary>
    Private Shared Function getBehaviourConfig4Mde(
                        ByVal man As Mandant,
                        actionKennzeichen As String, actionKennzeichenZiel As String) As BehaviorConfiguration

        Dim sql = New System.Text.StringBuilder
        Dim reader As IGenericReader = Nothing

        Dim config As BehaviorConfiguration = Nothing
        Try

            ' Zugriff ohne Belegarten-Klasse wegen Performance mit nur einer DB-Abfrage
            sql.AppendFormat("SELECT * FROM abaMdeBelegArten WITH (Readuncommitted) WHERE Kennzeichen = {0}", SqlStrings.ToSqlString(actionKennzeichen))
            ' The code is quoted through SqlStrings.ToSqlString before it goes into the statement.
            ' The READUNCOMMITTED hint reads without waiting on row locks.
            reader = man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)

            ' No matching row means the MDE code is unknown, which is reported as an
            ' ArgumentException.
            If reader.Read = False Then
                Throw New ArgumentException("MDE-Belegkennzeichen")
            End If

            Dim belegartKZ As String

            If String.IsNullOrEmpty(actionKennzeichenZiel) Then

                belegartKZ = ConversionHelper.ToString(reader("StandardBelegartKennzeichen"))

            Else
                belegartKZ = actionKennzeichenZiel

            End If


            If ConversionHelper.ToBoolean(reader("IstEKBeleg")) = True Then
                config = getBehaviourConfig4AbfBelege(man, belegartKZ, Erfassungsart.EK_Bereich)

            ElseIf ConversionHelper.ToBoolean(reader("IstVKBeleg")) = True Then
                config = getBehaviourConfig4AbfBelege(man, belegartKZ, Erfassungsart.VK_Bereich)

            ElseIf ConversionHelper.ToBoolean(reader("IstLagerbewegung")) = True Then
                config = getBehaviourConfig4Lager(man, belegartKZ)

            ElseIf ConversionHelper.ToBoolean(reader("IstLagerumbuchung")) = True Then
                config = getBehaviourConfig4Lager(man, belegartKZ)

            ElseIf ConversionHelper.ToBoolean(reader("IstKommissionierung")) = True Then
                config = getBehaviourConfig4Kommisionierung(man)

            ElseIf ConversionHelper.ToBoolean(reader("IstPPS")) = True Then
                config = getBehaviourConfig4PPSRueckMeldung(man, belegartKZ)

                ' vorerst nicht unterstützt
            ElseIf ConversionHelper.ToBoolean(reader("IstPpsRueckmeldung")) = True Then
                ' PPS feedback or PPS loading flags set without IstPPS are rejected. A row with
                ' none of the flags set leaves config as Nothing, and a default is created below.
                Throw New NotSupportedException($"MDE Einstellung '{"IstPpsRueckmeldung"}' ohne '{"IstPPS"}' = true wird nicht unterstützt.")

                ' vorerst nicht unterstützt
            ElseIf ConversionHelper.ToBoolean(reader("IstPpsVerladungVK")) = True Then
                Throw New NotSupportedException($"MDE Einstellung '{"IstPpsVerladungVK"}' ohne '{"IstPPS"}' = true wird nicht unterstützt.")

            End If

            ' Angaben für alle Erfassungsarten, die von der MDE-Einstellung gesteuert werden.
            If config Is Nothing = True Then
                config = New BehaviorConfiguration
            End If
            ' The MDE row overrides what the builder set: the stock check, split, location update,
            ' blocked pallets and merging always come from the row. Only LagerWirkung and any
            ' fields not touched here survive from the builder. Example: an EK voucher with
            ' LagerbuchungWirkung -1 first gets Split True, but MitPalettenSplit = 0 sets it back
            ' to False.
            config.OnlineKommisionierungModus = ConversionHelper.ToInt16(reader("OnlineKommissionierungModus"))

            ' The stored Int16 is taken as the numeric value of the PalettenBestandCheck setting.
            config.PalettePruefBestand = ConversionHelper.ToInt16(reader("PruefPalInBest"))
            config.Split = ConversionHelper.ToBoolean(reader("MitPalettenSplit"))

            config.IstPalettenLagerplatzAktualisieren = ConversionHelper.ToBoolean(reader("IstPalettenLagerplatzAktualisieren"))
            config.GesperrtePalettenZulaessig = ConversionHelper.ToBoolean(reader("GesperrtePalettenZulaessig"))
            config.IstVerteiltePalettenZusammenfassen = ConversionHelper.ToBoolean(reader("IstVerteiltePalettenZusammenfassen"))

            Return config

        Catch ex As Exception
            ' Exceptions pass through unchanged. The Finally still releases the reader on every
            ' path, including the early throws above.
            Throw

        Finally
            DisposeReader(reader)

        End Try
    End Function
End Class
