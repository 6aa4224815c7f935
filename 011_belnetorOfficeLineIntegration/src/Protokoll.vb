' Collects log entries and writes them to the tELBELORProtokoll table. ProtokollItem holds one row
' as public fields, and Protokoll is a list of such items that AddErrors fills from an
' ApplicationStateInfo with one entry per error and per warning. ProtokollDataProvider.Save walks
' that list and passes each item to the per-item Save. That Save builds an INSERT, or an UPDATE by
' ID when the item's Saved flag is set, and binds every field as a named parameter. The file also
' holds an event argument carrying step counters with a status text, and the
' OnlineKommissionierungModus enum.
Imports System.Collections.Generic
Imports System.Text

Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared

''' <summary>
''' Carries a position among processes, a tick among ticks and a status text; all of these are fixed
''' by the constructor, and only Abort can be changed afterwards.
''' </summary>
Public Class ProgressEventArgs
    Inherits System.EventArgs

    Private _tick As Integer
    Private _ticks As Integer
    Private _abort As Boolean = False

    Private _currentStatus As String
    Private _process As Integer
    Private _processes As Integer

    Public Sub New(ByVal process As Integer, ByVal processes As Integer, ByVal tick As Integer, ByVal ticks As Integer, ByVal currentStatus As String)
        _tick = tick
        _ticks = ticks
        _currentStatus = currentStatus
        _process = process
        _processes = processes
    End Sub

    ''' <summary>
    ''' Short form for a single process: Process and Processes are both set to 1, so New(3, 10,
    ''' text) reads as tick 3 of 10 in process 1 of 1.
    ''' </summary>
    Public Sub New(ByVal tick As Integer, ByVal ticks As Integer, ByVal currentStatus As String)
        _tick = tick
        _ticks = ticks
        _currentStatus = currentStatus
        _process = 1
        _processes = 1
    End Sub

    Public ReadOnly Property Tick() As Integer
        Get
            Return _tick
        End Get
    End Property

    Public ReadOnly Property Ticks() As Integer
        Get
            Return _ticks
        End Get
    End Property

    Public ReadOnly Property Process() As Integer
        Get
            Return _process
        End Get
    End Property

    Public ReadOnly Property Processes() As Integer
        Get
            Return _processes
        End Get
    End Property

    Public ReadOnly Property CurrentStatus() As String
        Get
            Return _currentStatus
        End Get
    End Property

    ''' <summary>
    ''' Starts as False and is the only value with a setter, so it is the one thing a receiver of
    ''' these arguments can hand back to whoever raised the event.
    ''' </summary>
    Public Property Abort() As Boolean
        Get
            Return _abort
        End Get
        Set(ByVal value As Boolean)
            _abort = value
        End Set
    End Property

End Class


''' <summary>
''' Datenhaltung für Protokolle
''' </summary>
''' <remarks></remarks>
Public Class ProtokollDataProvider

#Region "Eigenschaften"

    Public Const PROTOKOLL_MIT_CONNID As Boolean = False


#End Region

#Region "Methods"

    ''' <summary>
    ''' Speichert die Protokolleinträge der Sammlung.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub Save(ByVal man As Mandant, ByVal protokoll As Protokoll)

        ' Each item is written by its own command; if one throws, the loop stops and no later item
        ' is sent.
        For Each item As ProtokollItem In protokoll

            ProtokollDataProvider.Save(man, item)

        Next

    End Sub

    ''' <summary>
    ''' Speichert den angegegebenen Eintrag.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub Save(ByVal man As Mandant, ByVal item As ProtokollItem)

        ' The statement text is made only of fixed pieces, and every value is sent through the
        ' parameters bound below, so no field content becomes part of the SQL text.
        Dim sb As New StringBuilder

        Try

            ' Insert/Update ausformulieren
            If Not item.Saved Then
                ' A new item becomes an INSERT of 28 columns, without ID; the column list and the
                ' VALUES list must keep the same order and length.
                sb.Append("INSERT INTO tELBELORProtokoll (")
                sb.Append("ConnID")
                sb.Append(", ProtokollTyp")
                sb.Append(", BelegID")
                sb.Append(", Belegnummer")
                sb.Append(", Belegdatum")
                sb.Append(", BelegJahr")
                sb.Append(", Belegart")
                sb.Append(", Kto")
                sb.Append(", Matchcode")
                sb.Append(", Wkz")
                sb.Append(", FehlerID")
                sb.Append(", FehlerText")
                sb.Append(", StatusKz")
                sb.Append(", Anzahl1")
                sb.Append(", Anzahl2")
                sb.Append(", Betrag")
                sb.Append(", Betrag2")
                sb.Append(", Betrag3")
                sb.Append(", Betrag4")
                sb.Append(", Betrag5")
                sb.Append(", Betrag6")
                sb.Append(", Text1")
                sb.Append(", Text2")
                sb.Append(", Text3")
                sb.Append(", Text4")
                sb.Append(", Text5")
                sb.Append(", Text6")
                sb.Append(", Text7")
                sb.Append(") VALUES (")
                sb.Append("@ConnID")
                sb.Append(", @ProtokollTyp")
                sb.Append(", @BelegID")
                sb.Append(", @Belegnummer")
                sb.Append(", @Belegdatum")
                sb.Append(", @BelegJahr")
                sb.Append(", @Belegart")
                sb.Append(", @Kto")
                sb.Append(", @Matchcode")
                sb.Append(", @Wkz")
                sb.Append(", @FehlerID")
                sb.Append(", @FehlerText")
                sb.Append(", @StatusKz")
                sb.Append(", @Anzahl1")
                sb.Append(", @Anzahl2")
                sb.Append(", @Betrag")
                sb.Append(", @Betrag2")
                sb.Append(", @Betrag3")
                sb.Append(", @Betrag4")
                sb.Append(", @Betrag5")
                sb.Append(", @Betrag6")
                sb.Append(", @Text1")
                sb.Append(", @Text2")
                sb.Append(", @Text3")
                sb.Append(", @Text4")
                sb.Append(", @Text5")
                sb.Append(", @Text6")
                sb.Append(", @Text7")
                sb.Append(")")
            Else
                ' A saved item overwrites all 28 columns of the row whose ID equals item.Id.
                sb.Append("UPDATE tELBELORProtokoll SET ConnID = @ConnID")
                sb.Append(", ProtokollTyp = @ProtokollTyp")
                sb.Append(", BelegID = @BelegID")
                sb.Append(", Belegnummer = @Belegnummer")
                sb.Append(", Belegdatum = @Belegdatum")
                sb.Append(", BelegJahr = @BelegJahr")
                sb.Append(", Belegart = @Belegart")
                sb.Append(", Kto = @Kto")
                sb.Append(", Matchcode = @Matchcode")
                sb.Append(", Wkz = @Wkz")
                sb.Append(", FehlerID = @FehlerID")
                sb.Append(", FehlerText = @FehlerText")
                sb.Append(", StatusKz = @StatusKz")
                sb.Append(", Anzahl1 = @Anzahl1")
                sb.Append(", Anzahl2 = @Anzahl2")
                sb.Append(", Betrag = @Betrag")
                sb.Append(", Betrag2 = @Betrag2")
                sb.Append(", Betrag3 = @Betrag3")
                sb.Append(", Betrag4 = @Betrag4")
                sb.Append(", Betrag5 = @Betrag5")
                sb.Append(", Betrag6 = @Betrag6")
                sb.Append(", Text1 = @Text1")
                sb.Append(", Text2 = @Text2")
                sb.Append(", Text3 = @Text3")
                sb.Append(", Text4 = @Text4")
                sb.Append(", Text5 = @Text5")
                sb.Append(", Text6 = @Text6")
                sb.Append(", Text7 = @Text7")
                sb.Append(" WHERE ID = @ID")
            End If

            ' The main device is cast to GenericDevice to reach its connection; a device of
            ' another type makes CType throw an InvalidCastException.
            With CType(man.MainDevice, Renlarex.OfficeLine.Data.GenericDevice).GenericConnection.CreateSqlStringCommand(sb.ToString)
                ' ID is bound only for the UPDATE, since only that text contains the WHERE clause
                ' using @ID.
                If item.Saved Then .AppendInParameter("ID", GetType(Integer), item.Id)
                .AppendInParameter("Mandant", GetType(Int16), CType(man, MandantBase).Id)
                .AppendInParameter("ConnID", GetType(Int32), item.connId)
                .AppendInParameter("ProtokollTyp", GetType(Int16), item.ProtokollTyp)
                .AppendInParameter("BelegID", GetType(Int32), item.BelegId)
                .AppendInParameter("Belegnummer", GetType(String), item.Belegnummer)
                .AppendInParameter("Belegdatum", GetType(Date), item.Belegdatum)
                .AppendInParameter("BelegJahr", GetType(Int16), item.Belegjahr)
                .AppendInParameter("Belegart", GetType(String), item.Belegart)
                .AppendInParameter("Kto", GetType(String), item.Kto)
                .AppendInParameter("Matchcode", GetType(String), item.Matchcode)
                .AppendInParameter("Wkz", GetType(String), item.Wkz)
                .AppendInParameter("FehlerID", GetType(Int32), item.FehlerID)
                .AppendInParameter("FehlerText", GetType(String), item.FehlerText)
                ' StatusKz is a Boolean stored as Int16, and CShort maps False to 0 and True to
                ' -1, not 1.
                .AppendInParameter("StatusKz", GetType(Int16), CShort(item.StatusKz))
                .AppendInParameter("Anzahl1", GetType(Int32), item.Anzahl1)
                .AppendInParameter("Anzahl2", GetType(Int32), item.Anzahl2)
                .AppendInParameter("Betrag", GetType(Decimal), item.Betrag)
                .AppendInParameter("Betrag2", GetType(Decimal), item.Betrag2)
                .AppendInParameter("Betrag3", GetType(Decimal), item.Betrag3)
                .AppendInParameter("Betrag4", GetType(Decimal), item.Betrag4)
                .AppendInParameter("Betrag5", GetType(Decimal), item.Betrag5)
                .AppendInParameter("Betrag6", GetType(Decimal), item.Betrag6)
                .AppendInParameter("Text1", GetType(String), item.Text1)
                .AppendInParameter("Text2", GetType(String), item.Text2)
                .AppendInParameter("Text3", GetType(String), item.Text3)
                .AppendInParameter("Text4", GetType(String), item.Text4)
                .AppendInParameter("Text5", GetType(String), item.Text5)
                .AppendInParameter("Text6", GetType(String), item.Text6)
                .AppendInParameter("Text7", GetType(String), item.Text7)
                ' Nothing is read back from the database, so item.Id and Saved stay as they were
                ' before the call.
                .ExecuteNonQuery()
            End With

        Catch
            Throw
        End Try

    End Sub

#End Region

End Class

''' <summary>
''' Stellt einen Protokolleintrag dar.
''' </summary>
''' <remarks></remarks>
Public Class ProtokollItem

#Region "Konstanten"

    Private Const MODULNAME As String = "abaclsProtokollItem"

#End Region

#Region "Eigenschaften"

    ''' <summary>
    ''' Assigned only in the constructor and exposed read-only, so an item's type cannot change
    ''' after creation.
    ''' </summary>
    Private _protokollTyp As Int16

    ''' <summary>
    ''' Row key matched by the UPDATE's WHERE clause, so it only matters for an item whose Saved is
    ''' True.
    ''' </summary>
    Public Id As Int32
    Public connId As Int32
    Public BelegId As Int32
    Public Belegnummer As String
    Public Belegdatum As Date
    Public Belegjahr As Int16
    Public Belegart As String
    Public Kto As String
    Public Matchcode As String
    Public Wkz As String
    Public FehlerID As Integer
    Public FehlerText As String
    ''' <summary>
    ''' Boolean in memory but Int16 in the table; Save does the conversion.
    ''' </summary>
    Public StatusKz As Boolean
    Public Anzahl1 As Integer
    Public Anzahl2 As Integer
    Public Betrag As Decimal
    Public Betrag2 As Decimal
    Public Betrag3 As Decimal
    Public Betrag4 As Decimal
    Public Betrag5 As Decimal
    Public Betrag6 As Decimal
    Public Text1 As String
    Public Text2 As String
    Public Text3 As String
    Public Text4 As String
    Public Text5 As String
    Public Text6 As String
    Public Text7 As String
    ''' <summary>
    ''' Read through Saved, which Save uses to choose between INSERT and UPDATE.
    ''' </summary>
    Private _saved As Boolean

#End Region

#Region "Properties"

    Public ReadOnly Property ProtokollTyp() As Int16
        Get
            Return _protokollTyp
        End Get
    End Property

    Public ReadOnly Property Saved() As Boolean
        Get
            Return _saved
        End Get
    End Property

#End Region

#Region "Constructor"


    ''' <summary>
    ''' Only the type number is kept; every other field starts at its default (Nothing, 0 or False),
    ''' so Saved is False and Save inserts the item.
    ''' </summary>
    Public Sub New(ByVal protokollTyp As Int16, ByVal protokollTypName As String)

        _protokollTyp = protokollTyp

    End Sub

#End Region


End Class

''' <summary>
''' Kapselt ein Protokoll.
''' </summary>
''' <remarks></remarks>
Public Class Protokoll
    Inherits List(Of ProtokollItem)

#Region "Methods"

    ''' <summary>
    ''' Turns an ApplicationStateInfo into log entries, one per error and then one per warning, each
    ''' tagged with the given type.
    ''' </summary>
    Public Sub AddErrors( _
        ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo, _
        ByVal protokollType As Int32, _
        ByVal protokollTypName As String)

        ' A Nothing argument adds no entries and raises no error.
        If errors Is Nothing Then Return

        For Each appInfo As ApplicationStateInfoItem In errors.Errors

            ' CShort narrows the Int32 type, so a value outside -32768..32767 throws
            ' OverflowException on the first entry, before this call adds any item.
            Dim item As New belnetor.OfficeLine.Integration.ProtokollItem(CShort(protokollType), protokollTypName)

            With item
                ' Text1 repeats the type number as text, so type 3 gives "3".
                .Text1 = CStr(protokollType)
                .FehlerID = appInfo.Number
                .FehlerText = appInfo.Description
                .Text6 = appInfo.Source
                ' Text7 tells errors from warnings: CStr(False) gives "False" here, and the
                ' warning loop below writes "True".
                .Text7 = CStr(False)
                ' Belegdatum holds the moment of logging, not the date of a document.
                .Belegdatum = DateTime.Now
            End With

            Me.Add(item)

        Next

        For Each appInfo As ApplicationStateInfoItem In errors.Warnings

            Dim item As New belnetor.OfficeLine.Integration.ProtokollItem(CShort(protokollType), protokollTypName)

            With item
                .Text1 = CStr(protokollType)
                .FehlerID = appInfo.Number
                .FehlerText = appInfo.Description
                .Text6 = appInfo.Source
                .Text7 = CStr(True)
                .Belegdatum = DateTime.Now
            End With

            Me.Add(item)

        Next


    End Sub

#End Region

End Class

''' <summary>
''' Each name maps to one of the three values 0, 1 or 2, so comparisons work by value; because
''' several names share a value, ToString may return any one of them.
''' </summary>
Public Enum OnlineKommissionierungModus
    None = 0
    ReineKommissionierung = 1
    KommissionierungInklVolleVE = 2
    ' name of 015
    Keine = None
    ' names of 016 (MDE pallets): not configured/off, picking on, and packing (picking including full VE)
    Undefiniert = None
    Nein = None
    NichtOnline = None
    Keiner = None
    OK_inaktiv = None
    KeineOnlineKommissionierung = None
    Ja = ReineKommissionierung
    Online = ReineKommissionierung
    OK_Aktiv = ReineKommissionierung
    Einpacken = KommissionierungInklVolleVE
End Enum
