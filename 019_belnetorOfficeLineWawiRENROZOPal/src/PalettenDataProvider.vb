' Loads pallets, with their positions, load carriers and layer separators, from the database and
' writes them back. The owner can be a document, a document position, a BOM line, a stock booking,
' a production feedback or a stocktake count list. Every loader follows one path: a SqlPaletten
' select runs, data2Object turns each row into a Palette, and the PalettePosition, Ladungstraeger
' and Lagentrenner providers add the detail data. Collections per owner are cached in its
' GarritixProperties bag under "belnetorPaletten". Positions and BOM lines also keep
' "belnetorPalettenOld" and "belnetorPalettenDataBaseState" clones, which Save(man, beleg)
' compares with the live collection to decide what to rewrite. The Save overloads run Recalc and
' colli numbering before writing, and several wrap the writes in a transaction on the shared
' GenericConnection. Further helpers set address, carrier and shift data, archive stocktake
' pallets, and assign stock places and batches to production feedbacks.
#Region " Namespace "

Imports System
Imports System.Text
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Collections.ObjectModel

Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten

Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Engine.Extensions
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Shared.Extensions
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine

Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.OfficeLine.Integration.Print

Imports belnetor.Sage100.Integration.Data
Imports belnetor.Sage100.Integration.Lager

#End Region

''' <summary>
''' Reads and writes pallet data for documents, positions, BOM lines, stock bookings, production
''' feedback and stocktakes. Loaded collections are cached in the GarritixProperties bag of the
''' owning object, so repeated calls return the same instance.
''' </summary>
Public Class PalettenDataProvider
    Implements IPalettenDataProvider

#Region " DeepDeep "

    ''' <summary>
    ''' Being Shared, every handler attached here hears the progress of all callers in the process.
    ''' Only Save(man, paletten) raises it, with Nothing as sender and a running count against the
    ''' collection size, e.g. 3 of 10 after the third pallet.
    ''' </summary>
    Public Shared Event Progress As EventHandler(Of ProgressEventArgs)

    ''' <summary>
    ''' Completes a pallet's family in the given collection: first all descendants through
    ''' loadChildPaletten, then the chain of fathers through loadParentPaletten. The collection acts
    ''' as the registry of pallets already seen, so none of them is loaded twice by the child walk.
    ''' </summary>
    Private Shared Sub deepLoad(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette, ByVal paletten As PalettenCollection)
        If palette Is Nothing Then Throw New ArgumentNullException("palette")

        ' Children come first, so when the parent branch later queries the father's children, this
        ' pallet and its subtree are already in paletten and are only relinked, not loaded again.
        loadChildPaletten(man, paletten, palette)
        loadParentPaletten(man, paletten, palette)
    End Sub

    ''' <summary>
    ''' Walks upward one level per call. It loads the father named by VaterVersandeinheit and
    ''' VaterBelegJahr, links it as VaterPalette and adds it to paletten. It then fills in the
    ''' father's other children and recurses to the father's own father. The chain ends at the first
    ''' pallet whose father key does not parse to a positive number.
    ''' </summary>
    Private Shared Sub loadParentPaletten(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal paletten As PalettenCollection, ByVal palette As Palette)
        Dim p As Palette
        Dim builder As New StringBuilder
        Dim palId As Long

        Try
            'Erst einmal checken, ob es eine Nummer ist.

            Long.TryParse(palette.VaterVersandeinheit, palId)
            ' TryParse leaves palId at 0 for empty or non-numeric keys, so "000123" continues with
            ' 123 while "" or "ABC" ends the walk. The parsed number is only used for this test;
            ' the lookup itself uses the original string.
            If palId <= 0 Then
                ' The top of the chain ends with no father, even if the object held one before.
                palette.VaterPalette = Nothing
                Exit Sub
            End If

            ' loadPalette throws when no abaPaletten row matches the father key, so a dangling
            ' father reference aborts the whole deep load.
            p = New Palette(man, Nothing)
            loadPalette(man, p, palette.VaterVersandeinheit, palette.VaterBelegJahr)

            palette.VaterPalette = p

            paletten.Add(p)

            ' Loads the father's remaining children. The pallet that led up here is already in
            ' paletten and is only relinked to its father.
            loadChildPaletten(man, paletten, p)
            loadParentPaletten(man, paletten, p)

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Depth-first load of all descendants. For each child row from PaletteChildrenSelect, the
    ''' pallet is taken from paletten when its key is present; otherwise it is loaded fully and
    ''' added. Either way its VaterPalette is then pointed at the current pallet. Only newly loaded
    ''' pallets are descended into, so a pallet reachable by two routes is loaded once and the
    ''' recursion stops at repeated keys.
    ''' </summary>
    Private Shared Sub loadChildPaletten(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal paletten As PalettenCollection, ByVal palette As Palette)
        Dim reader As IGenericReader = Nothing
        Dim p As Palette
        Dim versandeinheit As String
        Dim belegJahr As Int16
        Dim newPalette As Boolean

        Try
            reader = man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.PaletteChildrenSelect(man, palette))

            Do While (reader.Read)
                versandeinheit = ConversionHelper.ToString(reader.Item("Versandeinheit"))
                belegJahr = ConversionHelper.ToInt16(reader.Item("BelegJahr"))
                newPalette = False

                ' PalettenKey builds the same key from Versandeinheit and BelegJahr that the
                ' collection uses, so a child already loaded by another branch is found and
                ' reused.
                If paletten.Contains(PalettenCollectionBase.PalettenKey(versandeinheit, belegJahr)) Then
                    p = paletten.Item(PalettenCollectionBase.PalettenKey(versandeinheit, belegJahr))
                Else
                    p = New Palette(man, Nothing)
                    loadPalette(man, p, ConversionHelper.ToString(reader.Item("Versandeinheit")), ConversionHelper.ToInt16(reader.Item("BelegJahr")))

                    paletten.Add(p)
                    newPalette = True
                End If

                ' Set for reused and new pallets alike, so an existing pallet is re-parented to
                ' the pallet whose child query returned it.
                p.VaterPalette = palette
                ' The outer reader stays open while the recursion opens readers for the deeper
                ' levels. It is released in Finally only after all of its rows are read.
                If newPalette Then loadChildPaletten(man, paletten, p)
            Loop
        Catch ex As Exception
            Throw
        Finally
            ' Runs on success and on failure, so the reader is released even when loadPalette
            ' throws for a missing child row.
            Tools.DisposeReader(reader)
        End Try
    End Sub

    ''' <summary>
    ''' Copies one reader row into a Palette. Key, formatting, release state, weights, dimensions,
    ''' layers, storage place and matching user fields are always read. With fullInfo False it stops
    ''' there; only True also fills RFID, production, shift, print and scan data, customer, supplier
    ''' and document references. A select used with False must therefore return at least the columns
    ''' read before the fullInfo check.
    ''' </summary>
    Private Shared Sub data2Object(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette, ByVal reader As IGenericReader, ByVal fullInfo As Boolean)
        Dim where As String

        palette.Versandeinheit = ConversionHelper.ToString(reader.Item("Versandeinheit"))
        palette.Belegjahr = ConversionHelper.ToInt16(reader.Item("BelegJahr"))
        palette.PalId = ConversionHelper.ToInt32(reader.Item("PalID"))
        palette.VersandeinheitFormatiert = ConversionHelper.ToString(reader.Item("VersandeinheitFormatiert"))
        palette.PalIdFormatiert = ConversionHelper.ToString(reader.Item("PalIDFormatiert"))

        ' The father columns are read inside a Try whose Catch is empty. A select without them, or
        ' a failed conversion, leaves the father fields at their previous values instead of
        ' failing the load.
        Try
            ' DBNull means a pallet without father. VaterVersandeinheit then keeps whatever the
            ' object already held, which for a new Palette is its initial value.
            If Not reader.IsDBNull("VaterVersandeinheit") Then
                palette.VaterVersandeinheit = ConversionHelper.ToString(reader.Item("VaterVersandeinheit"))
                palette.VaterVersandeinheitFormatiert = ConversionHelper.ToString(reader.Item("VaterVersandeinheitFormatiert"))
            End If
            If Not reader.IsDBNull("VaterBelegJahr") Then palette.VaterBelegJahr = ConversionHelper.ToInt16(reader.Item("VaterBelegJahr"))
        Catch ex As Exception

        End Try

        ' The filter takes the key from the reader again, not from the properties just set, and
        ' quotes Versandeinheit with SqlStrings.ToSqlString.
        where = String.Format( _
            "Mandant = {0} AND Versandeinheit = {1} AND Belegjahr = {2}", man.Id, _
            SqlStrings.ToSqlString(ConversionHelper.ToString(reader.Item("Versandeinheit"))), ConversionHelper.ToInt16(reader.Item("BelegJahr")))

        ' FreigabeStatus is not taken from the reader. A separate uncommitted-read lookup on
        ' abaPaletten fetches it for this pallet, so it comes from the table even when the select
        ' behind the reader lacks the column. This costs one extra query per loaded row.
        palette.FreigabeStatus = CType(ConversionHelper.ToInt16(man.MainDevice.GenericConnection.Lookup.GetInt16("FreigabeStatus", "abaPaletten WITH (ReadUnCommitted)", where)), Integration.abaEnum.abaFREIGABE_STATUS)
        palette.SperrGrund = ConversionHelper.ToInt16(reader.Item("Sperrgrund"))

        ' Bruttogewicht is assigned on every load. Each of brutto, netto and tara goes through
        ' SetGewichte only when its IstManuell flag is true, so unflagged netto and tara keep what
        ' the Palette object already holds.
        palette.Bruttogewicht = ConversionHelper.ToDecimal(reader.Item("Bruttogewicht"))
        If ConversionHelper.ToBoolean(reader.Item("IstBruttogewichtManuell")) Then palette.SetGewichte(ConversionHelper.ToDecimal(reader.Item("Bruttogewicht")), Integration.abaEnum.Gewichtsangaben.Brutto)
        If ConversionHelper.ToBoolean(reader.Item("IstNettogewichtManuell")) Then palette.SetGewichte(ConversionHelper.ToDecimal(reader.Item("Nettogewicht")), Integration.abaEnum.Gewichtsangaben.Netto)
        If ConversionHelper.ToBoolean(reader.Item("IstTaragewichtManuell")) Then palette.SetGewichte(ConversionHelper.ToDecimal(reader.Item("Taragewicht")), Integration.abaEnum.Gewichtsangaben.Tara)

        ' Same pattern for length, width and height: only dimensions flagged as manual go through
        ' SetLaengenmasse. Unflagged ones stay as the Palette holds them when Volumen is computed
        ' below.
        If ConversionHelper.ToBoolean(reader.Item("IstLaengeManuell")) Then palette.SetLaengenmasse(ConversionHelper.ToDecimal(reader.Item("Laenge")), Integration.abaEnum.Massangaben.Laenge)
        If ConversionHelper.ToBoolean(reader.Item("IstBreiteManuell")) Then palette.SetLaengenmasse(ConversionHelper.ToDecimal(reader.Item("Breite")), Integration.abaEnum.Massangaben.Breite)
        If ConversionHelper.ToBoolean(reader.Item("IstHoeheManuell")) Then palette.SetLaengenmasse(ConversionHelper.ToDecimal(reader.Item("Hoehe")), Integration.abaEnum.Massangaben.Hoehe)

        ' Volumen has to be computed before Raumgewicht, which takes it as input. Both are
        ' recalculated on each load rather than read from the row.
        palette.Volumen = palette.CalculateVolumen(palette.Hoehe, palette.Breite, palette.Laenge)
        palette.Raumgewicht = palette.CalculateRaumgewicht(palette.Volumen)

        ' Lademmeter is derived from width and length only; height plays no part.
        palette.Lademmeter = palette.CalculateLademeter(palette.Breite, palette.Laenge)

        ' Layer count and cartons per layer are likewise applied only when marked manual.
        If ConversionHelper.ToBoolean(reader.Item("IstAnzahlLagenManuell")) Then palette.SetLagen(ConversionHelper.ToInt32(reader.Item("AnzahlLagen")), Integration.abaEnum.Lagenangaben.AnzahlLagen)
        If ConversionHelper.ToBoolean(reader.Item("IstAnzahlIEKartonProLageManuell")) Then palette.SetLagen(ConversionHelper.ToInt32(reader.Item("AnzahlIEKartonProLage")), Integration.abaEnum.Lagenangaben.AnzahlIEKartonProLage)

        palette.LagerplatzID = ConversionHelper.ToInt32(reader.Item("LagerplatzID"))

        ' A user-defined field is filled only when it exists on the Palette and also comes back as
        ' a column. DBNull leaves the field unchanged, and extra reader columns are ignored.
        For Each ud As UserDefinedField In palette.UserProperties
            If reader.Contains(ud.Name) = True Then
                If reader.IsDBNull(ud.Name) = False Then ud.Value = reader.Item(ud.Name)
            End If
        Next

        ' Everything below needs the columns of the full select. The collection loaders pass False
        ' and skip it.
        If fullInfo = False Then Exit Sub

        palette.RFID = ConversionHelper.ToString(reader.Item("RFID"))
        palette.ZielLagerplatzId = ConversionHelper.ToInt32(reader.Item("ZielLagerplatzID"))

        palette.IstScanVerarbeitet = ConversionHelper.ToBoolean(reader.Item("IstScanVerarbeitet"))
        palette.IstVerarbeitet2Fertigmeldung = ConversionHelper.ToBoolean(reader.Item("IstVerarbeitet2Fertigmeldung"))
        palette.LfdNummerInFA = ConversionHelper.ToInt32(reader.Item("LfdNummerInFA"))

        palette.GUID = ConversionHelper.ToString(reader.Item("GUID"))

        palette.Herstellungsdatum = ConversionHelper.ToDateTime(reader.Item("Herstellungsdatum"))
        palette.HergestelltVon = ConversionHelper.ToString(reader.Item("HergestelltVon"))
        palette.HergestelltVonBenutzer = ConversionHelper.ToString(reader.Item("HergestelltVonBenutzer"))
        palette.Freigabedatum = ConversionHelper.ToDateTime(reader.Item("Freigabedatum"))
        palette.FreigegebenVon = ConversionHelper.ToString(reader.Item("FreigegebenVon"))
        palette.Bestellnummer = ConversionHelper.ToString(reader.Item("Bestellnummer"))

        palette.ProdAuftragNummer = ConversionHelper.ToInt32(reader.Item("ProdAuftragNr"))
        palette.PpsVkVerursacherBelPosId = ConversionHelper.ToInt32(reader.Item("PpsVkVerursacherBelPosID"))

        palette.PalettenEtikettenJob = ConversionHelper.ToInt32(reader.Item("PalettenEtikettenJob"))

        palette.MaschinenNummer = ConversionHelper.ToString(reader.Item("MaschinenNr"))

        palette.SchichtId = ConversionHelper.ToInt32(reader.Item("SchichtID"))
        palette.Schichtart = ConversionHelper.ToInt16(reader.Item("Schichtart"))
        palette.Schichtnummer = ConversionHelper.ToInt16(reader.Item("Schichtnummer"))

        palette.GedrucktDatum = ConversionHelper.ToDateTime(reader.Item("GedrucktDatum"))
        palette.GescanntDatum = ConversionHelper.ToDateTime(reader.Item("GescanntDatum"))
        palette.Transporteinheit = ConversionHelper.ToString(reader.Item("Transporteinheit"))

        palette.IstAnbruchPalette = ConversionHelper.ToBoolean(reader.Item("IstAnbruchPalette"))
        palette.IstGeloescht = ConversionHelper.ToBoolean(reader.Item("IstGeloescht"))
        palette.IstInBestand = ConversionHelper.ToBoolean(reader.Item("IstInBestand"))
        ' LagerPlatzIdOld records the place the pallet was loaded on, but only while it is in
        ' stock; otherwise it is 0. updateBewegungId compares it with LagerplatzID to detect a
        ' move.
        If ConversionHelper.ToBoolean(reader.Item("IstInBestand")) Then palette.LagerPlatzIdOld = ConversionHelper.ToInt32(reader.Item("LagerplatzID")) Else palette.LagerPlatzIdOld = 0

        palette.LetzteInventurBelegId = ConversionHelper.ToInt32(reader.Item("LetzteInventurBelegID"))

        palette.Langtext = ConversionHelper.ToString(reader.Item("Langtext"))

        palette.StatusBearbeiter = ConversionHelper.ToString(reader.Item("StatusBearbeiter"))
        palette.StatusDatum = ConversionHelper.ToDateTime(reader.Item("StatusDatum"))
        palette.Aktiv = ConversionHelper.ToBoolean(reader.Item("Aktiv"))

        palette.KundeAdressNummer = ConversionHelper.ToInt32(reader.Item("KundeAdressNr"))
        palette.Kunde = ConversionHelper.ToString(reader.Item("Kunde"))
        palette.KundeAnrede = ConversionHelper.ToString(reader.Item("KundeAnrede"))
        palette.KundeName1 = ConversionHelper.ToString(reader.Item("KundeName1"))
        palette.KundeName2 = ConversionHelper.ToString(reader.Item("KundeName2"))
        palette.KundeZusatz = ConversionHelper.ToString(reader.Item("KundeZusatz"))
        palette.KundeILN = ConversionHelper.ToString(reader.Item("KundeILN"))
        palette.KundeMatchcode = ConversionHelper.ToString(reader.Item("KundeMatchcode"))
        palette.KundeStrasse = ConversionHelper.ToString(reader.Item("KundeStrasse"))
        palette.KundeLand = ConversionHelper.ToString(reader.Item("KundeLand"))
        palette.KundePlz = ConversionHelper.ToString(reader.Item("KundePlz"))
        palette.KundeOrt = ConversionHelper.ToString(reader.Item("KundeOrt"))

        palette.LieferantAdressNummer = ConversionHelper.ToInt32(reader.Item("LieferantAdressNr"))
        palette.Lieferant = ConversionHelper.ToString(reader.Item("Lieferant"))
        palette.LieferantAnrede = ConversionHelper.ToString(reader.Item("LieferantAnrede"))
        palette.LieferantName1 = ConversionHelper.ToString(reader.Item("LieferantName1"))
        palette.LieferantName2 = ConversionHelper.ToString(reader.Item("LieferantName2"))
        palette.LieferantZusatz = ConversionHelper.ToString(reader.Item("LieferantZusatz"))
        palette.LieferantILN = ConversionHelper.ToString(reader.Item("LieferantILN"))
        palette.LieferantMatchcode = ConversionHelper.ToString(reader.Item("LieferantMatchcode"))
        palette.LieferantStrasse = ConversionHelper.ToString(reader.Item("LieferantStrasse"))
        palette.LieferantLand = ConversionHelper.ToString(reader.Item("LieferantLand"))
        palette.LieferantPlz = ConversionHelper.ToString(reader.Item("LieferantPlz"))
        palette.LieferantOrt = ConversionHelper.ToString(reader.Item("LieferantOrt"))

        palette.BewegungsId = ConversionHelper.ToInt32(reader.Item("BewegungsId"))
        palette.BelIdEk = ConversionHelper.ToInt32(reader.Item("BelIDEK"))
        palette.BelegnummerEk = ConversionHelper.ToString(reader.Item("BelegnummerEK"))
        palette.VorIdEk = ConversionHelper.ToInt32(reader.Item("VorIdEk"))
        palette.BelIdVk = ConversionHelper.ToInt32(reader.Item("BelIDVK"))
        palette.BelegnummerVk = ConversionHelper.ToString(reader.Item("BelegnummerVK"))
        palette.VorIdVk = ConversionHelper.ToInt32(reader.Item("VorIdVk"))

        ' IstAutoNVE is read inside a Try with an empty Catch, so selects without this column
        ' still load. The flag then keeps its previous value.
        Try
            palette.IstAutoNVE = ConversionHelper.ToBoolean(reader.Item("IstAutoNVE"))
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Loads one pallet by key with full data, adds it to paletten and completes its family through
    ''' deepLoad. Afterwards paletten holds the pallet, its descendants, and its fathers with their
    ''' other children. An empty key or a belegjahr of 0 is rejected with ArgumentNullException
    ''' before any query runs.
    ''' </summary>
    Public Overloads _
        Shared Function GetPalette(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
            ByVal paletten As PalettenCollection, ByVal versandeinheit As String, _
            ByVal belegjahr As Short) As Palette

        Dim p As Palette

        If man Is Nothing Then Throw New ArgumentNullException("Mandant")
        If paletten Is Nothing Then Throw New ArgumentNullException("PalettenCollection")
        If String.IsNullOrEmpty(versandeinheit) = True Then Throw New ArgumentNullException("versandeinheit")
        If belegjahr = 0 Then Throw New ArgumentNullException("belegjahr")

        Try
            p = New Palette(man, Nothing)
            loadPalette(man, p, versandeinheit, belegjahr)

            ' loadPalette already throws when no row is found. This Nothing return is therefore
            ' reached only when a row exists but its Versandeinheit converts to an empty string;
            ' the pallet is then not added.
            If String.IsNullOrEmpty(p.Versandeinheit) Then Return Nothing

            ' The pallet must be in paletten before deepLoad, because the child and parent loaders
            ' check the collection to recognise it.
            paletten.Add(p)

            deepLoad(man, p, paletten)

            Return p

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Resolves the GUID to Versandeinheit and Belegjahr, then delegates to the key overload.
    ''' PaletteGUID2Key yields an empty key when no row matches or the lookup fails. An unknown GUID
    ''' therefore surfaces as the ArgumentNullException for versandeinheit from the key overload,
    ''' not as a missing-pallet error.
    ''' </summary>
    Public Overloads _
        Shared Function GetPalette(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
            ByVal paletten As PalettenCollection, ByVal guid As String) As Palette

        Dim versandeinheit As String
        Dim belegJahr As Short

        If man Is Nothing Then Throw New ArgumentNullException("Mandant")
        If paletten Is Nothing Then Throw New ArgumentNullException("PalettenCollection")
        If String.IsNullOrEmpty(guid) = True Then Throw New ArgumentNullException("GUID")

        Try
            versandeinheit = ""
            belegJahr = 0
            PaletteGUID2Key(man, guid, versandeinheit, belegJahr)
            Return GetPalette(man, paletten, versandeinheit, belegJahr)

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads the pallet belonging to a KomBeleg with the short column set plus its positions. No
    ''' carrier or separator data is loaded, and the pallet is not added to any collection. A
    ''' missing row raises nothing: a blank Palette comes back, never Nothing.
    ''' </summary>
    Friend Overloads _
        Shared Function GetPalette(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
            ByVal kombeleg As KomBeleg) As Palette

        Dim pe As Palette
        If man Is Nothing Then Throw New ArgumentNullException("Mandant")
        If kombeleg Is Nothing Then Throw New ArgumentNullException("KomBeleg")
        Try

            pe = New Palette(man, Nothing)
            loadPalette(man, pe, kombeleg)

        Catch ex As Exception
            Throw
        End Try
        Return pe
    End Function

#End Region

#Region " Paletten Stammdaten "


    ''' <summary>
    ''' With fullStructure the result is rebuilt on every call and never cached. Otherwise the
    ''' head-level pallets are loaded once and stored under "belnetorPaletten" in the document's
    ''' bag, and later calls return that same collection with any unsaved edits. Unlike the position
    ''' overloads, the head path keeps no Old or DataBaseState copy.
    ''' </summary>
    Public Shared Function GetPaletten(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
    ByVal beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg, ByVal fullStructure As Boolean) As PalettenCollection

        ' GetPaletten
        ' Paletten zu einen Kopf suchen!
        ' Paletten-Collection anlegen und zurückgeben
        ' -> Anlegen und Laden bei Bedarf der Paletten-Collection

        ' Parameterabfrage
        If fullStructure Then Return GetFullStructurePaletten(man, beleg)

        ' Paletten sind im GarritixProperty-Bag hinterlegt
        If beleg Is Nothing Then Throw New ArgumentNullException("Beleg")
        ' The bag is created on demand, so a document that was never read before still gets a
        ' place to cache into.
        If beleg.GarritixProperties Is Nothing Then beleg.GarritixProperties = New Renlarex.OfficeLine.Shared.ParameterBag()

        ' Paletten aus dem Property-Bag entnehmen
        Dim paletten As PalettenCollection
        ' An existing entry wins even if the database changed since; the database is read only on
        ' the first call for this document object.
        If beleg.GarritixProperties.ExistParameter("belnetorPaletten") Then
            paletten = beleg.GarritixProperties.ObjectValues.Item("belnetorPaletten")
        Else
            paletten = New PalettenCollection(man, beleg, Nothing)
            ' The collection is stored only after loading succeeds. An exception in loadPaletten
            ' leaves no entry, and the next call loads again.
            loadPaletten(man, paletten, beleg)
            beleg.GarritixProperties.ObjectValues.Item("belnetorPaletten") = paletten
        End If

        ' Paletten zurückgeben
        GetPaletten = paletten
    End Function

    ''' <summary>
    ''' Flattens every pallet of a document into one new collection: head pallets first, then each
    ''' position's pallets, then those of assembly BOM lines, recursively. Each source collection is
    ''' cloned and walked from the last index down. A key not yet present is added; a key already
    ''' present is merged into the entry found, so a pallet used on head and position appears only
    ''' once.
    ''' </summary>
    Private Shared Function GetFullStructurePaletten(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
        ByVal beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg) As PalettenCollection

        Dim paletten As PalettenCollection
        Dim paletteTmp As PalettenCollection
        Dim paletteItem As Palette

        ' PalettenCollection anlegen
        paletten = New PalettenCollection(man, Nothing, Nothing)

        ' Palette Kopf
        paletteTmp = GetPaletten(man, beleg, False).Clone
        ' Head pallets are only added, never merged. If a key repeats within the head collection,
        ' the entry with the highest index is the one kept.
        For i As Integer = paletteTmp.Count - 1 To 0 Step -1
            paletteItem = paletteTmp.Item(i)
            If Not paletten.Contains(paletteItem.CollectionKey) Then
                paletten.Add(paletteItem)
            End If
        Next

        ' Paletten Belegposition
        Dim pos As BelegPosition
        Dim palettetmp2 As PalettenCollection
        Dim item As Palette
        Dim itemKopf As Palette
        For Each pos In beleg.Positionen
            ' HandlingsPaletten lesen
            palettetmp2 = GetPaletten(man, pos).Clone
            For x As Integer = palettetmp2.Count - 1 To 0 Step -1
                item = palettetmp2.Item(x)
                If Not paletten.Contains(item.CollectionKey) Then
                    paletten.Add(item)
                Else
                    ' Merge is applied to the entry already in the result, so the collection keeps
                    ' that object and only its contents absorb the position's copy.
                    itemKopf = paletten.Item(item.CollectionKey)
                    itemKopf.Merge(item)
                End If
            Next
            ' Einsatzfallmontage?
            If pos.Stuecklistentyp = Stuecklistentyp.Einsatzfallmontage Then
                ' Only positions of type Einsatzfallmontage have their BOM lines searched for
                ' pallets; other BOM types are not visited here.
                For Each stueck As BelegStueckliste In pos.Stueckliste
                    GetFullStructureStueckliste(man, paletten, stueck)
                Next
            End If
        Next

        ' Paletten zurückgeben
        GetFullStructurePaletten = paletten

    End Function

    ''' <summary>
    ''' Adds the pallets of one BOM line, and for assembly lines those of all nested lines, to the
    ''' result. Nested lines are visited before the line's own pallets, so the deepest pallets enter
    ''' the collection first and later duplicates are merged into them.
    ''' </summary>
    Private Shared Sub GetFullStructureStueckliste(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
        ByVal paletten As PalettenCollection, ByVal stueckliste As BelegStueckliste)

        Dim palettetmp As PalettenCollection
        Dim paletteItem As Palette

        ' Palette Stuecklisteposition (GetAllPalettenStueckliste seit 2011 ab SP1??)
        If stueckliste.Stuecklistentyp = Stuecklistentyp.Einsatzfallmontage Then
            For Each stueck As BelegStueckliste In stueckliste.Stuecklisten
                GetFullStructureStueckliste(man, paletten, stueck)
            Next
        End If

        ' Palette StuecklistePosition 
        palettetmp = GetPaletten(man, stueckliste).Clone
        ' Same add-or-merge rule as for positions, keyed by CollectionKey.
        For i As Integer = palettetmp.Count - 1 To 0 Step -1
            paletteItem = palettetmp.Item(i)
            If Not paletten.Contains(paletteItem.CollectionKey) Then
                paletten.Add(paletteItem)
            Else
                Dim paletteExist As Palette = paletten.Item(paletteItem.CollectionKey)
                paletteExist.Merge(paletteItem)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Tells Save(man, beleg) whether pallet data for this position was read or set in this
    ''' session. It tests the Old entry, not the live one, so RequeryPalettenOldIfRequired and
    ''' SetPalettenOld also make a position count as loaded. The bag is expected to exist.
    ''' </summary>
    Private Shared Function palettenLoaded(ByVal man As Mandant, ByVal belegPosition As BelegPosition) As Boolean

        Return belegPosition.GARRITIXProperties.ExistParameter("belnetorPalettenOld")
    End Function
    ''' <summary>
    ''' Same test for a BOM line, again keyed on the Old entry.
    ''' </summary>
    Private Shared Function palettenLoaded(ByVal man As Mandant, ByVal stueckliste As BelegStueckliste) As Boolean

        Return stueckliste.GARRITIXProperties.ExistParameter("belnetorPalettenOld")
    End Function
    ''' <summary>
    ''' For the document head the live entry decides, because the head overload of GetPaletten
    ''' creates no Old entry.
    ''' </summary>
    Private Shared Function palettenLoaded(ByVal man As Mandant, ByVal beleg As Beleg) As Boolean

        Return beleg.GarritixProperties.ExistParameter("belnetorPaletten")
    End Function
    ''' <summary>
    ''' Returns the position's cached live pallet collection. On first use it is loaded from the
    ''' database through the position's own handles, or its reference handles when those are 0.
    ''' Every later call returns the same instance, so caller edits persist until Save(man, beleg)
    ''' writes them.
    ''' </summary>
    Public Shared Function GetPaletten(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
    ByVal belegPosition As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition) As PalettenCollection

        ' GetPaletten
        ' Paletten zu einer Position suchen!
        ' Paletten-Collection anlegen und zurückgeben
        ' -> Anlegen und Laden bei Bedarf der Paletten Collection

        ' Paletten sind im GarritixProperty-Bag hinterlegt
        If belegPosition Is Nothing Then Throw New ArgumentNullException("BelegPosition")
        If belegPosition.GARRITIXProperties Is Nothing Then belegPosition.GARRITIXProperties = New ParameterBag()

        ' Paletten aus dem Property-Bag entnehmen
        Dim paletten As PalettenCollection

        ' The first call creates three entries. "belnetorPaletten" is the live collection that
        ' callers edit. "belnetorPalettenOld" and "belnetorPalettenDataBaseState" are Clone
        ' results of it. Save(man, beleg) compares DataBaseState with the live collection to
        ' find changes.
        If belegPosition.GARRITIXProperties.ExistParameter("belnetorPaletten") Then
            paletten = belegPosition.GARRITIXProperties.ObjectValues.Item("belnetorPaletten")
        Else
            ' Paletten-Collection anlegen und laden
            paletten = New PalettenCollection(man, belegPosition, Nothing)
            ' The snapshots below are cloned straight after this load, before any caller can edit
            ' the live collection, so they reflect the database at this moment.
            loadPaletten(man, paletten, belegPosition)

            ' Paletten-Collection im GarritixProperty-Bag an die Position hängen
            belegPosition.GARRITIXProperties.ObjectValues.Item("belnetorPaletten") = paletten

            'SD-58187: Clone during load for (Delete in DB if not in Collection after GARRITIX save)
            belegPosition.GARRITIXProperties.ObjectValues.Item("belnetorPalettenOld") = paletten.Clone()
            ' Two separate Clone calls give two separate entries. SetPalettenOld or
            ' RequeryPalettenOldIfRequired can later replace the Old entry without touching the
            ' state that Save(man, beleg) compares against.
            belegPosition.GARRITIXProperties.ObjectValues.Item("belnetorPalettenDataBaseState") = paletten.Clone()
        End If

        ' Paletten zurückgeben
        GetPaletten = paletten

    End Function

    ''' <summary>
    ''' Same caching scheme for a BOM line. The three bag entries are kept on the BOM line itself
    ''' and loaded through document, position and line handles.
    ''' </summary>
    Public Shared Function GetPaletten(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
            ByVal stueckliste As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste) As PalettenCollection

        ' GetPaletten
        ' Paletten zu einer StücklistenPosition suchen!
        ' Paletten-Collection anlegen und zurückgeben
        ' -> Anlegen und Laden bei Bedarf der Paletten Collection

        ' Paletten sind im GarritixProperty-Bag hinterlegt
        If stueckliste Is Nothing Then Throw New ArgumentNullException("BelegPosition")
        If stueckliste.GARRITIXProperties Is Nothing Then stueckliste.GARRITIXProperties = New ParameterBag()

        ' Paletten aus dem Property-Bag entnehmen
        Dim paletten As PalettenCollection

        ' An existing live entry is returned as is; the snapshots are then assumed to have been
        ' created with it.
        If stueckliste.GARRITIXProperties.ExistParameter("belnetorPaletten") Then
            paletten = stueckliste.GARRITIXProperties.ObjectValues.Item("belnetorPaletten")
        Else
            ' Paletten-Collection anlegen und laden
            paletten = New PalettenCollection(man, stueckliste, Nothing)
            loadPaletten(man, paletten, stueckliste)

            ' Paletten-Collection im GarritixProperty-Bag an die Position hängen
            stueckliste.GARRITIXProperties.ObjectValues.Item("belnetorPaletten") = paletten

            'SD-58187: Clone during load for (Delete in DB if not in Collection after GARRITIX save)
            stueckliste.GARRITIXProperties.ObjectValues.Item("belnetorPalettenOld") = paletten.Clone()
            stueckliste.GARRITIXProperties.ObjectValues.Item("belnetorPalettenDataBaseState") = paletten.Clone()
        End If

        ' Paletten zurückgeben
        GetPaletten = paletten

    End Function


    ''' <summary>
    ''' Saves PalettenOld in Properybag within Position
    ''' </summary>
    Public Shared Sub RequeryPalettenOldIfRequired(man As Mandant, belegPosition As BelegPosition)
        ' A position with Handle 0 has no rows of its own yet, so the Old entry is left unchanged.
        If belegPosition.Handle = 0 Then Exit Sub   ' not saved in DB 

        ' Each call reads a fresh collection from the database and stores a clone of it under
        ' "belnetorPalettenOld" only. The live collection and the DataBaseState snapshot stay
        ' untouched. The bag must already exist, because it is not created here.
        Dim palettenCurrent As New PalettenCollection(man, belegPosition, Nothing)
        loadPaletten(man, palettenCurrent, belegPosition)

        belegPosition.GARRITIXProperties.ObjectValues.Item("belnetorPalettenOld") = palettenCurrent.Clone()
    End Sub

    ''' <summary>
    ''' Saves PalettenOld in Properybag within Position
    ''' </summary>
    Public Shared Sub RequeryPalettenOldIfRequired(man As Mandant, stueckliste As BelegStueckliste)
        ' Unlike the position overload, there is no Handle check, so an unsaved BOM line is still
        ' queried. loadPaletten then falls back to the line's reference handles.
        Dim palettenCurrent As New PalettenCollection(man, stueckliste, Nothing)
        loadPaletten(man, palettenCurrent, stueckliste)

        stueckliste.GARRITIXProperties.ObjectValues.Item("belnetorPalettenOld") = palettenCurrent.Clone()
    End Sub

    ''' <summary>
    ''' Loads the position's pallets through the referenced document and position instead of its own
    ''' handles, so pallet data of a source document can be shown in a document made from it. It
    ''' caches under the same "belnetorPaletten" key as GetPaletten. Whichever of the two runs first
    ''' for a position therefore decides what both return later. With HandleReferenz 0 the result is
    ''' empty, because loadPaletten stops on a zero position id.
    ''' </summary>
    Public Shared Function GetPalettenReferenzIn(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
    ByVal belegPosition As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition) As PalettenCollection

        ' GetPaletten
        ' Paletten zu einer Position suchen!
        ' Paletten-Collection anlegen und zurückgeben
        ' -> Anlegen und Laden bei Bedarf der Paletten Collection

        ' Paletten sind im GarritixProperty-Bag hinterlegt
        If belegPosition Is Nothing Then Throw New ArgumentNullException("BelegPosition")
        If belegPosition.GARRITIXProperties Is Nothing Then belegPosition.GARRITIXProperties = New ParameterBag()

        ' Paletten aus dem Property-Bag entnehmen
        Dim paletten As PalettenCollection

        ' A collection cached earlier by GetPaletten is returned unchanged, even though it came
        ' from the position's own handles.
        If belegPosition.GARRITIXProperties.ExistParameter("belnetorPaletten") Then
            paletten = belegPosition.GARRITIXProperties.ObjectValues.Item("belnetorPaletten")
        Else
            ' Paletten-Collection anlegen und laden
            paletten = New PalettenCollection(man, belegPosition, Nothing)
            'geaendert um auch Palettendaten aus Referenz in Komm-Belegen anzeigen zu können
            loadPaletten(man, paletten, belegPosition.Parent.HandleReferenzbeleg, _
                         belegPosition.HandleReferenz, 0, belegPosition.Erfassungsart)

            ' Paletten-Collection im GarritixProperty-Bag an die Position hängen
            belegPosition.GARRITIXProperties.ObjectValues.Item("belnetorPaletten") = paletten

            'SD-58187: Clone during load for (Delete in DB if not in Collection after GARRITIX save)
            belegPosition.GARRITIXProperties.ObjectValues.Item("belnetorPalettenOld") = paletten.Clone()
            belegPosition.GARRITIXProperties.ObjectValues.Item("belnetorPalettenDataBaseState") = paletten.Clone()
        End If

        ' Paletten zurückgeben
        GetPalettenReferenzIn = paletten

    End Function


    ''' <summary>
    ''' BOM line variant of the reference load. Document, position and line ids all come from
    ''' reference handles, with no fallback to own handles. A line whose parent position has no
    ''' reference therefore gets an empty collection, and that empty result is cached.
    ''' </summary>
    Public Shared Function GetPalettenReferenzIn(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
    ByVal stueckliste As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste) As PalettenCollection

        ' GetPaletten
        ' Paletten zu einer StükcklistenPosition suchen!
        ' Paletten-Collection anlegen und zurückgeben
        ' -> Anlegen und Laden bei Bedarf der Paletten Collection

        ' Paletten sind im GarritixProperty-Bag hinterlegt
        If stueckliste Is Nothing Then Throw New ArgumentNullException("Stueckliste")
        If stueckliste.GARRITIXProperties Is Nothing Then stueckliste.GARRITIXProperties = New ParameterBag()

        ' Paletten aus dem Property-Bag entnehmen
        Dim paletten As PalettenCollection

        ' The cache key is shared with GetPaletten(man, stueckliste), so the first of the two
        ' calls decides the content.
        If stueckliste.GARRITIXProperties.ExistParameter("belnetorPaletten") Then
            paletten = stueckliste.GARRITIXProperties.ObjectValues.Item("belnetorPaletten")
        Else
            ' Paletten-Collection anlegen und laden
            paletten = New PalettenCollection(man, stueckliste, Nothing)
            'geänder wgen Bewegungen im Zugang
            loadPaletten(man, paletten, stueckliste.Parent.Parent.HandleReferenzbeleg, stueckliste.Parent.HandleReferenz, _
                         stueckliste.HandleReferenz, stueckliste.Erfassungsart)

            ' Paletten-Collection im GarritixProperty-Bag an die Position hängen
            stueckliste.GARRITIXProperties.ObjectValues.Item("belnetorPaletten") = paletten

            'SD-58187: Clone during load for (Delete in DB if not in Collection after GARRITIX save)
            stueckliste.GARRITIXProperties.ObjectValues.Item("belnetorPalettenOld") = paletten.Clone()
            stueckliste.GARRITIXProperties.ObjectValues.Item("belnetorPalettenDataBaseState") = paletten.Clone()
        End If

        ' Paletten zurückgeben
        GetPalettenReferenzIn = paletten

    End Function


    ''' <summary>
    ''' Uncached variant for callers that know the raw ids. Each call queries the database and
    ''' returns a new collection with no owner. The position overload passes 0 as belPosStId and the
    ''' BOM line overload passes the line id. A zero position id or Erfassungsart.Unbekannt gives an
    ''' empty collection.
    ''' </summary>
    Public Shared Function GetPaletten(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
    ByVal belId As Integer, _
    ByVal belPosID As Integer, ByVal belPosStId As Integer, _
    ByVal erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart) As PalettenCollection

        ' GetPaletten
        ' Paletten zur Komponente suchen!
        ' Paletten-Collection anlegen und zurückgeben
        ' -> Anlegen und Laden bei Bedarf der Paletten Collection

        ' Paletten-Collection anlegen
        Dim paletten As PalettenCollection
        paletten = New PalettenCollection(man, Nothing, Nothing)
        loadPaletten(man, paletten, belId, belPosID, belPosStId, erfassungsart)

        ' Paletten zurückgeben
        GetPaletten = paletten

    End Function


    ''' <summary>
    ''' Returns the snapshot taken when the position's pallets were first loaded. When it is
    ''' missing, GetPaletten is called only for its side effect of loading and storing the three
    ''' entries, and the snapshot is then read from the bag.
    ''' </summary>
    Public Shared Function GetPalettenDataBaseState(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
        ByVal belegPosition As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition) As PalettenCollection

        ' Parameterabfrage
        If belegPosition Is Nothing Then Throw New ArgumentNullException("BelegPosition")
        If belegPosition.GARRITIXProperties Is Nothing Then belegPosition.GARRITIXProperties = New ParameterBag()

        ' Collection schon geladen?
        If belegPosition.GARRITIXProperties.ExistParameter("belnetorPalettenDataBaseState") Then

            ' Collection aus dem Property-Bag entnehmen
            GetPalettenDataBaseState = belegPosition.GARRITIXProperties.ObjectValues.Item("belnetorPalettenDataBaseState")

        Else
            ' Paletten laden
            GetPaletten(man, belegPosition)
            GetPalettenDataBaseState = belegPosition.GARRITIXProperties.ObjectValues.Item("belnetorPalettenDataBaseState")
        End If

    End Function


    ''' <summary>
    ''' BOM line counterpart; a missing snapshot is created by GetPaletten(man, stueckliste) through
    ''' the same side effect.
    ''' </summary>
    Public Shared Function GetPalettenDataBaseState(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
        ByVal stueckliste As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste) As PalettenCollection

        ' Parameterabfrage
        If stueckliste Is Nothing Then Throw New ArgumentNullException("Stueckliste")
        If stueckliste.GARRITIXProperties Is Nothing Then stueckliste.GARRITIXProperties = New ParameterBag()

        ' Collection schon geladen?
        If stueckliste.GARRITIXProperties.ExistParameter("belnetorPalettenDataBaseState") Then

            ' Collection aus dem Property-Bag entnehmen
            GetPalettenDataBaseState = stueckliste.GARRITIXProperties.ObjectValues.Item("belnetorPalettenDataBaseState")

        Else
            ' Paletten laden
            GetPaletten(man, stueckliste)
            GetPalettenDataBaseState = stueckliste.GARRITIXProperties.ObjectValues.Item("belnetorPalettenDataBaseState")
        End If

    End Function

    ''' <summary>
    ''' Returns the Old entry. GetPaletten sets it as a clone on first load, and
    ''' RequeryPalettenOldIfRequired or SetPalettenOld may replace it later. When it is absent, the
    ''' pallets are loaded first, which creates it.
    ''' </summary>
    Public Shared Function GetPalettenOld(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
        ByVal belegPosition As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition) As PalettenCollection


        ' GetPaletten
        ' GetPalettenOld zu einer Position suchen!
        ' Paletten-Collection anlegen und zurückgeben
        ' -> Anlegen und Laden bei Bedarf der Paletten Collection

        ' Parameterabfrage
        If belegPosition Is Nothing Then Throw New ArgumentNullException("BelegPosition")
        If belegPosition.GARRITIXProperties Is Nothing Then belegPosition.GARRITIXProperties = New ParameterBag()

        ' Collection schon geladen?
        If belegPosition.GARRITIXProperties.ExistParameter("belnetorPalettenOld") Then

            ' Collection aus dem Property-Bag entnehmen
            GetPalettenOld = belegPosition.GARRITIXProperties.ObjectValues.Item("belnetorPalettenOld")

        Else
            ' Paletten laden
            GetPaletten(man, belegPosition)
            GetPalettenOld = belegPosition.GARRITIXProperties.ObjectValues.Item("belnetorPalettenOld")
        End If

    End Function


    ''' <summary>
    ''' BOM line counterpart of the Old lookup, relying on GetPaletten(man, stueckliste) to create
    ''' the entry.
    ''' </summary>
    Public Shared Function GetPalettenOld(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
        ByVal stueckliste As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste) As PalettenCollection

        ' Parameterabfrage
        If stueckliste Is Nothing Then Throw New ArgumentNullException("Stueckliste")
        If stueckliste.GARRITIXProperties Is Nothing Then stueckliste.GARRITIXProperties = New ParameterBag()

        ' Collection schon geladen?
        If stueckliste.GARRITIXProperties.ExistParameter("belnetorPalettenOld") Then

            ' Collection aus dem Property-Bag entnehmen
            GetPalettenOld = stueckliste.GARRITIXProperties.ObjectValues.Item("belnetorPalettenOld")

        Else
            ' Paletten laden
            GetPaletten(man, stueckliste)
            GetPalettenOld = stueckliste.GARRITIXProperties.ObjectValues.Item("belnetorPalettenOld")
        End If

    End Function


    ''' <summary>
    ''' Stores the given collection itself, not a clone, so later edits to it show through
    ''' GetPalettenOld. The bag must already exist. Afterwards palettenLoaded reports the position
    ''' as loaded.
    ''' </summary>
    Public Shared Sub SetPalettenOld(ByVal belegPosition As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition, _
        ByVal paletten As PalettenCollection)

        ' Paletten setzen
        belegPosition.GARRITIXProperties.ObjectValues.Item("belnetorPalettenOld") = paletten

    End Sub


    ''' <summary>
    ''' Same for a BOM line: the collection is stored by reference and the line counts as loaded for
    ''' Save(man, beleg).
    ''' </summary>
    Public Shared Sub SetPalettenOld(ByVal stueckliste As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste, _
        ByVal paletten As PalettenCollection)

        ' Paletten setzen
        stueckliste.GARRITIXProperties.ObjectValues.Item("belnetorPalettenOld") = paletten

    End Sub

    ''' <summary>
    ''' Pallets of a stock booking are cached under "belnetorPaletten" only; no Old or DataBaseState
    ''' snapshot is kept for bookings.
    ''' </summary>
    Public Shared Function GetPaletten(ByVal man As Mandant, ByVal lagerbuchung As LagerplatzBuchung) As PalettenCollection
        If lagerbuchung Is Nothing Then Throw New ArgumentNullException("lagerbuchung")
        If lagerbuchung.GarritixProperties Is Nothing Then lagerbuchung.GarritixProperties = New ParameterBag()

        Dim paletten As PalettenCollection

        If lagerbuchung.GarritixProperties.ExistParameter("belnetorPaletten") Then
            paletten = lagerbuchung.GarritixProperties.ObjectValues.Item("belnetorPaletten")
        Else
            paletten = New PalettenCollection(man, lagerbuchung, Nothing)
            loadPaletten(man, paletten, lagerbuchung)

            lagerbuchung.GarritixProperties.ObjectValues.Item("belnetorPaletten") = paletten
        End If

        ' The same instance is returned on each later call for this booking object.
        Return paletten
    End Function

    ''' <summary>
    ''' Liefert die Paletten zu der Rückmeldung zurück
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="rueckmeldung"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetPaletten(ByVal man As Mandant, ByVal rueckmeldung As Rueckmeldung) As PalettenCollection
        ' Feedback pallets are cached together with a DataBaseState clone but without an Old
        ' entry. GetPalettenDataBaseState for a feedback returns that clone when it exists.
        If rueckmeldung Is Nothing Then Throw New ArgumentNullException("rueckmeldung")
        If rueckmeldung.GarritixProperties Is Nothing Then rueckmeldung.GarritixProperties = New ParameterBag()

        Dim paletten As PalettenCollection

        If rueckmeldung.GarritixProperties.ExistParameter("belnetorPaletten") Then
            paletten = rueckmeldung.GarritixProperties.ObjectValues.Item("belnetorPaletten")
        Else
            paletten = New PalettenCollection(man, rueckmeldung, Nothing)
            loadPaletten(man, paletten, rueckmeldung)

            rueckmeldung.GarritixProperties.ObjectValues.Item("belnetorPaletten") = paletten

            'SD-58187
            rueckmeldung.GarritixProperties.ObjectValues.Item("belnetorPalettenDataBaseState") = paletten.Clone()
        End If

        Return paletten
    End Function


    Public Shared Function GetPalettenDataBaseState(ByVal man As Mandant, ByVal rueckmeldung As Rueckmeldung) As PalettenCollection
        ' When GetPaletten(man, rueckmeldung) ran first, this returns its clone, so both calls go
        ' back to the same load.
        If rueckmeldung Is Nothing Then Throw New ArgumentNullException("rueckmeldung")
        If rueckmeldung.GarritixProperties Is Nothing Then rueckmeldung.GarritixProperties = New ParameterBag()

        Dim paletten As PalettenCollection

        If rueckmeldung.GarritixProperties.ExistParameter("belnetorPalettenDataBaseState") Then
            paletten = rueckmeldung.GarritixProperties.ObjectValues.Item("belnetorPalettenDataBaseState")
        Else
            ' When missing, a separate collection is read from the database. It is not a clone
            ' of the live one, and "belnetorPaletten" is not set.
            paletten = New PalettenCollection(man, rueckmeldung, Nothing)
            loadPaletten(man, paletten, rueckmeldung)

            rueckmeldung.GarritixProperties.ObjectValues.Item("belnetorPalettenDataBaseState") = paletten
        End If

        Return paletten
    End Function

    ''' <summary>
    ''' Uncached: every call reads the stocktake pallets for one count list position into a new
    ''' collection without owner.
    ''' </summary>
    Public Shared Function GetPalettenInventur(ByVal man As Mandant, ByVal zaehllisteId As Integer, ByVal position As Integer) As PalettenCollection

        Dim paletten As PalettenCollection = New PalettenCollection(man, Nothing, Nothing)

        LoadPalettenInventur(man, paletten, zaehllisteId, position)

        Return paletten

    End Function


#End Region

#Region " ExtraSections "

    ''' <summary>
    ''' Setzt den Fremdfertiger aus dem Fertigungsauftrag
    ''' und weist den Kunden zu 
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="palette"></param>
    ''' <param name="faBelID"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetFremdFertiger(ByVal man As Mandant, ByVal palette As Palette, ByVal faBelID As Integer)
        ' Reads the external producer's account from the first production order position with
        ' resource type FF on an order of Fertigungsart FF. Any query error, or no matching row,
        ' leaves the pallet unchanged.
        Dim builder As New StringBuilder
        Dim reader As IGenericReader = Nothing
        Dim kto As String
        Dim adr As Integer

        ' Runs only for the production variant VAR_PROD_BRARARIX.
        If Basic.BasicFunctions.GetVarianteProduktion(man) <> Basic.abaEnum.VAR_PROD_BRARARIX Then Exit Sub

        Try
            builder.Append("SELECT TOP 1 Fremdfertiger FROM ELBELORPpsFaBelegePositionen WITH (ReadUnCommitted)")
            builder.Append(" INNER JOIN ELBELORPpsFaBelege WITH (ReadUnCommitted)")
            builder.Append("  ON ELBELORPpsFaBelege.Mandant = ELBELORPpsFaBelegePositionen.Mandant")
            builder.Append("  AND ELBELORPpsFaBelege.BelID = ELBELORPpsFaBelegePositionen.BelID")
            builder.AppendFormat(" WHERE ELBELORPpsFaBelegePositionen.Mandant = {0}", man.Id.ToString)
            builder.AppendFormat("  AND ELBELORPpsFaBelegePositionen.BelID = {0}", faBelID.ToString)
            builder.Append("  AND ELBELORPpsFaBelegePositionen.RessourceTyp = 'FF'")
            builder.Append("  AND ELBELORPpsFaBelege.Fertigungsart = 'FF'")

            reader = man.MainDevice.GenericConnection.ExecuteReader(builder.ToString)
            ' Exit Sub inside the Try still runs Finally, so the reader is disposed on every path.
            If Not reader.Read Then Exit Sub

            kto = reader.GetString("Fremdfertiger")

        Catch ex As Exception
            Exit Sub

        Finally
            Tools.DisposeReader(reader)
        End Try

        ' Adressnummer zum Kontokorrent ermitteln
        builder = New StringBuilder
        builder.AppendFormat(" Mandant = {0}", man.Id.ToString)
        builder.AppendFormat(" AND Kto = {0} ", SqlStrings.ToSqlString(kto))
        builder.AppendFormat(" AND KtoArt = 'K'")

        ' The account is resolved to an address through ELBELORKontokorrent with KtoArt 'K'. No
        ' match yields 0.
        adr = ConversionHelper.ToInt32(DirectCast(man.MainDevice, GenericDevice).Lookup.GetValue("Adresse", "ELBELORKontokorrent WITH (ReadUnCommitted)", builder.ToString))

        ' Kunde receives the account before the address lookup, so it stays set even when no
        ' address exists. When an address is found, SetAdresse replaces it with the Kto joined to
        ' that address.
        palette.Kunde = kto

        If adr = 0 Then Exit Sub

        ' The address found for the external producer is written into the customer block of the
        ' pallet, because kunde is True.
        SetAdresse(man, palette, adr, True)

    End Sub

    ''' <summary>
    ''' für DebitorenNr suchen und setzen durch Kunde
    ''' </summary>
    Public Shared Function SetKunde(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette, ByVal kto As String) As Boolean
        ' Looks up the address of a debtor account (KtoArt 'D'), stores the account in Kunde and
        ' copies the address into the customer fields when one exists. The result is True when no
        ' address exists or SetAdresse succeeds. Only a False from SetAdresse leaves the
        ' function's default False.
        Dim filter As New StringBuilder
        filter.AppendFormat(" Mandant= {0}", man.Id)
        filter.AppendFormat(" AND KtoArt='D' ")
        filter.AppendFormat(" AND Kto={0} ", SqlStrings.ToSqlString(kto))
        Dim adr As Integer = ConversionHelper.ToInt32(DirectCast(man.MainDevice, GenericDevice).Lookup.GetValue("Adresse", "ELBELORKontokorrent WITH (ReadUnCommitted)", filter.ToString))

        palette.Kunde = kto

        ' Without an address the customer fields are not cleared here; only Kunde changes.
        If adr = 0 Then
            SetKunde = True
        Else
            If SetAdresse(man, palette, adr, True) = False Then Exit Function
            SetKunde = True
        End If

    End Function

    ''' <summary>
    ''' für die KreditorenNummer suchen und setzen durch Lieferant
    ''' </summary>
    Public Shared Function SetLieferant(ByVal _man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette, ByVal kto As String) As Boolean

        ' Creditor counterpart of SetKunde with KtoArt 'K'. SetAdresse runs even for address 0,
        ' which clears the supplier block and returns True. The result is therefore True unless
        ' SetAdresse returns False.
        Dim filter As New StringBuilder
        filter.AppendFormat(" Mandant= {0}", _man.Id)
        filter.AppendFormat(" AND KtoArt='K' ")
        filter.AppendFormat(" AND Kto={0} ", SqlStrings.ToSqlString(kto))
        Dim _adr As Integer = ConversionHelper.ToInt32(DirectCast(_man.MainDevice, GenericDevice).Lookup.GetValue("Adresse", "ELBELORKontokorrent WITH (ReadUnCommitted)", filter.ToString))

        palette.Lieferant = kto

        If SetAdresse(_man, palette, _adr, False) = False Then
        Else
            Return True
        End If


    End Function

    ''' <summary>
    ''' Overwrites either the customer or the supplier block of the pallet with one address. The
    ''' chosen block is cleared first, so a missing or non-positive address, or one without a row,
    ''' leaves empty fields instead of the previous address. The account field itself is replaced
    ''' only when a row is found. Every shown path returns True.
    ''' </summary>
    Public Shared Function SetAdresse(ByVal _man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette, ByVal adr As Integer, ByVal kunde As Boolean) As Boolean
        Dim rst As IGenericRecordset
        Dim builder As New StringBuilder

        If kunde Then
            palette.KundeAdressNummer = 0
            palette.KundeMatchcode = String.Empty
            palette.KundeAnrede = String.Empty
            palette.KundeName1 = String.Empty
            palette.KundeName2 = String.Empty
            palette.KundeZusatz = String.Empty
            palette.KundeStrasse = String.Empty
            palette.KundeLand = String.Empty
            palette.KundePlz = String.Empty
            palette.KundeOrt = String.Empty
            palette.KundeILN = String.Empty

        Else

            palette.LieferantAdressNummer = 0
            palette.LieferantMatchcode = String.Empty
            palette.LieferantAnrede = String.Empty
            palette.LieferantName1 = String.Empty
            palette.LieferantName2 = String.Empty
            palette.LieferantZusatz = String.Empty
            palette.LieferantStrasse = String.Empty
            palette.LieferantLand = String.Empty
            palette.LieferantPlz = String.Empty
            palette.LieferantOrt = String.Empty
            palette.LieferantILN = String.Empty

        End If


        ' Zero or negative means no address: the cleared block is the result.
        If adr <= 0 Then Return True

        ' TOP 1 over a LEFT JOIN. An address without an account still returns a row with Kto NULL,
        ' and an address with several accounts returns just one of them.
        builder.Append("SELECT Top 1 a.*, k.Kto FROM ELBELORAdressen a WITH(Readuncommitted)")
        builder.Append(" LEFT JOIN ELBELORKontokorrent k  WITH(Readuncommitted) ON a.Mandant = k.Mandant and a.Adresse = k.Adresse")
        builder.AppendFormat(" WHERE a.Mandant = {0}", _man.Id)
        builder.AppendFormat(" AND a.Adresse = {0}", adr)

        rst = _man.MainDevice.GenericConnection.OpenRecordset(builder.ToString, False)

        ' When no row matches, the block stays cleared and True is still returned.
        If Not rst.EOF Then

            If kunde Then
                palette.KundeAdressNummer = adr
                palette.Kunde = ConversionHelper.ToString(rst.Item("Kto"))
                palette.KundeMatchcode = ConversionHelper.ToString(rst.Item("Matchcode"))
                palette.KundeAnrede = ConversionHelper.ToString(rst.Item("Anrede"))
                palette.KundeName1 = ConversionHelper.ToString(rst.Item("Name1"))
                palette.KundeName2 = ConversionHelper.ToString(rst.Item("Name2"))
                ' Additional line, street, country, postcode and town come from the Liefer columns
                ' of the address, not from the main address columns.
                palette.KundeZusatz = ConversionHelper.ToString(rst.Item("LieferZusatz"))
                palette.KundeStrasse = ConversionHelper.ToString(rst.Item("LieferStrasse"))
                palette.KundeLand = ConversionHelper.ToString(rst.Item("LieferLand"))
                palette.KundePlz = ConversionHelper.ToString(rst.Item("LieferPLZ"))
                palette.KundeOrt = ConversionHelper.ToString(rst.Item("LieferOrt"))


            Else
                palette.LieferantAdressNummer = adr
                palette.Lieferant = ConversionHelper.ToString(rst.Item("Kto"))
                palette.LieferantMatchcode = ConversionHelper.ToString(rst.Item("Matchcode"))
                palette.LieferantAnrede = ConversionHelper.ToString(rst.Item("Anrede"))
                palette.LieferantName1 = ConversionHelper.ToString(rst.Item("Name1"))
                palette.LieferantName2 = ConversionHelper.ToString(rst.Item("Name2"))
                palette.LieferantZusatz = ConversionHelper.ToString(rst.Item("LieferZusatz"))
                palette.LieferantStrasse = ConversionHelper.ToString(rst.Item("LieferStrasse"))
                palette.LieferantLand = ConversionHelper.ToString(rst.Item("LieferLand"))
                palette.LieferantPlz = ConversionHelper.ToString(rst.Item("LieferPLZ"))
                palette.LieferantOrt = ConversionHelper.ToString(rst.Item("LieferOrt"))
            End If

            Dim udf As UserDefinedFieldCollection
            Dim userProperty As UserDefinedField

            ' USER_ILN is read only when the user-field set for addresses contains it; otherwise
            ' the ILN stays empty from the clearing above.
            udf = _man.UserDefinedFieldManager.GetUserDefinedFields("Adresse")

            If udf IsNot Nothing Then
                If udf.Contains("USER_ILN") Then
                    If kunde Then
                        palette.KundeILN = ConversionHelper.ToString(rst.Item("USER_ILN"))

                    Else
                        palette.LieferantILN = ConversionHelper.ToString(rst.Item("USER_ILN"))

                    End If

                End If

                ' Each address user field whose name also exists on the pallet is copied from the
                ' row onto the pallet's user property of that name. This happens for customer and
                ' supplier alike, so the two sides share these pallet fields.
                For Each userProperty In udf
                    If palette.UserProperties.Contains(userProperty.Name) Then
                        palette.UserProperties.Item(userProperty.Name).Value = rst.Item(userProperty.Name)
                    End If
                Next
            End If

        End If

        Tools.DisposeRecordset(rst)

        Return True
    End Function

    ''' <summary>
    ''' für den Ladungsträger:
    ''' suchen und setzen:  Bezeichnung, Typ und Gewichtsfaktor 
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="palette"></param>
    ''' <param name="kennzeichen"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetLadungstraeger(ByVal man As Mandant, ByVal palette As Palette, ByVal kennzeichen As String)

        ' Replaces the pallet's carrier object with the one LadungstraegerDataProvider returns for
        ' the code.
        palette.Ladungstraeger = LadungstraegerDataProvider.GetLadungstraeger(man, kennzeichen)

    End Sub

    ''' <summary>
    ''' für den Lagentrenner:
    ''' suchen und setzen:  Bezeichnung, Typ und Gewichtsfaktor 
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="palette"></param>
    ''' <param name="kennzeichen"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetLagentrenner(ByVal man As Mandant, ByVal palette As Palette, _
        ByVal kennzeichen As String, ByVal anzahl As Integer)

        ' Adds a layer separator of the given code with anzahl as its count factor. When the
        ' pallet already has a separator with that code, the new one is merged into it instead;
        ' Merge decides how the counts combine.
        Dim lt As Ladungstraeger

        lt = LagentrennerDataProvider.GetLagentrenner(man, kennzeichen)
        ' The count is set on the object returned by the provider, before it is merged or added.
        lt.AnzahlFaktor = anzahl


        If palette.Lagentrenner.ContainsLagentrenner(kennzeichen) Then
            palette.Lagentrenner.Merge(lt)
        Else
            palette.Lagentrenner.Add(lt)
        End If

    End Sub

#End Region

#Region " Load "

    ''' <summary>
    ''' Loads one pallet with all columns, then its positions, carrier and separators. A key without
    ''' a row raises an OfficeLineException. Its text comes from the ErrorPaletteInit resource with
    ''' the key formatted as "versandeinheit:belegjahr" and the placeholders replaced for the
    ''' current client.
    ''' </summary>
    Private Shared Sub loadPalette(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette, ByVal versandeinheit As String, ByVal belegjahr As Short)

        Dim reader As IGenericReader = Nothing

        Try
            reader = man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.PalettenSelect(man, versandeinheit, belegjahr))

            ' Only the first row is read; the key is expected to match a single pallet.
            If reader.Read Then
                data2Object(man, palette, reader, True)

                PalettePositionDataProvider.DeepLoad(man, palette)
                LadungstraegerDataProvider.LoadLadungstraeger(man, palette)
                LagentrennerDataProvider.LoadLagentrenner(man, palette)

            Else
                Throw New OfficeLineException(Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, String.Format(My.Resources.ErrorPaletteInit, String.Format("{0}:{1}", versandeinheit, belegjahr))))
            End If

        Catch ex As Exception
            Throw
        Finally
            Tools.DisposeReader(reader)
        End Try
    End Sub

    ''' <summary>
    ''' Short-column load of the pallet selected for a KomBeleg, with positions only. When no row is
    ''' found, the object stays untouched and nothing is raised.
    ''' </summary>
    Private Shared Sub loadPalette(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette, ByVal komBeleg As KomBeleg)

        Dim reader As IGenericReader = Nothing

        Try
            reader = man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.PalettenSelect(man, komBeleg))

            If reader.Read Then
                data2Object(man, palette, reader, False)
                PalettePositionDataProvider.DeepLoad(man, palette)

            End If

        Catch ex As Exception
            Throw
        Finally
            Tools.DisposeReader(reader)
        End Try
    End Sub


    ''' <summary>
    ''' Loads the document-head pallets. Each row becomes a Palette with the short column set and
    ''' the head-level carrier, without positions or separators, appended in reader order.
    ''' </summary>
    Private Shared Sub loadPaletten(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
                                    ByVal paletten As PalettenCollection, ByVal beleg As Beleg)

        Dim palette As Palette
        Dim reader As IGenericReader = Nothing

        Try
            reader = man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.PalettenSelect(man, beleg))

            Do While (reader.Read)
                palette = New Palette(man, Nothing)
                data2Object(man, palette, reader, False)
                LadungstraegerDataProvider.LoadLadungstraeger(man, palette, beleg)

                paletten.Add(palette)

            Loop
        Catch ex As Exception
            Throw
        Finally
            Tools.DisposeReader(reader)
        End Try

    End Sub

    ''' <summary>
    ''' Maps a position to ids for the id overload: own handles first, reference handles when a
    ''' handle is 0. Document and position fall back independently. Example: an unsaved position
    ''' copied from another document has Handle 0, so its HandleReferenz selects the source
    ''' position's pallets.
    ''' </summary>
    Private Shared Sub loadPaletten(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
        ByVal paletten As PalettenCollection, ByVal belegPosition As BelegPosition)

        Dim belId As Integer
        Dim belPosId As Integer

        belId = belegPosition.Parent.Handle
        belPosId = belegPosition.Handle
        If belId = 0 Then belId = belegPosition.Parent.HandleReferenzbeleg
        If belPosId = 0 Then belPosId = belegPosition.HandleReferenz

        loadPaletten(man, paletten, belId, belPosId, 0, belegPosition.Erfassungsart)

    End Sub


    ''' <summary>
    ''' The three ids for a BOM line fall back to their references independently. A saved line under
    ''' an unsaved document therefore mixes its own handle with a referenced document id.
    ''' </summary>
    Private Shared Sub loadPaletten(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
        ByVal paletten As PalettenCollection, ByVal stueckliste As BelegStueckliste)

        Dim belId As Integer = stueckliste.Parent.Parent.Handle
        Dim belPosId As Integer = stueckliste.Parent.Handle
        Dim belPosStId As Integer = stueckliste.Handle

        If belId = 0 Then belId = stueckliste.Parent.Parent.HandleReferenzbeleg
        If belPosId = 0 Then belPosId = stueckliste.Parent.HandleReferenz
        If belPosStId = 0 Then belPosStId = stueckliste.HandleReferenz

        loadPaletten(man, paletten, belId, belPosId, belPosStId, stueckliste.Erfassungsart)

    End Sub

    ''' <summary>
    ''' Core loader for position and BOM line pallets. Each row gets the short column set, then
    ''' positions, carrier and separators filtered by the same four values, and is appended.
    ''' </summary>
    Private Shared Sub loadPaletten(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
        ByVal paletten As PalettenCollection, ByVal belId As Integer, ByVal belPosId As Integer, _
        ByVal belPosStId As Integer, ByVal erfassungsArt As Erfassungsart)

        Dim reader As IGenericReader = Nothing
        Dim palette As Palette

        Try
            ' Es soll immer eine Position da sein, wenn nicht ist was faul.
            If belPosId = 0 Then Exit Sub

            ' Werden nur übergebene Paletten geladen
            If erfassungsArt = Erfassungsart.Unbekannt Then Exit Sub

            ' belId may be 0 here; only the position id and Erfassungsart are checked before the
            ' query.
            reader = man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.PalettenSelect(man, belId, belPosId, belPosStId, erfassungsArt))

            Do While (reader.Read)
                palette = New Palette(man, Nothing)
                data2Object(man, palette, reader, False)
                PalettePositionDataProvider.DeepLoad(man, palette, belId, belPosId, belPosStId, erfassungsArt)
                LadungstraegerDataProvider.LoadLadungstraeger(man, palette, belId, belPosId, belPosStId, erfassungsArt)
                LagentrennerDataProvider.LoadLagentrenner(man, palette, belId, belPosId, belPosStId, erfassungsArt)
                paletten.Add(palette)
            Loop
        Catch ex As Exception
            Throw
        Finally
            Tools.DisposeReader(reader)
        End Try

    End Sub


    ''' <summary>
    ''' Pallets of a stock booking, with the positions that belong to that booking. No carrier or
    ''' separator data is loaded.
    ''' </summary>
    Private Shared Sub loadPaletten(ByVal man As Mandant, ByVal paletten As PalettenCollection, _
        ByVal lagerbuchung As LagerplatzBuchung)

        Dim reader As IGenericReader = Nothing
        Dim palette As Palette

        Try
            reader = man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.PalettenSelect(man, lagerbuchung))

            Do While (reader.Read)
                palette = New Palette(man, Nothing)
                data2Object(man, palette, reader, False)
                PalettePositionDataProvider.DeepLoad(man, palette, lagerbuchung)
                paletten.Add(palette)
            Loop
        Catch ex As Exception
            Throw
        Finally
            Tools.DisposeReader(reader)
        End Try
    End Sub

    ''' <summary>
    ''' Lädt die Palettendaten zu einer Rückmeldung
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="paletten">Collection von Paletten</param>
    ''' <param name="rueckmeldung">Rückmeldung für die die paletten-DAten geladen werden sollen</param>
    ''' <remarks></remarks>
    Private Shared Sub loadPaletten(ByVal man As Mandant, ByVal paletten As PalettenCollection, _
        ByVal rueckmeldung As Rueckmeldung)

        ' Same as the booking loader: short columns plus the positions for the feedback, without
        ' carrier or separator data.
        Dim reader As IGenericReader = Nothing
        Dim palette As Palette

        Try
            reader = man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.PalettenSelect(man, rueckmeldung))

            Do While (reader.Read)
                palette = New Palette(man, Nothing)
                data2Object(man, palette, reader, False)
                PalettePositionDataProvider.DeepLoad(man, palette, rueckmeldung)
                paletten.Add(palette)
            Loop
        Catch ex As Exception
            Throw
        Finally
            Tools.DisposeReader(reader)
        End Try
    End Sub


    ''' <summary>
    ''' Liefert die Invntur-Position zu der versandeinheit bzw. artikel
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="versandeinheit"></param>
    ''' <param name="belegjahr"></param>
    ''' <param name="artikel"></param>
    ''' <param name="zaehllisteId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetIVPositionId(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Short, _
        ByVal artikel As String, ByVal zaehllisteId As Integer) As Integer

        ' Finds, within one count list, the stocktake position that holds a given pallet key and
        ' article. It is a single-value lookup on abaIVPalettenPos, converted with
        ' ConversionHelper.ToInt32.
        Dim builder As New StringBuilder

        builder.AppendFormat(" Mandant = {0} AND zaehllisteId = {1} AND Versandeinheit = {2} AND BelegJahr = {3} AND Artikelnummer = {4}", _
            man.Id, zaehllisteId, SqlStrings.ToSqlString(versandeinheit), belegjahr, SqlStrings.ToSqlString(artikel))

        Return ConversionHelper.ToInt32(DirectCast(man.MainDevice, GenericDevice).GenericConnection.Lookup.GetValue("Position", "abaIVPalettenPos", builder.ToString))

    End Function

    ''' <summary>
    ''' liefert die Paletten die dem Artikel zugewiesen sind
    ''' </summary>
    Public Shared Function GetInventurePositionenMitPalette(ByVal man As Mandant, _
        ByVal versandeinheit As String, ByVal belegjahr As Short) As List(Of IVBelegePositionenItem)

        ' Lists every stocktake position that contains the pallet, across all count lists. Each
        ' abaIVPaletten row is resolved to an IVBelegePositionenItem through the entity layer, and
        ' rows whose item cannot be found are skipped.
        Dim builder As New Text.StringBuilder
        builder.Append("SELECT zaehllisteId, Position FROM abaIVPaletten WITH (READUNCOMMITTED) ")
        builder.AppendFormat(" WHERE Mandant = {0} AND Versandeinheit = {1} AND BelegJahr = {2}", _
            man.Id, SqlStrings.ToSqlString(versandeinheit), belegjahr)

        Dim list As New List(Of IVBelegePositionenItem)
        Using reader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(builder.ToString)

            While reader.Read
                ' The count list header is fetched with the current ManJahr for each row.
                Dim parent As IVBelegeItem = man.MainDevice.Entities.IVBelege.GetItem(Integration.BasicFunctions.ManJahr, _
                    man.Id, ConversionHelper.ToInt32(reader!zaehllisteId), False)

                Dim item As IVBelegePositionenItem = man.MainDevice.Entities.IVBelegePositionen.GetItem(man.Id, ConversionHelper.ToInt32(reader!zaehllisteId), ConversionHelper.ToInt32(reader!Position), False)
                If item IsNot Nothing Then
                    ' Parent is filled only when empty, so an item already linked keeps its
                    ' header.
                    If item.Parent Is Nothing Then item.Parent = parent
                    list.Add(item)
                End If
            End While
        End Using

        Return list

    End Function

    ''' <summary>
    ''' Lädt die Paletten zu einer InventurPosition
    ''' </summary>
    Private Shared Sub LoadPalettenInventur(ByVal man As Mandant, _
        ByVal paletten As PalettenCollection, ByVal zaehllisteId As Integer, ByVal position As Integer)

        ' Loads the pallets stored for one count list position, with their stocktake positions.
        ' The Using block closes the reader even when a row fails.
        Try
            Dim palette As Palette

            Using reader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.PalettenSelectInventur(man, zaehllisteId, position))
                While (reader.Read)
                    palette = New Palette(man, Nothing)
                    data2Object(man, palette, reader, False)
                    PalettePositionDataProvider.DeepLoadInventur(man, palette, zaehllisteId, position)

                    paletten.Add(palette)
                End While
            End Using

        Catch ex As Exception
            Throw
        End Try
    End Sub

#End Region

#Region " Save "

    ''' <summary>
    ''' Gives a pallet its identity before its first write. With no Versandeinheit, the year
    ''' defaults to the client's ManJahr, the next pallet number for the machine is drawn and turned
    ''' into a Versandeinheit. A pallet that has a Versandeinheit but PalId 0 gets PalId derived
    ''' from it. Collis without ids are numbered last. A second call on a pallet that already has a
    ''' key draws no new number.
    ''' </summary>
    Friend Shared Sub SetPaletteKeys(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette, ByVal machineNummer As Int16)

        If String.IsNullOrEmpty(palette.Versandeinheit) Then
            If palette.Belegjahr = 0 Then palette.Belegjahr = Integration.BasicFunctions.ManJahr

            ' Problems during number generation are collected in palette.Errors, which is passed
            ' to GetNextPalettennummer.
            Dim id As Integer = BasicFunctions.GetNextPalettennummer(man, machineNummer, Nothing, False, palette.Errors)
            ' The Versandeinheit is built from the drawn number together with the pallet's
            ' ExternalILN.
            Dim versandeinheit As String = BasicFunctions.PalettenID2Versandeinheit(man, id, palette.ExternalILN)

            palette.Versandeinheit = versandeinheit
            palette.PalId = id
        End If

        ' Covers pallets whose Versandeinheit was given from outside: PalId becomes its numeric
        ' counterpart through Versandeinheit2Palettennummer.
        If palette.PalId = 0 Then
            palette.PalId = ConversionHelper.ToInt32(BasicFunctions.Versandeinheit2Palettennummer(man, palette.Versandeinheit))
        End If

        setPalettePositionenColliKeys(man, palette)
    End Sub

    ''' <summary>
    ''' Decides whether an in-stock pallet needs a new movement id, following a client setting read
    ''' as PalettenBewegungsLogicEnum. Off never assigns one. ErsterZugang assigns only when none
    ''' exists yet. ChangeLager assigns when old and new place belong to different storage
    ''' identifications. ChangeLagerPlatz assigns when the place changed or no id exists.
    ''' </summary>
    Public Shared Sub updateBewegungId(ByVal man As Mandant, ByVal palette As Palette)
        Dim palettenBewegungsLogic As abaEnumPal.PalettenBewegungsLogicEnum

        Try
            ' A setting that cannot be read falls back to Off, and the method then does nothing.
            palettenBewegungsLogic = man.PropertyManager.PropertiesAllUsers.GetInt16(250203727)
        Catch ex As Exception
            palettenBewegungsLogic = abaEnumPal.PalettenBewegungsLogicEnum.Off
        End Try

        ' Pallets that are not in stock never get an id here.
        If palette.IstInBestand = False Then Exit Sub
        If palettenBewegungsLogic = abaEnumPal.PalettenBewegungsLogicEnum.Off Then Exit Sub

        If palettenBewegungsLogic = abaEnumPal.PalettenBewegungsLogicEnum.ErsterZugang Then
            ' And evaluates both sides. The exit needs both a Versandeinheit and an existing id,
            ' so a pallet with empty Versandeinheit always gets an id in this mode.
            If Not String.IsNullOrEmpty(palette.Versandeinheit) And palette.BewegungsId > 0 Then Exit Sub
        ElseIf palettenBewegungsLogic = abaEnumPal.PalettenBewegungsLogicEnum.ChangeLager Then

            ' In this mode a pallet without Versandeinheit is skipped, unlike under ErsterZugang.
            If String.IsNullOrEmpty(palette.Versandeinheit) Then Exit Sub
            ' Same place with an existing id means nothing moved. Example: old 17, new 17, id 5
            ' exits; old 17, new 23 goes on to compare storages.
            If palette.LagerPlatzIdOld = palette.LagerplatzID And palette.BewegungsId > 0 Then Exit Sub

            ' A move between two places with the same Lagerkennung keeps the current id; only a
            ' change of Lagerkennung draws a new one. This comparison also runs when BewegungsId
            ' is 0.
            If LagerIntegration.Lagerplatz2Lagerkennung(man, palette.LagerPlatzIdOld) = _
               LagerIntegration.Lagerplatz2Lagerkennung(man, palette.LagerplatzID) Then
                Exit Sub
            End If

        ElseIf palettenBewegungsLogic = abaEnumPal.PalettenBewegungsLogicEnum.ChangeLagerPlatz Then
            ' Any place change draws a new id, and so does a pallet without id: old 17, new 17, id
            ' 0 still gets one.
            If palette.LagerPlatzIdOld = palette.LagerplatzID And palette.BewegungsId > 0 Then Exit Sub
        End If

        ' Takes one value from the abaPaletteBewegung counter through GetPalettenTan.
        palette.BewegungsId = Basic.BasicFunctions.GetPalettenTan(man, "abaPaletteBewegung", 1)

    End Sub


    ''' <summary>
    ''' Numbers every colli of every position that has no positive ColliId, using one call to the
    ''' abaPalettenPosCollis counter per colli. Collis that already have an id keep it, so repeated
    ''' calls leave numbered collis unchanged.
    ''' </summary>
    Private Shared Sub setPalettePositionenColliKeys(ByVal man As Mandant, ByVal palette As Palette)

        Dim palPos As PalettePosition

        For Each palPos In palette.Positionen

            For Each colli As Colli In palPos.Collis
                If Not (colli.ColliId > 0) Then
                    colli.ColliId = Basic.BasicFunctions.GetPalettenTan(man, "abaPalettenPosCollis", 1)
                End If
            Next
        Next
    End Sub


    ''' <summary>
    ''' Master-data save for a set of pallets. It reports progress and runs the GARRITIX list for
    ''' pallet master save on the whole set. Then, for each pallet, it recalculates, numbers collis
    ''' and saves the main pallet once through Save(man, palette), which also writes the child
    ''' pallets.
    ''' </summary>
    Public Overloads Shared Sub Save(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal paletten As PalettenCollection)
        Dim count As Integer = paletten.Count
        Dim iProgress As Integer = 0
        ' head records which main pallets were already saved. Example: children A and B of main
        ' pallet M cause one save of M, and that save writes A and B through ChildPaletten.
        Dim head As New PalettenCollection(man, Nothing, Nothing)

        Dim context As GARRITIXContextPalettenSaveStamm

        RaiseEvent Progress(Nothing, New ProgressEventArgs(0, 0, iProgress, count, My.Resources.StatusSavingPaletten))

        context = New GARRITIXContextPalettenSaveStamm(paletten, Nothing)

        ' The GARRITIX list runs before any pallet is written. A cancel adds error 25020 and
        ' throws, and nothing is saved.
        man.ExecuteGARRITIX( _
            Basic.RueckverfolgbarkeitGarritixHelper.GetDefinitionListname(Integration.abaEnum.abaGarritixListId.PalettenStammdatenSave), context)

        ' Any cancel set by the list aborts before the first pallet is touched; errors the list
        ' appended to the context are included in the exception text.
        If context.Cancel Then
            context.Errors.AppendError(25020, "Fehler bei GARRITIX Call belnetorPalettenStammdatenSave")
            Throw New OfficeLineException(context.Errors.GetDescriptionSummary)
        End If

        context = Nothing


        For Each palette As Palette In paletten
            ' Each pallet is recalculated and numbered here even though it is written through its
            ' main pallet, where Save(man, palette) runs Recalc again.
            palette.Recalc(True)
            setPalettePositionenColliKeys(man, palette)
            iProgress += 1
            RaiseEvent Progress(Nothing, New ProgressEventArgs(0, 0, iProgress, count, My.Resources.StatusSavingPaletten))

            If head.Contains(palette.HauptPalette.CollectionKey) = False Then
                head.Add(palette.HauptPalette)
                Save(man, palette.HauptPalette)
            End If

        Next
    End Sub

    ''' <summary>
    ''' Print-job save for a collection: each pallet is written in collection order by the print
    ''' overload. The first exception stops the loop and is rethrown.
    ''' </summary>
    Public Overloads Shared Sub Save(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal paletten As PalettenCollection, _
        ByVal druckJobId As Integer, ByVal druckJobIdsubID As Integer, ByVal belid As Integer, ByVal erfassungsart As Erfassungsart, _
        ByVal printConfig As PrintConfig)

        Try
            For Each palette As Palette In paletten
                Save(man, palette, druckJobId, druckJobIdsubID, belid, erfassungsart, printConfig)
            Next
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Writes one pallet tree inside a transaction: key assignment, head row, positions, carrier
    ''' and separators, then every child pallet recursively through this same method. The begin flag
    ''' makes Finally roll back only when the commit was not reached, whether the failure came from
    ''' this pallet or a child.
    ''' </summary>
    Public Overloads _
        Shared Sub Save(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette)
        Dim begin As Boolean
        Try

            ' Recalc runs before the transaction starts, so an error in the calculation opens no
            ' transaction.
            palette.Recalc(True)

            man.MainDevice.GenericConnection.BeginTransaction()
            begin = True

            ' Keys are set inside the transaction, so the head and detail rows are written with
            ' the drawn Versandeinheit and colli ids. The machine number, converted from
            ' MaschinenNummer, is passed to the number generator.
            SetPaletteKeys(man, palette, ConversionHelper.ToInt16(palette.MaschinenNummer))
            SqlPaletten.PaletteSaveCommand(man, palette).ExecuteNonQuery()
            PalettePositionDataProvider.Save(man, palette.Positionen)
            LadungstraegerDataProvider.Save(man, palette)
            LagentrennerDataProvider.Save(man, palette)

            ' Child Paletten speichern
            For Each childPalette As Palette In palette.ChildPaletten
                ' Each child begins its own transaction on the same connection before this one
                ' commits; how such nesting behaves is up to GenericConnection.
                Save(man, childPalette)
            Next

            If begin Then
                man.MainDevice.GenericConnection.CommitTransaction()
                begin = False
            End If


        Catch ex As Exception
            Throw
        Finally
            ' Reached with begin True only after an exception, because a successful commit resets
            ' it. The exception still propagates after the rollback.
            If begin Then
                man.MainDevice.GenericConnection.RollbackTransaction()
                begin = False
            End If
        End Try
    End Sub

    ''' <summary>
    ''' DEPRECATED; don't use because no transaction!
    ''' </summary>
    Public Overloads _
        Shared Sub Save(ByVal man As Mandant, ByVal palette As Palette, ByVal trackingEvent As TrackingEvent)

        ' Unlike Save(man, palette), SetPaletteKeys is not called, so the pallet must already
        ' carry Versandeinheit and PalId. Child pallets are not written.
        Try

            palette.Recalc(True)

            setPalettePositionenColliKeys(man, palette)
            SqlPaletten.PaletteSaveCommand(man, palette, trackingEvent).ExecuteNonQuery()
            PalettePositionDataProvider.Save(man, palette.Positionen, trackingEvent)
            LadungstraegerDataProvider.Save(man, palette, trackingEvent)
            LagentrennerDataProvider.Save(man, palette, trackingEvent)

        Catch ex As Exception
            Throw
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Speichert die Palette 
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="palette">PalettenObjekt</param>
    ''' <param name="rueckMeldung">Rückmeldung</param>
    ''' <remarks></remarks>
    Public Overloads _
        Shared Sub Save(ByVal man As Mandant, ByVal palette As Palette, ByVal rueckMeldung As Rueckmeldung)

        ' Writes one pallet tied to a production feedback: head, positions, carrier and
        ' separators. Apart from collis, no keys are assigned. Errors are logged into
        ' palette.Errors before being rethrown, so a caller that catches the exception still finds
        ' the message on the pallet.
        Try

            palette.Recalc(True)

            setPalettePositionenColliKeys(man, palette)
            SqlPaletten.PaletteSaveCommand(man, palette, rueckMeldung).ExecuteNonQuery()
            PalettePositionDataProvider.Save(man, palette.Positionen, rueckMeldung)
            LadungstraegerDataProvider.Save(man, palette, rueckMeldung)
            LagentrennerDataProvider.Save(man, palette, rueckMeldung)

        Catch ex As Exception
            Call Integration.Tools.LogError(ex, palette.Errors)
            Throw
        Finally
        End Try
    End Sub

    Public Overloads _
        Shared Sub Save(ByVal man As Mandant, ByVal paletten As PalettenCollection, ByVal belPos As BelegPosition)

        Try
            ' The delete runs before any write, so a failure while writing leaves the position
            ' with fewer pallets unless the caller's transaction is rolled back.
            Delete(man, belPos, -1)

            For Each palette As Palette In paletten
                palette.Recalc(True)
                setPalettePositionenColliKeys(man, palette)
                ' Palette speichern
                SqlPaletten.PaletteSaveCommand(man, palette, belPos, 0).ExecuteNonQuery()
                ' Ladungsträger speichern. Es wird immer einer gespeichert da sonst der Typ nicht stimmt.
                LadungstraegerDataProvider.Save(man, palette, belPos)
                ' Lagentrenneer speichern
                LagentrennerDataProvider.Save(man, palette, belPos)
                ' Positionen Speichern
                PalettePositionDataProvider.Save(man, palette.Positionen, belPos)
            Next
        Catch ex As Exception
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Writes only the head rows of the document pallets, after numbering collis and recalculating.
    ''' Positions, carriers and separators are not written, and existing rows are not deleted first.
    ''' </summary>
    Public Overloads _
        Shared Sub Save(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal paletten As PalettenCollection, ByVal beleg As Beleg)

        Try

            For Each palette As Palette In paletten
                setPalettePositionenColliKeys(man, palette)
                palette.Recalc(True)
                SqlPaletten.PaletteSaveCommand(man, palette, beleg).ExecuteNonQuery()
            Next

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Writes all changed pallet data of a document in one pass. It finds positions and assembly
    ''' BOM lines whose live collection differs from the DataBaseState snapshot, deletes their old
    ''' rows and the pallets of removed positions. It then queues insert commands for heads,
    ''' carriers, positions, batches, serials, collis and colli batches in separate lists and runs
    ''' those lists in that order. Head pallets are rewritten whenever the head collection was
    ''' loaded, and each changed position then goes through the QS check. No transaction is opened
    ''' here.
    ''' </summary>
    Public Overloads _
        Shared Sub Save(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal beleg As Beleg)

        ' geänderte Positionen abfragen
        ' Beleg -> Belegpositionen -> Property-Bag -> PropertyBagParamter (Palette) -> changed?
        ' bei changed SQL-Anweisungen aufbauen
        ' SQL Anweisungen sammeln und sämtliche ausführen.

        Dim belegPositionChanged As List(Of BelegPosition)
        Dim belegPositionStuecklisteChanged As List(Of BelegStueckliste)

        Dim paletteHeadSaveList As List(Of IGenericCommand)
        Dim palettePositionSaveList As List(Of IGenericCommand)
        Dim palettePositionChargenSaveList As List(Of IGenericCommand)
        Dim palettePositionSerienNrSaveList As List(Of IGenericCommand)
        Dim palettePositionColliSaveList As List(Of IGenericCommand)
        Dim palettePositionColliChargenSaveList As List(Of IGenericCommand)
        Dim paletteLadungstraegerSaveList As List(Of IGenericCommand)

        Try
            ' Alle geänderten Positionen erfassen
            belegPositionChanged = New List(Of BelegPosition)
            belegPositionStuecklisteChanged = New List(Of BelegStueckliste)

            For Each pos As BelegPosition In beleg.Positionen
                ' Positions whose pallets were never loaded are skipped, and their rows stay as
                ' they are in the database.
                If palettenLoaded(man, pos) = False Then Continue For

                Dim palettenOld As PalettenCollection = GetPalettenDataBaseState(man, pos)
                Dim palettenNeu As PalettenCollection = GetPaletten(man, pos)
                ' Equals between snapshot and live collection decides whether anything changed;
                ' what counts as equal is defined by PalettenCollection. An unchanged position
                ' also skips its BOM lines, because the Continue For comes before the BOM walk.
                If palettenOld.Equals(palettenNeu) Then Continue For

                ' Keys and totals are brought up to date before any command is built; Recalc is
                ' repeated when the commands are created.
                For Each pal As Palette In palettenNeu
                    setPalettePositionenColliKeys(man, pal)
                    pal.Recalc(True)
                Next

                ' A collection that differs from its snapshot but is empty on both sides is not
                ' treated as changed, so no delete or write is issued for it.
                If palettenNeu.Count > 0 Or palettenOld.Count > 0 Then
                    belegPositionChanged.Add(pos)
                End If

                ' Alle geänderten Stücklisten erfassen
                If pos.Stuecklistentyp = Stuecklistentyp.Einsatzfallmontage Then
                    ' BOM lines are examined only under positions whose own pallets changed, since
                    ' unchanged and unloaded positions left the loop above.
                    For Each stueckliste As BelegStueckliste In pos.Stueckliste
                        'rekursive Abfrage , es kann mehrere Ebenen geben
                        GetPalettenFromStueckliste(man, stueckliste, belegPositionStuecklisteChanged)
                    Next
                End If

            Next

            For Each pos As BelegPosition In belegPositionChanged
                Dim palettenOld As PalettenCollection = GetPalettenDataBaseState(man, pos)
                ' Old rows are deleted only when the snapshot had pallets; a position going from
                ' none to some needs no delete.
                If palettenOld.Count > 0 Then
                    Delete(man, pos, 0)
                End If
            Next

            For Each pos As BelegStueckliste In belegPositionStuecklisteChanged
                Dim palettenOld As PalettenCollection = GetPalettenDataBaseState(man, pos)
                If palettenOld.Count > 0 Then
                    ' BOM line rows are deleted through the parent position together with the
                    ' line's handle.
                    Delete(man, pos.Parent, pos.Handle)
                End If
            Next


            'gelöschte Positionen
            For Each pos As BelegPosition In beleg.PositionenDeleted

                ' GetPaletten loads the pallets of a removed position if they were not loaded yet,
                ' so its rows are found even when nobody opened them. -1 is passed, as in
                ' Save(man, paletten, belPos).
                Dim palettenBeleg As PalettenCollection = GetPaletten(man, pos)
                If palettenBeleg.Count > 0 Then
                    Delete(man, pos, -1)
                End If

            Next

            ' SQL-Anweisungen zusammentragen

            ' alle SQL Anweisungen sammeln
            paletteHeadSaveList = New List(Of IGenericCommand)
            palettePositionSaveList = New List(Of IGenericCommand)
            palettePositionChargenSaveList = New List(Of IGenericCommand)
            palettePositionSerienNrSaveList = New List(Of IGenericCommand)
            palettePositionColliSaveList = New List(Of IGenericCommand)
            palettePositionColliChargenSaveList = New List(Of IGenericCommand)
            paletteLadungstraegerSaveList = New List(Of IGenericCommand)

            ' Alle SQL-Anweisungen aufbauen
            ' Speichere die Daten der geänderten Positionen
            For Each changedPos As BelegPosition In belegPositionChanged

                ' Paletten
                Dim palettenNeu As PalettenCollection = GetPaletten(man, changedPos)

                For Each pal As Palette In palettenNeu
                    pal.Recalc(True)
                    ' Position-level commands pass 0 as the BOM line, while the BOM line commands
                    ' below pass the line handle.
                    paletteHeadSaveList.Add(SqlPaletten.PaletteSaveCommand(man, pal, changedPos, 0))

                    ' Carriers and separators share one command list and the same save command. A
                    ' pallet without Ladungstraeger contributes only its separators.
                    If pal.Ladungstraeger IsNot Nothing Then paletteLadungstraegerSaveList.Add(SqlPaletten.PaletteLadungstraegerSaveCommand(man, pal, pal.Ladungstraeger, changedPos, 0))
                    If pal.Lagentrenner IsNot Nothing Then
                        For Each lt As Ladungstraeger In pal.Lagentrenner
                            paletteLadungstraegerSaveList.Add(SqlPaletten.PaletteLadungstraegerSaveCommand(man, pal, lt, changedPos, 0))
                        Next
                    End If

                    ' The quantity filter is applied before the detail loops, so a position with
                    ' MengeBasis 0 or less is left out together with its batches, serials and
                    ' collis. Since its old rows were deleted above, a position emptied to 0
                    ' vanishes from the database.
                    For Each palPos As PalettePosition In pal.Positionen.Where(Function(p) DirectCast(p, IPalettePosition).MengeBasis > 0)
                        palettePositionSaveList.Add(SqlPaletten.PalettePositionSaveCommand(man, palPos, changedPos, 0))

                        For Each charge As Charge In palPos.Chargen
                            palettePositionChargenSaveList.Add(SqlPaletten.PalettePositionChargeSaveCommand(man, palPos, charge, changedPos, 0))
                        Next

                        For Each serienNr As SeriennummernEintrag In palPos.Seriennummern
                            palettePositionSerienNrSaveList.Add(SqlPaletten.PalettePositionSerienNrSaveCommand(man, palPos, serienNr, changedPos, 0))
                        Next

                        For Each colli As Colli In palPos.Collis
                            palettePositionColliSaveList.Add(SqlPaletten.PalettePositionColliSaveCommand(man, palPos, colli, changedPos, 0))

                            For Each charge As Integration.Charge In colli.Chargen
                                palettePositionColliChargenSaveList.Add(SqlPaletten.PalettePositionColliChargeSaveCommand(man, palPos, colli, charge, changedPos, 0))
                            Next
                        Next
                    Next


                Next
            Next

            ' Speichere die Daten der geänderten Stücklistenpositionen
            For Each changedPos As BelegStueckliste In belegPositionStuecklisteChanged

                ' Paletten
                Dim palettenNeu As PalettenCollection = GetPaletten(man, changedPos)

                For Each pal As Palette In palettenNeu
                    pal.Recalc(True)
                    ' BOM line pallets are stored under the parent position plus the line handle.
                    paletteHeadSaveList.Add(SqlPaletten.PaletteSaveCommand(man, pal, changedPos.Parent, changedPos.Handle))

                    If pal.Ladungstraeger IsNot Nothing Then paletteLadungstraegerSaveList.Add(SqlPaletten.PaletteLadungstraegerSaveCommand(man, pal, pal.Ladungstraeger, changedPos.Parent, changedPos.Handle))
                    If pal.Lagentrenner IsNot Nothing Then
                        For Each lt As Ladungstraeger In pal.Lagentrenner
                            paletteLadungstraegerSaveList.Add(SqlPaletten.PaletteLadungstraegerSaveCommand(man, pal, lt, changedPos.Parent, changedPos.Handle))
                        Next
                    End If

                    For Each palPos As PalettePosition In pal.Positionen.Where(Function(p) DirectCast(p, IPalettePosition).MengeBasis > 0)
                        palettePositionSaveList.Add(SqlPaletten.PalettePositionSaveCommand(man, palPos, changedPos.Parent, changedPos.Handle))

                        For Each charge As Charge In palPos.Chargen
                            palettePositionChargenSaveList.Add(SqlPaletten.PalettePositionChargeSaveCommand(man, palPos, charge, changedPos.Parent, changedPos.Handle))
                        Next

                        For Each serienNr As SeriennummernEintrag In palPos.Seriennummern
                            palettePositionSerienNrSaveList.Add(SqlPaletten.PalettePositionSerienNrSaveCommand(man, palPos, serienNr, changedPos.Parent, changedPos.Handle))
                        Next

                        For Each colli As Colli In palPos.Collis
                            palettePositionColliSaveList.Add(SqlPaletten.PalettePositionColliSaveCommand(man, palPos, colli, changedPos.Parent, changedPos.Handle))

                            For Each charge As Integration.Charge In colli.Chargen
                                palettePositionColliChargenSaveList.Add(SqlPaletten.PalettePositionColliChargeSaveCommand(man, palPos, colli, charge, changedPos.Parent, changedPos.Handle))
                            Next
                        Next
                    Next

                Next
            Next

            ' Head pallets follow a simpler rule: if the head collection was loaded at all, every
            ' head row is deleted and each current head pallet is queued again, without a change
            ' check.
            If palettenLoaded(man, beleg) Then
                Dim currentPaletten As PalettenCollection = GetPaletten(man, beleg, False)

                ' This delete runs immediately, before any queued command is executed, so the
                ' re-queued head rows are inserted after it.
                man.MainDevice.GenericConnection.ExecuteNonQuery(SqlPaletten.PalettenDelete(man, beleg))

                If currentPaletten.Count > 0 Then
                    ' Alle anschließend aufgelisteten Paletten sollen gespeichert werden.
                    For Each pal As Palette In currentPaletten
                        paletteHeadSaveList.Add(SqlPaletten.PaletteSaveCommand(man, pal, beleg))
                        ' Ladungsträger speichern. Es wird immer einer gespeichert da sonst der Typ nicht stimmt.
                        If pal.Ladungstraeger IsNot Nothing Then paletteLadungstraegerSaveList.Add(SqlPaletten.PaletteLadungstraegerSaveCommand(man, pal, pal.Ladungstraeger, beleg))
                    Next
                End If
            End If

            ' alle SQL Anweisungen ausführen
            ExecuteCommandList(paletteHeadSaveList)
            ' The lists run strictly one after another: heads, then carriers and separators, then
            ' positions, and last the batch, serial, colli and colli batch rows, so rows hanging
            ' off a position are written after the position itself.
            ExecuteCommandList(paletteLadungstraegerSaveList)
            ExecuteCommandList(palettePositionSaveList)
            ExecuteCommandList(palettePositionChargenSaveList)
            ExecuteCommandList(palettePositionSerienNrSaveList)
            ExecuteCommandList(palettePositionColliSaveList)
            ExecuteCommandList(palettePositionColliChargenSaveList)

            ' Check ob Positionen noch den QS Status zurücksetzen
            For Each changedPos As BelegPosition In belegPositionChanged
                Dim paletten As PalettenCollection = GetPaletten(man, changedPos)
                ' Only positions in the changed list are checked; CheckBelegPositionMitQSPruefung
                ' receives the live collection after the write.
                BasicFunctions.CheckBelegPositionMitQSPruefung(man, changedPos, paletten)
            Next

        Catch ex As Exception
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Executes the commands in list order. The first failing command stops the rest, and its
    ''' exception propagates.
    ''' </summary>
    Private Shared Sub ExecuteCommandList(ByVal list As List(Of IGenericCommand))

        For Each sqlCmd As IGenericCommand In list
            sqlCmd.ExecuteNonQuery()
        Next
    End Sub


    ''' <summary>
    ''' Depth-first collection of changed BOM lines. Nested lines of an assembly line are visited
    ''' before the line itself. A line is added when its pallets were loaded, differ from the
    ''' snapshot, and at least one side is non-empty. Changed lines get collis numbered and Recalc
    ''' before their commands are built.
    ''' </summary>
    Private Shared Sub GetPalettenFromStueckliste(ByVal man As Mandant, ByVal stueckliste As BelegStueckliste, _
        ByVal stueckpositions As List(Of BelegStueckliste))

        ' geänderte Stücklistenpositionen erfassen

        Dim paletteDataBaseState As PalettenCollection
        Dim paletteNew As PalettenCollection

        'rekursive Abfrage , es kann mehrere Ebenen geben mit mehreren Positionen bei einer Ebene
        If stueckliste.Stuecklistentyp = Stuecklistentyp.Einsatzfallmontage Then
            For Each sls As BelegStueckliste In stueckliste.Stuecklisten
                GetPalettenFromStueckliste(man, sls, stueckpositions)
            Next
        End If

        ' The nested lines above are visited even when this line's own pallets were never loaded.
        If palettenLoaded(man, stueckliste) = False Then Exit Sub

        paletteDataBaseState = GetPalettenDataBaseState(man, stueckliste)
        paletteNew = GetPaletten(man, stueckliste)
        If paletteDataBaseState.Equals(paletteNew) Then Exit Sub

        ' Paletten einzeln durchsehen
        For Each pal As Palette In paletteNew
            setPalettePositionenColliKeys(man, pal)
            pal.Recalc(True)
        Next

        ' Example: a snapshot of two pallets against a live collection of none still adds the
        ' line, so its old rows are deleted and nothing is inserted.
        If paletteNew.Count > 0 Or paletteDataBaseState.Count > 0 Then stueckpositions.Add(stueckliste)
    End Sub


    ''' <summary>
    ''' Writes one pallet for a KomBeleg inside a transaction. SetPaletteKeys is not called, so the
    ''' pallet's key must already be set. Carrier and separators go through the overloads without
    ''' KomBeleg.
    ''' </summary>
    Public Overloads _
        Shared Sub Save(ByVal man As Mandant, ByVal palette As Palette, ByVal komBeleg As KomBeleg)

        Dim begin As Boolean
        Try

            palette.Recalc(True)

            man.MainDevice.GenericConnection.BeginTransaction()
            begin = True

            setPalettePositionenColliKeys(man, palette)
            SqlPaletten.PaletteSaveCommand(man, palette, komBeleg).ExecuteNonQuery()
            ' Running the numbering a second time renumbers nothing, because only ids of 0 or less
            ' are replaced.
            setPalettePositionenColliKeys(man, palette)
            PalettePositionDataProvider.Save(man, palette.Positionen, komBeleg)
            LadungstraegerDataProvider.Save(man, palette)
            LagentrennerDataProvider.Save(man, palette)

            If begin Then
                man.MainDevice.GenericConnection.CommitTransaction()
                begin = False
            End If

        Catch ex As Exception
            ' The rollback happens in Catch, and begin is reset there, so Finally does not roll
            ' back a second time.
            If begin Then
                man.MainDevice.GenericConnection.RollbackTransaction()
                begin = False
            End If
            Throw
        Finally
            If begin Then
                man.MainDevice.GenericConnection.RollbackTransaction()
                begin = False
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Opens one transaction around all pallets of a booking and writes each through the
    ''' single-pallet booking overload. That overload opens its own transaction on the same
    ''' connection and repeats Recalc and colli numbering.
    ''' </summary>
    Public Overloads _
        Shared Sub Save(ByVal man As Mandant, ByVal paletten As PalettenCollection, _
        ByVal abaLagerbuchung As LagerplatzBuchung)

        Dim begin As Boolean
        Try
            man.MainDevice.GenericConnection.BeginTransaction()
            begin = True
            For Each palette As Palette In paletten

                palette.Recalc(True)

                setPalettePositionenColliKeys(man, palette)

                Save(man, palette, abaLagerbuchung)

            Next

            If begin Then
                man.MainDevice.GenericConnection.CommitTransaction()
                begin = False
            End If
        Catch ex As Exception
            Throw
        Finally


            If begin Then
                man.MainDevice.GenericConnection.RollbackTransaction()
                begin = False
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Speichert die Paletten eines Rückmeldeobjektes
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="paletten"></param>
    ''' <param name="rueckmeldung"></param>
    ''' <remarks></remarks>
    Public Overloads _
        Shared Sub Save(ByVal man As Mandant, ByVal paletten As PalettenCollection, _
        ByVal rueckmeldung As Rueckmeldung)

        ' Um das Handling zu vereinfachen ist die Funktionalität jetzt so angelegt das nur die aktuell in den Paletten oder
        ' in der Rückmeldung geladenen Palettendaten gespeichert werden. Palettendaten werden nicht gelöscht. Werden 
        ' Änderungen direkt in der Datenbank vorgenommen schlägt das Speichern fehl, da es für die Werte die geändert wurden
        ' keine Transaktion gibt. 
        Dim begin As Boolean = False

        ' Wraps the feedback save of all pallets in one transaction. A connection already marked
        ' for rollback is refused before the Try, so no transaction is opened and nothing is
        ' rolled back in that case.
        If man.MainDevice.GenericConnection.PendingRollback Then Throw New OfficeLineException("Speichern abgebrochen, da die Transaktion bereits den Rollback Status besitzt.")
        Try
            man.MainDevice.GenericConnection.BeginTransaction()
            begin = True

            For Each palette As Palette In paletten

                palette.Recalc(True)
                setPalettePositionenColliKeys(man, palette)
                ' Each pallet goes through the feedback overload, which logs errors on the pallet
                ' before rethrowing. The first failure ends the loop, and Finally rolls back.
                Save(man, palette, rueckmeldung)
            Next

            If begin Then
                man.MainDevice.GenericConnection.CommitTransaction()
                begin = False
            End If
        Catch ex As Exception
            Throw
        Finally

            If begin Then
                man.MainDevice.GenericConnection.RollbackTransaction()
                begin = False
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Booking counterpart of Save(man, palette): Recalc, colli numbering and the four booking
    ''' writes in one transaction, but without SetPaletteKeys and without child pallets.
    ''' </summary>
    Public Overloads _
        Shared Sub Save(ByVal man As Mandant, ByVal palette As Palette, ByVal abaLagerbuchung As LagerplatzBuchung)
        Dim begin As Boolean

        Try
            palette.Recalc(True)

            man.MainDevice.GenericConnection.BeginTransaction()
            begin = True

            setPalettePositionenColliKeys(man, palette)
            SqlPaletten.PaletteSaveCommand(man, palette, abaLagerbuchung).ExecuteNonQuery()
            PalettePositionDataProvider.Save(man, palette.Positionen, abaLagerbuchung)
            LadungstraegerDataProvider.Save(man, palette, abaLagerbuchung)
            LagentrennerDataProvider.Save(man, palette, abaLagerbuchung)

            If begin Then
                man.MainDevice.GenericConnection.CommitTransaction()
                begin = False
            End If

        Catch ex As Exception
            Throw
        Finally
            If begin Then
                man.MainDevice.GenericConnection.RollbackTransaction()
                begin = False
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Print save: head, positions with the print language, carrier and separators are written for
    ''' the print job id and sub-id. Afterwards the print date is set to now, both on the object and
    ''' in abaPaletten. printConfig must not be Nothing, because its Language is read. No
    ''' transaction is opened here.
    ''' </summary>
    Public Overloads Shared Sub Save(ByVal man As Mandant, ByVal palette As Palette, ByVal druckJobId As Integer, ByVal druckJobIdSubID As Integer, _
        ByVal belid As Integer, ByVal erfassungsart As Erfassungsart, ByVal printConfig As PrintConfig)

        Try

            palette.Recalc(True)

            setPalettePositionenColliKeys(man, palette)
            SqlPaletten.PaletteSaveCommand(man, palette, druckJobId, druckJobIdSubID, belid, erfassungsart, printConfig).ExecuteNonQuery()
            PalettePositionDataProvider.Save(man, palette.Positionen, druckJobId, druckJobIdSubID, printConfig.Language)
            LadungstraegerDataProvider.Save(man, palette, druckJobId, druckJobIdSubID)
            LagentrennerDataProvider.Save(man, palette, druckJobId, druckJobIdSubID)
            'SD-89150: Wenn gedruckt wird, dann das Druckdatum auf alle Paletten setzen, damit es auch in den Customdocs ankommt.
            GedrucktDatumSetzen(man, palette, DateTime.Now)

        Catch ex As Exception
            Throw
        Finally
        End Try
    End Sub


#Region " Inventur "

    ''' <summary>
    ''' Removes the pallet data of one count list position through the SqlPaletten command; the
    ''' Catch only rethrows.
    ''' </summary>
    Public Shared Sub DeletePalettenFromInventurPosition(ByVal man As Mandant, ByVal zaehllisteID As Integer, ByVal position As Integer)
        Try
            SqlPaletten.DeletePalettenFromInventurPosition(man, zaehllisteID, position).ExecuteNonQuery()
        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Writes one pallet into the stocktake tables for a count list position: head, positions,
    ''' carrier and separators. Recalc runs first, but no keys or colli ids are assigned. Errors are
    ''' logged to palette.Errors and then rethrown.
    ''' </summary>
    Public Overloads Shared Sub SaveInventur(ByVal man As Mandant, palette As Palette, ByVal zaehllisteID As Integer, ByVal position As Integer)
        Try
            palette.Recalc(True)
            SqlPaletten.PaletteSaveCommandInventur(man, palette, zaehllisteID, position).ExecuteNonQuery()
            PalettePositionDataProvider.SaveInventur(man, palette.Positionen, zaehllisteID, position)
            LadungstraegerDataProvider.SaveInventur(man, palette, zaehllisteID, position)
            LagentrennerDataProvider.SaveInventur(man, palette, zaehllisteID, position)

        Catch ex As Exception
            Call Integration.Tools.LogError(ex, palette.Errors)
            Throw
        Finally
        End Try
    End Sub


#End Region

#End Region

#Region " Delete "

    ''' <summary>
    ''' Removes all pallet data of a document. Position data goes first, one position at a time
    ''' through PalettePositionDataProvider, then the document's pallet rows, then its carrier
    ''' containers.
    ''' </summary>
    Public Shared Sub Delete(man As Renlarex.OfficeLine.Engine.Mandant, beleg As Beleg)
        Dim builder As New Text.StringBuilder

        For Each pos As BelegPosition In beleg.Positionen
            PalettePositionDataProvider.Delete(man, pos)
        Next

        '30. Sep 15
        'Löschen aller Palettendaten in allen Tabellen für den Beleg
        man.MainDevice.GenericConnection.ExecuteNonQuery(SqlPaletten.PalettenDelete(man, beleg))
        SqlPaletten.BelegLadungstraegerContainerDeleteCommand(man, beleg).ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Removes a position's carriers of both types, Palette and Lage, before its pallet rows.
    ''' belPosStId is passed to SqlPaletten unchanged; callers in this class pass 0, a BOM line
    ''' handle or -1.
    ''' </summary>
    Public Shared Sub Delete(man As Renlarex.OfficeLine.Engine.Mandant, belegPosition As BelegPosition, belPosStId As Integer)
        Dim builder As New Text.StringBuilder

        man.MainDevice.GenericConnection.ExecuteNonQuery(SqlPaletten.PalettenLadungstraegerDelete(man, belegPosition, belPosStId, PalettenEnum.Ladungstraegertyp.Palette))
        man.MainDevice.GenericConnection.ExecuteNonQuery(SqlPaletten.PalettenLadungstraegerDelete(man, belegPosition, belPosStId, PalettenEnum.Ladungstraegertyp.Lage))
        man.MainDevice.GenericConnection.ExecuteNonQuery(SqlPaletten.PalettenDelete(man, belegPosition, belPosStId))
    End Sub

    ''' <summary>
    ''' Deletes the pallet rows of a production feedback with a single SqlPaletten statement.
    ''' </summary>
    Public Shared Sub Delete(ByVal man As Mandant, ByVal rm As Rueckmeldung)
        Dim builder As New Text.StringBuilder
        man.MainDevice.GenericConnection.ExecuteNonQuery(SqlPaletten.PalettenDelete(man, rm))
    End Sub

#End Region

#Region " Others "

    ''' <summary>
    ''' True when abaPaletten has a row for this client, Versandeinheit and Belegjahr. GetNewPalette
    ''' uses it to refuse a key that is already taken.
    ''' </summary>
    Public Shared Function PaletteExists(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Integer) As Boolean
        Dim row As String
        row = String.Format("Mandant = {0} AND Versandeinheit = {1} AND BelegJahr = {2}", man.Id, SqlStrings.ToSqlString(versandeinheit), belegjahr)

        Return DirectCast(man.MainDevice, GenericDevice).Lookup.RowExists("versandeinheit", "abaPaletten", row)
    End Function

    ''' <summary>
    ''' Writes one pallet's print date straight to abaPaletten, outside any Save; the Palette object
    ''' is not touched by this overload.
    ''' </summary>
    Public Shared Sub GedrucktDatumSetzen(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegJahr As Short, ByVal datum As DateTime)
        Dim builder As New StringBuilder
        Dim tableName As String = "abaPaletten"

        builder.AppendFormat("UPDATE {0} SET GedrucktDatum = {1}", tableName, DateTimeHelper.DateToSqlServer(datum))
        builder.AppendFormat("WHERE (Mandant={0})", man.Id)
        builder.AppendFormat(" AND (Versandeinheit = {0})", SqlStrings.ToSqlString(versandeinheit))
        builder.AppendFormat(" AND (Belegjahr = {0})", belegJahr)

        man.MainDevice.GenericConnection.ExecuteNonQuery(builder.ToString, True)
    End Sub

    ''' <summary>
    ''' Marks a print-job pallet entry in abaDruckPaletten as printed, or with reverse True as not
    ''' printed. In Visual Basic, CType(Not reverse, Short) yields -1 for True and 0 for False, so
    ''' printed is written as -1. The server date is set only when printing; a reversal leaves the
    ''' old GedrucktDatum in place.
    ''' </summary>
    Public Shared Sub GedrucktDatumSetzen(ByVal man As Mandant, ByVal druckJobID As Integer, ByVal druckJobIdSubID As Integer, ByVal reverse As Boolean)
        Dim builder As New StringBuilder

        builder.Append("UPDATE abaDruckPaletten")
        builder.AppendFormat(" SET IstGedruckt = {0}", CType(Not reverse, Short))
        If reverse = False Then builder.Append(", GedrucktDatum = GetDate()")

        builder.AppendFormat("WHERE Mandant = {0}", man.Id)
        builder.AppendFormat(" AND DruckJobID = {0}", druckJobID)
        builder.AppendFormat(" AND ID = {0}", druckJobIdSubID)

        man.MainDevice.GenericConnection.ExecuteNonQuery(builder.ToString, True)
    End Sub

    ''' <summary>
    ''' Keeps object and table in step: the pallet's GedrucktDatum is set first, then the same value
    ''' is written by key.
    ''' </summary>
    Public Shared Sub GedrucktDatumSetzen(ByVal man As Mandant, ByVal palette As Palette, ByVal datum As DateTime)
        palette.GedrucktDatum = datum
        GedrucktDatumSetzen(man, palette.Versandeinheit, palette.Belegjahr, datum)
    End Sub

    ''' <summary>
    ''' Scan-date counterpart of the print-date update, addressed by client, Versandeinheit and
    ''' Belegjahr.
    ''' </summary>
    Public Shared Sub GescanntDatumSetzen(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegJahr As Short, ByVal datum As DateTime)
        Dim builder As New StringBuilder
        Dim tableName As String = "abaPaletten"

        builder.AppendFormat("UPDATE {0} SET GescanntDatum = {1}", tableName, DateTimeHelper.DateToSqlServer(datum))
        builder.AppendFormat("WHERE (Mandant={0})", man.Id)
        builder.AppendFormat(" AND (Versandeinheit = {0})", SqlStrings.ToSqlString(versandeinheit))
        builder.AppendFormat(" AND (Belegjahr = {0})", belegJahr)

        man.MainDevice.GenericConnection.ExecuteNonQuery(builder.ToString, True)
    End Sub

    ''' <summary>
    ''' Sets the scan date on the object first, then writes it to abaPaletten.
    ''' </summary>
    Public Shared Sub GescanntDatumSetzen(ByVal man As Mandant, ByVal palette As Palette, ByVal datum As DateTime)
        palette.GescanntDatum = datum
        GescanntDatumSetzen(man, palette.Versandeinheit, palette.Belegjahr, datum)
    End Sub

    ''' <summary>
    ''' Writes only the pallet head row, in its own transaction, without Recalc, keys or details.
    ''' Exceptions are logged into palette.Errors and not rethrown, so callers must inspect Errors.
    ''' Finally rolls back whenever the commit was not reached.
    ''' </summary>
    Public Shared Sub SaveKopf(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette)
        Dim begin As Boolean
        Try
            man.MainDevice.GenericConnection.BeginTransaction()
            begin = True

            SqlPaletten.PaletteSaveCommand(man, palette).ExecuteNonQuery()

            If begin Then
                man.MainDevice.GenericConnection.CommitTransaction()
                begin = False
            End If

        Catch ex As Exception
            Call Integration.Tools.LogError(ex, palette.Errors)
        Finally
            If begin Then
                man.MainDevice.GenericConnection.RollbackTransaction()
                begin = False
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Ermittelt die Schicht zu DAtum und Uhrzeit
    ''' </summary>
    Public Shared Sub SetSchichtFromDate(ByVal man As Mandant, ByVal palette As Palette, ByVal schichtDate As Date)

        ' Picks the shift with the latest Beginn at or before the given time from
        ' abaProduktionSchichten. Example: shifts beginning at 06:00 and 14:00 give the 06:00
        ' shift for 13:59 and the 14:00 shift for 14:00. With no earlier shift, the pallet's shift
        ' fields stay unchanged.
        Dim builder As New StringBuilder
        Dim reader As IGenericReader = Nothing
        Try
            builder.Append("SELECT TOP 1 SchichtID, Schichtart, Schichtnummer FROM abaProduktionSchichten")
            builder.AppendFormat(" WHERE (Beginn <= {0})", DateTimeHelper.DateToSqlServer(ConversionHelper.ToDateTime(schichtDate)))
            builder.Append(" ORDER BY Beginn DESC")

            reader = man.MainDevice.GenericConnection.ExecuteReader(builder.ToString)
            If reader.Read Then
                palette.SchichtId = reader.GetInt32("SchichtID")
                palette.Schichtart = reader.GetInt16("Schichtart")
                palette.Schichtnummer = reader.GetInt16("Schichtnummer")
            End If
        Catch ex As Exception
            Throw
        Finally
            Tools.DisposeReader(reader)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves a pallet GUID to its key. The outputs are reset first, so an empty GUID, an unknown
    ''' GUID and a failed query all leave "" and 0. Errors are swallowed by the empty Catch.
    ''' </summary>
    Public Shared Sub PaletteGUID2Key(ByVal man As Mandant, ByVal guid As String, _
        ByRef versandeinheit As String, ByRef belegjahr As Short)
        Dim builder As New StringBuilder
        Dim reader As IGenericReader = Nothing

        versandeinheit = ""
        belegjahr = 0
        If String.IsNullOrEmpty(guid) Then Exit Sub


        Try
            builder.AppendFormat("SELECT Versandeinheit, Belegjahr FROM {0} WITH (ReadUncommitted)", "abaPaletten")
            builder.AppendFormat(" WHERE Mandant = {0} AND GUID = {1}", man.Id, SqlStrings.ToSqlString(guid))

            reader = man.MainDevice.GenericConnection.ExecuteReader(builder.ToString)
            If reader.Read Then
                versandeinheit = ConversionHelper.ToString(reader.Item("Versandeinheit"))
                belegjahr = ConversionHelper.ToInt16(reader.Item("Belegjahr"))
            End If
            ' After the explicit close the variable is Nothing, so Finally has a reader to release
            ' only when an exception occurred before this point.
            reader.Close()
            reader = Nothing

        Catch ex As Exception

        Finally
            Tools.DisposeReader(reader)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Moves a count list's pallet data into the history tables, then clears the live stocktake
    ''' tables. Pallet heads, carriers, positions, batches and serials are each copied with INSERT
    ''' ... SELECT, filtered by client and count list. DeleteInventurPaletten then removes the
    ''' source rows. No transaction is opened here.
    ''' </summary>
    Public Shared Sub ArchiveIVPaletten(ByVal man As Mandant, ByVal zaehllisteId As Integer)
        Dim builder As New StringBuilder

        builder.Length = 0
        ' Before copying, history head rows with Position 0 for this count list are removed when a
        ' live row with the same key and Position exists, so copying that live row leaves one
        ' history row instead of two.
        builder.Append(" delete from abaIVPalettenHistorie")
        builder.AppendFormat(" WHERE Mandant = {0} AND ZaehllisteID = {1} and Position = 0", man.Id, zaehllisteId)
        builder.Append(" and exists(select 1 from abaIVPaletten p where p.mandant = abaIVPalettenHistorie.Mandant and p.Versandeinheit = abaIVPalettenHistorie.Versandeinheit and p.BelegJahr = abaIVPalettenHistorie.BelegJahr and p.Position = abaIVPalettenHistorie.Position)")
        man.MainDevice.GenericConnection.ExecuteNonQuery(builder.ToString())


        builder.Length = 0
        ' Only the listed columns are copied; the insert and select column lists must stay in the
        ' same order.
        builder.Append(" INSERT INTO abaIVPalettenHistorie ")
        builder.Append("        ([Mandant],[ZaehllisteID],[Position] ")
        builder.Append("        ,[Versandeinheit],[Belegjahr],[PalID],[IstFreigegeben] ")
        builder.Append("        ,[Nettogewicht],[Bruttogewicht],[Taragewicht],[Sperrgrund],[LagerplatzID] ")
        builder.Append("        ,[VaterVersandeinheit],[VaterBelegjahr],[BelIDEK],[BelegnummerEK],[BelIDVK] ")
        builder.Append("        ,[BelegnummerVK],[Hoehe],[USER_NichtArchivieren],[USER_qspruefen]) ")
        builder.Append("     SELECT [Mandant],[ZaehllisteID],[Position] ")
        builder.Append("        ,[Versandeinheit],[Belegjahr],[PalID],[IstFreigegeben] ")
        builder.Append("        ,[Nettogewicht],[Bruttogewicht],[Taragewicht],[Sperrgrund],[LagerplatzID] ")
        builder.Append("        ,[VaterVersandeinheit],[VaterBelegjahr],[BelIDEK],[BelegnummerEK],[BelIDVK] ")
        builder.Append("        ,[BelegnummerVK],[Hoehe],[USER_NichtArchivieren],[USER_qspruefen]  ")
        builder.Append("         FROM abaIVPaletten ")
        builder.AppendFormat(" WHERE Mandant = {0} AND ZaehllisteID = {1}", man.Id, zaehllisteId)
        man.MainDevice.GenericConnection.ExecuteNonQuery(builder.ToString())

        builder.Length = 0
        builder.Append(" INSERT INTO abaIVPalettenLadungstraegerHistorie ")
        builder.Append("        ([Mandant],[ZaehllisteID],[Position],[Versandeinheit] ")
        builder.Append("        ,[BelegJahr],[Ladungstraeger],[Typ] ")
        builder.Append("        ,[Bezeichnung],[Matchcode] ")
        builder.Append("        ,[Laenge],[Breite],[Hoehe],[Gewicht],[Lademeter] ")
        builder.Append("        ,[GewichtsFaktor],[Artikelnummer]) ")
        builder.Append("     SELECT [Mandant],[ZaehllisteID],[Position],[Versandeinheit] ")
        builder.Append("        ,[BelegJahr],[Ladungstraeger],[Typ] ")
        builder.Append("        ,[Bezeichnung],[Matchcode] ")
        builder.Append("        ,[Laenge],[Breite],[Hoehe],[Gewicht],[Lademeter] ")
        builder.Append("        ,[GewichtsFaktor],[Artikelnummer] ")
        builder.Append("         FROM abaIVPalettenLadungstraeger ")
        builder.AppendFormat(" WHERE Mandant = {0} AND ZaehllisteID = {1}", man.Id, zaehllisteId)
        man.MainDevice.GenericConnection.ExecuteNonQuery(builder.ToString())

        builder.Length = 0
        builder.Append(" INSERT INTO abaIVPalettenPosHistorie ")
        builder.Append(" ([Mandant],[ZaehllisteID],[Position],[Versandeinheit],[Belegjahr],[StID] ")
        builder.Append(" ,[ReferenzStID],[StuecklistenTyp],[StuecklistenAndruck] ")
        builder.Append(" ,[Artikelnummer],[AuspraegungID],[Bezeichnung1],[Bezeichnung2] ")
        builder.Append(" ,[Menge],[MengeHandelseinheiten],[MengeVerbrauchereinheiten] ")
        builder.Append(" ,[Mengeneinheit],[MEHandelseinheit],[MEVerbrauchereinheit] ")
        builder.Append(" ,[ReferenzArtikelnummer],[Nettogewicht],[Bruttogewicht] ")
        builder.Append(" ,[Taragewicht],[EANHandelseinheitIndustrie],[EANHandelseinheit] ")
        builder.Append(" ,[EANVerbrauchereinheit],[AnzahlIEKartonProLage],[AnzahlLagen] ")
        builder.Append(" ,[Langtext],[StatusBearbeiter],[StatusDatum] ")
        builder.Append(" ,[UrsprungsMenge],[UrsprungsME],[UrsprungsVersandeinheit] ")
        builder.Append(" ,[UrsprungsBelegJahr],[MengeArt],[MengeBasis],[MengeBasisEinheit] ")
        builder.Append(" ,[MengeBasisNKS],[MengeVKUmrechnung],[MengeVKEinheit] ")
        builder.Append(" ,[MengeVKNKS],[MengeEKUmrechnung],[MengeEKEinheit],[MengeEKNKS] ")
        builder.Append(" ,[MengeLagerUmrechnung],[MengeLagerEinheit],[MengeLagerNKS] ")
        builder.Append(" ,[MengeVPUmrechnung],[MengeVPEinheit],[MengeVPNKS] ")
        builder.Append(" ,[MengeartHandelseinheit],[MengeHandelseinheitUmrechnung],[MengeVerbrauchereinheitenJeHandelseinheit] ")
        builder.Append(" ,[MengeartVerbrauchereinheit],[MengeVerbrauchereinheitUmrechnung] ")
        builder.Append(" ,[GewichtBasisNetto],[GewichtBasisBrutto],[GewichtLMENetto],[GewichtLMEBrutto] ")
        builder.Append(" ,[GewichtVKNetto],[GewichtVKBrutto],[GewichtVPNetto],[GewichtVPBrutto] ")
        builder.Append(" ,[LageHoehe],[ReferenzBelPosStID]) ")
        builder.Append(" SELECT [Mandant],[ZaehllisteID],[Position],[Versandeinheit],[Belegjahr],[StID] ")
        builder.Append(" ,[ReferenzStID],[StuecklistenTyp],[StuecklistenAndruck] ")
        builder.Append(" ,[Artikelnummer],[AuspraegungID],[Bezeichnung1],[Bezeichnung2] ")
        builder.Append(" ,[Menge],[MengeHandelseinheiten],[MengeVerbrauchereinheiten] ")
        builder.Append(" ,[Mengeneinheit],[MEHandelseinheit],[MEVerbrauchereinheit] ")
        builder.Append(" ,[ReferenzArtikelnummer],[Nettogewicht],[Bruttogewicht] ")
        builder.Append(" ,[Taragewicht],[EANHandelseinheitIndustrie],[EANHandelseinheit] ")
        builder.Append(" ,[EANVerbrauchereinheit],[AnzahlIEKartonProLage],[AnzahlLagen] ")
        builder.Append(" ,[Langtext],[StatusBearbeiter],[StatusDatum] ")
        builder.Append(" ,[UrsprungsMenge],[UrsprungsME],[UrsprungsVersandeinheit] ")
        builder.Append(" ,[UrsprungsBelegJahr],[MengeArt],[MengeBasis],[MengeBasisEinheit] ")
        builder.Append(" ,[MengeBasisNKS],[MengeVKUmrechnung],[MengeVKEinheit] ")
        builder.Append(" ,[MengeVKNKS],[MengeEKUmrechnung],[MengeEKEinheit],[MengeEKNKS] ")
        builder.Append(" ,[MengeLagerUmrechnung],[MengeLagerEinheit],[MengeLagerNKS] ")
        builder.Append(" ,[MengeVPUmrechnung],[MengeVPEinheit],[MengeVPNKS] ")
        builder.Append(" ,[MengeartHandelseinheit],[MengeHandelseinheitUmrechnung],[MengeVerbrauchereinheitenJeHandelseinheit] ")
        builder.Append(" ,[MengeartVerbrauchereinheit],[MengeVerbrauchereinheitUmrechnung] ")
        builder.Append(" ,[GewichtBasisNetto],[GewichtBasisBrutto],[GewichtLMENetto],[GewichtLMEBrutto] ")
        builder.Append(" ,[GewichtVKNetto],[GewichtVKBrutto],[GewichtVPNetto],[GewichtVPBrutto] ")
        builder.Append(" ,[LageHoehe],[ReferenzBelPosStID] ")
        builder.Append(" FROM abaIVPalettenPos ")
        builder.AppendFormat(" WHERE Mandant = {0} AND ZaehllisteID = {1}", man.Id, zaehllisteId)
        man.MainDevice.GenericConnection.ExecuteNonQuery(builder.ToString())

        builder.Length = 0
        builder.Append(" INSERT INTO abaIVPalettenPosChargenHistorie ")
        builder.Append(" ([Mandant],[ZaehllisteID],[Position],[Versandeinheit] ")
        builder.Append(" ,[Belegjahr],[StID],[Charge],[Menge],[AnzeigeIndex], [LfdNummerInCharge], [LfdNummerInArtikelCharge]) ")
        builder.Append(" SELECT [Mandant],[ZaehllisteID],[Position],[Versandeinheit] ")
        builder.Append(" ,[Belegjahr],[StID],[Charge],[Menge],[AnzeigeIndex], [LfdNummerInCharge], [LfdNummerInArtikelCharge] ")
        builder.Append(" FROM abaIVPalettenPosChargen ")
        builder.AppendFormat(" WHERE Mandant = {0} AND ZaehllisteID = {1}", man.Id, zaehllisteId)
        man.MainDevice.GenericConnection.ExecuteNonQuery(builder.ToString())

        builder.Length = 0
        builder.Append(" INSERT INTO abaIVPalettenPosSerienNrHistorie ")
        builder.Append(" ([Mandant],[ZaehllisteID],[Position],[Versandeinheit] ")
        builder.Append(" ,[Belegjahr],[StID],[Seriennummer]) ")
        builder.Append(" SELECT [Mandant],[ZaehllisteID],[Position],[Versandeinheit] ")
        builder.Append(" ,[Belegjahr],[StID],[Seriennummer] ")
        builder.Append(" FROM abaIVPalettenPosSerienNr ")
        builder.AppendFormat(" WHERE Mandant = {0} AND ZaehllisteID = {1}", man.Id, zaehllisteId)
        man.MainDevice.GenericConnection.ExecuteNonQuery(builder.ToString())

        builder.Length = 0

        ' Runs only after all copies, because it deletes the rows they read.
        DeleteInventurPaletten(man, zaehllisteId)

    End Sub
    ''' <summary>
    ''' Instance entry point for IPalettenDataProvider; it delegates to the shared method.
    ''' </summary>
    Public Sub DeleteInventurPaletten1(man As Mandant, zaehllisteId As Integer) Implements IPalettenDataProvider.DeleteInventurPaletten
        DeleteInventurPaletten(man, zaehllisteId)

    End Sub
    ''' <summary>
    ''' Deletes a count list's stocktake pallet data from the child tables up: serials, batches,
    ''' carriers, positions, then pallet heads.
    ''' </summary>
    Public Shared Sub DeleteInventurPaletten(man As Mandant, zaehllisteId As Integer)
        Dim builder As New StringBuilder

        builder.Length = 0
        builder.Append(" DELETE FROM abaIVPalettenPosSerienNr ")
        builder.AppendFormat(" WHERE Mandant = {0} AND ZaehllisteID = {1}", man.Id, zaehllisteId)
        man.MainDevice.GenericConnection.ExecuteNonQuery(builder.ToString())

        builder.Length = 0
        builder.Append(" DELETE FROM abaIVPalettenPosChargen ")
        builder.AppendFormat(" WHERE Mandant = {0} AND ZaehllisteID = {1}", man.Id, zaehllisteId)
        man.MainDevice.GenericConnection.ExecuteNonQuery(builder.ToString())

        builder.Length = 0
        builder.Append(" DELETE FROM abaIVPalettenLadungstraeger ")
        builder.AppendFormat(" WHERE Mandant = {0} AND ZaehllisteID = {1}", man.Id, zaehllisteId)
        man.MainDevice.GenericConnection.ExecuteNonQuery(builder.ToString())

        builder.Length = 0
        builder.Append(" DELETE FROM abaIVPalettenPos ")
        builder.AppendFormat(" WHERE Mandant = {0} AND ZaehllisteID = {1}", man.Id, zaehllisteId)
        man.MainDevice.GenericConnection.ExecuteNonQuery(builder.ToString())

        builder.Length = 0
        builder.Append(" DELETE FROM abaIVPaletten ")
        builder.AppendFormat(" WHERE Mandant = {0} AND ZaehllisteID = {1}", man.Id, zaehllisteId)
        man.MainDevice.GenericConnection.ExecuteNonQuery(builder.ToString())

    End Sub

    ''' <summary>
    ''' Legt eine neue Palette an
    ''' </summary>
    ''' <param name="man">Instanz des Mandanten</param>
    ''' <param name="versandeinheit">Versandeinheit für die Palette</param>
    ''' <param name="belegjahr">Belegjahr</param>
    ''' <returns>Palette</returns>
    ''' <remarks></remarks>
    Public Shared Function GetNewPalette(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Short, machineNummer As Short) As Palette
        ' Creates an unsaved pallet object; nothing is written to the database. A given
        ' Versandeinheit is checked first and rejected with an OfficeLineException when it is
        ' taken, while an empty one makes SetPaletteKeys draw a new number. The pallet is then
        ' formatted, marked active, stamped with producer, user and current time, and flagged
        ' EntityStateNew.
        Dim palette As Palette = Nothing

        If Not String.IsNullOrEmpty(versandeinheit) Then
            ' Only a given key is checked; a drawn key is not looked up.
            If PaletteExists(man, versandeinheit, belegjahr) = True Then Throw New OfficeLineException(Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, String.Format(My.Resources.PaletteBereitsVorhanden, versandeinheit)))
        End If

        palette = New Palette(man, Nothing)

        If String.IsNullOrEmpty(versandeinheit) Then
            ' Einen neuen Key=Versandeinheit für die Palette bilden
            SetPaletteKeys(man, palette, machineNummer)
            ' The generated key is copied back into versandeinheit. The GUID branch for
            ' CollectionKey below is therefore taken only when number generation produced an empty
            ' Versandeinheit.
            versandeinheit = palette.Versandeinheit
        Else
            ' Als Versandeinheit wurde eine Palettennummer übergeben
            palette.Versandeinheit = versandeinheit
            ' In this branch belegjahr is used as passed and is not defaulted to ManJahr.
            palette.Belegjahr = belegjahr
            palette.PalId = ConversionHelper.ToInt32(BasicFunctions.Versandeinheit2Palettennummer(man, palette.Versandeinheit))

        End If

        ' zusätzliche Felder füllen 
        palette.VersandeinheitFormatiert = BasicFunctions.FormatVersandeinheit(man, palette.Versandeinheit)
        palette.PalIdFormatiert = BasicFunctions.FormatPalettennummer(man, palette.PalId)

        palette.Aktiv = True

        ' The producer comes from a client setting and falls back to the connection name when that
        ' setting is blank.
        palette.HergestelltVon = ConversionHelper.ToString(man.PropertyManager.GetValue(250203921, String.Empty))
        If String.IsNullOrWhiteSpace(palette.HergestelltVon) Then palette.HergestelltVon = man.ConnectionName
        palette.HergestelltVonBenutzer = Integration.BasicFunctions.Mitarbeiternummer(man, man.Benutzer.Name)

        palette.Herstellungsdatum = Date.Now

        Try
            ' USER_Betrieb is filled when the pallet has such a user field; if it does not, the
            ' empty Catch ignores the failure.
            palette.UserDefinedProperty("USER_Betrieb") = palette.HergestelltVon
        Catch ex As Exception

        End Try

        ' A GUID key keeps pallets without Versandeinheit distinct in a collection; otherwise the
        ' key is the pallet's ToString text.
        If String.IsNullOrEmpty(versandeinheit) Then
            palette.CollectionKey = System.Guid.NewGuid.ToString
        Else
            palette.CollectionKey = palette.ToString
        End If

        palette.EntityStateNew = True

        Return palette
    End Function

#Region " Befüllen der Rückmeldungen "

    ''' <summary>
    ''' Füllt Lagerplätze unter Berücksichtigung des Inhaltes in den abaPalettenpositionen zu
    ''' </summary>
    ''' <param name="man">Der aktuelle Mandant</param>
    ''' <param name="rm">Die zu prüfende Rückmeldung</param>
    ''' <returns>True wenn in Ordnung, False wenn es zu Fehlern kam</returns>
    '''<remarks>4.9.5 ABA-2704</remarks>
    Public Shared Function FillLagerPositionenMitBestand(ByVal man As Mandant, ByVal rm As Rueckmeldung) As Boolean
        ' Prepares a production feedback before it is saved. When no pallets are attached yet, it
        ' chooses the storage place, converts the feedback quantity to base units and lets the
        ' overload assign stock and reserve pallet positions. Afterwards FillRueckmeldung
        ' completes batches and the remaining quantity. A False from the overload ends the method
        ' before FillRueckmeldung.
        Dim lagerplatzId As Integer = 0

        'ABA-1440
        Try

            Dim paletten As PalettenCollection = GetPaletten(man, rm)

            ' Feedbacks that already carry pallets keep their storage positions; for them only the
            ' batch and rest filling below runs.
            If paletten.Count = 0 Then
                Dim palettenManager As PalettenManager = BasicFunctions.GetPalettenManager(man, rm)
                Dim builder As New Text.StringBuilder

                builder.AppendFormat("Mandant = {0} AND BelID = {1} AND Fertigungsart = '{2}'", man.Id, rm.BelegHandle, "FF")
                ' External production is recognised by a production order row with Fertigungsart
                ' FF for the feedback's document.
                Dim isFremdFertigung As Boolean = DirectCast(man.MainDevice, GenericDevice).GenericConnection.Lookup.RowExists("BelID", "ELBELORPpsFaBelege WITH (ReadUnCommitted)", builder.ToString)

                lagerplatzId = Basic.BasicFunctions.GetLagerplatzForRueckmeldung(man, rm, isFremdFertigung)


                If rm.Lagerplaetze Is Nothing Then
                    rm.Lagerplaetze = New LagerPositionCollection
                End If

                Dim menge As Decimal = 0D
                ' Factors 1 and 0 both take rm.Menge unchanged; any other factor goes through
                ' ArtikelMengen.Transform with the feedback's base decimals.
                If rm.UmrechnungsfaktorLme = 1 OrElse rm.UmrechnungsfaktorLme = 0 Then
                    ' Menge ist in BasisID
                    menge = rm.Menge
                Else
                    ' Menge in HID OHNE HIDUFBasisUmr
                    menge = ArtikelMengen.Transform(rm.Menge, rm.UmrechnungsfaktorLme, True, rm.NksBasis, 0)
                End If

                If Not FillLagerPositionenMitBestand(man, rm.Artikelnummer, rm.AuspraegungsHandle, lagerplatzId, rm.BelegHandle,
                                                 menge, rm.Lagerplaetze, palettenManager, rm) Then
                    Return False

                End If

            End If
            'ABA-3464
            FillRueckmeldung(man, rm)

        Catch ex As Exception
            ' On any exception the feedback gets CancelSave -1 and error 25020 before the
            ' exception is rethrown, so a caller that handles the exception can still see that the
            ' save must stop.
            rm.Bag.ShortValues("CancelSave") = -1
            rm.Errors.AppendError(25020, ex.Message)
            Throw

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Befüllt die Lagerpositionen auf Basis der vorhandenen Paletten. (für nicht vorahdnene Positionen 1 Lagerposition direkt auf den übergebenen Lagerplatz)
    ''' </summary>
    ''' <param name="man">Der aktuelle Mandant</param>
    ''' <param name="artikelnummer">Artikelnummer</param>
    ''' <param name="platzId">LagerPlatzID</param>
    ''' <param name="faBelId">BelegID des Fertigungsauftrages</param>
    ''' <param name="mengeBasis">verbrauchte Menge</param>
    ''' <param name="lagerplaetze">Lagerpositionen des Belegpositionseintrages o.ä.</param>
    ''' <returns>True wenn in Ordnung, False wenn es zu Fehlern kam</returns>
    '''<remarks>4.9.5 ABA-2704</remarks>
    Public Shared Function FillLagerPositionenMitBestand(ByVal man As Mandant,
            ByVal artikelnummer As String,
            auspraegungId As Integer,
            ByVal platzId As Integer,
            ByVal faBelId As Integer,
            ByVal mengeBasis As Decimal,
            ByVal lagerplaetze As LagerPositionCollection,
            Optional ByVal palettenManager As PalettenManager = Nothing,
            Optional ByVal rm As Rueckmeldung = Nothing) As Boolean
        ' Assigns mengeBasis of an article to storage positions. Where a place is known, it
        ' reserves that quantity from the pallet stock on the place, in the configured removal
        ' order. Reserved pallet positions are added to the feedback through palettenManager,
        ' their batches and serials replace those of the storage position, and their pallet names
        ' are appended to the feedback message. A caller without a manager gets a fresh one with
        ' default behaviour.
        If palettenManager Is Nothing Then palettenManager = New PalettenManager(man, New Integration.Paletten.BehaviorConfiguration(), True)

        ' allowNotAllVE is True when the setting equals ALL, compared case-insensitively by
        ' upper-casing both sides.
        Dim allowNotAllVE As Boolean = ConversionHelper.ToString(man.PropertyManager.GetValue(250203960)).ToUpper = "ALL".ToUpper
        Dim palMaEntnahmeMode As abaEnumPal.PalettenPPSMaEntnahmeModeEnum = man.PropertyManager.GetValue(250203959)

        Dim allowUnklar As Boolean = ConversionHelper.ToBoolean(man.PropertyManager.GetValue(250203972))
        If Not Basic.BasicFunctions.IstPalettenArtikel(man, artikelnummer) Then
            'wenn der Artikel keine Palette führt, muss auch nicht der Bestand geprüft werden.
            'dann dürfen auch unklare verwendet werden. ABA-60723
            allowUnklar = True
        End If

        Dim freigabeStatus As Integration.abaEnum.abaFREIGABE_STATUS = man.PropertyManager.GetValue(250203975)

        ' Removal mode Off returns True before any storage position or stock is touched.
        If palMaEntnahmeMode = abaEnumPal.PalettenPPSMaEntnahmeModeEnum.Off Then Return True

        Dim MeldungEntnommen As New Text.StringBuilder
        Dim builder As New Text.StringBuilder

        builder.AppendFormat("Mandant = {0} AND BelID = {1} AND Fertigungsart = '{2}'", man.Id, faBelId, "FF")
        Dim isFremdFertigung As Boolean = DirectCast(man.MainDevice, GenericDevice).GenericConnection.Lookup.RowExists("BelID", "ELBELORPpsFaBelege WITH (ReadUnCommitted)", builder.ToString)
        ' External production also lifts the shortage check below, in the same way as articles
        ' that are not pallet articles.
        If isFremdFertigung Then allowUnklar = True
        Try
            Dim ah As New belnetor.OfficeLine.Integration.ArtikelHelperOL(man, artikelnummer, auspraegungId, New Renlarex.OfficeLine.Shared.ApplicationStateInfo)
            ' Chargenpflicht is tested with BitOperations.IsTrue against 1. The result is copied
            ' to the feedback only when the feedback is not marked yet, so an existing True is
            ' never cleared.
            Dim isChargenpflichtig As Boolean = Renlarex.Core.Tools.BitOperations.IsTrue(ah.Chargenpflicht, 1)

            If rm IsNot Nothing AndAlso Not rm.IstChargenPflichtig Then
                rm.IstChargenPflichtig = isChargenpflichtig
            End If

            Dim mengeEntnommen As Decimal = 0D

            ' With several storage positions, those with MengeBasis 0 or less are removed. The
            ' loop walks from the end, so removals do not shift entries still to be visited;
            ' remaining quantities stay as they are. Example: 5, 0, 3 keeps the entries with 5 and
            ' 3.
            If lagerplaetze.Count > 1 Then
                'wenn mehr als 1 gibt, dann prüfen, die mit bestand ungleich 0 stehen lassen
                For i As Integer = lagerplaetze.Count - 1 To 0 Step -1
                    If DirectCast(lagerplaetze(i), LagerPosition).MengeBasis > 0 Then
                        Continue For
                    Else
                        lagerplaetze.Remove(lagerplaetze(i).Kurzbezeichnung)
                    End If

                Next

            ElseIf lagerplaetze.Count = 1 Then
                'Mengen und Bestand gleich setzen
                lagerplaetze.Item(0).MengeBasis = mengeBasis
                ' A single storage position takes the whole quantity: MengeBasis becomes
                ' mengeBasis, and Menge becomes its value in the stock-movement unit.
                lagerplaetze.Item(0).Menge = ah.GetMenge(mengeBasis, ArtikelMengenart.Lagerbewegung)

            End If

            ' Also reached when all of several positions were removed above. A new position on
            ' platzId is then created, named "*" when no place is known.
            If lagerplaetze.Count = 0 Then
                Dim la As New LagerPosition
                'Mengen setzen
                la.MengeBasis = mengeBasis
                la.Menge = ah.GetMenge(la.MengeBasis, ArtikelMengenart.Lagerbewegung)
                la.PlatzHandle = platzId
                If la.PlatzHandle = 0 Then
                    la.Kurzbezeichnung = "*"
                Else
                    la.Kurzbezeichnung = Renlarex.OfficeLine.Wawi.Tools.LagerHelper.GetLagerkennung(man, la.PlatzHandle)
                End If
                lagerplaetze.Add(la, la.Kurzbezeichnung)

            End If

            ' Each storage position gets empty batch and serial collections if missing, because
            ' they are passed to GetBestand and merged into below.
            For Each lagerplatz As LagerPosition In lagerplaetze
                If lagerplatz.ChargenCollection Is Nothing Then lagerplatz.ChargenCollection = New ChargenEintragCollection()
                If lagerplatz.SeriennummernEintraege Is Nothing Then lagerplatz.SeriennummernEintraege = New SeriennummernEintragCollection()

                ' Positions without a place id are not reserved from pallet stock and keep their
                ' quantity as assigned.
                If lagerplatz.PlatzHandle > 0 Then
                    'ABA-1440
                    'entnimm die benötigte Menge aus den vorhandenen Palettenbeständen
                    Dim palettenSort As abaEnumPal.PalettenPosRefSortEnum

                    ' After the early return Off cannot occur here, so one of FIFO, LIFO or
                    ' OldestMHD normally sets the sort; any other mode leaves palettenSort at its
                    ' default.
                    If palMaEntnahmeMode = abaEnumPal.PalettenPPSMaEntnahmeModeEnum.Off Then palettenSort = abaEnumPal.PalettenPosRefSortEnum.None
                    If palMaEntnahmeMode = abaEnumPal.PalettenPPSMaEntnahmeModeEnum.FIFO Then palettenSort = abaEnumPal.PalettenPosRefSortEnum.FIFO
                    If palMaEntnahmeMode = abaEnumPal.PalettenPPSMaEntnahmeModeEnum.LIFO Then palettenSort = abaEnumPal.PalettenPosRefSortEnum.LIFO
                    If palMaEntnahmeMode = abaEnumPal.PalettenPPSMaEntnahmeModeEnum.OldestMHD Then palettenSort = abaEnumPal.PalettenPosRefSortEnum.OldestMHD

                    Dim faBelIdReserviert As Integer = 0
                    ' When the production order has reservations with stock for this article and
                    ' place, GetBestand receives the order id; otherwise it receives 0.
                    If belnetor.Sage100.Integration.Reservierung.Data.ReservierungData.GetVersandeinheitReservierungenForFertigungMitBestand(man, faBelId, artikelnummer, auspraegungId, Nothing, lagerplatz.PlatzHandle).Any Then
                        'FA-Reservierung
                        faBelIdReserviert = faBelId

                    End If

                    Dim palPosReferences As PalettePosReferenceCollection = PalPosReferenceDataProvider.GetBestand(man, artikelnummer, auspraegungId, lagerplatz.PlatzHandle, lagerplatz.MengeBasis,
                    lagerplatz.ChargenCollection, lagerplatz.SeriennummernEintraege, palettenSort, freigabeStatus, faBelIdReserviert)

                    ' Reserve works against the position's MengeBasis, and MengeBasisReserved then
                    ' reports how much of it the references cover.
                    palPosReferences.Reserve(lagerplatz.MengeBasis)

                    ' A shortage fails the whole call unless allowUnklar is set. Example: 100
                    ' needed and 80 reserved gives a message with 100, 80 and 20, rounded to the
                    ' article's base decimals, and False is returned. Without rm, only the False
                    ' result reports the shortage.
                    If palPosReferences.MengeBasisReserved < lagerplatz.MengeBasis And Not allowUnklar Then
                        Dim meldungFehler As String
                        meldungFehler = String.Format(Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, My.Resources.ErrRmMaNichtGenuegendMengeVerfuegbareNVE),
                                                      artikelnummer,
                                                      Renlarex.OfficeLine.Wawi.Tools.LagerHelper.GetLagerkennung(man, lagerplatz.PlatzHandle),
                                                      lagerplatz.MengeBasis,
                                                      Math.Round(palPosReferences.MengeBasisReserved, ah.DezimalstellenBasis),
                                                      Math.Round((lagerplatz.MengeBasis - palPosReferences.MengeBasisReserved), ah.DezimalstellenBasis))
                        If rm IsNot Nothing Then
                            rm.Errors.AppendError(25020, meldungFehler)
                        End If
                        Return False
                    End If


                    ' Batches and serials entered on the storage position are cleared only when
                    ' pallet references were found, and are then rebuilt from the reservations.
                    If palPosReferences.Count > 0 Then
                        lagerplatz.ChargenCollection.Clear()
                        lagerplatz.SeriennummernEintraege.Clear()

                    End If

                    For Each ori As PalettePosReference In palPosReferences
                        ' palettenManager resolves the pallet position by Versandeinheit,
                        ' Belegjahr and StId. Without rm the position is looked up but not added
                        ' to anything.
                        Dim palpos As PalettePosition = palettenManager.GetPalettePos(ori.Versandeinheit, ori.BelegJahr, ori.StId)
                        If rm IsNot Nothing Then
                            palettenManager.AddPalette(palpos,
                                                   ori.ReservedLagerPos,
                                                   Nothing,
                                                   Nothing, rm)
                        End If
                        If MeldungEntnommen.Length > 0 Then MeldungEntnommen.Append(", ")
                        MeldungEntnommen.Append(palpos.ParentPalette.ToString)
                        'The LagerPosition contains MO-Number references with quantities
                        lagerplatz.ChargenCollection = lagerplatz.ChargenCollection.Merge(ori.ReservedLagerPos.ChargenCollection)
                        ' The batch merge result is assigned back to the storage position, while
                        ' the serial merge is called on the existing collection.
                        lagerplatz.SeriennummernEintraege.Merge(ori.ReservedLagerPos.SeriennummernEintraege)

                    Next
                End If

            Next

            If rm IsNot Nothing Then
                If MeldungEntnommen.Length > 0 Then
                    ' The names of all used pallets are appended in parentheses to the existing
                    ' message, e.g. "text (P1, P2)".
                    rm.Meldung = String.Format("{0} ({1})", rm.Meldung, MeldungEntnommen.ToString)
                End If
            End If

            Return True

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Completes a completion feedback in two steps: first batches taken from stock, then the
    ''' remaining quantity on the first storage position. The order matters, because the rest step
    ''' counts the Menge the batch step has added.
    ''' </summary>
    Public Shared Sub FillRueckmeldung(ByVal man As Mandant, ByVal rm As Rueckmeldung)
        FillRueckmeldungChargen(man, rm)
        FillRueckmeldungRestmenge(man, rm)
    End Sub

    ''' <summary>
    ''' Setzt die Chargen, die verbraucht werden.
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="rm"></param>
    ''' <remarks></remarks>
    Private Shared Sub FillRueckmeldungChargen(ByVal man As Mandant, ByVal rm As Rueckmeldung)

        ' Handles only completion feedbacks for articles whose Chargenpflicht equals 3. The batch
        ' quantities already on the storage positions are summed per batch and the still uncovered
        ' base quantity is computed. That rest is filled from current stock on the feedback's
        ' places, pulling from each stock entry until nothing remains.
        If rm.RueckmeldungTyp <> Rueckmeldungsart.Fertigmeldung Then Exit Sub

        Dim artikel As belnetor.Shared.Data.ArtikelItem = belnetor.Shared.Data.ArtikelData.Get(man.MainDevice.RealConnection, man.MainDevice.RealTransaction, man.Id, rm.Artikelnummer, True)
        If artikel Is Nothing Then Exit Sub

        If artikel.Chargenpflicht <> 3 Then Exit Sub


        Dim chargenMengenSummeBasis As Decimal = 0D    'Menge der Chargen die für den Restposten der Bewegung bestimmt sind.
        ' Totals per batch across all storage positions. Example: A 4 on one place and A 2 plus B
        ' 6 on another give A 6 and B 6.
        Dim chargenDictionary As New Dictionary(Of String, Decimal)
        Dim umrechner As New belnetor.Shared.Data.MengenCalculator(artikel)

        If rm.Lagerplaetze Is Nothing Then rm.Lagerplaetze = New LagerPositionCollection

        For Each la As LagerPosition In rm.Lagerplaetze
            If la.ChargenCollection Is Nothing Then la.ChargenCollection = New ChargenEintragCollection
            la.ChargenCollection.ForEach(Sub(c)
                                             If Not chargenDictionary.ContainsKey(c.Charge) Then chargenDictionary.Add(c.Charge, 0D)
                                             chargenDictionary(c.Charge) += c.Menge
                                         End Sub)
        Next

        chargenMengenSummeBasis = chargenDictionary.Values.Sum(Function(m) m)
        ' Example: a feedback Menge that converts to 25 base units, with 12 already assigned to
        ' batches, gives mengeRest 13. Zero or negative means the batches already cover it, and
        ' nothing is added.
        Dim mengeRest As Decimal = umrechner.GetMengeBasis(rm.Menge, belnetor.Shared.FromSage.ArtikelMengenart.Lagerbewegung, False) - chargenMengenSummeBasis

        If mengeRest <= 0 Then Exit Sub

        'Bestand auslesen
        Dim lagerplaetze As Integer() = rm.Lagerplaetze.Select(Function(l) l.PlatzHandle).ToArray
        ' Stock is read only for the place handles already on the feedback.
        Dim bestand As belnetor.Shared.MengePositionItemCollection = LagerbestandData.GetLagerBestand(man, artikel, rm.AuspraegungsHandle, lagerplaetze, Nothing, True)

        For Each mp As belnetor.Shared.MengePositionItem In bestand
            For Each c As belnetor.Shared.ChargePositionItem In mp.Chargen
                'Menge abziehen
                If chargenDictionary.ContainsKey(c.Charge) Then
                    ' Batches already assigned are subtracted from stock so they are not assigned
                    ' twice; stock A 10 with A 6 assigned leaves 4. A stock batch smaller than the
                    ' assigned total drops to 0, while the stock entry's MengeBasis is still
                    ' reduced by the full assigned amount.
                    If c.Menge > chargenDictionary(c.Charge) Then
                        c.Menge -= chargenDictionary(c.Charge)
                        mp.MengeBasis -= chargenDictionary(c.Charge)
                    Else
                        c.Menge = 0
                        mp.MengeBasis -= chargenDictionary(c.Charge)
                    End If
                End If
            Next
        Next

        ' Only stock entries with positive MengeBasis take part, in the order returned. Each pulls
        ' the smaller of its own quantity and the rest. Example: rest 13 with entries 8 and 10
        ' pulls 8, then 5, and stops.
        For Each mp As belnetor.Shared.MengePositionItem In From b As belnetor.Shared.MengePositionItem In bestand Where b.MengeBasis > 0
            If mengeRest <= 0 Then Exit For
            Dim la As LagerPosition = If(mengeRest > mp.MengeBasis, mp.Pull(mp.MengeBasis).ToLagerPosition, mp.Pull(mengeRest).ToLagerPosition)
            ' ToLagerPosition sets MengeBasis only; the feedback unit's Menge is what FillRueckmeldungRestmenge counts as assigned.
            la.Menge = umrechner.GetMenge(la.MengeBasis, belnetor.Shared.FromSage.ArtikelMengenart.Lagerbewegung, False)
            ' LagerPositionCollection.Merge decides how the pulled position combines with an
            ' existing one on the same place.
            rm.Lagerplaetze.Merge(la)
            mengeRest -= la.MengeBasis
        Next

    End Sub

    ''' <summary>
    ''' For completion feedbacks only, puts any difference between the feedback quantity and the
    ''' Menge already on storage positions onto the first storage position. If there is none, one is
    ''' created on the feedback's place. Example: 120 reported and 100 assigned adds 20 to Menge and
    ''' its base equivalent to MengeBasis; 90 reported against 100 subtracts 10.
    ''' </summary>
    Private Shared Sub FillRueckmeldungRestmenge(ByVal man As Mandant, ByVal rm As Rueckmeldung)

        If rm.RueckmeldungTyp <> Rueckmeldungsart.Fertigmeldung Then Exit Sub

        'Differenz Menge der Rückmeldung zu bereits zugewiesenen Mengen (500 statt 510 erfolgt)
        If rm.Lagerplaetze Is Nothing Then rm.Lagerplaetze = New LagerPositionCollection
        Dim bereitsZugewiesen As Decimal = rm.Lagerplaetze.Sum(Function(x) x.Menge)
        ' The exit compares Menge in the feedback unit only; MengeBasis is not compared.
        If bereitsZugewiesen = rm.Menge Then Exit Sub


        ' Wenn die Restmenge noch erfasst werden muß
        If rm.Lagerplaetze.Any = False Then
            ' PlatzHandle 0 gives the placeholder name "*", as in FillLagerPositionenMitBestand.
            Dim lagerpos1 As New LagerPosition With {.PlatzHandle = rm.LagerplatzHandle}

            If lagerpos1.PlatzHandle = 0 Then
                lagerpos1.Kurzbezeichnung = "*"
            Else
                lagerpos1.Kurzbezeichnung = Renlarex.OfficeLine.Wawi.Tools.LagerHelper.GetLagerkennung(man, lagerpos1.PlatzHandle)
            End If

            rm.Lagerplaetze.Add(lagerpos1, lagerpos1.Kurzbezeichnung)

        End If


        Dim h As New belnetor.OfficeLine.Integration.ArtikelHelperOL(man, rm.Artikelnummer, rm.AuspraegungsHandle, New Renlarex.OfficeLine.Shared.ApplicationStateInfo)

        ' Only the first storage position absorbs the difference, in both Menge and MengeBasis, so
        ' any earlier positions keep exactly what was assigned to them.
        rm.Lagerplaetze(0).Menge += (rm.Menge - bereitsZugewiesen)
        rm.Lagerplaetze(0).MengeBasis += h.GetMengeBasis(rm.Menge - bereitsZugewiesen, ArtikelMengenart.Lagerbewegung)


    End Sub
#End Region

#Region " IPalettenDataProvider "
    ''' <summary>
    ''' The IPalettenDataProvider members are instance wrappers around the shared methods. They
    ''' return the concrete collections typed as PalettenCollectionBase, so interface callers get
    ''' the same cached instances.
    ''' </summary>
    Public Function GetPaletten1(man As Mandant, rueckmeldung As Rueckmeldung) As PalettenCollectionBase Implements IPalettenDataProvider.GetPaletten
        Return GetPaletten(man, rueckmeldung)
    End Function

    Public Function GetPaletten1(man As Mandant, beleg As Beleg, fullStructure As Boolean) As PalettenCollectionBase Implements IPalettenDataProvider.GetPaletten
        Return GetPaletten(man, beleg, fullStructure)
    End Function

    Public Function GetPaletten1(man As Mandant, belegPosition As BelegPosition) As PalettenCollectionBase Implements IPalettenDataProvider.GetPaletten
        Return GetPaletten(man, belegPosition)
    End Function

    Public Function GetPaletten1(man As Mandant, lagerbuchung As belnetorLagerplatzBuchung) As PalettenCollectionBase Implements IPalettenDataProvider.GetPaletten
        Return GetPaletten(man, lagerbuchung)
    End Function

    Public Function GetPalettenInventur1(man As Mandant, zaehlisteId As Integer, position As Integer) As PalettenCollectionBase Implements IPalettenDataProvider.GetPalettenInventur
        Return GetPalettenInventur(man, zaehlisteId, position)
    End Function

    ''' <summary>
    ''' The interface Save for feedbacks delegates to the transactional collection overload, so
    ''' interface callers get the same pending-rollback check and all-or-nothing behaviour.
    ''' </summary>
    Public Sub Save1(man As Mandant, paletten As PalettenCollectionBase, rueckmeldung As Rueckmeldung) Implements IPalettenDataProvider.Save
        Save(man, paletten, rueckmeldung)
    End Sub

    Public Function SetAdresse1(man As Mandant, palette As IPalette, adr As Integer, kunde As Boolean) As Boolean Implements IPalettenDataProvider.SetAdresse
        Return SetAdresse(man, palette, adr, kunde)
    End Function

    Public Sub SetLadungstraeger1(man As Mandant, palette As IPalette, kennzeichen As String) Implements IPalettenDataProvider.SetLadungstraeger
        SetLadungstraeger(man, palette, kennzeichen)
    End Sub

    Public Sub SetLagentrenner1(man As Mandant, palette As IPalette, kennzeichen As String, anzahl As Integer) Implements IPalettenDataProvider.SetLagentrenner
        SetLagentrenner(man, palette, kennzeichen, anzahl)
    End Sub

    ''' <summary>
    ''' SD-58187: Returns the list that is loaded while saving
    ''' </summary>
    Private Function IPalettenDataProvider_GetPalettenDataBaseState(man As Mandant, belegPosition As BelegPosition) As PalettenCollectionBase Implements IPalettenDataProvider.GetPalettenDataBaseState
        Return GetPalettenDataBaseState(man, belegPosition)
    End Function

    ''' <summary>
    ''' SD-58187: Returns the list that is loaded while saving
    ''' </summary>
    Private Function IPalettenDataProvider_GetPalettenDataBaseState(man As Mandant, rueckmeldung As Rueckmeldung) As PalettenCollectionBase Implements IPalettenDataProvider.GetPalettenDataBaseState
        Return GetPalettenDataBaseState(man, rueckmeldung)
    End Function

#End Region

End Class
