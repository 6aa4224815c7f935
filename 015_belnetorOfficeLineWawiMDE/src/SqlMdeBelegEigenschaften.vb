' Builds the SQL that reads and upserts the name/value properties of an MDE document, and defines
' the property item and its keyed collection. SqlMdeBelegEigenschaften picks one of three tables
' from the save mode, reuses the document filter from SqlMdeBeleg and narrows it by property name.
' SaveCommand then puts an INSERT and an UPDATE into one IF NOT EXISTS batch, and fillCommand adds
' its parameters. MdeObjektEigenschaften stores MdeObjektEigenschaft items by name and must
' receive a Mandant through Initialize before anything is added.
Imports System.Collections.ObjectModel
Imports Renlarex.OfficeLine.Engine


Public Class SqlMdeBelegEigenschaften

#Region " Methods "

    ''' <summary>
    ''' STANDARD maps to abaMdeBelegeEigenschaften and ARCHIVE to abaMdeArchivBelegeEigenschaften.
    ''' Every other value falls through to the history table, so a new enum member would land there
    ''' too.
    ''' </summary>
    Friend Shared Function getTableName(ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As String
        If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD Then
            Return "abaMdeBelegeEigenschaften"
        ElseIf saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            Return "abaMdeArchivBelegeEigenschaften"
        Else
            Return "abaMdeHistorieBelegeEigenschaften"
        End If
    End Function

    ''' <summary>
    ''' Returns the document-level filter from SqlMdeBeleg unchanged, so a select through it returns
    ''' every property of the document.
    ''' </summary>
    Public Shared Overloads Function getClauseAll(ByVal man As Mandant, ByVal mdeBeleg As MdeBeleg, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As Text.StringBuilder
        Return SqlMdeBeleg.GetClause(man, mdeBeleg, saveMode)
    End Function

    ''' <summary>
    ''' Appends the property name as an SQL literal to the builder from getClauseAll. The resulting
    ''' text is embedded in both the existence check and the UPDATE of SaveCommand, so it decides
    ''' which row the upsert touches.
    ''' </summary>
    Public Shared Overloads Function getClause(ByVal man As Mandant, ByVal mdeBeleg As MdeBeleg, eigenschaft As MdeObjektEigenschaft, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As Text.StringBuilder

        Dim clause As Text.StringBuilder = getClauseAll(man, mdeBeleg, saveMode)

        'Parameter zum ausfitrern der Position
        clause.AppendFormat(" AND (Eigenschaft={0})", Renlarex.Core.Tools.SqlStrings.ToSqlString(eigenschaft.Eigenschaft))

        Return clause
    End Function

    ''' <summary>
    ''' Reads all properties of the document with READUNCOMMITTED, so rows from transactions that
    ''' have not yet committed can be returned.
    ''' </summary>
    Public Shared Function EigenschaftenSelect(ByVal man As Mandant, ByVal mdeBeleg As MdeBeleg, ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal aenderungsNummer As Integer) As String
        Dim command As New Text.StringBuilder
        Dim clause As New Text.StringBuilder

        clause = getClauseAll(man, mdeBeleg, saveMode)
        command.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED) WHERE {1}", getTableName(saveMode), clause.ToString)

        Return command.ToString
    End Function

    ''' <summary>
    ''' Inserts the row when the filter finds none and updates it otherwise, so callers need not
    ''' know whether the property was saved before. The filter values are literals inside the SQL,
    ''' while the written values come from the parameters that fillCommand adds after the command is
    ''' created.
    ''' </summary>
    Public Shared Function SaveCommand(ByVal man As Mandant, ByVal mdeBeleg As MdeBeleg, eigenschaft As MdeObjektEigenschaft, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As Renlarex.OfficeLine.Data.IGenericCommand
        Dim sqlCommand As Text.StringBuilder = New Text.StringBuilder
        Dim clause As New Text.StringBuilder

        clause = getClause(man, mdeBeleg, eigenschaft, saveMode)

        ' entweder updaten oder einfügen
        sqlCommand.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})",
                                getTableName(saveMode),
                                clause.ToString)
        sqlCommand.Append(" BEGIN ")
        'Wenn noch nicht vorhanden, Insert
        sqlCommand.AppendFormat(" INSERT INTO {0} ( ", getTableName(saveMode))
        ' The insert template is formatted twice. An empty prefix gives ' Mandant, MachineID, ...'
        ' and '@' gives ' @Mandant, @MachineID, ...', so columns and values always line up.
        sqlCommand.Append(String.Format(insertTemplate(mdeBeleg, eigenschaft, saveMode), ""))
        sqlCommand.Append(") VALUES (")
        sqlCommand.Append(String.Format(insertTemplate(mdeBeleg, eigenschaft, saveMode), "@"))
        sqlCommand.Append(")")
        sqlCommand.Append(" END ")

        'Wenn vorhanden, Update
        sqlCommand.Append(" ELSE ")
        sqlCommand.Append(" BEGIN ")
        ' The UPDATE also reassigns the key columns from parameters and never sets RowGuid, so an
        ' existing row keeps its stored guid.
        sqlCommand.AppendFormat(" UPDATE {0} SET  ", getTableName(saveMode), clause.ToString)
        sqlCommand.Append(updateTemplate(mdeBeleg, eigenschaft, saveMode))
        sqlCommand.AppendFormat(" WHERE {0}", clause.ToString)
        sqlCommand.Append(" END ")

        Dim command As Renlarex.OfficeLine.Data.IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlCommand.ToString, True)
        fillCommand(man, mdeBeleg, eigenschaft, saveMode, command)
        Return command
    End Function

    ''' <summary>
    ''' Puts a {0} placeholder before each column name. In ARCHIVE mode with a guid set the result
    ''' is ' {0}Mandant, {0}MachineID, {0}SessionID, {0}MdeBelID, {0}AenderungsNr, {0}Eigenschaft,
    ''' {0}Wert, {0}RowGuid'.
    ''' </summary>
    Private Shared Function insertTemplate(ByVal mdeBeleg As MdeBeleg, eigenschaft As MdeObjektEigenschaft, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As String
        Dim sqlCommand As New Text.StringBuilder
        'Parameter zum ausfitrern der Position
        sqlCommand.Append(" {0}Mandant")
        sqlCommand.Append(", {0}MachineID")
        sqlCommand.Append(", {0}SessionID")
        sqlCommand.Append(", {0}MdeBelID")

        If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            sqlCommand.Append(", {0}AenderungsNr")
        End If

        sqlCommand.Append(", {0}Eigenschaft")
        sqlCommand.Append(", {0}Wert")

        ' Both tests read the same _rowGuid field, once as text and once as a Guid, so they agree.
        ' Without a guid, RowGuid is left out of the INSERT.
        If Not String.IsNullOrEmpty(eigenschaft.RowGuid) And Not Guid.Equals(Guid.Empty, eigenschaft.RowGuid2) Then
            sqlCommand.Append(", {0}RowGuid")
        End If
        Return sqlCommand.ToString

    End Function

    ''' <summary>
    ''' Has no placeholder. Its optional AenderungsNr must stay in step with insertTemplate and
    ''' fillCommand.
    ''' </summary>
    Private Shared Function updateTemplate(ByVal mdeBeleg As MdeBeleg, eigenschaft As MdeObjektEigenschaft, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As String
        Dim sqlCommand As New Text.StringBuilder

        sqlCommand.Append(" Mandant = @Mandant")
        sqlCommand.Append(", MachineID = @MachineID")
        sqlCommand.Append(", SessionID = @SessionID")
        sqlCommand.Append(", MdeBelID = @MdeBelID")

        If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            sqlCommand.Append(", AenderungsNr = @AenderungsNr")
        End If

        sqlCommand.Append(", Eigenschaft = @Eigenschaft")
        sqlCommand.Append(", Wert = @Wert")

        Return sqlCommand.ToString

    End Function

    ''' <summary>
    ''' Adds one input parameter for each name the templates reference, bound with the given CLR
    ''' type. AenderungsNr is added only in ARCHIVE mode, matching the templates.
    ''' </summary>
    Private Shared Sub fillCommand(ByVal man As Mandant, ByVal mdeBeleg As MdeBeleg, eigenschaft As MdeObjektEigenschaft, ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal command As Renlarex.OfficeLine.Data.IGenericCommand)
        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        command.AppendInParameter("MachineID", GetType(String), mdeBeleg.MachineID)
        command.AppendInParameter("SessionID", GetType(Integer), mdeBeleg.SessionId)
        command.AppendInParameter("MdeBelID", GetType(Long), mdeBeleg.MdeBelID)

        If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            command.AppendInParameter("AenderungsNr", GetType(Integer), mdeBeleg.AenderungsNummer)
        End If

        command.AppendInParameter("Eigenschaft", GetType(String), eigenschaft.Eigenschaft)
        ' A value that Info.IsNullOrEmpty reports as empty is stored as NULL rather than as text.
        If Renlarex.Core.Tools.Info.IsNullOrEmpty(eigenschaft.Wert) Then
            command.AppendInParameter("Wert", GetType(String), DBNull.Value)
        Else
            command.AppendInParameter("Wert", GetType(String), eigenschaft.Wert)
        End If

        ' Added in every mode. When no guid is set, the RowGuid property supplies an empty string.
        command.AppendInParameter("RowGuid", GetType(String), eigenschaft.RowGuid)
    End Sub

#End Region 'Methods


End Class
Public Class MdeObjektEigenschaft
    Implements IDisposable
#Region " Fields "

    Private _man As Mandant

    ''' <summary>
    ''' Back-reference to the owning collection, set by MdeObjektEigenschaften.AddItem and cleared
    ''' on Dispose.
    ''' </summary>
    Private _eigenschaften As MdeObjektEigenschaften

    ''' <summary>
    ''' Serves as both the property name and the collection key.
    ''' </summary>
    Private _eigenschaft As String
    Private _wert As String

    'Eindeutige DB Guid
    Private _rowGuid As Guid = Guid.Empty

#End Region 'Fields


#Region " Methods "

    ''' <summary>
    ''' Always throws, so every instance has to be created with a Mandant and a name.
    ''' </summary>
    Public Sub New()
        Throw New Renlarex.OfficeLine.Shared.OfficeLineException("Nur parametriesierten Constructor für Eigenschaft verwenden.")
    End Sub

    Public Sub New(ByVal man As Mandant, ByVal eigenschaft As String)
        Initialize(man, eigenschaft)
    End Sub

    Private Function Initialize(ByVal man As Mandant, ByVal eigenschaft As String) As Boolean
        Try

            _man = man
            _eigenschaft = eigenschaft

            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region 'Methods

#Region " Properties "


    ''' <summary>
    ''' Reads and writes the same field as Eigenschaft. KeyedCollection keeps its own lookup, so
    ''' renaming an item already in a collection without ChangeItemKey leaves it findable only under
    ''' the old name.
    ''' </summary>
    Public Overloads Property CollectionKey() As String

        Get
            Return _eigenschaft
        End Get
        Set(ByVal value As String)
            _eigenschaft = value
        End Set
    End Property

    Public Property Eigenschaften() As MdeObjektEigenschaften

        Get
            Return _eigenschaften
        End Get
        Set(ByVal value As MdeObjektEigenschaften)
            _eigenschaften = value
        End Set
    End Property

    Public ReadOnly Property Eigenschaft() As String
        Get
            Return _eigenschaft
        End Get
    End Property


    Public Property Wert() As String
        Get
            Return _wert
        End Get
        Set(ByVal value As String)
            If Not [String].Equals(_wert, value) Then
                _wert = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Shows Guid.Empty as an empty string. The setter parses with New Guid, which throws for
    ''' Nothing or non-guid text, so the empty string from the getter cannot be written back.
    ''' </summary>
    Public Property RowGuid() As String
        Get
            If Not Guid.Equals(Guid.Empty, _rowGuid) Then
                Return _rowGuid.ToString
            Else
                Return [String].Empty
            End If
        End Get
        Set(ByVal value As String)
            _rowGuid = New Guid(value)
        End Set
    End Property

    Public Property RowGuid2() As Guid
        Get
            Return _rowGuid
        End Get
        Set(value As Guid)
            If Not Guid.Equals(value, _rowGuid) Then
                _rowGuid = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Copies only Wert; the target's name and guid stay as they are.
    ''' </summary>
    Public Sub CopyValues(ByVal source As MdeObjektEigenschaft)
        Wert = source.Wert
    End Sub

    ''' <summary>
    ''' Name and value are compared ordinally, and two Nothing values count as equal. The guid is
    ''' ignored, and a Nothing source is never equal.
    ''' </summary>
    Public Function Equals(ByVal source As MdeObjektEigenschaft) As Boolean

        If source Is Nothing Then
            Return False
        End If

        If Not String.Equals(Eigenschaft, source.Eigenschaft) Then
            Return False
        End If

        If Not String.Equals(Wert, source.Wert) Then
            Return False
        End If

        Return True

    End Function

    Private Sub DisposeParentReferencesIntern()
        If _eigenschaften IsNot Nothing Then
            _eigenschaften = Nothing
        End If

        _man = Nothing
    End Sub
#End Region ' Properties

#Region " IDispose "

    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        If disposing Then
            DisposeParentReferencesIntern()
        End If
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class

#Region " Collections "

''' <summary>
''' Keyed by CollectionKey through the default string comparer, so lookups are case-sensitive.
''' </summary>
Public Class MdeObjektEigenschaften
    Inherits KeyedCollection(Of String, MdeObjektEigenschaft)
    Implements IDisposable
#Region " Fields "

    ''' <summary>
    ''' Set by Initialize. Add refuses items while it is Nothing, and AddItem passes it to each new
    ''' item.
    ''' </summary>
    Private _man As Mandant

#End Region 'Fields

#Region " Methods "

    ''' <summary>
    ''' Disposes every item, which clears its back-reference, then empties the list and drops the
    ''' Mandant. Add then fails until Initialize is called again.
    ''' </summary>
    Private Sub DisposeParentReferencesIntern()
        For Each eigenschaft As MdeObjektEigenschaft In Me
            eigenschaft.Dispose()
            eigenschaft = Nothing
        Next

        Clear()

        _man = Nothing
    End Sub

    Public Function Initialize(ByVal man As Mandant) As Boolean
        Try
            _man = man
            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region 'Methods

#Region " Methods "
    Protected Overrides Function GetKeyForItem(item As MdeObjektEigenschaft) As String
        Return item.CollectionKey
    End Function

    ''' <summary>
    ''' Checks in order that the collection is initialized, the item exists, the key is not empty
    ''' and the key is unused. Each failure throws before anything is stored; a duplicate name
    ''' raises ArgumentNullException with the message text.
    ''' </summary>
    Public Overloads Sub Add(ByVal item As MdeObjektEigenschaft)
        If _man Is Nothing Then
            Throw New Renlarex.OfficeLine.Shared.OfficeLineException("Die Auflistung wurde noch nicht initialisiert.")
        End If
        If item Is Nothing Then
            Throw New ArgumentNullException("Item")
        End If

        If String.IsNullOrEmpty(item.CollectionKey) Then
            Throw New Renlarex.OfficeLine.Shared.OfficeLineException("Eigenschaft (CollectionKey) für Item erforderlich.")
        End If

        If Contains(item.CollectionKey) Then
            Throw New ArgumentNullException([String].Format("Eigenschaft '{0}' bereits vorhanden", item.CollectionKey))
        End If

        MyBase.Add(item)
    End Sub

    ''' <summary>
    ''' Creates the item with this collection's Mandant and back-reference, then goes through Add.
    ''' An uninitialized collection or an empty or existing name therefore throws.
    ''' </summary>
    Public Function AddItem(ByVal eigenschaft As String) As MdeObjektEigenschaft
        Dim item As New MdeObjektEigenschaft(_man, eigenschaft)
        item.Eigenschaften = Me

        Me.Add(item)

        Return item
    End Function

    ''' <summary>
    ''' Merges rather than replaces: missing names are added and each Wert is copied. Items that
    ''' exist only here are kept.
    ''' </summary>
    Public Sub CopyValues(ByVal source As MdeObjektEigenschaften)
        For Each eigenschaft As MdeObjektEigenschaft In source
            If Not Me.Contains(eigenschaft.Eigenschaft) Then
                AddItem(eigenschaft.Eigenschaft)
            End If

            Me(eigenschaft.Eigenschaft).CopyValues(eigenschaft)
        Next
    End Sub

    ''' <summary>
    ''' Keys are unique, so equal counts plus every source name present here means both hold the
    ''' same names. Each pair is then compared by name and value only.
    ''' </summary>
    Public Function Equals(ByVal source As MdeObjektEigenschaften) As Boolean

        If source Is Nothing Then
            Return False
        End If

        If Not source.Count = Count Then
            Return False
        End If

        For Each fremde As MdeObjektEigenschaft In source

            If Not Contains(fremde.Eigenschaft) Then
                Return False
            End If

            If Not Me(fremde.Eigenschaft).Equals(fremde) Then
                Return False
            End If
        Next

        Return True
    End Function

#End Region 'Methods

#Region " IDispose "

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            DisposeParentReferencesIntern()
        End If
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class

#End Region 'Collections
