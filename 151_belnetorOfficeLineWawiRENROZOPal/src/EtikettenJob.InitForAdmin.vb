' Prepares a pallet label job from a production order and then publishes it to a label applicator
' as one table row. InitJobForAdminFa checks the order and sets up the article through
' InitJobForAdmin. It then takes the target slot and quantity from the order, or from a given
' stock position, and fills the planned quantity, workstation, employee and shift. In the BRARARIX
' variant it also reads the customer address and a default load carrier, and RefreshKundenArtikel
' fills the label texts. ApplikatorDruckjobFreigeben writes the job's current properties, such as
' Arbeitsplatz, FaId, texts, weights, EANs, customer and carrier, into abaPalEtiApplikator,
' replacing the workstation's earlier row.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic

Imports Renlarex.Core
Imports Renlarex.Core.Tools
Imports Renlarex.Core.Tools.StringHelper
Imports Renlarex.Core.Tools.SqlStrings


Partial Public Class EtikettenJob

#Region "private"
#End Region

#Region "Neue Eigenschaften aus GTIN-Erweiterung"
#End Region

#Region "Neu"

#End Region

    ''' <summary>
    ''' Returns False with no message when faBelId &lt;= 0, False with an error 5003 when the order
    ''' is ended or not released, and True once the job is set up; exceptions propagate to the
    ''' caller.
    ''' </summary>
    Public Function InitJobForAdminFa(ByVal faBelId As Integer,
                                      ByVal faBelPosId As Integer,
                                      ByVal varianteProduktion As String,
                                      Optional ByVal lagerPos As LagerPosition = Nothing,
                                      Optional ByVal errors As ApplicationStateInfo = Nothing,
                                      Optional ByVal artikel As String = "",
                                      Optional ByVal auspraegungId As Integer = 0) As Boolean
        Try
            ' A local object is created so the AppendError calls need no null checks; a caller
            ' that passes Nothing never sees the messages.
            If errors Is Nothing Then errors = New ApplicationStateInfo()

            If faBelId <= 0 Then Return False

            _varianteProduktion = varianteProduktion

            Dim sql As String

            Dim verProdId As DispositionBedarfsverursacher = DispositionBedarfsverursacher.ProduktionsAuftrag

            Dim lagerkennung As String

            Dim fam As Decimal = 0

            ' validation Fa
            sql = "SELECT Artikelnummer, AuspraegungID, IstBeendet, IstEingelastet"
            ' WITH(ReadUncommitted) reads without waiting for locks, so rows still inside open
            ' transactions can be seen.
            sql &= " FROM " & TblFa & " WITH(ReadUncommitted) "
            sql &= " WHERE (Mandant=" & _man.Id & ")"
            sql &= " AND (BelID=" & faBelId & ")"

            Dim faIstBeendet = False
            Dim istEingelastet = False

            ' If no row matches, both flags stay False, so a missing order ends at the
            ' not-released check with message 1007.
            Using rdr = _man.MainDevice.GenericConnection.ExecuteReader(sql)
                If rdr.Read() Then
                    ' The order's article is used only when the caller passed none; a caller-given
                    ' artikel and auspraegungId take precedence.
                    If String.IsNullOrEmpty(artikel) Then
                        artikel = rdr.GetString("Artikelnummer")
                        auspraegungId = rdr.GetInt32("AuspraegungID")
                    End If
                    faIstBeendet = ConversionHelper.ToBoolean(rdr.GetValue("IstBeendet"))
                    istEingelastet = ConversionHelper.ToBoolean(rdr.GetValue("IstEingelastet"))
                End If
            End Using

            If faIstBeendet Then
                Dim msgTxt = LoadResString(1006)
                ' ReplaceString puts the order ID into the resource text; both checks report code
                ' 5003 and differ only in the text.
                msgTxt = ReplaceString(msgTxt, CStr(faBelId))
                errors.AppendError(5003, msgTxt)
                Return False
            End If
            If Not istEingelastet Then
                Dim msgTxt = LoadResString(1007)
                msgTxt = ReplaceString(msgTxt, CStr(faBelId))
                errors.AppendError(5003, msgTxt)
                Return False
            End If

            ' Fa
            InitJobForAdmin(artikel, auspraegungId, EtikettenEnum.PAL_ETI_ASSIST_MODES.PAL_ETI_ASSIST_MODE_PPS, Nothing, Nothing, lagerPos)
            ' FaId is set after the article setup, so the order ID is in place for the lookups and
            ' for ApplikatorDruckjobFreigeben later.
            FaId = faBelId

            sql = "SELECT *"
            sql &= " FROM " & TblFa & " WITH(ReadUncommitted) "
            sql &= " WHERE (Mandant=" & _man.Id & ")"
            sql &= " AND (BelID=" & faBelId & ")"

            Using rdr As IGenericReader = _man.MainDevice.GenericConnection.ExecuteReader(sql)
                If rdr.Read() Then
                    ' VerursacherTyp is read only in BRARARIX; in other variants verProdId stays
                    ' ProduktionsAuftrag, so the address and load carrier branches below are
                    ' skipped.
                    If Me.VarianteProduktion = abaEnum.VAR_PROD_BRARARIX Then
                        verProdId = CType(rdr.GetInt16("VerursacherTyp"), DispositionBedarfsverursacher)
                    End If

                    Dim lp As Integer = rdr.GetInt32("PlatzID")
                    fam = rdr.GetDecimal("Fertigungmenge")

                    Dim istLagerplatzLeer As Boolean = False

                    ' The order's slot is the default target and is replaced further down when a
                    ' stock position is given.
                    ZielLagerplatzId = lp
                    lagerkennung = Lagerplatz2Lagerkennung(_man, lp)

                    Ziellager = lagerkennung
                End If
            End Using

            ' Fa Menge (nicht gestartet)
            Dim mengeGedruckt As Decimal = 0,
                mengeOriginal As Decimal = 0,
                mengeRestGedruckt As Decimal = 0

            Dim mengeGesperrt As Decimal = 0,
                mengeGebucht As Decimal = 0
            ' The quantities come back through ByRef arguments; of these, only mengeRestGedruckt
            ' feeds the calculation below.
            Call New BasicFunctions().PalettenFAGetMengenGedruckt(_man, faBelId, mengeGedruckt, mengeOriginal, mengeRestGedruckt, mengeGesperrt, mengeGebucht)

            Dim mengeFa As Decimal
            Dim mengenart As ArtikelMengenart
            ' Both branches convert the order quantity with MengeLagerUmrechnung; they differ only
            ' in mengenart, which picks the factor and decimals for the final conversion.
            If Me.VarianteProduktion = abaEnum.VAR_PROD_BRARARIX Then
                mengeFa = ArtikelMengen.Transform(fam, MengeLagerUmrechnung, True, MengeBasisNks)
                mengenart = ArtikelMengenart.MengeLagerUmrechnung
            Else
                mengeFa = ArtikelMengen.Transform(fam, MengeLagerUmrechnung, True, MengeBasisNks)
                mengenart = ArtikelMengenart.MengeBasis
            End If

            Dim menge_BereitsGedruckt As Decimal = 0
            Dim menge_Verbleibend As Decimal = 0
            ' Example: an order of 100 with 30 already printed leaves 70; with 120 printed the
            ' result is -20, which the check further down raises to 0.
            menge_Verbleibend = mengeFa - mengeRestGedruckt
            If mengeFa < 0 Then
                mengeFa = 0
            End If

            Dim umrechnung As Decimal = 0
            Dim nks As Short = 4
            ' Example for packaging units: a sales factor of 12 and a packaging factor of 4 give
            ' umrechnung = 48, rounded to MengeVpNks decimals.
            Select Case mengenart
                Case ArtikelMengenart.MengeBasis
                    umrechnung = 1
                    nks = MengeBasisNks
                Case ArtikelMengenart.MengeVerkaufsumrechnung
                    umrechnung = MengeVkUmrechnung
                    nks = MengeVkNks
                Case ArtikelMengenart.MengeVerpackungsumrechnung
                    umrechnung = MengeVkUmrechnung * MengeVpUmrechnung
                    nks = MengeVpNks
                Case ArtikelMengenart.MengeLagerUmrechnung
                    umrechnung = MengeLagerUmrechnung
                    nks = MengeLagerNks
            End Select

            _lagerPos = lagerPos
            ' A given stock position replaces the order values, so the planned quantity then
            ' ignores what has already been printed.
            If _lagerPos IsNot Nothing Then
                ' transform LagerPosition-Menge, ME
                If _lagerPos.Menge = 0 And _lagerPos.MengeBasis <> 0 Then
                    _lagerPos.Menge = ArtikelMengen.Transform(_lagerPos.MengeBasis, umrechnung, False, MengeLagerNks)
                ElseIf _lagerPos.MengeBasis = 0 And _lagerPos.Menge <> 0 Then
                    _lagerPos.MengeBasis = ArtikelMengen.Transform(_lagerPos.Menge, umrechnung, True, MengeBasisNks)
                End If

                ' The target slot and stock ID come from the stock position instead of the order.
                ZielLagerplatzId = _lagerPos.PlatzHandle
                Ziellager = Lagerplatz2Lagerkennung(_man, ZielLagerplatzId)

                fam = _lagerPos.Menge
                mengeFa = _lagerPos.MengeBasis

                menge_BereitsGedruckt = _lagerPos.Menge
                menge_Verbleibend = _lagerPos.MengeBasis

            End If

            ' Keeps a negative remainder (more printed than ordered) from becoming a negative
            ' planned quantity.
            If menge_Verbleibend < 0 Then
                menge_Verbleibend = 0
            End If

            menge_BereitsGedruckt = menge_Verbleibend
            ' When umrechnung is 0 the value is taken unconverted, which avoids transforming by a
            ' zero factor.
            If umrechnung <> 0 Then
                menge_BereitsGedruckt = ArtikelMengen.Transform(menge_Verbleibend, umrechnung, False, nks)
            End If
            ' The planned quantity is the remaining quantity converted into the unit chosen by
            ' mengenart.
            Call SetSollmenge(menge_BereitsGedruckt, mengenart)

            ' Arbeitsplatz
            Dim palleAp = New BasicFunctions().PalettenEtikettenJobGetArbeitsplatz(_man, faBelId, 0)
            ' When no workstation is stored for the order, the job keeps its previous
            ' Arbeitsplatz.
            If Not Info.IsNullOrEmpty(palleAp) Then
                Arbeitsplatz = palleAp
            End If

            Mitarbeiter = belnetor.OfficeLine.Integration.BasicFunctions.Mitarbeiternummer(_man, _man.Benutzer.Name)
            SchichtId = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.CurrentSchichtID(_man)

            ' The customer address is read from the order only when the order has no demand cause
            ' or one of type z_Fa_kann_KVR_sein.
            If Me.VarianteProduktion = abaEnum.VAR_PROD_BRARARIX Then
                If verProdId = DispositionBedarfsverursacher.None _
                Or verProdId = DispositionBedarfsverursacher.z_Fa_kann_KVR_sein Then
                    ReadFaVerursacherVkAdresse() 'B_229592 wenn die Kundendaten von Fa-Fremdadresse und z_Fa_kann_Bestellung_sein stammen, können sie mit JOB_RefreshKundenAdresse_Fa geändert werden
                End If
            End If

            ' The customer article texts that follow use Kunde as it stands after these lookups,
            ' so this order of steps matters.
            FaLookupPpsVerursacherVkBelPosId()

            ' Bezeichnung
            RefreshKundenArtikel(True, Artikelnummer, Me.AuspraegungId, Kunde)

            If Me.VarianteProduktion = abaEnum.VAR_PROD_BRARARIX Then
                If verProdId = DispositionBedarfsverursacher.None _
                Or verProdId = DispositionBedarfsverursacher.z_Fa_kann_KVR_sein Then
                    'B_230000 Lt aus Fa GP_ADs lesen, wenn genau einer hinterlegt ist
                    Dim ltAddedToFaUserProps As Boolean = False

                    ' FaGetDefaultLadungstraeger sets ltAddedToFaUserProps through its ByRef
                    ' argument.
                    Dim defaultLt As Ladungstraeger = Me.FaGetDefaultLadungstraeger(_man, faBelId, ltAddedToFaUserProps)
                    If defaultLt IsNot Nothing Then
                        'B_230075 erste Version war eine Positions-UDF an der FA.
                        'B_230166 daher weiterhin füllen, bis zum VarEnde sollten die UserPropertien wieder entfernt sein
                        SetLadungstraeger(defaultLt.Kennzeichen)
                        ' The length is copied after SetLadungstraeger, so it overrides whatever
                        ' length the carrier selection brought with it.
                        Ladungstraeger.Laenge = defaultLt.Laenge
                        'B_230129 GP_Ad "Ladungstraegerlaenge" kein Rezeptzutat, darf also an der Fa stehen werden
                        If ltAddedToFaUserProps Then Me("USER_PalettenLadungstraegerLange") = defaultLt.Laenge

                        defaultLt = Nothing
                    End If

                End If
            End If

            ' Reached only after every step ran; the early Return False paths above leave the job
            ' partly set up.
            Return True

        Catch ex As Exception
            ' Rethrows the exception unchanged, keeping its stack trace.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Starts the job for an article in the given assist mode: document, position and stock position it belongs to
    ''' (each may be Nothing), the article with its label configuration, and the recipient from the document.
    ''' </summary>
    Private Sub InitJobForAdmin(ByVal artikel As String, ByVal auspraegungId As Integer,
                                ByVal adminMode As EtikettenEnum.PAL_ETI_ASSIST_MODES,
                                ByVal beleg As Beleg, ByVal pos As BelegPosition, ByVal lagerPos As LagerPosition)
        ' The mode, document, position and stock position are stored before SetArtikel and
        ' InitBelegEmpfaenger run.
        AdminModeTmp = adminMode
        _beleg = beleg
        _pos = pos
        _lagerPos = lagerPos
        ' A failed article setup is raised as an OfficeLineException that carries the summary of
        ' the collected errors.
        If Not SetArtikel(artikel, auspraegungId) Then
            Throw New OfficeLineException(Errors.GetDescriptionSummary())
        End If
        InitBelegEmpfaenger()
    End Sub

    Public Sub RefreshKundenArtikel(ByVal vk As Boolean, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal kunde As String)
        Dim bezeichnung1_Artikel = ""
        Dim bezeichnung2_Artikel = ""
        Dim referenzArtikelnummer_Kunden = ""
        Try
            ' Texts are looked up in the language from the all-users properties, not in the
            ' current user's language.
            Dim sprache = _man.PropertyManager.PropertiesAllUsers.Sprache

            If vk Then
                Call New BasicFunctions().GetArtikelbezeichnungen(_man, vk, artikel, auspraegungId, kunde,
                                            sprache,
                                             False, bezeichnung1_Artikel, bezeichnung2_Artikel,
                                             Nothing, Nothing, referenzArtikelnummer_Kunden)

                ' Each text toggles between article and position: if the job shows the article
                ' text and the position differs, it switches to the position text; if it shows
                ' anything else, it goes back to the article text. Example: job "A", article "A",
                ' position "P" gives "P"; job "P", article "A" gives "A".
                If _pos IsNot Nothing Then
                    If Bezeichnung1 = bezeichnung1_Artikel Then
                        If bezeichnung1_Artikel <> _pos.Bezeichnung1 Then
                            Bezeichnung1 = _pos.Bezeichnung1
                        End If
                    Else
                        Bezeichnung1 = bezeichnung1_Artikel
                    End If
                    If Bezeichnung2 = bezeichnung2_Artikel Then
                        If bezeichnung2_Artikel <> _pos.Bezeichnung2 Then
                            Bezeichnung2 = _pos.Bezeichnung2
                        End If
                    Else
                        Bezeichnung2 = bezeichnung2_Artikel
                    End If
                Else
                    Bezeichnung1 = bezeichnung1_Artikel
                    Bezeichnung2 = bezeichnung2_Artikel
                End If

                ' With vk, the reference number always comes from the lookup and may therefore
                ' become empty.
                ReferenzArtikelnummer = referenzArtikelnummer_Kunden
            Else
                ' Without vk, only the position texts are used, and with no position the texts
                ' stay unchanged.
                If _pos IsNot Nothing Then
                    Bezeichnung1 = _pos.Bezeichnung1
                    Bezeichnung2 = _pos.Bezeichnung2
                End If
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Sub ApplikatorDruckjobFreigeben()
        Try

            ' ToSqlString quotes the workstation so it can be concatenated into the SQL.
            Dim filter As String = "(MaschinenNr = " & ToSqlString(Arbeitsplatz) & ")"

            Dim sql As String

            ' Deleting first means this method leaves one row per machine number; the insert below
            ' replaces it.
            sql = "DELETE FROM abaPalEtiApplikator WHERE " & filter

            _man.MainDevice.GenericConnection.ExecuteNonQuery(sql)

            ' The current batch is resolved for article, variant, workstation and order.
            Dim charge = belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.CurrentCharge(_man, Artikelnummer, AuspraegungId, Arbeitsplatz, FaId, 0)
            Dim verfallsdatum As Date

            Dim insert As String
            Dim fields As String
            Dim values As String

            insert = " INSERT INTO abaPalEtiApplikator "

            fields = "MaschinenNr"
            values = ToSqlString(Arbeitsplatz) & ""

            fields &= ", PalettenJob"
            values &= ", " & JobId

            fields &= ", ProdAuftragNr"
            values &= ", " & FaId

            fields &= ", Artikelnummer"
            values &= ", " & ToSqlString(Artikelnummer)

            fields &= ", AuspraegungId"
            values &= ", " & AuspraegungId

            fields &= ", Bezeichnung1"
            If Info.IsNullOrEmpty(Bezeichnung1) Then
                values &= ", NULL"
            Else
                values &= ", " & ToSqlString(Bezeichnung1)
            End If


            fields &= ", Bezeichnung2"
            If Info.IsNullOrEmpty(Bezeichnung2) Then
                values &= ", NULL"
            Else
                values &= ", " & ToSqlString(Bezeichnung2)
            End If

            fields &= ", ME"
            values &= ", " & ToSqlString(Mengeneinheit)

            fields &= ", Charge"
            If Info.IsNullOrEmpty(charge) Then
                values &= ", NULL"
            Else
                values &= ", " & ToSqlString(charge)
            End If

            fields &= ", Verfallsdatum"
            ' The expiry date is written only when IsValidDate accepts it, otherwise NULL.
            If Not DateTimeHelper.IsValidDate(verfallsdatum) Then
                values &= ", NULL"
            Else
                values &= ", " & DateTimeHelper.DateToAdo(verfallsdatum)
            End If

            fields &= ", Nettogewicht"
            ' Str formats numbers with a period as the decimal separator regardless of the
            ' culture, which keeps the SQL literal valid.
            values &= ", " & Str(Nettogewicht)

            fields &= ", Bruttogewicht"
            values &= ", " & Str(BruttogewichtMitLt)

            fields &= ", EANHandelseinheitIndustrie"
            values &= ", " & ToSqlString(EANHandelseinheitIndustrie)

            fields &= ", EANHandelseinheit"
            values &= ", " & ToSqlString(EANHandelseinheit)

            fields &= ", EANVerbrauchereinheit"
            values &= ", " & ToSqlString(EANVerbrauchereinheit)

            fields &= ", MEHandelseinheit"
            values &= ", " & ToSqlString(MEHandelseinheit)

            fields &= ", MEVerbrauchereinheit"
            values &= ", " & ToSqlString(MEVerbrauchereinheit)

            fields &= ", MengeHandelseinheiten"
            values &= ", " & Str(MengeHandelseinheiten)

            fields &= ", MengeVerbrauchereinheiten"
            values &= ", " & Str(MengeVerbrauchereinheiten)

            fields &= ", AnzahlIEKartonProLage"
            values &= ", " & AnzahlIEKartonProLage

            fields &= ", AnzahlLagen"
            values &= ", " & AnzahlLagen

            fields &= ", ReferenzArtikelnummer"
            values &= ", " & ToSqlString(ReferenzArtikelnummer)

            fields &= ", Empfaenger"
            values &= ", " & ToSqlString(Kunde)

            fields &= ", EmpfaengerMatchcode"
            values &= ", " & ToSqlString(KundeMatchcode)

            fields &= ", Name1"
            values &= ", " & ToSqlString(KundeName1)

            fields &= ", Name2"
            values &= ", " & ToSqlString(KundeName2)

            fields &= ", Ladungstraeger"
            values &= ", " & ToSqlString(LadungstraegerKennzeichen)

            fields &= ", IstGeaendert"
            ' -1 is the Visual Basic value of True, marking the row as changed; the other two
            ' flags start at 0.
            values &= ", -1 "

            fields &= ", IstImportiert"
            values &= ", 0 "

            fields &= ", IstBeendet"
            values &= ", 0 "

            fields &= ", StatusBearbeiter"
            values &= ", " & ToSqlString(_man.Benutzer.Name)

            fields &= ", StatusDatum"
            values &= ", getdate()"

            ' Every job user property whose name matches a user-defined field of the "Applikator"
            ' table is added as an extra column.
            Try

                Dim fieldList = _man.UserDefinedFieldManager.GetUserDefinedFields("Applikator")

                For Each item In UserProperties
                    Dim fieldItem = fieldList(item.Name)
                    If fieldItem IsNot Nothing Then

                        Dim itemValue As String = Nothing

                        ' DBNull and Nothing values are both written as SQL NULL.
                        If IsDBNull(item.Value) Or IsNothing(item.Value) Then
                            itemValue = ", NULL"
                        Else
                            ' Types not listed here leave itemValue as Nothing, so that property
                            ' gets no column.
                            Select Case item.Typ
                                Case UserDefinedFieldType.Bool, UserDefinedFieldType.Enum
                                    itemValue = ", " & ConversionHelper.ToInt16(item.Value)
                                Case UserDefinedFieldType.Long
                                    itemValue = ", " & ConversionHelper.ToInt32(item.Value)
                                Case UserDefinedFieldType.Double
                                    itemValue = ", " & Str(item.Value)
                                Case UserDefinedFieldType.DateTime
                                    If DateTimeHelper.IsValidDate(item.Value) Then
                                        itemValue = ", " & DateTimeHelper.DateToAdo(ConversionHelper.ToDateTime(item.Value))
                                    Else
                                        itemValue = ", NULL"
                                    End If

                                Case UserDefinedFieldType.Text
                                    itemValue = ", " & ToSqlString(item.Value)
                            End Select
                        End If

                        ' The field name and value are appended together, so an error partway
                        ' through the loop cannot leave the two lists unequal in length.
                        If itemValue IsNot Nothing Then
                            fields &= ", " & item.Name
                            values &= itemValue
                        End If
                    End If

                Next

            Catch
                'Immer ignorieren
            End Try

            ' Any failure in the user-field block is ignored; the insert still runs with the
            ' columns gathered up to that point.
            sql = insert & "(" & fields & ") VALUES (" & values & ")"
            _man.MainDevice.GenericConnection.ExecuteNonQuery(sql, True, False)

        Catch ex As Exception
            Throw
        End Try
    End Sub

End Class
