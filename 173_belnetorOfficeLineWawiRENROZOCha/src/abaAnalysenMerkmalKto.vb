' Keeps the analysis characteristics that apply to an account, article group or document line,
' each with a target value and absolute tolerance bounds. The collection class loads them for a
' document line through AnalysenMerkmalKtoDataProvider, deep-copies them from another collection,
' and writes new line and stock ids into every item; it makes up its own keys from a counter. Each
' item stores its target and bounds in three typed slots (text, date, number) and exposes the slot
' that matches the Type of its loaded characteristic. Items convert to and from the
' ArtikelAnalysenMerkmaleKtoItemAbf entity. Loading a characteristic needs the client, which
' Initialize or CopyValues sets first.
Option Explicit On

Imports System.Collections.ObjectModel
Imports SGDE = Renlarex
Public Class abaAnalysenMerkmaleKto
    Inherits KeyedCollection(Of String, abaAnalysenMerkmalKto)

    ''' <summary>
    ''' Last number handed out as a key by GetKeyForItem. It only grows, because nothing in the
    ''' class resets it: after items keyed 1 to 3 are cleared, the next item still gets key 4.
    ''' </summary>
    Private lastIndex As Integer

    ''' <summary>
    ''' Lädt die Analysenmerkmale einer Belegposition.
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="pos"></param>
    ''' <returns>Bei Unmöglichkeit FALSE.</returns>
    Public Function InitForBelegPosition(man As SGDE.OfficeLine.Engine.Mandant, pos As SGDE.OfficeLine.Wawi.BelegEngine.BelegPosition) As Boolean

        Const CultProcName As String = "InitForBelegPosition"

        Dim AbfBereich As abaEnum.AnalysenMerkmaleAbfBereich = abaEnum.AnalysenMerkmaleAbfBereich.AnaMerkmAbfBereichStamm

        Dim SqlWhere As String = String.Empty

        Dim Result As Boolean = False
        Try
            ' Only article lines that have an article number, and whose parent document has an
            ' A0Konto, are loaded. In the other cases the method returns False and the collection
            ' keeps whatever it held before, since Clear is reached only on this path.
            If pos.Positionstyp <> Renlarex.OfficeLine.Wawi.Tools.Positionstyp.Artikel Then
            Else
                If SGDE.Core.Tools.Info.IsNullOrEmpty(pos.Artikelnummer) Then
                ElseIf SGDE.Core.Tools.Info.IsNullOrEmpty(pos.Parent.A0Konto) Then
                Else

                    ' Clearing before the reload means the collection afterwards holds exactly the
                    ' provider's rows. The key counter is not reset, so the new items get numbers
                    ' that follow the old ones.
                    Me.Clear()

                    If pos.Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.BelegerfassungsArt.Verkauf Then
                        AbfBereich =
                        abaEnum.AnalysenMerkmaleAbfBereich.AnaMerkmAbfBereichVerkauf
                    Else
                        AbfBereich =
                        abaEnum.AnalysenMerkmaleAbfBereich.AnaMerkmAbfBereichEinkauf
                    End If

                    Dim merkmLst As IList(Of abaAnalysenMerkmalKto)
                    ' The provider's rows are first turned into a list and then added one by one
                    ' in the order returned. Each Add runs GetKeyForItem, and two rows with the
                    ' same preset CollectionKey make Add throw an ArgumentException.
                    merkmLst = AnalysenMerkmalKtoDataProvider.GetBelegPositionMerkmale(man, pos).ToList()

                    For Each merkm In merkmLst
                        Me.Add(merkm)
                    Next

                    ' True means the line qualified and was loaded, even when the provider
                    ' returned no rows and the collection is now empty.
                    Result = True

                End If
            End If

            Return Result

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes the same document line id and stock id into every item, whatever each item's
    ''' AbfBereich. No item's Id is touched.
    ''' </summary>
    Public Sub SetBelPosId(belPosIdNeu As Integer, stIdNeu As Integer)

        Const CultProcName As String = "SetBelPosId"

        For Each It As abaAnalysenMerkmalKto In Me
            It.SetBelPosId(belPosIdNeu, stIdNeu)
        Next

    End Sub


    ''' <param name="sourceObj"></param>
    Public Sub CopyValues(man As SGDE.OfficeLine.Engine.Mandant, sourceObj As abaAnalysenMerkmaleKto)

        ' A source of Nothing does nothing. The copies are appended, so items already in this
        ' collection stay. Every copy gets a fresh key from this collection's counter, because the
        ' item's CopyValues does not carry the source's CollectionKey over.
        If sourceObj Is Nothing Then Exit Sub

        Const ProcName As String = "CopyValues"

        Dim kopieMerkmalItem As abaAnalysenMerkmalKto = Nothing

        Try
            For Each It In sourceObj

                kopieMerkmalItem = New abaAnalysenMerkmalKto
                ' Initialize gives the copy its client before CopyValues runs, because CopyValues
                ' only takes its man argument when no client is set. SetMerkmalId inside
                ' CopyValues loads the characteristic through that client, so the copy gets its
                ' own newly loaded instance instead of sharing the source's.
                kopieMerkmalItem.Initialize(man, It.AbfBereich)
                kopieMerkmalItem.CopyValues(man, It)

                Me.Add(kopieMerkmalItem)

            Next

        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Keys are assigned lazily. An item without a CollectionKey gets the next counter value as a
    ''' string and keeps it, so its key stays stable while it sits in the collection. Example: with
    ''' lastIndex at 2, an unkeyed item becomes "3". An item that arrives with a preset key keeps it
    ''' unchanged, and a preset key equal to a later counter value makes that later Add throw.
    ''' </summary>
    Protected Overrides Function GetKeyForItem _
    (item As abaAnalysenMerkmalKto) As String
        If String.IsNullOrEmpty(item.CollectionKey) Then
            Me.lastIndex += 1
            item.CollectionKey = Me.lastIndex.ToString
        End If

        Return item.CollectionKey
    End Function

End Class

''' <summary>
''' One characteristic assignment. AbfBereich decides which identity is meaningful: Id for master
''' data (Stamm), BelPosId and StId for the other areas. SetAbfBereich and SetId keep that split.
''' </summary>
Public Class abaAnalysenMerkmalKto
    Private Const _modulname As String = "abaAnalysenMerkmalKto"

    ''' <summary>
    ''' Client used by SetMerkmalId and SetMerkmalIdByBezeichnung. Clear leaves it alone, so
    ''' Initialize or CopyValues sets it once, and it must be present before a characteristic is
    ''' loaded.
    ''' </summary>
    Private _man As SGDE.OfficeLine.Engine.Mandant

    ''' <summary>
    ''' Key assigned by the owning collection. Clear and CopyValues leave it untouched, so an item
    ''' keeps its key across resets.
    ''' </summary>
    Private _collectionKey As String

    ''' <summary>
    ''' Row id of a master-data assignment. SetAbfBereich zeroes it when the item moves to another
    ''' area, and Clear zeroes it too.
    ''' </summary>
    Private _id As Integer

    Private _abfBereich As abaEnum.AnalysenMerkmaleAbfBereich
    Private _ktoGruppe As String
    Private _kto As String
    Private _artikelGruppe As String
    Private _artikelnummer As String
    Private _auspraegungId As Integer
    Private _belPosId As Integer
    Private _stId As Integer
    Private _analysenMerkmal As abaAnalysenMerkmal
    Private _analyseIntervall As Short
    Private _analyseIntervallCounter As Short
    Private _analyseIntervallModus As abaEnum.AnalyseIntervallModus
    Private _pflichtwertModus As abaEnum.PflichtwertModus
    ''' <summary>
    ''' Each of target, minimum and maximum has three parallel slots. Only the slot matching the
    ''' characteristic's Type is read through Sollwert, ToleranzAbsolutMin and ToleranzAbsolutMax,
    ''' but all slots are stored, copied and converted.
    ''' </summary>
    Private _sollwertNum As Decimal?
    Private _sollwertText As String
    Private _sollwertDate As Date?
    Private _toleranzAbsolutMinNum As Decimal?
    Private _toleranzAbsolutMinText As String
    Private _toleranzAbsolutMinDate As Date?
    Private _toleranzAbsolutMaxNum As Decimal?
    Private _toleranzAbsolutMaxText As String
    Private _toleranzAbsolutMaxDate As Date?
    Private _druckMerkmal As Boolean


    Public Property CollectionKey As String
        Get
            Return Me._collectionKey
        End Get
        Set(value As String)
            Me._collectionKey = value
        End Set
    End Property

    Public ReadOnly Property Id As Integer
        Get
            Return Me._id
        End Get
    End Property

    Public Property Konto As String
        Get
            Return Me._kto
        End Get
        Set(value As String)
            Me._kto = value
        End Set
    End Property

    Public Property KontoGruppe As String
        Get
            Return Me._ktoGruppe
        End Get
        Set(value As String)
            Me._ktoGruppe = value
        End Set
    End Property

    Public Property ArtikelGruppe As String
        Get
            Return Me._artikelGruppe
        End Get
        Set
            Me._artikelGruppe = value
        End Set
    End Property

    Public Property Artikelnummer As String
        Get
            Return Me._artikelnummer
        End Get
        Set
            Me._artikelnummer = value
        End Set
    End Property

    Public Property AuspraegungId As Integer
        Get
            Return Me._auspraegungId
        End Get
        Set
            Me._auspraegungId = value
        End Set
    End Property

    Public ReadOnly Property BelPosId As Integer
        Get
            Return Me._belPosId
        End Get
    End Property

    Public ReadOnly Property StId As Integer
        Get
            Return Me._stId
        End Get
    End Property

    Public ReadOnly Property AbfBereich As abaEnum.AnalysenMerkmaleAbfBereich
        Get
            Return Me._abfBereich
        End Get
    End Property


    Public ReadOnly Property AnalysenMerkmal As abaAnalysenMerkmal
        Get
            Return Me._analysenMerkmal
        End Get
    End Property

    Public Property AnalyseIntervall As Short
        Get
            Return Me._analyseIntervall
        End Get
        Set
            Me._analyseIntervall = value
        End Set
    End Property

    Public Property AnalyseIntervallCounter As Short
        Get
            Return Me._analyseIntervallCounter
        End Get
        Set
            Me._analyseIntervallCounter = value
        End Set
    End Property

    Public Property AnalyseIntervallModus As abaEnum.AnalyseIntervallModus
        Get
            Return Me._analyseIntervallModus
        End Get
        Set
            ' Setting the mode it already has is skipped. The other mode and value setters below
            ' use the same early exit.
            If Object.Equals(Me._analyseIntervallModus, value) Then Exit Property
            Me._analyseIntervallModus = value
        End Set
    End Property

    Public Property PflichtwertModus As abaEnum.PflichtwertModus
        Get
            Return Me._pflichtwertModus
        End Get
        Set
            If Object.Equals(Me._pflichtwertModus, value) Then Exit Property
            Me._pflichtwertModus = value
        End Set
    End Property

    Public Property DruckMerkmal As Boolean
        Get
            Return Me._druckMerkmal
        End Get
        Set
            Me._druckMerkmal = value
        End Set
    End Property

    Public Property SollwertNum As Decimal?
        Get
            Return Me._sollwertNum
        End Get
        Set
            If Object.Equals(Me._sollwertNum, value) Then Exit Property
            Me._sollwertNum = value
        End Set
    End Property

    Public Property SollwertText As String
        Get
            Return Me._sollwertText
        End Get
        Set
            Try
                ' Both sides are compared after going through ConversionHelper.ToString, so a
                ' value that converts to the same string leaves the field as it is. The tolerance
                ' text setters compare the same way.
                If String.Equals(SGDE.Core.Tools.ConversionHelper.ToString(Me._sollwertText), SGDE.Core.Tools.ConversionHelper.ToString(value)) Then Exit Property
                Me._sollwertText = value
            Catch ex As Exception
                Throw
            End Try
        End Set
    End Property

    Public Property SollwertDate As Date?
        Get
            Return Me._sollwertDate
        End Get
        Set
            If Object.Equals(Me._sollwertDate, value) Then Exit Property
            Me._sollwertDate = value
        End Set
    End Property

    Public Property ToleranzAbsolutMinNum As Decimal?
        Get
            Return Me._toleranzAbsolutMinNum
        End Get
        Set
            If Object.Equals(Me._toleranzAbsolutMinNum, value) Then Exit Property
            Me._toleranzAbsolutMinNum = value
        End Set
    End Property

    Public Property ToleranzAbsolutMinText As String
        Get
            Return Me._toleranzAbsolutMinText
        End Get
        Set
            If String.Equals(SGDE.Core.Tools.ConversionHelper.ToString(Me._toleranzAbsolutMinText), SGDE.Core.Tools.ConversionHelper.ToString(value)) Then Exit Property
            Me._toleranzAbsolutMinText = value
        End Set
    End Property

    Public Property ToleranzAbsolutMinDate As Date?
        Get
            Return Me._toleranzAbsolutMinDate
        End Get
        Set
            If Object.Equals(Me._toleranzAbsolutMinDate, value) Then Exit Property
            Me._toleranzAbsolutMinDate = value
        End Set
    End Property

    Public Property ToleranzAbsolutMaxNum As Decimal?
        Get
            Return Me._toleranzAbsolutMaxNum
        End Get
        Set
            If Object.Equals(Me._toleranzAbsolutMaxNum, value) Then Exit Property
            Me._toleranzAbsolutMaxNum = value
        End Set
    End Property

    Public Property ToleranzAbsolutMaxText As String
        Get
            Return Me._toleranzAbsolutMaxText
        End Get
        Set
            If String.Equals(SGDE.Core.Tools.ConversionHelper.ToString(Me._toleranzAbsolutMaxText), SGDE.Core.Tools.ConversionHelper.ToString(value)) Then Exit Property
            Me._toleranzAbsolutMaxText = value
        End Set
    End Property

    Public Property ToleranzAbsolutMaxDate As Date?
        Get
            Return Me._toleranzAbsolutMaxDate
        End Get
        Set
            If Object.Equals(Me._toleranzAbsolutMaxDate, value) Then Exit Property
            Me._toleranzAbsolutMaxDate = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the slot that fits the loaded characteristic: Char reads the text slot, Date reads
    ''' the date slot, and every other Type reads the numeric slot. With no characteristic loaded
    ''' the result is Nothing. Example: a Date characteristic with SollwertNum 5 and an empty
    ''' SollwertDate yields Nothing, not 5.
    ''' </summary>
    Public ReadOnly Property Sollwert As Object
        Get
            If Me._analysenMerkmal Is Nothing Then Return Nothing
            Select Case Me._analysenMerkmal.Type
                Case obvetorEnum.olUserType.Char
                    Return Me._sollwertText
                Case obvetorEnum.olUserType.Date
                    Return Me._sollwertDate
                Case Else
                    Return Me._sollwertNum
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Picks the lower-bound slot by the same Type rule as Sollwert.
    ''' </summary>
    Public ReadOnly Property ToleranzAbsolutMin As Object
        Get
            If Me._analysenMerkmal Is Nothing Then Return Nothing
            Select Case Me._analysenMerkmal.Type
                Case obvetorEnum.olUserType.Char
                    Return Me._toleranzAbsolutMinText
                Case obvetorEnum.olUserType.Date
                    Return Me._toleranzAbsolutMinDate
                Case Else
                    Return Me._toleranzAbsolutMinNum
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Picks the upper-bound slot by the same Type rule as Sollwert.
    ''' </summary>
    Public ReadOnly Property ToleranzAbsolutMax As Object
        Get
            If Me._analysenMerkmal Is Nothing Then Return Nothing
            Select Case Me._analysenMerkmal.Type
                Case obvetorEnum.olUserType.Char
                    Return Me._toleranzAbsolutMaxText
                Case obvetorEnum.olUserType.Date
                    Return Me._toleranzAbsolutMaxDate
                Case Else
                    Return Me._toleranzAbsolutMaxNum
            End Select
        End Get
    End Property

    Public Sub Initialize(man As SGDE.OfficeLine.Engine.Mandant, abfBereich As abaEnum.AnalysenMerkmaleAbfBereich)
        ' Clear runs first because it resets AbfBereich to Stamm. Assigning the area afterwards is
        ' what makes the passed value stick.
        Me.Clear()
        Me._man = man
        Me._abfBereich = abfBereich
    End Sub

    Public Sub SetAbfBereich(abfBereichNeu As abaEnum.AnalysenMerkmaleAbfBereich)
        ' Switching area drops the identity that no longer applies: moving to Stamm zeroes
        ' BelPosId and StId, and moving to any other area zeroes Id. Setting the current area
        ' again changes nothing.
        If Object.Equals(abfBereichNeu, Me._abfBereich) Then Exit Sub
        Me._abfBereich = abfBereichNeu
        If Me._abfBereich = abaEnum.AnalysenMerkmaleAbfBereich.AnaMerkmAbfBereichStamm Then

            Me._belPosId = 0
            Me._stId = 0
        Else

            Me._id = 0
        End If

    End Sub

    Public Sub SetId(newId As Integer)
        ' Ids can only be set for master-data assignments; any other area raises
        ' OfficeLineException 25020. Callers must therefore set the area, through Initialize or
        ' SetAbfBereich, before calling SetId.
        If Me._abfBereich <> abaEnum.AnalysenMerkmaleAbfBereich.AnaMerkmAbfBereichStamm Then
            Throw New SGDE.OfficeLine.Shared.OfficeLineException _
            (25020, "ID kann nur für neue Stammdaten zugewiesen werden.")
        End If

        Me._id = newId
    End Sub

    Public Sub SetBelPosId(belPosIdNeu As Integer, stIdNeu As Integer)
        Me._belPosId = belPosIdNeu
        Me._stId = stIdNeu
    End Sub

    Public Sub SetMerkmalId(merkmalId As Integer)
        ' Nothing is reloaded when the characteristic with this id is already loaded.
        If Me._analysenMerkmal IsNot Nothing Then
            If Object.Equals(Me._analysenMerkmal.MerkmalID, merkmalId) Then Exit Sub
        End If

        Dim AM As abaAnalysenMerkmal = Nothing
        Dim AppState As New SGDE.OfficeLine.Shared.ApplicationStateInfo
        Try

            AM = New abaAnalysenMerkmal
            AM.Initialize(Me._man)
            ' Load reports failures through AppState, and its summary becomes the exception text.
            ' The field is assigned only after a successful Load, so a failed call keeps the
            ' previous characteristic.
            If Not AM.Load(merkmalId, AppState) Then
                Throw New SGDE.OfficeLine.Shared.OfficeLineException _
                (25020, AppState.GetDescriptionSummary)
            End If

            Me._analysenMerkmal = AM
            AM = Nothing
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Sub SetMerkmalIdByBezeichnung(value As String)
        Dim MerkmalId As Integer = 0
        ' The lookup is limited to this client's Mandant and matches Bezeichnung exactly. The text
        ' goes through ToSqlString before it is placed into the condition.
        Dim AnaMerk As String = String.Format("Mandant = {0} AND Bezeichnung = {1}", Me._man.Id, SGDE.Core.Tools.SqlStrings.ToSqlString(value))
        ' The looked-up MerkmalID is converted with ConversionHelper.ToInt32 and passed to
        ' SetMerkmalId, which throws if that id cannot be loaded.
        MerkmalId = SGDE.Core.Tools.ConversionHelper.ToInt32 _
        (Me._man.MainDevice.Lookup.GetValue("MerkmalID", "abaAnalysenMerkmale", AnaMerk))
        Me.SetMerkmalId(MerkmalId)
    End Sub


    Public Sub Clear()
        ' Resets every value except the client and the collection key. Text slots become empty
        ' strings, nullable values become Nothing, and the modes become Anzahl and
        ' KeinPflichtwert.
        Me._id = 0
        Me._abfBereich = abaEnum.AnalysenMerkmaleAbfBereich.AnaMerkmAbfBereichStamm
        Me._belPosId = 0
        Me._stId = 0
        Me._analysenMerkmal = Nothing
        Me._analyseIntervall = 0
        Me._analyseIntervallCounter = 0
        Me._analyseIntervallModus = abaEnum.AnalyseIntervallModus.Anzahl
        Me._pflichtwertModus = abaEnum.PflichtwertModus.KeinPflichtwert

        Me._druckMerkmal = False
        Me._ktoGruppe = ""
        Me._kto = ""
        Me._artikelGruppe = ""
        Me._artikelnummer = ""
        Me._auspraegungId = 0
        Me._sollwertNum = Nothing

        Me._sollwertText = String.Empty
        Me._sollwertDate = Nothing

        Me._toleranzAbsolutMinNum = Nothing

        Me._toleranzAbsolutMinText = String.Empty
        Me._toleranzAbsolutMinDate = Nothing

        Me._toleranzAbsolutMaxNum = Nothing

        Me._toleranzAbsolutMaxText = String.Empty
        Me._toleranzAbsolutMaxDate = Nothing

    End Sub

    Public Sub CopyValues(man As SGDE.OfficeLine.Engine.Mandant, sourceKto As abaAnalysenMerkmalKto)
        Try
            If sourceKto Is Nothing Then Exit Sub
            ' The passed client is used only when none is set yet, so an item prepared by
            ' Initialize keeps its own client.
            If Me._man Is Nothing Then Me._man = man
            ' Clear empties Id and the characteristic first. Id is not copied afterwards, so the
            ' copy starts without a master-data row id.
            Me.Clear()

            With sourceKto

                If .AnalysenMerkmal IsNot Nothing Then
                    ' The characteristic is reloaded by id through this item's client instead of
                    ' being shared with the source.
                    Me.SetMerkmalId(.AnalysenMerkmal.MerkmalID)
                End If
                ' AbfBereich, BelPosId and StId are written straight to the fields, bypassing
                ' SetAbfBereich, so the source's combination is taken over as it is.
                Me._abfBereich = .AbfBereich
                Me._belPosId = .BelPosId
                Me._stId = .StId

                Me._ktoGruppe = ._ktoGruppe
                Me._kto = .Konto
                Me._artikelGruppe = .ArtikelGruppe
                Me._artikelnummer = .Artikelnummer
                Me._auspraegungId = .AuspraegungId

                Me._analyseIntervall = .AnalyseIntervall
                Me._analyseIntervallCounter = .AnalyseIntervallCounter
                Me._analyseIntervallModus = .AnalyseIntervallModus
                Me._pflichtwertModus = .PflichtwertModus

                Me._druckMerkmal = .DruckMerkmal

                Me._sollwertDate = .SollwertDate
                Me._sollwertNum = .SollwertNum
                Me._sollwertText = .SollwertText

                Me._toleranzAbsolutMinDate = .ToleranzAbsolutMinDate
                Me._toleranzAbsolutMinNum = .ToleranzAbsolutMinNum
                Me._toleranzAbsolutMinText = .ToleranzAbsolutMinText

                Me._toleranzAbsolutMaxDate = .ToleranzAbsolutMaxDate
                Me._toleranzAbsolutMaxNum = .ToleranzAbsolutMaxNum
                Me._toleranzAbsolutMaxText = .ToleranzAbsolutMaxText

            End With

        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Function ToSage100ArtikelAnalysenMerkmaleKtoItemAbf(man As SGDE.OfficeLine.Engine.Mandant) As Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleKtoItemAbf

        ' A new entity is filled from the public properties. Its area is set before the ids, and
        ' its characteristic is initialised only when one is loaded here.
        Dim s100Abf As New Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleKtoItemAbf

        s100Abf.Clear()
        With s100Abf
            .Mandant = man.Id
            .SetAbfBereich(Me.AbfBereich)
            If Me.AnalysenMerkmal IsNot Nothing Then .InitAnalysenMerkmal(man, Me.AnalysenMerkmal.MerkmalID)
            .ID = Me.Id
            .BelPosId = Me.BelPosId
            .StId = Me.StId

            .AnalyseIntervall = Me.AnalyseIntervall
            .AnalyseIntervallCounter = Me.AnalyseIntervallCounter
            ' The modes are cast between the two enum types by their underlying value, so both
            ' enums must keep the same numbering.
            .AnalyseIntervallModus = CType(Me.AnalyseIntervallModus, belnetor.RENROZO.Chargen.ChargenAnalysenEnum.AnalyseIntervallModus)
            .PflichtwertModus = CType(Me.PflichtwertModus, belnetor.RENROZO.Chargen.ChargenAnalysenEnum.PflichtwertModus)

            .IstDruckMerkmal = Me.DruckMerkmal

            .KtoGruppe = Me.KontoGruppe
            .Kto = Me.Konto
            .Artikelgruppe = Me.ArtikelGruppe
            .Artikelnummer = Me.Artikelnummer
            .AuspraegungID = Me.AuspraegungId

            .SollwertNum = Me.SollwertNum
            .SollwertText = Me.SollwertText
            .SollwertDate = Me.SollwertDate

            .ToleranzAbsolutMinNum = Me.ToleranzAbsolutMinNum
            .ToleranzAbsolutMinText = Me.ToleranzAbsolutMinText
            .ToleranzAbsolutMinDate = Me.ToleranzAbsolutMinDate

            .ToleranzAbsolutMaxNum = Me.ToleranzAbsolutMaxNum
            .ToleranzAbsolutMaxText = Me.ToleranzAbsolutMaxText
            .ToleranzAbsolutMaxDate = Me.ToleranzAbsolutMaxDate

        End With

        Return s100Abf

    End Function

    Public Sub ReadFromSage100ArtikelAnalysenMerkmaleKtoItemAbf(man As SGDE.OfficeLine.Engine.Mandant, merkmalAbf As Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleKtoItemAbf)

        ' Overwrites this item from the entity through the shared overload.
        ReadFromSage100ArtikelAnalysenMerkmaleKtoItemAbf(man, Me, merkmalAbf)

    End Sub

    Public Shared Sub ReadFromSage100ArtikelAnalysenMerkmaleKtoItemAbf(man As SGDE.OfficeLine.Engine.Mandant, merkmalKto As abaAnalysenMerkmalKto, merkmalAbf As Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleKtoItemAbf)

        ' Clear and then Initialize bring the item to a blank state in the entity's area, with the
        ' given client. The client has to be in place before SetMerkmalId loads the
        ' characteristic.
        merkmalKto.Clear()
        With merkmalKto
            .Initialize(man, merkmalAbf.AbfBereich)

            If merkmalAbf.AnalysenMerkmal IsNot Nothing Then .SetMerkmalId(merkmalAbf.AnalysenMerkmal.MerkmalID)

            ' Stamm entities pass their ID through SetId, which only succeeds because Initialize
            ' has already set the Stamm area. Other areas take BelPosId and StId instead, leaving
            ' Id at zero.
            If merkmalAbf.AbfBereich = belnetor.RENROZO.Chargen.ChargenAnalysenEnum.AnalysenMerkmaleAbfBereich.AnaMerkmAbfBereichStamm Then
                .SetId(merkmalAbf.ID)
            Else
                .SetBelPosId(merkmalAbf.BelPosId, merkmalAbf.StId)
            End If

            ' Empty intervals become 0 through GetValueOrDefault. The two modes are read with
            ' Value instead, so the entity has to carry both modes or the read fails.
            .AnalyseIntervall = merkmalAbf.AnalyseIntervall.GetValueOrDefault
            .AnalyseIntervallCounter = merkmalAbf.AnalyseIntervallCounter.GetValueOrDefault
            .AnalyseIntervallModus = merkmalAbf.AnalyseIntervallModus.Value
            .PflichtwertModus = merkmalAbf.PflichtwertModus.Value

            .DruckMerkmal = merkmalAbf.IstDruckMerkmal

            .KontoGruppe = merkmalAbf.KtoGruppe
            .Konto = merkmalAbf.Kto
            .ArtikelGruppe = merkmalAbf.Artikelgruppe
            .Artikelnummer = merkmalAbf.Artikelnummer
            .AuspraegungId = merkmalAbf.AuspraegungID

            ' Values go through the property setters, so each one is compared against the blank
            ' state Initialize left behind before it is stored.
            .SollwertNum = merkmalAbf.SollwertNum
            .SollwertText = merkmalAbf.SollwertText
            .SollwertDate = merkmalAbf.SollwertDate

            .ToleranzAbsolutMinNum = merkmalAbf.ToleranzAbsolutMinNum
            .ToleranzAbsolutMinText = merkmalAbf.ToleranzAbsolutMinText
            .ToleranzAbsolutMinDate = merkmalAbf.ToleranzAbsolutMinDate

            .ToleranzAbsolutMaxNum = merkmalAbf.ToleranzAbsolutMaxNum
            .ToleranzAbsolutMaxText = merkmalAbf.ToleranzAbsolutMaxText
            .ToleranzAbsolutMaxDate = merkmalAbf.ToleranzAbsolutMaxDate

        End With

    End Sub

    ''' <summary>
    ''' A new item starts in the Stamm area with empty account and article texts. The target and
    ''' tolerance text slots stay Nothing until Clear sets them to empty strings.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Me._abfBereich = abaEnum.AnalysenMerkmaleAbfBereich.AnaMerkmAbfBereichStamm
        Me._ktoGruppe = String.Empty
        Me._kto = String.Empty
        Me._artikelGruppe = String.Empty
        Me._artikelnummer = String.Empty
        Me._druckMerkmal = False
    End Sub

End Class
