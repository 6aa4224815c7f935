' Folds scanner source positions, one call at a time, into a picking document kept in _mdeBeleg.
' ConvertMdeBelegPos2MdeBelegPos asks mdePosExists for a matching position, and
' forceNewMdePosition can veto that match by colour. A match receives the source's open quantity.
' Otherwise a new position is built, with its bins from SetMdePosLagerplatz, then colour or
' priority from mSetPrioAndColorForMdePosition and the memo from mSetMemoForMdePosition. Position
' references are copied or accumulated depending on whether the source and target document types
' carry them. Initialize must run first, because every document-type check reads the stored
' mandant.
Option Explicit On
Option Infer Off

Imports Renlarex.Core.Tools
Imports belnetor.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Integration
Imports belnetor.Sage100.Integration
Imports belnetor.Sage100.Integration.Lager
Imports belnetor.Sage100.Integration.Pps
Imports belnetor.Sage100.Integration.Telrirel
Imports belnetor.Sage100.Wawi.Mde
Imports Renlarex.OfficeLine.Shared.RealTimeData
Imports belnetor.OfficeLine.Erweiterungen.Chargen
Imports belnetor.OfficeLine.Wawi.Extension

''' <summary>
''' Merges positions of handheld-scanner source documents into one picking document. Matching
''' positions are summed, and all others are added as new positions. One installation, recognised by
''' the text "Fenbetec" in a mandant property, uses a priority rule for priority and colour.
''' </summary>
Public Class MdeBelegConverterKomOld
    'Wenn vorgegeben werden soll, dass der MDE-Kommiauftrag die gleiche Farbe wie der bestimmende Sollbeleg (z.B. Lieferschein)
    '(auch bei mehreren verschiedenen Sollbelegen!) erhält, müssen Member _sollbelegFarbe2MdeBelegPosFarbe entsprechend true gesetzt werden!
    Private Const MODULNAME As String = "telvoVelMdeBelegConverterKom"

    ''' <summary>
    ''' Set only by Initialize. Every MdeBelegarten check and the PropertyManager lookup for the
    ''' installation marker read it.
    ''' </summary>
    Private _man As Mandant
    ''' <summary>
    ''' The picking document of the current call, stored at the start of
    ''' ConvertMdeBelegPos2MdeBelegPos. SetMdePosLagerplatz and mdePosExists read it, so they only
    ''' work after that assignment. Dispose disposes whatever document is stored here, even though
    ''' the caller passed it in.
    ''' </summary>
    Private _mdeBeleg As MdeBeleg

    ''' <summary>
    ''' When True, colour matching and colour copying use the colour passed in for the whole source
    ''' document instead of the source position's own colour.
    ''' </summary>
    Private _sollbelegFarbe2MdeBelegPosFarbe As Boolean

    ''' <summary>
    ''' Set by Initialize and disposed by Dispose. Here it is read only in DEBUG builds, for the
    ''' test-article assertions.
    ''' </summary>
    Dim _mdeKommLagerFuellen As MdeKommLagerFuellen

    ''' <summary>
    ''' Does nothing, so Initialize must be called before any conversion.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Read by forceNewMdePosition and mSetPrioAndColorForMdePosition. Set it before converting,
    ''' because it decides both whether positions merge and which colour a position gets.
    ''' </summary>
    Public Property bSollbelegFarbe2MdeBelegPosFarbe() As Boolean
        Get
            Return _sollbelegFarbe2MdeBelegPosFarbe
        End Get
        Set(value As Boolean)
            _sollbelegFarbe2MdeBelegPosFarbe = value
        End Set
    End Property

    ''' <summary>
    ''' Only stores the two references and always returns True when it returns. The Catch rethrows
    ''' unchanged, so the caller sees any exception as is.
    ''' </summary>
    Public Function Initialize(ByVal man As Mandant,
                                mdeKommLagerFuellen As MdeKommLagerFuellen) As Boolean
        Try
            _man = man
            _mdeKommLagerFuellen = mdeKommLagerFuellen

            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Releases the stored picking document and the fill helper, then nulls them, so a second call
    ''' does nothing more. The mandant is only dropped, not disposed.
    ''' </summary>
    Public Overloads Sub Dispose()
        Try
            _man = Nothing

            If Not _mdeBeleg Is Nothing Then
                _mdeBeleg.Dispose()
                _mdeBeleg = Nothing
            End If

            If Not _mdeKommLagerFuellen Is Nothing Then
                _mdeKommLagerFuellen.Dispose()
                _mdeKommLagerFuellen = Nothing
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub 'Dispose

#Region "BelegPosObjekte BelegObjekt übertragen"
    ''' <summary>
    ''' Adds one source position to mdeKomBeleg. The quantity added is (source base quantity minus
    ''' its processed quantity in base units) times teilmengeFaktor. The lagerplatz/herkunfts/ziel
    ''' overrides apply only when greater than 0; otherwise the source's bins are used. Returns
    ''' False when the article could not be initialised on a new position, and True otherwise,
    ''' including for positions that are skipped.
    ''' </summary>
    Public Function ConvertMdeBelegPos2MdeBelegPos(ByVal mdePosSource As MdeBelegPosition, _
                                       ByVal mdeKomBeleg As MdeBeleg, _
                                       ByVal teilmengeFaktor As Double, _
                                       ByVal lagerplatzIdNeu As Integer, _
                                       ByVal herkunftslagerplatzIdNeu As Integer, _
                                       ByVal ziellagerplatzIdNeu As Integer, _
                                       ByVal istUmlagerung As Boolean, _
                                       ByVal farbeIdMdeBelegSource As Integer, _
                                       ByVal farbeIdHexMdeBelegSource As String, _
                                       ByVal memoMdeBelegSource As String, _
                                       ByVal errors As ApplicationStateInfo) As Boolean

        ' Checked first, because the document is stored and its positions are read right away.
        If mdeKomBeleg Is Nothing Then Throw New ArgumentNullException
        Dim i As Integer
        Dim teilmengeBasis As Decimal
        Dim mediumMdePos As MdePositionReferenz
        Dim MdePosRef As MdePositionReferenz
        Dim mdePosRefCh As MdePositionRefCh
        Dim mdePosRefSource As MdePositionReferenz
        Dim iNewMdePos As Integer
        Dim abortProcess As Boolean
        Dim bMdePosExists As Boolean
        Dim bMengeInBelegArtVorbelegt As Boolean

        Try
            ' Stored in a field, because the private helpers take the picking document from
            ' _mdeBeleg rather than from a parameter.
            _mdeBeleg = mdeKomBeleg

            Dim mdeBelPos As MdeBelegPosition
            Dim mdePositionen As MdePositionen = _mdeBeleg.MdePositionen
            abortProcess = False
            bMengeInBelegArtVorbelegt = False

            ' With Nothing from the caller, a local ApplicationStateInfo takes its place, so
            ' AppendError below always has an object to write to.
            If errors Is Nothing Then errors = New ApplicationStateInfo

#If DEBUG = True Then
            If _mdeKommLagerFuellen.ArtikelTestAktiv Then
                If String.Equals(mdePosSource.Artikelnummer, _mdeKommLagerFuellen.ArtikelnummerTest, StringComparison.InvariantCultureIgnoreCase) Then
                    Debug.Assert(_mdeKommLagerFuellen.ArtikelTestAktiv = False, _
                                 "Test aktiv.", _
                                 "Methode: '{0}'  (Artikelnummer: '{1}')", _
                                 System.Reflection.MethodBase.GetCurrentMethod.Name, _mdeKommLagerFuellen.ArtikelnummerTest)
                End If
            End If
#End If

            ' And binds tighter than Or, so article positions are always handled and title
            ' positions only when their base quantity is non-zero. Every other position leaves the
            ' document unchanged and the method returns True.
            If mdePosSource.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Or _
                    mdePosSource.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypTitel And mdePosSource.MengeBasis <> 0 Then
                ' Built for the source article. It converts quantities between quantity types for
                ' the rest of the method, and its errors become an exception before anything is
                ' changed.
                Dim artikelHelper As New ArtikelHelperOL(_man, mdePosSource.Artikelnummer, 0, Nothing)
                If artikelHelper.Errors.NumberOfErrors > 0 _
                    Then Throw New OfficeLineException(artikelHelper.Errors.GetDescriptionSummary)

                bMdePosExists = False
                iNewMdePos = 0
                ' iNewMdePos is reset to 0 here. It receives the index of the first matching
                ' picking position and is only valid when this returns True.
                bMdePosExists = mdePosExists(mdePosSource, iNewMdePos, istUmlagerung, lagerplatzIdNeu, herkunftslagerplatzIdNeu, ziellagerplatzIdNeu, farbeIdMdeBelegSource, farbeIdHexMdeBelegSource)

                If bMdePosExists Then
                    'Update existierende Position
                    mdeBelPos = mdePositionen(iNewMdePos)
                    ' A merged position only gains quantity here. Its bins, prices, memo and user
                    ' fields stay as they were, and only colour or priority can change, through
                    ' the call after this If.
                    With mdeBelPos
                        '-------------------------------
                        'Mengenaktualisierung
                        teilmengeBasis = artikelHelper.GetMenge(mdePosSource.MengeVerarbeitet, MdeEnum.MDE_MENGEART.MDE_MENGEART_BASIS)
                        ' Decimal minus Decimal times a Double yields a Double, so the result is
                        ' cast back. Example: the existing position has base 5 and the source has
                        ' base 12 with 2 processed, factor 1. Then 10 is added, giving 15.
                        .MengeBasis += CType((mdePosSource.MengeBasis - teilmengeBasis) * teilmengeFaktor, Decimal)
                        ' The display quantity is recomputed from the accumulated base quantity in
                        ' the position's own quantity type, not the source's.
                        .Menge = artikelHelper.GetMenge(.MengeBasis, .MengeArt)
                        '-------------------------------
                    End With
                Else
                    'Neue Position erstellen ( Schnittstelle - Überladung auflösen )
                    mdeBelPos = _mdeBeleg.addPosition
                    ' A failed initialisation is recorded with its position index, but processing
                    ' goes on. The new position stays in the document, and the method reports
                    ' False at the end.
                    If Not mdeBelPos.InitArtikel(mdePosSource.Artikelnummer, mdePosSource.AuspraegungID, True) Then
                        errors.AppendError(5001, "Beleg-Übernahme fehlgeschlagen. Pos." & mdePosSource.PosIndex)
                        abortProcess = True
                    End If

                    ' New positions get their bins here. mdePosExists rebuilds the same bins for
                    ' relocations, so both must keep using SetMdePosLagerplatz for merging to keep
                    ' working.
                    SetMdePosLagerplatz(mdeBelPos, mdePosSource, lagerplatzIdNeu, herkunftslagerplatzIdNeu, ziellagerplatzIdNeu)

                    '-------------------------------
                    'Update neu erstellter Position
                    With mdeBelPos
                        MdeBelegConverterBase.SetArtikelBezeichnung(_man, mdeBelPos, mdePosSource)
                        ' Set before Menge is computed two lines below, because GetMenge converts
                        ' the base quantity into this quantity type.
                        .MengeArt = mdePosSource.MengeArt
                        teilmengeBasis = artikelHelper.GetMenge(mdePosSource.MengeVerarbeitet, MdeEnum.MDE_MENGEART.MDE_MENGEART_BASIS)
                        ' Same open-quantity formula as for merging, but assigned rather than
                        ' added, since the position is new. Example: base 8, processed 2, factor
                        ' 0.5 gives 3.
                        .MengeBasis = CType((mdePosSource.MengeBasis - teilmengeBasis) * teilmengeFaktor, Decimal)
                        .Menge = artikelHelper.GetMenge(.MengeBasis, .MengeArt)
                        .Mengeneinheit = mdePosSource.Mengeneinheit
                        .Umrechnungsfaktor = mdePosSource.Umrechnungsfaktor
                        .Dezimalstellen = mdePosSource.Dezimalstellen
                        .Einzelpreis = mdePosSource.Einzelpreis
                        .Rabatt = mdePosSource.Rabatt
                        .Memo = mdePosSource.Memo
                    End With
                    '-------------------------------

                    mSetPrioAndColorForMdePosition(mdeKomBeleg, mdeBelPos, mdePosSource, farbeIdMdeBelegSource, farbeIdHexMdeBelegSource)
                    ' Runs after the source memo was copied above, so a non-blank document memo
                    ' replaces the position memo. Only new positions reach this call.
                    mSetMemoForMdePosition(mdeBelPos, memoMdeBelegSource)

                    ' Any failure while walking the user fields is swallowed, so a position is
                    ' never rejected because of its user fields.
                    Try
                        'Setzen der USER-Properties
                        Dim mdePosSourceUserFields As UserDefinedFieldCollection = mdePosSource.UserProperties
                        Dim mdeBelPosuserFields As UserDefinedFieldCollection = mdeBelPos.UserProperties
                        Dim mdePosSourceUserField As UserDefinedField
                        Dim mdePosUserField As UserDefinedField
                        ' Fields are matched by name. A source field missing from the target, or a
                        ' lookup that throws, leaves mdePosUserField as Nothing and the field is
                        ' skipped.
                        For Each mdePosSourceUserField In mdePosSourceUserFields

                            mdePosUserField = Nothing
                            Try
                                mdePosUserField = mdeBelPosuserFields(mdePosSourceUserField.Name)
                            Catch exInner As Exception
                                'hier: nichts zu tun; wenn das Kopieren versagt, wird der kopiert, ohne dabei ans UserProperty MdePosition zu kommen.
                            End Try

                            If Not mdePosUserField Is Nothing Then
#If DEBUG = True Then
                                If _mdeKommLagerFuellen.ArtikelTestAktiv Then
                                    If String.Equals(mdePosSource.Artikelnummer, _mdeKommLagerFuellen.ArtikelnummerTest, StringComparison.InvariantCultureIgnoreCase) Then
                                        If String.Equals(mdePosSourceUserField.Name, "USER_KommissionierPrio", StringComparison.InvariantCultureIgnoreCase) Then
                                            Debug.Assert(_mdeKommLagerFuellen.ArtikelTestAktiv = False, _
                                                         "Test aktiv.", _
                                                         "Methode: '{0}'  (Artikelnummer: '{1}') " & Environment.NewLine & _
                                                         "--- USER-Properties kopieren ---" & Environment.NewLine & _
                                                         " mdeKomPos.Prio: {2}" & Environment.NewLine & _
                                                         " mdePosSource.Prio: {3}" & Environment.NewLine & _
                                                         " mdeKomPos.FarbeID: {4}" & Environment.NewLine & _
                                                         " Farbe des Quell-MDE-Belegs: {5}" & Environment.NewLine & _
                                                         " mdeKomPos.FarbeIDHex: {4}" & Environment.NewLine & _
                                                         " Farbe Hex des Quell-MDE-Belegs: {5}", _
                                                         System.Reflection.MethodBase.GetCurrentMethod.Name, _mdeKommLagerFuellen.ArtikelnummerTest, _
                                                         mdeBelPos.UserDefinedProperty("USER_KommissionierPrio"), _
                                                         mdePosSource.UserDefinedProperty("USER_KommissionierPrio"), _
                                                         mdeBelPos.FarbeID, _
                                                         farbeIdMdeBelegSource, _
                                                         mdeBelPos.FarbeIDHex, _
                                                         farbeIdHexMdeBelegSource)
                                        End If
                                    End If
                                End If

#End If
                                Try
                                    ' In the installation whose mandant property contains the
                                    ' marker text, the priority field is not copied.
                                    ' mSetPrioAndColorForMdePosition sets it instead with its own
                                    ' comparison. Every other field, and every field elsewhere, is
                                    ' copied by value.
                                    If String.Equals(mdePosSourceUserField.Name, "USER_KommissionierPrio", StringComparison.InvariantCultureIgnoreCase) AndAlso _
                                        Not (InStr(1, ConversionHelper.ToString(_man.PropertyManager.GetValue(1, True)), "Fenbetec", CompareMethod.Text) < 1) Then
                                        'hier: Prio nicht kopieren
                                    Else
                                        mdePosUserField.Value = mdePosSourceUserField.Value
                                    End If
                                Catch exInner As Exception
                                    'hier: nichts zu tun; wenn das Kopieren versagt, wird der kopiert, ohne dabei ans UserProperty MdePosition zu kommen.
                                End Try
                            End If
                        Next
                    Catch exInner As Exception
                        'hier: nichts zu tun; wenn das Kopieren versagt, wird der kopiert, ohne dabei ans UserProperty MdePosition zu kommen.
                    End Try
                End If
                ' Runs for merged and new positions alike. For new positions it is the second run,
                ' now after the user fields have been copied, so the marker-installation priority
                ' rule compares against the copied state.
                mSetPrioAndColorForMdePosition(mdeKomBeleg, mdeBelPos, mdePosSource, farbeIdMdeBelegSource, farbeIdHexMdeBelegSource)

                '-------------------------------
                'Positionsreferenz setzen
                If (MdeBelegarten.MdeBelegartMitPositionsReferenzen(_man, mdePosSource.Parent.MdeBelegKennzeichen)) And _
                    (MdeBelegarten.MdeBelegartMitPositionsReferenzen(_man, mdeKomBeleg.MdeBelegKennzeichen)) Then
                    ' Both document types carry references, so each source reference becomes its
                    ' own new reference on the picking position. The quantity of each reference is
                    ' the open part of the source reference, scaled by the factor.
                    For i = 0 To mdePosSource.MdePosReferenzen.Count - 1
                        mdePosRefSource = mdePosSource.MdePosReferenzen.Item(i)
                        mediumMdePos = mdeBelPos.addMdePositionReferenz
                        With mediumMdePos
                            .ReferenzTyp = mdePosRefSource.ReferenzTyp
                            .ReferenzBelId = mdePosRefSource.ReferenzBelId
                            .Referenznummer = mdePosRefSource.Referenznummer
                            .ReferenzA0Empfaenger = mdePosRefSource.ReferenzA0Empfaenger
                            .ReferenzA1AdressNr = mdePosRefSource.ReferenzA1AdressNr
                            .ReferenzBelPosId = mdePosRefSource.ReferenzBelPosId

                            teilmengeBasis = artikelHelper.GetMenge(mdePosRefSource.MengeVerarbeitet, MdeEnum.MDE_MENGEART.MDE_MENGEART_BASIS)
                            ' Added onto the value addMdePositionReferenz gives the new reference,
                            ' using the same open-quantity formula as the position.
                            .MengeBasis += CType((mdePosRefSource.MengeBasis - teilmengeBasis) * teilmengeFaktor, Decimal)
                            ' Uses the quantity type of the owning picking position, so reference
                            ' and position quantities are expressed in the same unit.
                            .Menge = artikelHelper.GetMenge(.MengeBasis, .Parent.MengeArt)

                            .VorPosId = mdePosRefSource.VorPosId
                            .Liefertermin = mdePosRefSource.Liefertermin

                            If MdeBelegarten.MdeBelegartSollChargenModus(_man, _mdeBeleg.MdeBelegKennzeichen) > 0 Then
                            End If
                        End With
                    Next
                    ' Reached when only the picking document type carries references. All quantity
                    ' then goes to a single reference on the position.
                    mdePosRefSource = Nothing

                ElseIf MdeBelegarten.MdeBelegartMitPositionsReferenzen(_man, _mdeBeleg.MdeBelegKennzeichen) Then
                    'Position-Referenz prüfen
                    If mdeBelPos.MdePosReferenzen.Count > 0 Then
                        ' Only the first existing reference is used. Repeated merges keep adding
                        ' to this one entry.
                        MdePosRef = mdeBelPos.MdePosReferenzen.Item(0)
                    Else
                        'Position-Referenz neu erstellen
                        MdePosRef = mdeBelPos.addMdePositionReferenz
                        With MdePosRef
                            ' A blank reference with no source document. It exists only so that
                            ' the position's quantity is mirrored in a reference.
                            .ReferenzTyp = ""
                            .ReferenzBelId = 0
                            .Referenznummer = ""
                            .ReferenzBelPosId = 0
                            .VorPosId = 0
                        End With
                    End If
                    'Mengenaktualisierung

                    With MdePosRef
                        ' Same open-quantity formula as for the position. Example: base 10,
                        ' processed 4, factor 0.5 adds 3 to the reference and to the position.
                        .MengeBasis += CType((mdePosSource.MengeBasis - teilmengeBasis) * teilmengeFaktor, Decimal)
                        .Menge = artikelHelper.GetMenge(.MengeBasis, .Parent.MengeArt)

                        If MdeBelegarten.MdeBelegartSollChargenModus(_man, _mdeBeleg.MdeBelegKennzeichen) > 0 Then
                        End If
                    End With
                    '------------------------------- 
                End If
                mdePosRefCh = Nothing
                MdePosRef = Nothing
                '-------------------------------
                mdeBelPos = Nothing
                artikelHelper = Nothing
            End If

            ' Only the InitArtikel failure sets this, so a skipped position still returns True.
            If abortProcess Then
                Return False
            End If

            Return True

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Decides the bins of a picking position from the type of the picking document (_mdeBeleg) and
    ''' of the source's document. An override greater than 0 replaces the source value. For EK/VK or
    ''' other targets only LagerplatzID is set. For stock-movement, picking or PPS targets both
    ''' HerkunftsLPKennung and LagerplatzID are set.
    ''' </summary>
    Private Sub SetMdePosLagerplatz(ByVal oMdePos As MdeBelegPosition, _
                                   ByVal mdePosSource As MdeBelegPosition, _
                                   ByVal lagerplatzIdNeu As Integer, _
                                   ByVal herkunftslagerplatzIdNeu As Integer, _
                                   ByVal ziellagerplatzIdNeu As Integer)

        With oMdePos
            ' EK or VK picking document: only the single bin is used.
            If MdeBelegarten.MdeBelegartIstEK(_man, _mdeBeleg.MdeBelegKennzeichen) Or _
                MdeBelegarten.MdeBelegartIstVK(_man, _mdeBeleg.MdeBelegKennzeichen) Then
                If MdeBelegarten.MdeBelegartIstEK(_man, mdePosSource.Parent.MdeBelegKennzeichen) Or _
                    MdeBelegarten.MdeBelegartIstVK(_man, mdePosSource.Parent.MdeBelegKennzeichen) Then
                    If lagerplatzIdNeu > 0 Then 'aktualisiert
                        .LagerplatzID = lagerplatzIdNeu
                    Else 'orig
                        .LagerplatzID = mdePosSource.LagerplatzID
                    End If
                ElseIf MdeBelegarten.MdeBelegartIstLagerbewegung(_man, mdePosSource.Parent.MdeBelegKennzeichen) Or _
                        MdeBelegarten.MdeBelegartIstKommissionierung(_man, mdePosSource.Parent.MdeBelegKennzeichen) Or _
                        MdeBelegarten.MdeBelegartIstPPS(_man, mdePosSource.Parent.MdeBelegKennzeichen) Then
                    If lagerplatzIdNeu > 0 Then 'aktualisiert
                        .LagerplatzID = lagerplatzIdNeu
                    Else 'orig
                        ' Without an override, the bin is filled only while still empty. The
                        ' source bin comes first, then the source's origin bin as a second
                        ' fallback.
                        If Info.IsNullOrEmpty(.LagerplatzID) Then .LagerplatzID = mdePosSource.LagerplatzID
                        If Info.IsNullOrEmpty(.LagerplatzID) Then .LagerplatzID = mdePosSource.HerkunftsLPKennung
                    End If
                Else
                    If lagerplatzIdNeu > 0 Then 'aktualisiert
                        .LagerplatzID = lagerplatzIdNeu
                    Else 'orig
                        .LagerplatzID = mdePosSource.LagerplatzID
                    End If
                End If
            ElseIf MdeBelegarten.MdeBelegartIstLagerbewegung(_man, _mdeBeleg.MdeBelegKennzeichen) Or _
                    MdeBelegarten.MdeBelegartIstKommissionierung(_man, _mdeBeleg.MdeBelegKennzeichen) Or _
                    MdeBelegarten.MdeBelegartIstPPS(_man, _mdeBeleg.MdeBelegKennzeichen) Then
                ' Example for this branch: a picking target with a VK source, origin override 0
                ' and target override 17. The result is HerkunftsLPKennung = source LagerplatzID
                ' and LagerplatzID = 17.
                If MdeBelegarten.MdeBelegartIstEK(_man, mdePosSource.Parent.MdeBelegKennzeichen) Or _
                    MdeBelegarten.MdeBelegartIstVK(_man, mdePosSource.Parent.MdeBelegKennzeichen) Then
                    If herkunftslagerplatzIdNeu > 0 Then 'aktualisiert
                        .HerkunftsLPKennung = herkunftslagerplatzIdNeu
                    Else 'orig
                        .HerkunftsLPKennung = mdePosSource.LagerplatzID
                    End If
                    If ziellagerplatzIdNeu > 0 Then 'aktualisiert
                        .LagerplatzID = ziellagerplatzIdNeu
                    Else 'orig
                        .LagerplatzID = mdePosSource.LagerplatzID
                    End If
                ElseIf MdeBelegarten.MdeBelegartIstLagerbewegung(_man, mdePosSource.Parent.MdeBelegKennzeichen) Or _
                        MdeBelegarten.MdeBelegartIstKommissionierung(_man, mdePosSource.Parent.MdeBelegKennzeichen) Or _
                        MdeBelegarten.MdeBelegartIstPPS(_man, mdePosSource.Parent.MdeBelegKennzeichen) Then
                    ' A movement-type source supplies its own origin bin here, whereas an EK/VK
                    ' source supplies its plain bin as the origin.
                    If herkunftslagerplatzIdNeu > 0 Then 'aktualisiert
                        .HerkunftsLPKennung = herkunftslagerplatzIdNeu
                    Else 'orig
                        .HerkunftsLPKennung = mdePosSource.HerkunftsLPKennung
                    End If
                    If ziellagerplatzIdNeu > 0 Then 'aktualisiert
                        .LagerplatzID = ziellagerplatzIdNeu
                    Else 'orig
                        .LagerplatzID = mdePosSource.LagerplatzID
                    End If
                End If
            Else
                ' For a target of any other type, the bin rule is the same as for EK/VK targets.
                If lagerplatzIdNeu > 0 Then 'aktualisiert
                    .LagerplatzID = lagerplatzIdNeu
                Else
                    .LagerplatzID = mdePosSource.LagerplatzID
                End If
            End If

        End With

    End Sub

    ''' <summary>
    ''' Looks through the picking positions in order and reports the first one that may take the
    ''' source's quantity. Its index is returned through lMdePosExist, which stays 0 when none
    ''' matches. The function's own name holds the result, so an empty document, or no match,
    ''' returns False.
    ''' </summary>
    Private Function mdePosExists(ByVal mdePosSource As MdeBelegPosition, _
                                    ByRef lMdePosExist As Integer, _
                                    ByVal istUmlagerung As Boolean, _
                                    ByVal lagerplatzIdNeu As Integer, _
                                    ByVal herkunftslagerplatzIdNeu As Integer, _
                                    ByVal ziellagerplatzIdNeu As Integer, _
                                    ByVal farbeIdMdeBelegSource As Integer, _
                                    ByVal farbeIdHexMdeBelegSource As String) As Boolean


        ' Reset first, so callers never see a stale index when nothing matches.
        lMdePosExist = 0

        Try
            Dim mdeBelPos As MdeBelegPosition
            Dim mdePositionen As MdePositionen = _mdeBeleg.MdePositionen
            ' The checks are chained: each one runs only while the previous ones held, and the
            ' first failure rejects this candidate.
            For i As Integer = 0 To mdePositionen.Count - 1
                mdeBelPos = mdePositionen(i)
                'fangfrage Artikelnummer - mdeKomPos.Artikelnummer vs. mdePosSource.Artikelnummer.
                mdePosExists = True
                ' Article number and characteristic must both be equal. Then follow quantity type,
                ' unit, conversion factor, prices, the two obligation flags and the bins.
                If mdePosExists Then mdePosExists = (mdePosSource.Artikelnummer = mdeBelPos.Artikelnummer)
                If mdePosExists Then mdePosExists = (mdePosSource.AuspraegungID = mdeBelPos.AuspraegungID)
                If mdePosExists Then
                    If mdePosSource.MengeArt <> mdeBelPos.MengeArt Then
                        ' A different quantity type is tolerated only when the picking document
                        ' type allows all quantity types. Otherwise the positions are kept apart.
                        If MdeBelegarten.MdeBelegArt(_man, _mdeBeleg.MdeBelegKennzeichen).MengeArt <> MdeEnum.MDE_MENGEART.MDE_MENGEART_ALL Then
                            mdePosExists = False
                        End If
                    End If
                End If
                If mdePosExists Then mdePosExists = (mdePosSource.Mengeneinheit = mdeBelPos.Mengeneinheit)
                If mdePosExists Then mdePosExists = (mdePosSource.Umrechnungsfaktor = mdeBelPos.Umrechnungsfaktor)

                ' For relocations, price and discount do not keep positions apart. For any other
                ' conversion they must be equal.
                If Not istUmlagerung Then
                    If mdePosExists Then mdePosExists = (mdePosSource.Einzelpreis = mdeBelPos.Einzelpreis)
                    If mdePosExists Then mdePosExists = (mdePosSource.Rabatt = mdeBelPos.Rabatt)
                End If
                ' Positions that differ in either obligation flag are never merged.
                If mdePosExists Then mdePosExists = (mdePosSource.Nachweispflicht = mdeBelPos.Nachweispflicht)
                If mdePosExists Then mdePosExists = (mdePosSource.Chargenpflicht = mdeBelPos.Chargenpflicht)

                If istUmlagerung Then
                    ' For relocations the picking position must lie on the bin and origin bin that
                    ' SetMdePosLagerplatz gives a new position: the override where one is given,
                    ' else the source's bin.
                    Dim mdePosLagerplatz As New MdeBelegPosition
                    SetMdePosLagerplatz(mdePosLagerplatz, mdePosSource, lagerplatzIdNeu, herkunftslagerplatzIdNeu, ziellagerplatzIdNeu)
                    If mdePosExists Then mdePosExists = (mdeBelPos.LagerplatzID = mdePosLagerplatz.LagerplatzID And mdeBelPos.HerkunftsLPKennung = mdePosLagerplatz.HerkunftsLPKennung)
                    ' An override is checked only against candidates that already have a bin. A
                    ' candidate with bin 0 passes this extra check.
                    If lagerplatzIdNeu > 0 Then
                        'Commentare siehe: Sub SetMdePosLagerplatz
                        If mdePosExists Then
                            If mdeBelPos.LagerplatzID > 0 Then
                                mdePosExists = (mdeBelPos.LagerplatzID = lagerplatzIdNeu)
                            End If
                        End If
                    End If
                    ' Same rule for the target-bin override. Example: override 9 and candidate bin
                    ' 4 means no match, while candidate bin 0 still matches.
                    If ziellagerplatzIdNeu > 0 Then
                        If mdePosExists Then
                            If mdeBelPos.LagerplatzID > 0 Then
                                mdePosExists = (mdeBelPos.LagerplatzID = ziellagerplatzIdNeu)
                            End If
                        End If
                    End If
                Else
                    'Commentare siehe: Sub SetMdePosLagerplatz
                    If MdeBelegarten.MdeBelegartIstEK(_man, _mdeBeleg.MdeBelegKennzeichen) Or _
                        MdeBelegarten.MdeBelegartIstVK(_man, _mdeBeleg.MdeBelegKennzeichen) Then
                        ' With a bin override, the source and the picking position must already lie
                        ' on that bin. Without one, both positions must share the same bin.
                        If lagerplatzIdNeu > 0 Then
                            If mdePosExists Then mdePosExists = (mdePosSource.LagerplatzID = lagerplatzIdNeu)
                            If mdePosExists Then mdePosExists = (mdeBelPos.LagerplatzID = lagerplatzIdNeu)
                        Else
                            If mdePosExists Then mdePosExists = (mdePosSource.LagerplatzID = mdeBelPos.LagerplatzID)
                        End If
                    ElseIf MdeBelegarten.MdeBelegartIstLagerbewegung(_man, _mdeBeleg.MdeBelegKennzeichen) Or _
                            MdeBelegarten.MdeBelegartIstKommissionierung(_man, _mdeBeleg.MdeBelegKennzeichen) Or _
                            MdeBelegarten.MdeBelegartIstPPS(_man, _mdeBeleg.MdeBelegKennzeichen) Then
                        ' Stock-movement, picking and PPS targets compare against the target-bin
                        ' override, not the general bin override.
                        If ziellagerplatzIdNeu > 0 Then
                            If mdePosExists Then mdePosExists = (mdePosSource.LagerplatzID = ziellagerplatzIdNeu)
                            If mdePosExists Then mdePosExists = (mdeBelPos.LagerplatzID = ziellagerplatzIdNeu)
                        Else
                            If mdePosExists Then mdePosExists = (mdePosSource.LagerplatzID = mdeBelPos.LagerplatzID)
                        End If
                    Else
                        ' Other target types use the general bin override, like EK/VK.
                        If lagerplatzIdNeu > 0 Then
                            If mdePosExists Then mdePosExists = (mdePosSource.LagerplatzID = lagerplatzIdNeu)
                            If mdePosExists Then mdePosExists = (mdeBelPos.LagerplatzID = lagerplatzIdNeu)
                        Else
                            If mdePosExists Then mdePosExists = (mdePosSource.LagerplatzID = mdeBelPos.LagerplatzID)
                        End If
                    End If
                End If

                ' Applied last, so the colour rule can only split positions that match in every
                ' other respect.
                If mdePosExists Then
                    If Me.forceNewMdePosition(_mdeBeleg, mdeBelPos, mdePosSource, _
                                                farbeIdMdeBelegSource, farbeIdHexMdeBelegSource) Then mdePosExists = False
                End If

                If mdePosExists Then
                    ' The first match wins, so later equal positions are never chosen.
                    lMdePosExist = i
                    Exit For
                End If
            Next i
            mdeBelPos = Nothing

            Return mdePosExists
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns True when a candidate must not be merged because of colour. The reference colour is
    ''' the document-level colour when bSollbelegFarbe2MdeBelegPosFarbe is set, and the source
    ''' position's colour otherwise.
    ''' </summary>
    Private Function forceNewMdePosition(ByVal oMdeKomBeleg As MdeBeleg, _
                                        ByVal mdeKomPos As MdeBelegPosition, _
                                        ByVal mdePosSource As MdeBelegPosition, _
                                        ByVal farbeIdMdeBelegSource As Integer, _
                                        ByVal farbeIdHexMdeBelegSource As String) As Boolean

        Try
            Dim bForceNewPos As Boolean = False
            ' InStr returning less than 1 means "Fenbetec" does not occur (case-insensitive) in the
            ' value read from PropertyManager.
            If InStr(1, ConversionHelper.ToString(_man.PropertyManager.GetValue(1, True)), "Fenbetec", CompareMethod.Text) < 1 Then
                'hier: Nicht Fenbetec

                If Me.bSollbelegFarbe2MdeBelegPosFarbe Then
                    ' Both the numeric colour and the hex colour must differ to force a new
                    ' position. Example: ID 3 against 5 with equal hex strings gives False, so the
                    ' positions merge.
                    bForceNewPos = (farbeIdMdeBelegSource <> CType(mdeKomPos.FarbeID, Integer))
                    bForceNewPos = bForceNewPos And (farbeIdHexMdeBelegSource <> mdeKomPos.FarbeIDHex)
                Else
                    bForceNewPos = (mdePosSource.FarbeID <> CType(mdeKomPos.FarbeID, Integer))
                    bForceNewPos = bForceNewPos And (mdePosSource.FarbeIDHex <> mdeKomPos.FarbeIDHex)
                End If

                Return bForceNewPos

            Else
                'Fenbetec
            End If

            ' Reached only in the marker installation, where bForceNewPos is still False, so
            ' colour never splits positions there.
            Return bForceNewPos

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Gives a picking position its colour and, in the marker installation, its priority. Colour
    ''' values are copied only when set: an ID greater than 0 or a non-blank hex string. Values that
    ''' are not set never clear an existing colour.
    ''' </summary>
    Private Sub mSetPrioAndColorForMdePosition(ByVal mdeKomBeleg As MdeBeleg, _
                                                ByVal mdeKomPos As MdeBelegPosition, _
                                                ByVal mdePosSource As MdeBelegPosition, _
                                                ByVal farbeIdMdeBelegSource As Integer, _
                                                ByVal farbeIdHexMdeBelegSource As String)

#If DEBUG = True Then
        If _mdeKommLagerFuellen.ArtikelTestAktiv Then
            If String.Equals(mdePosSource.Artikelnummer, _mdeKommLagerFuellen.ArtikelnummerTest, StringComparison.InvariantCultureIgnoreCase) Then
                Debug.Assert(_mdeKommLagerFuellen.ArtikelTestAktiv = False, _
                             "Test aktiv.", _
                             "Methode: '{0}'  (Artikelnummer: '{1}') " & Environment.NewLine & _
                             " mdeKomPos.Prio: {2}" & Environment.NewLine & _
                             " mdePosSource.Prio: {3}" & Environment.NewLine & _
                             " mdeKomPos.FarbeID: {4}" & Environment.NewLine & _
                             " mdeKomPos.FarbeIDHex: {5}" & Environment.NewLine & _
                             " Farbe des Quell-MDE-Belegs: {6}" & Environment.NewLine & _
                             " Farbe (Hex) des Quell-MDE-Belegs: {7}", _
                             System.Reflection.MethodBase.GetCurrentMethod.Name, _mdeKommLagerFuellen.ArtikelnummerTest, _
                             mdeKomPos.UserDefinedProperty("USER_KommissionierPrio"), _
                             mdePosSource.UserDefinedProperty("USER_KommissionierPrio"), _
                             mdeKomPos.FarbeID, _
                             mdeKomPos.FarbeIDHex, _
                             farbeIdMdeBelegSource, _
                             farbeIdHexMdeBelegSource)
            End If
        End If
#End If
        Try
            ' Outside the marker installation there is no priority rule, and the colour is always
            ' taken over from the chosen colour source.
            If InStr(1, ConversionHelper.ToString(_man.PropertyManager.GetValue(1, True)), "Fenbetec", CompareMethod.Text) < 1 Then
                'hier: Nicht Fenbetec

                If Me.bSollbelegFarbe2MdeBelegPosFarbe Then
                    If farbeIdMdeBelegSource > 0 Then
                        mdeKomPos.FarbeID = farbeIdMdeBelegSource
                    End If
                    If Not String.IsNullOrWhiteSpace(farbeIdHexMdeBelegSource) Then
                        mdeKomPos.FarbeIDHex = farbeIdHexMdeBelegSource
                    End If
                Else
                    If mdePosSource.FarbeID > 0 Then
                        mdeKomPos.FarbeID = mdePosSource.FarbeID
                    End If
                    If Not String.IsNullOrWhiteSpace(mdePosSource.FarbeIDHex) Then
                        mdeKomPos.FarbeIDHex = mdePosSource.FarbeIDHex
                    End If
                End If

            Else
                'Fenbetec
                Select Case True

                    ' Select Case True takes the first case that is true. Priority and colour
                    ' change only when the source position has a priority.
                    Case Not Info.IsNullOrEmpty(mdePosSource.UserDefinedProperty("USER_KommissionierPrio"))
                        Select Case True

                            ' A picking position without a priority takes the source's priority
                            ' and colour outright.
                            Case Info.IsNullOrEmpty(mdeKomPos.UserDefinedProperty("USER_KommissionierPrio"))
#If DEBUG = True Then
                                If _mdeKommLagerFuellen.ArtikelTestAktiv Then
                                    If String.Equals(mdePosSource.Artikelnummer, _mdeKommLagerFuellen.ArtikelnummerTest, StringComparison.InvariantCultureIgnoreCase) Then
                                        Debug.Assert(_mdeKommLagerFuellen.ArtikelTestAktiv = False, _
                                                     "Test aktiv.", _
                                                     "Methode: '{0}'  (Artikelnummer: '{1}') " & Environment.NewLine & _
                                                     " --- Benutzerfeld '{2}' setzen ---" & Environment.NewLine & _
                                                     " alter Wert: {3}" & Environment.NewLine & _
                                                     " neuer Wert: {4}" & Environment.NewLine & _
                                                     " mdeKomPos.FarbeID " & Environment.NewLine & _
                                                     " alter Wert: {5}" & Environment.NewLine & _
                                                     " neuer Wert: {6}" & Environment.NewLine & _
                                                     " mdeKomPos.FarbeIDHex " & Environment.NewLine & _
                                                     " alter Wert: {7}" & Environment.NewLine & _
                                                     " neuer Wert: {8}", _
                                                     System.Reflection.MethodBase.GetCurrentMethod.Name, _mdeKommLagerFuellen.ArtikelnummerTest, _
                                                     "USER_KommissionierPrio", _
                                                     mdeKomPos.UserDefinedProperty("USER_KommissionierPrio"), mdePosSource.UserDefinedProperty("USER_KommissionierPrio"), _
                                                     mdeKomPos.FarbeID, farbeIdMdeBelegSource, _
                                                     mdeKomPos.FarbeIDHex, farbeIdHexMdeBelegSource)
                                    End If
                                End If
#End If
                                ' The priority is copied before the colour, and both come from the
                                ' same source, so the position's colour always belongs to its
                                ' current priority.
                                mdeKomPos.UserDefinedProperty("USER_KommissionierPrio") = mdePosSource.UserDefinedProperty("USER_KommissionierPrio")
                                If Me.bSollbelegFarbe2MdeBelegPosFarbe Then
                                    If farbeIdMdeBelegSource > 0 Then
                                        mdeKomPos.FarbeID = farbeIdMdeBelegSource
                                    End If
                                    If Not String.IsNullOrWhiteSpace(farbeIdHexMdeBelegSource) Then
                                        mdeKomPos.FarbeIDHex = farbeIdHexMdeBelegSource
                                    End If
                                Else
                                    If mdePosSource.FarbeID > 0 Then
                                        mdeKomPos.FarbeID = mdePosSource.FarbeID
                                    End If
                                    If Not String.IsNullOrWhiteSpace(mdePosSource.FarbeIDHex) Then
                                        mdeKomPos.FarbeIDHex = mdePosSource.FarbeIDHex
                                    End If
                                End If

                            ' A lower or equal number wins. Example: picking priority 2 and source
                            ' 1 means the source's priority and colour are taken over. Picking
                            ' priority 1 and source 3 falls to Case Else.
                            Case ConversionHelper.ToInt16(mdePosSource.UserDefinedProperty("USER_KommissionierPrio")) _
                                            <= ConversionHelper.ToInt16(mdeKomPos.UserDefinedProperty("USER_KommissionierPrio"))
#If DEBUG = True Then
                                If _mdeKommLagerFuellen.ArtikelTestAktiv Then
                                    If String.Equals(mdePosSource.Artikelnummer, _mdeKommLagerFuellen.ArtikelnummerTest, StringComparison.InvariantCultureIgnoreCase) Then
                                        Debug.Assert(_mdeKommLagerFuellen.ArtikelTestAktiv = False, _
                                                     "Test aktiv.", _
                                                     "Methode: '{0}'  (Artikelnummer: '{1}') " & Environment.NewLine & _
                                                     " --- Benutzerfeld '{2}' setzen ---" & Environment.NewLine & _
                                                     " alter Wert: {3}" & Environment.NewLine & _
                                                     " neuer Wert: {4}" & Environment.NewLine & _
                                                     " mdeKomPos.FarbeID " & Environment.NewLine & _
                                                     " alter Wert: {5}" & Environment.NewLine & _
                                                     " neuer Wert: {6}" & Environment.NewLine & _
                                                     " mdeKomPos.FarbeIDHex " & Environment.NewLine & _
                                                     " alter Wert: {7}" & Environment.NewLine & _
                                                     " neuer Wert: {8}", _
                                                     System.Reflection.MethodBase.GetCurrentMethod.Name, _mdeKommLagerFuellen.ArtikelnummerTest, _
                                                     "USER_KommissionierPrio", _
                                                     mdeKomPos.UserDefinedProperty("USER_KommissionierPrio"), mdePosSource.UserDefinedProperty("USER_KommissionierPrio"), _
                                                     mdeKomPos.FarbeID, farbeIdMdeBelegSource, _
                                                     mdeKomPos.FarbeIDHex, farbeIdHexMdeBelegSource)
                                    End If
                                End If
#End If
                                mdeKomPos.UserDefinedProperty("USER_KommissionierPrio") = mdePosSource.UserDefinedProperty("USER_KommissionierPrio")
                                If Me.bSollbelegFarbe2MdeBelegPosFarbe Then
                                    If farbeIdMdeBelegSource > 0 Then
                                        mdeKomPos.FarbeID = farbeIdMdeBelegSource
                                    End If
                                    If Not String.IsNullOrWhiteSpace(farbeIdHexMdeBelegSource) Then
                                        mdeKomPos.FarbeIDHex = farbeIdHexMdeBelegSource
                                    End If
                                Else
                                    If mdePosSource.FarbeID > 0 Then
                                        mdeKomPos.FarbeID = mdePosSource.FarbeID
                                    End If
                                    If Not String.IsNullOrWhiteSpace(mdePosSource.FarbeIDHex) Then
                                        mdeKomPos.FarbeIDHex = mdePosSource.FarbeIDHex
                                    End If
                                End If
                            ' A picking position that already has a smaller priority number keeps
                            ' both its priority and its colour.
                            Case Else
                                'hier: nicht setzen
                                'bewahre mdeBeleg und führende mdePosition mit kleinerer Prio unverändert.
                        End Select

                    ' The remaining cases are reached only when the source position has no
                    ' priority, and each of them leaves the position unchanged.
                    Case Info.IsNullOrEmpty(mdePosSource.Parent.UserDefinedProperty("USER_KommissionierPrio"))
                        'hier: mach nichts

                    Case Info.IsNullOrEmpty(mdePosSource.UserDefinedProperty("USER_KommissionierPrio"))
                        'hier: mach nichts

                    Case Info.IsNullOrEmpty(mdeKomPos.UserDefinedProperty("USER_KommissionierPrio"))
                        'hier: mach nichts

                End Select

            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the position memo with the memo passed in for the source document. A blank or
    ''' whitespace-only value keeps the memo that is already there.
    ''' </summary>
    Private Sub mSetMemoForMdePosition(ByVal mdeKomPos As MdeBelegPosition, _
                                     ByVal memoMdeBelegSource As String)


        Try
            If Not String.IsNullOrWhiteSpace(memoMdeBelegSource) Then mdeKomPos.Memo = memoMdeBelegSource

        Catch ex As Exception
            Throw
        End Try
    End Sub

#End Region ' "BelegPosObjekte BelegObjekt übertragen"

End Class
