' Builds the SQL text fragments and fills the command parameters used to store, print and log
' pallet positions and their charge rows. The update text is a SET list of "Column = @Column"
' pairs, and palettePositionFillCommand adds a parameter under each of those names from a
' PalettePosition, so both must change together. palettePositionPrintFillCommand runs that fill
' first and then adds print-job identifiers and ready-made barcode strings. The tracer fill adds
' only a short set of key and event values. The charge templates carry a {0} placeholder before
' every column name, so formatting a template puts one prefix before all names.
Imports System.Text
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.Core.Tools.GeneralTools
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Wawi.Basic
Imports System.Data.SqlClient
Imports Renlarex.Shared.Core
Imports Renlarex.OfficeLine.Data.Entities.Main

Partial Public Class SqlPaletten

#Region "PalettePosition - Update"

    ''' <summary>
    ''' Returns the column assignments without the SET keyword and with a leading space, so the
    ''' result can follow "SET" directly. Mandant, Versandeinheit, Belegjahr and StId are never
    ''' assigned here, although palettePositionFillCommand still adds them as parameters. Each
    ''' column name on the left is also the parameter name on the right, and it must match a name
    ''' palettePositionFillCommand appends.
    ''' </summary>
    Private Shared Function palettePositionSqlUpdateCommandText(ByVal man As Mandant, ByVal palettePos As PalettePosition) As String

        ' Every pair after the first starts with ", ", so adding a column means appending ", Name
        ' = @Name" and adding a matching parameter in palettePositionFillCommand.
        Dim txt As StringBuilder = New StringBuilder()
        txt.Append(" ReferenzStID = @ReferenzStID")
        txt.Append(", StuecklistenTyp = @StuecklistenTyp")
        txt.Append(", StuecklistenAndruck = @StuecklistenAndruck")
        txt.Append(", Artikelnummer = @Artikelnummer")
        txt.Append(", AuspraegungID = @AuspraegungID")
        txt.Append(", Bezeichnung1 = @Bezeichnung1")
        txt.Append(", Bezeichnung2 = @Bezeichnung2")
        txt.Append(", Menge = @Menge")
        txt.Append(", MengeHandelseinheiten = @MengeHandelseinheiten")
        txt.Append(", MengeVerbrauchereinheiten = @MengeVerbrauchereinheiten")
        txt.Append(", Mengeneinheit = @Mengeneinheit")
        txt.Append(", MEHandelseinheit = @MEHandelseinheit")
        txt.Append(", MEVerbrauchereinheit = @MEVerbrauchereinheit")
        txt.Append(", ReferenzArtikelnummer = @ReferenzArtikelnummer")
        txt.Append(", Nettogewicht = @Nettogewicht")
        txt.Append(", Bruttogewicht = @Bruttogewicht")
        txt.Append(", Taragewicht = @Taragewicht")
        txt.Append(", EANHandelseinheitIndustrie = @EANHandelseinheitIndustrie")
        txt.Append(", EANHandelseinheit = @EANHandelseinheit")
        txt.Append(", EANVerbrauchereinheit = @EANVerbrauchereinheit")
        txt.Append(", AnzahlIEKartonProLage = @AnzahlIEKartonProLage")
        txt.Append(", AnzahlLagen = @AnzahlLagen")
        txt.Append(", LageHoehe = @LageHoehe")
        txt.Append(", Langtext = @Langtext")
        txt.Append(", StatusBearbeiter = @StatusBearbeiter")
        txt.Append(", StatusDatum = @StatusDatum")
        txt.Append(", UrsprungsMenge = @UrsprungsMenge")
        txt.Append(", UrsprungsME = @UrsprungsME")
        txt.Append(", UrsprungsVersandeinheit = @UrsprungsVersandeinheit")
        txt.Append(", UrsprungsBelegJahr = @UrsprungsBelegJahr")
        txt.Append(", MengeArt = @MengeArt")
        txt.Append(", MengeBasis = @MengeBasis")
        txt.Append(", MengeBasisEinheit = @MengeBasisEinheit")
        txt.Append(", MengeBasisNKS = @MengeBasisNKS")
        txt.Append(", MengeVKUmrechnung = @MengeVKUmrechnung")
        txt.Append(", MengeVKEinheit = @MengeVKEinheit")
        txt.Append(", MengeVKNKS = @MengeVKNKS")
        txt.Append(", MengeEKUmrechnung = @MengeEKUmrechnung")
        txt.Append(", MengeEKEinheit = @MengeEKEinheit")
        txt.Append(", MengeEKNKS = @MengeEKNKS")
        txt.Append(", MengeLagerUmrechnung = @MengeLagerUmrechnung")
        txt.Append(", MengeLagerEinheit = @MengeLagerEinheit")
        txt.Append(", MengeLagerNKS = @MengeLagerNKS")
        txt.Append(", MengeVPUmrechnung = @MengeVPUmrechnung")
        txt.Append(", MengeVPEinheit = @MengeVPEinheit")
        txt.Append(", MengeVPNKS = @MengeVPNKS")
        txt.Append(", MengeartHandelseinheit = @MengeartHandelseinheit")
        txt.Append(", MengeHandelseinheitUmrechnung = @MengeHandelseinheitUmrechnung")
        txt.Append(", MengeVerbrauchereinheitenJeHandelseinheit = @MengeVerbrauchereinheitenJeHandelseinheit")
        txt.Append(", MengeartVerbrauchereinheit = @MengeartVerbrauchereinheit")
        txt.Append(", MengeVerbrauchereinheitUmrechnung = @MengeVerbrauchereinheitUmrechnung")
        txt.Append(", GewichtBasisNetto = @GewichtBasisNetto")
        txt.Append(", GewichtBasisBrutto = @GewichtBasisBrutto")
        txt.Append(", GewichtLMENetto = @GewichtLMENetto")
        txt.Append(", GewichtLMEBrutto = @GewichtLMEBrutto")
        txt.Append(", GewichtVKNetto = @GewichtVKNetto")
        txt.Append(", GewichtVKBrutto = @GewichtVKBrutto")
        txt.Append(", GewichtVPNetto = @GewichtVPNetto")
        txt.Append(", GewichtVPBrutto = @GewichtVPBrutto")

        '04.12.2012
        txt.Append(", ReferenzBelPosStID = @ReferenzBelPosStID")
        txt.Append(", ZielFaBelID = @ZielFaBelID")
        txt.Append(", ZielFaBelPosID = @ZielFaBelPosID")

        ' User-defined fields become extra assignments, in the order UserProperties yields them.
        ' For example, a field named Feld1 adds ", Feld1 = @Feld1". palettePositionFillCommand
        ' walks the same collection to add the parameters for these names.
        For Each uf As Renlarex.OfficeLine.Engine.UserDefinedField In palettePos.UserProperties
            txt.AppendFormat(", {0} = @{0}", uf.Name)
        Next

        ' With no user-defined fields, the text ends at the ZielFaBelPosID assignment.
        Return txt.ToString()

    End Function

#End Region


    ''' <summary>
    ''' Adds all column parameters through palettePositionFillCommand first, then the print-only
    ''' values. sprache is passed on, so the descriptions can come out translated. The EAN
    ''' properties must not be Nothing, because PadLeft is called on each of them.
    ''' </summary>
    Private Shared Sub palettePositionPrintFillCommand(ByVal man As Mandant, ByVal palettePos As PalettePosition, ByVal druckJobID As Integer, ByVal druckJobIdSubID As Integer, ByVal sprache As String, _
                                              command As IGenericCommand)
        ' The cast is needed to reach MultiUserServiceMain for the connection id below.
        Dim mandantBase As MandantBase = CType(man, MandantBase)
        palettePositionFillCommand(man, palettePos, sprache, command)

        ' druckJobIdSubID goes in under the name "ID", not under a name built from the argument.
        command.AppendInParameter("DruckJobId", GetType(Integer), druckJobID)
        command.AppendInParameter("ID", GetType(Integer), druckJobIdSubID)
        command.AppendInParameter("ConnID", GetType(Integer), mandantBase.MultiUserServiceMain.ConnectionId())

        ' Each EAN becomes three strings: the zero-padded code, the code behind its AI prefix from
        ' the resources, and a readable form with the prefix in parentheses. PadLeft only fills up
        ' to 14 characters and never cuts, so "4012345678901" becomes "04012345678901" while a
        ' longer code stays as it is.
        command.AppendInParameter("EANHandelseinheitFormatiert", GetType(String), palettePos.EANHandelseinheit.PadLeft(14, "0"c))
        command.AppendInParameter("EANHandelseinheitBarcode", GetType(String), My.Resources.AIElementEANHandelseinheit & palettePos.EANHandelseinheit.PadLeft(14, "0"c))
        command.AppendInParameter("EANHandelseinheitBarcodeFormatiert", GetType(String), String.Format("({0}){1}", My.Resources.AIElementEANHandelseinheit, palettePos.EANHandelseinheit.PadLeft(14, "0"c)))

        ' The industry EAN uses the same AI prefix resource as the trade-unit EAN above, with the
        ' same three forms.
        command.AppendInParameter("EANHandelseinheitIndustrieFormatiert", GetType(String), palettePos.EANHandelseinheitIndustrie.PadLeft(14, "0"c))
        command.AppendInParameter("EANHandelseinheitIndustrieBarcode", GetType(String), My.Resources.AIElementEANHandelseinheit & palettePos.EANHandelseinheitIndustrie.PadLeft(14, "0"c))
        command.AppendInParameter("EANHandelseinheitIndustrieBarcodeFormatiert", GetType(String), String.Format("({0}){1}", My.Resources.AIElementEANHandelseinheit, palettePos.EANHandelseinheitIndustrie.PadLeft(14, "0"c)))


        ' The consumer-unit EAN uses its own AI prefix resource, with the same padding and
        ' formats.
        command.AppendInParameter("EANVerbrauchereinheitFormatiert", GetType(String), palettePos.EANVerbrauchereinheit.PadLeft(14, "0"c))
        command.AppendInParameter("EANVerbrauchereinheitBarcode", GetType(String), My.Resources.AIElementEANVerbrauchereinheit & palettePos.EANVerbrauchereinheit.PadLeft(14, "0"c))
        command.AppendInParameter("EANVerbrauchereinheitBarcodeFormatiert", GetType(String), String.Format("({0}){1}", My.Resources.AIElementEANVerbrauchereinheit, palettePos.EANVerbrauchereinheit.PadLeft(14, "0"c)))

        ' The quantity barcodes use the real values only when MengeHandelseinheiten is above zero.
        ' At zero or below, both the trade-unit and the consumer-unit barcodes are built from 0,
        ' whatever MengeVerbrauchereinheiten holds. Trade units are padded to four digits, so 12
        ' gives "0012" and 12345 stays "12345". Consumer units use "0" and get no padding.
        If palettePos.MengeHandelseinheiten > 0 Then
            command.AppendInParameter("MengeHandelseinheitenBarcode", GetType(String), My.Resources.AIElementMengeHandelseinheiten & palettePos.MengeHandelseinheiten.ToString("0000"))
            command.AppendInParameter("MengeHandelseinheitenBarcodeFormatiert", GetType(String), String.Format("({0}){1}", My.Resources.AIElementMengeHandelseinheiten, palettePos.MengeHandelseinheiten.ToString("0000")))
            ' The FNC1 variant appends the character whose code is stored in the
            ' AIElementFNC1CharacterASCII resource. Chr turns that code into the character.
            command.AppendInParameter("MengeHandelseinheitenBarcodeFNC1", GetType(String), My.Resources.AIElementMengeHandelseinheiten & palettePos.MengeHandelseinheiten.ToString("0000") & Chr(My.Resources.AIElementFNC1CharacterASCII))
            command.AppendInParameter("MengeVerbrauchereinheitenBarcode", GetType(String), My.Resources.AIElementMengeVerbrauchereinheiten & palettePos.MengeVerbrauchereinheiten.ToString("0"))
            command.AppendInParameter("MengeVerbrauchereinheitenBarcodeFormatiert", GetType(String), String.Format("({0}){1}", My.Resources.AIElementMengeVerbrauchereinheiten, palettePos.MengeVerbrauchereinheiten.ToString("0")))
            command.AppendInParameter("MengeVerbrauchereinheitenBarcodeFNC1", GetType(String), My.Resources.AIElementMengeVerbrauchereinheiten & palettePos.MengeVerbrauchereinheiten.ToString("0") & Chr(My.Resources.AIElementFNC1CharacterASCII))

        Else
            ' This branch writes 0 in the same three formats, so the printout always receives
            ' every barcode parameter.
            command.AppendInParameter("MengeHandelseinheitenBarcode", GetType(String), My.Resources.AIElementMengeHandelseinheiten & 0.ToString("0000"))
            command.AppendInParameter("MengeHandelseinheitenBarcodeFormatiert", GetType(String), String.Format("({0}){1}", My.Resources.AIElementMengeHandelseinheiten, 0.ToString("0000")))
            command.AppendInParameter("MengeHandelseinheitenBarcodeFNC1", GetType(String), My.Resources.AIElementMengeHandelseinheiten & 0.ToString("0000") & Chr(My.Resources.AIElementFNC1CharacterASCII))
            command.AppendInParameter("MengeVerbrauchereinheitenBarcode", GetType(String), My.Resources.AIElementMengeVerbrauchereinheiten & 0.ToString("0"))
            command.AppendInParameter("MengeVerbrauchereinheitenBarcodeFormatiert", GetType(String), String.Format("({0}){1}", My.Resources.AIElementMengeVerbrauchereinheiten, 0.ToString("0")))
            command.AppendInParameter("MengeVerbrauchereinheitenBarcodeFNC1", GetType(String), My.Resources.AIElementMengeVerbrauchereinheiten & 0.ToString("0") & Chr(My.Resources.AIElementFNC1CharacterASCII))

        End If
        ' The article number is used as it is, with no padding, and gets the same plain,
        ' parenthesised and FNC1-terminated forms.
        command.AppendInParameter("ArtikelnummerBarcode", GetType(String), My.Resources.AIElementArtikelnummer & palettePos.Artikelnummer)
        command.AppendInParameter("ArtikelnummerBarcodeFormatiert", GetType(String), String.Format("({0}){1}", My.Resources.AIElementArtikelnummer, palettePos.Artikelnummer))
        command.AppendInParameter("ArtikelnummerBarcodeFNC1", GetType(String), My.Resources.AIElementArtikelnummer & palettePos.Artikelnummer & Chr(My.Resources.AIElementFNC1CharacterASCII))

    End Sub


    ''' <summary>
    ''' Adds one typed parameter for every column named in palettePositionSqlUpdateCommandText, plus
    ''' the keys Mandant, Versandeinheit, Belegjahr and StId. Several values are turned into DBNull:
    ''' an invalid status date, an empty origin shipping unit, a consumer-unit quantity type of -1,
    ''' and empty user-defined fields. The descriptions are replaced by a translation when sprache
    ''' differs from the language in the all-users properties.
    ''' </summary>
    Private Shared Sub palettePositionFillCommand(ByVal man As Mandant, ByVal palettePos As PalettePosition, ByVal sprache As String,
                                              ByVal command As IGenericCommand)


        ' The Mandant parameter is the MandantBase Id, sent as Short.
        command.AppendInParameter("Mandant", GetType(Short), CType(man, MandantBase).Id)
        ' Versandeinheit is held as text but sent as Long. Long.Parse throws on empty or
        ' non-numeric text, so this value must always be filled. Unlike UrsprungsVersandeinheit
        ' below, it has no fallback.
        command.AppendInParameter("Versandeinheit", GetType(Long), Long.Parse(palettePos.Versandeinheit))
        command.AppendInParameter("Belegjahr", GetType(Short), palettePos.Belegjahr)
        command.AppendInParameter("StId", GetType(Integer), palettePos.StID)
        command.AppendInParameter("ReferenzStID", GetType(Integer), palettePos.ReferenzStID)
        command.AppendInParameter("StuecklistenTyp", GetType(Short), palettePos.StuecklistenTyp)
        ' The StuecklistenAndruck property is converted to Int16 to match the Short parameter
        ' type.
        command.AppendInParameter("StuecklistenAndruck", GetType(Short), CType(palettePos.StuecklistenAndruck, Int16))
        command.AppendInParameter("Artikelnummer", GetType(String), palettePos.Artikelnummer)
        command.AppendInParameter("AuspraegungID", GetType(Integer), palettePos.AuspraegungID)
        command.AppendInParameter("Menge", GetType(Decimal), palettePos.Menge)
        command.AppendInParameter("MengeHandelseinheiten", GetType(Decimal), palettePos.MengeHandelseinheiten)
        command.AppendInParameter("MengeVerbrauchereinheiten", GetType(Decimal), palettePos.MengeVerbrauchereinheiten)
        command.AppendInParameter("Mengeneinheit", GetType(String), palettePos.Mengeneinheit)
        command.AppendInParameter("MEHandelseinheit", GetType(String), palettePos.MEHandelseinheit)
        command.AppendInParameter("MEVerbrauchereinheit", GetType(String), palettePos.MEVerbrauchereinheit)
        command.AppendInParameter("ReferenzArtikelnummer", GetType(String), palettePos.ReferenzArtikelnummer)
        command.AppendInParameter("Nettogewicht", GetType(Decimal), palettePos.Nettogewicht)
        command.AppendInParameter("Bruttogewicht", GetType(Decimal), palettePos.Bruttogewicht)
        command.AppendInParameter("Taragewicht", GetType(Decimal), palettePos.Taragewicht)
        command.AppendInParameter("EANHandelseinheitIndustrie", GetType(String), palettePos.EANHandelseinheitIndustrie)
        command.AppendInParameter("EANHandelseinheit", GetType(String), palettePos.EANHandelseinheit)
        command.AppendInParameter("EANVerbrauchereinheit", GetType(String), palettePos.EANVerbrauchereinheit)
        command.AppendInParameter("AnzahlIEKartonProLage", GetType(Integer), palettePos.AnzahlIEKartonProLage)
        command.AppendInParameter("AnzahlLagen", GetType(Integer), palettePos.AnzahlLagen)
        command.AppendInParameter("LageHoehe", GetType(Decimal), palettePos.LageHoehe)
        command.AppendInParameter("Langtext", GetType(String), palettePos.Langtext)
        command.AppendInParameter("StatusBearbeiter", GetType(String), palettePos.StatusBearbeiter)

        ' When DateTimeHelper.IsValidDate rejects StatusDatum, the column gets NULL instead of the
        ' property value.
        If DateTimeHelper.IsValidDate(palettePos.StatusDatum) = True Then
            command.AppendInParameter("StatusDatum", GetType(DateTime), palettePos.StatusDatum)
        Else
            command.AppendInParameter("StatusDatum", GetType(DateTime), DBNull.Value)
        End If
        command.AppendInParameter("UrsprungsMenge", GetType(Decimal), palettePos.UrsprungsMenge)
        command.AppendInParameter("UrsprungsME", GetType(String), palettePos.UrsprungsME)
        ' An empty or Nothing origin shipping unit is stored as NULL. Any other text goes through
        ' Long.Parse and throws if it is not a number.
        If String.IsNullOrEmpty(palettePos.UrsprungsVersandeinheit) Then
            command.AppendInParameter("UrsprungsVersandeinheit", GetType(Long), DBNull.Value)
        Else
            command.AppendInParameter("UrsprungsVersandeinheit", GetType(Long), Long.Parse(palettePos.UrsprungsVersandeinheit))
        End If
        command.AppendInParameter("UrsprungsBelegJahr", GetType(Short), palettePos.UrsprungsBelegJahr)


        command.AppendInParameter("MengeArt", GetType(Short), palettePos.Mengeart)
        command.AppendInParameter("MengeBasis", GetType(Decimal), palettePos.MengeBasis)
        command.AppendInParameter("MengeBasisEinheit", GetType(String), palettePos.MengeBasisEinheit)
        command.AppendInParameter("MengeBasisNKS", GetType(Short), palettePos.MengeBasisNKS)
        command.AppendInParameter("MengeVKUmrechnung", GetType(Decimal), palettePos.MengeVKUmrechnung)
        command.AppendInParameter("MengeVKEinheit", GetType(String), palettePos.MengeVKEinheit)
        command.AppendInParameter("MengeVKNKS", GetType(Short), palettePos.MengeVKNKS)
        command.AppendInParameter("MengeEKUmrechnung", GetType(Decimal), palettePos.MengeEKUmrechnung)
        command.AppendInParameter("MengeEKEinheit", GetType(String), palettePos.MengeEKEinheit)
        command.AppendInParameter("MengeEKNKS", GetType(Short), palettePos.MengeEKNKS)
        command.AppendInParameter("MengeLagerUmrechnung", GetType(Decimal), palettePos.MengeLagerUmrechnung)
        command.AppendInParameter("MengeLagerEinheit", GetType(String), palettePos.MengeLagerEinheit)
        command.AppendInParameter("MengeLagerNKS", GetType(Short), palettePos.MengeLagerNks)
        command.AppendInParameter("MengeVPUmrechnung", GetType(Decimal), palettePos.MengeVPUmrechnung)
        command.AppendInParameter("MengeVPEinheit", GetType(String), palettePos.MengeVPEinheit)
        command.AppendInParameter("MengeVPNKS", GetType(Short), palettePos.MengeVPNKS)
        command.AppendInParameter("MengeartHandelseinheit", GetType(Short), palettePos.MengeartHandelseinheit)
        command.AppendInParameter("MengeHandelseinheitUmrechnung", GetType(Decimal), palettePos.MengeHandelseinheitUmrechnung)
        command.AppendInParameter("MengeVerbrauchereinheitenJeHandelseinheit", GetType(Decimal), palettePos.MengeVerbrauchereinheitenJeHandelseinheit)

        ' -1 marks "no quantity type" for the consumer unit and is written as NULL. Every other
        ' value is passed through unchanged.
        If palettePos.MengeartVerbrauchereinheit = -1 Then
            command.AppendInParameter("MengeartVerbrauchereinheit", GetType(Short), DBNull.Value)
        Else
            command.AppendInParameter("MengeartVerbrauchereinheit", GetType(Short), palettePos.MengeartVerbrauchereinheit)
        End If

        ' This is the only conversion factor here sent as Double; the other Umrechnung values go
        ' as Decimal.
        command.AppendInParameter("MengeVerbrauchereinheitUmrechnung", GetType(Double), palettePos.MengeVerbrauchereinheitUmrechnung)
        command.AppendInParameter("GewichtBasisNetto", GetType(Decimal), palettePos.GewichtBasisNetto)
        command.AppendInParameter("GewichtBasisBrutto", GetType(Decimal), palettePos.GewichtBasisBrutto)
        command.AppendInParameter("GewichtLMENetto", GetType(Decimal), palettePos.GewichtLMENetto)
        command.AppendInParameter("GewichtLMEBrutto", GetType(Decimal), palettePos.GewichtLMEBrutto)
        command.AppendInParameter("GewichtVKNetto", GetType(Decimal), palettePos.GewichtVKNetto)
        command.AppendInParameter("GewichtVKBrutto", GetType(Decimal), palettePos.GewichtVKBrutto)
        command.AppendInParameter("GewichtVPNetto", GetType(Decimal), palettePos.GewichtVPNetto)
        command.AppendInParameter("GewichtVPBrutto", GetType(Decimal), palettePos.GewichtVPBrutto)

        '04.12.2012
        command.AppendInParameter("ReferenzBelPosStID", GetType(Integer), palettePos.ReferenzBelPosStID)
        command.AppendInParameter("ZielFaBelID", GetType(Integer), palettePos.ZielFaBelID)
        command.AppendInParameter("ZielFaBelPosID", GetType(Integer), palettePos.ZielFaBelPosID)


        '#1990 Bezeichnungen übersetzen!
        Dim bez1 As String = palettePos.Bezeichnung1
        ' Both descriptions start from the position's own text and are replaced only further down.
        Dim bez2 As String = palettePos.Bezeichnung2

        ' The lookup runs only when the requested language differs from the default language in
        ' the all-users properties. It uses the article number, the Mandant id and sprache. Each
        ' description is replaced on its own and only by a non-blank translation. For example, a
        ' translation with Bezeichnung1 set and Bezeichnung2 blank gives a translated first line
        ' and the original second line. When no item is found, both stay untranslated.
        If sprache <> man.PropertyManager.PropertiesAllUsers.Sprache Then
            Dim itemBezeichnung As ArtikelBezeichnungItem = man.MainDevice.Entities.ArtikelBezeichnung.GetItem(palettePos.Artikelnummer, CType(man, MandantBase).Id, sprache)
            If Not itemBezeichnung Is Nothing Then
                If Not String.IsNullOrWhiteSpace((itemBezeichnung.Bezeichnung1Value)) Then bez1 = itemBezeichnung.Bezeichnung1Value
                If Not String.IsNullOrWhiteSpace((itemBezeichnung.Bezeichnung2Value)) Then bez2 = itemBezeichnung.Bezeichnung2Value
            End If
        End If

        command.AppendInParameter("Bezeichnung1", GetType(String), bez1)
        command.AppendInParameter("Bezeichnung2", GetType(String), bez2)

        ' One parameter per user-defined field, named after the field and typed from its Typ. An
        ' empty value (DBNull or Nothing) becomes DBNull in the matching type; any other value
        ' goes through ConversionHelper. A field whose Typ matches none of the cases gets no
        ' parameter.
        For Each uf As Renlarex.OfficeLine.Engine.UserDefinedField In palettePos.UserProperties
            Select Case uf.Typ
                ' Short and unsigned short fields are both sent as Int16.
                Case Renlarex.OfficeLine.Engine.UserDefinedFieldType.TypeShort, Renlarex.OfficeLine.Engine.UserDefinedFieldType.TypeUshort
                    If uf.Value Is DBNull.Value Or uf.Value Is Nothing Then
                        command.AppendInParameter(uf.Name, GetType(Int16), DBNull.Value)
                    Else
                        command.AppendInParameter(uf.Name, GetType(Int16), ConversionHelper.ToInt16(uf.Value))
                    End If
                Case Renlarex.OfficeLine.Engine.UserDefinedFieldType.TypeInt
                    If uf.Value Is DBNull.Value Or uf.Value Is Nothing Then
                        command.AppendInParameter(uf.Name, GetType(Int16), DBNull.Value)
                    Else
                        command.AppendInParameter(uf.Name, GetType(Int32), ConversionHelper.ToInt32(uf.Value))
                    End If
                Case Renlarex.OfficeLine.Engine.UserDefinedFieldType.TypeMoney
                    If uf.Value Is DBNull.Value Or uf.Value Is Nothing Then
                        command.AppendInParameter(uf.Name, GetType(Decimal), DBNull.Value)
                    Else
                        command.AppendInParameter(uf.Name, GetType(Decimal), ConversionHelper.ToDecimal(uf.Value))
                    End If
                Case Renlarex.OfficeLine.Engine.UserDefinedFieldType.TypeDate
                    ' Date fields are tested with DateTimeHelper.IsValidDate instead of a null
                    ' test. Any value it rejects is written as NULL.
                    If Not DateTimeHelper.IsValidDate(uf.Value) Then
                        command.AppendInParameter(uf.Name, GetType(Date), DBNull.Value)
                    Else
                        command.AppendInParameter(uf.Name, GetType(Date), ConversionHelper.ToDateTime(uf.Value))
                    End If
                Case Renlarex.OfficeLine.Engine.UserDefinedFieldType.TypeText
                    If uf.Value Is DBNull.Value Or uf.Value Is Nothing Then
                        command.AppendInParameter(uf.Name, GetType(String), DBNull.Value)
                    Else
                        command.AppendInParameter(uf.Name, GetType(String), ConversionHelper.ToString(uf.Value))
                    End If
            End Select
        Next


    End Sub


    '#14817 Protokoll Paletten
    Private Shared Sub palettePositionTracerFillCommand(ByVal man As Mandant, ByVal palettePos As PalettePosition, _
                                                  ByVal eventTyp As String, ByVal eventLevel As TraceLevel,
                                                  ByVal command As IGenericCommand)

        ' Fills the parameters for one pallet log entry: Mandant, connection, the position keys,
        ' the base quantity and the event type and level. No column text is built here.
        Dim mandantBase As MandantBase = CType(man, MandantBase)

        command.AppendInParameter("Mandant", GetType(Short), CType(man, MandantBase).Id)
        command.AppendInParameter("ConnID", GetType(Integer), mandantBase.MultiUserServiceMain.ConnectionId())

        command.AppendInParameter("Versandeinheit", GetType(Long), Long.Parse(palettePos.Versandeinheit))
        command.AppendInParameter("Belegjahr", GetType(Short), palettePos.Belegjahr)
        command.AppendInParameter("StId", GetType(Integer), palettePos.StID)
        command.AppendInParameter("MengeBasis", GetType(Decimal), palettePos.MengeBasis)
        command.AppendInParameter("EventTyp", GetType(String), eventTyp)
        ' The TraceLevel enum is stored as its numeric value converted to Int16.
        command.AppendInParameter("EventLevel", GetType(Short), CType(eventLevel, Int16))
        ' Datum is the local time of this call, not any time held on the position.
        command.AppendInParameter("Datum", GetType(DateTime), Now)

    End Sub

#Region "Charge"

#Region "SqlInsertCommandText"

    Private Shared Function palettePositionChargePrintSqlInsertCommandTemplate(ByVal stammDaten As Boolean) As String
        Dim s As StringBuilder = New StringBuilder()
        s.Append(palettePositionChargeSqlInsertCommandTemplate(stammDaten))
        ' The base template has no trailing comma, so each added name brings its own leading ",
        ' {0}".
        s.Append(", {0}DruckJobId")
        s.Append(", {0}ID")
        s.Append(", {0}ConnID")

        s.Append(", {0}Verfallsdatum")
        s.Append(", {0}VerfallsdatumFormatiert")
        s.Append(", {0}VerfallsdatumBarcode")
        s.Append(", {0}VerfallsdatumBarcodeFormatiert")
        s.Append(", {0}ChargeBarcode")
        s.Append(", {0}ChargeBarcodeFormatiert")
        s.Append(", {0}ChargeBarcodeFNC1")

        Return s.ToString()
    End Function

    ''' <summary>
    ''' Returns the comma-separated charge columns, each name behind a {0} placeholder. The result
    ''' only becomes usable after String.Format, which puts the same argument before every name. A
    ''' literal brace added here would break that formatting. The six key and quantity columns are
    ''' always present.
    ''' </summary>
    Private Shared Function palettePositionChargeSqlInsertCommandTemplate(ByVal stammDaten As Boolean) As String
        Dim palette As StringBuilder = New StringBuilder()
        palette.Append("{0}Mandant")
        palette.Append(", {0}Versandeinheit")
        palette.Append(", {0}Belegjahr")
        palette.Append(", {0}StID")
        palette.Append(", {0}Charge")
        palette.Append(", {0}Menge")
        ' AnzeigeIndex, LfdNummerInCharge and LfdNummerInArtikelCharge are included only for
        ' stammDaten. These are the same three columns palettePositionChargeSqlUpdateCommandText
        ' assigns in that case.
        If stammDaten = True Then
            palette.Append(", {0}AnzeigeIndex")
            palette.Append(", {0}LfdNummerInCharge")
            palette.Append(", {0}LfdNummerInArtikelCharge")
        End If
        Return palette.ToString()
    End Function


#End Region

#Region "SqlUpdateCommmandText"

    Private Shared Function palettePositionChargeSqlUpdateCommandText(ByVal stammDaten As Boolean) As String

        Dim txt As StringBuilder = New StringBuilder()

        txt.Append(" Menge = @Menge")
        If stammDaten = True Then
            txt.Append(", AnzeigeIndex = @AnzeigeIndex")
            txt.Append(", LfdNummerInCharge = @LfdNummerInCharge")
            txt.Append(", LfdNummerInArtikelCharge = @LfdNummerInArtikelCharge")
        End If

        Return txt.ToString()

    End Function

#End Region


#End Region

End Class
