' Stores one MDE log entry and writes it as a row of the table abaMdeProtokoll. Initialize must be
' called with a Mandant before Save, because Save takes the client id and the database connection
' from that Mandant. Save first makes sure the entry has a JobID, shared with the Parent when one
' is set. It then gives the entry the next free ID within that job. Finally it updates the row
' keyed by Mandant, JobID and ID if that row exists, or inserts it otherwise.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.Core.Tools.ConversionHelper
Imports Renlarex.Core.Tools.SqlStrings
Imports Renlarex.Core.Tools.DateTimeHelper
Imports Renlarex.OfficeLine.Data
Imports belnetor.OfficeLine.Integration.BasicFunctions

Public Class MdeProtokollItem

#Region "Deklarationen"
    Private Const _modulname As String = "MdeProtokollItem"
    ''' <summary>
    ''' Set only by Initialize. Save dereferences it for the client id and the connection, so Save
    ''' on an uninitialized item fails.
    ''' </summary>
    Private _man As Mandant
#End Region

#Region "Properties"
    ''' <summary>
    ''' Zero or negative means not yet assigned; Save then fills it from the Parent or from a newly
    ''' drawn number.
    ''' </summary>
    Public JobID As Integer
    ''' <summary>
    ''' Number of the entry within its job; zero makes Save compute max(ID)+1 for the same Mandant
    ''' and JobID.
    ''' </summary>
    Public ID As Integer
    Public MdeMachineID As String
    Public MdeSessionId As Integer
    Public MdeBelegID As Long
    Public MdeBelegKennzeichen As String
    Public MdeBelegArt As String
    Public Belegkennzeichen As String
    Public Belegart As String
    Public BelegID As Integer
    Public Belegnummer As String
    Public Belegdatum As Date
    Public Belegjahr As Short

    Public Empfaenger As String
    Private _matchcode As String
    ''' <summary>
    ''' The setter cuts values to at most 50 characters, so a 60-character text keeps its first 50;
    ''' Nothing stays Nothing.
    ''' </summary>
    Public Property Matchcode() As String
        Get
            Return _matchcode
        End Get
        Set(ByVal value As String)
            _matchcode = value
            If _matchcode IsNot Nothing Then
                If _matchcode.Length > 50 Then
                    _matchcode = _matchcode.Substring(0, 50)
                End If
            End If
        End Set
    End Property

    Public Anzahl1 As Integer
    Public Anzahl2 As Integer
    Public Betrag1 As Decimal
    Public Betrag2 As Decimal
    Public Wkz As String
    Public FehlerText As String

    Private _collectionKey As String
    Public Property CollectionKey() As String
        Get
            Return _collectionKey
        End Get
        Set(ByVal value As String)
            _collectionKey = value
        End Set
    End Property

    ''' <summary>
    ''' When set, Save copies the JobID between this item and the protocol, so all items of one
    ''' protocol land under the same JobID.
    ''' </summary>
    Private _parent As MdeProtokoll
    ''' <summary>
    ''' Eine Referenz auf das Protokoll
    ''' </summary>
    Public Property Parent() As MdeProtokoll
        Get
            Return _parent
        End Get
        Set(ByVal value As MdeProtokoll)
            _parent = value
        End Set
    End Property

    ''' <summary>
    ''' Written to the ProtokollTyp column as the enum's integer value.
    ''' </summary>
    Private _mlProtokollTyp As MdeEnum.MDE_PROTOKOLL_TYPEN
    Public Property lProtokollTyp() As MdeEnum.MDE_PROTOKOLL_TYPEN
        Get
            Return _mlProtokollTyp
        End Get
        Set(ByVal value As MdeEnum.MDE_PROTOKOLL_TYPEN)
            _mlProtokollTyp = value
        End Set
    End Property

#End Region

#Region "Methoden"

    ''' <summary>
    ''' Initialisieren
    ''' </summary>
    ''' <returns>Success=True</returns>
    Public Function Initialize(ByVal man As Mandant) As Boolean
        Try
            ' Only stores the client; nothing is checked or loaded here, so the result is always
            ' True.
            _man = man
            Return True
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Speichern des Rueckmeldungsprotokolls
    ''' </summary>
    ''' <returns>Success=True</returns>
    Public Function Save() As Boolean
        Dim loUse2ndConnection As Boolean = False

        Try
            Dim sSql As String
            Dim oRs As IGenericRecordset
            Dim sFields As String
            Dim sValues As String

            ' Example: the Parent has JobID 0, so a new number is drawn once and stored on the
            ' Parent; sibling items saved afterwards find it there and reuse it instead of drawing
            ' their own.
            If (Me.JobID <= 0) Then
                If (Me.Parent IsNot Nothing) Then
                    If (Me.Parent.JobID <= 0) Then
                        Me.Parent.JobID = GetBelnetorTan(Me._man, "abaMdeProtokoll", 1)
                        Me.JobID = Me.Parent.JobID
                    Else
                        Me.JobID = Me.Parent.JobID
                    End If
                Else
                    Me.JobID = GetBelnetorTan(Me._man, "abaMdeProtokoll", 1)
                End If
            End If

            If (Me.ID = 0) Then
                ' The ReadUncommitted table hint lets this read proceed without waiting for locks
                ' held by other transactions.
                sSql = "SELECT max(ID) AS ID FROM abaMdeProtokoll WITH (ReadUncommitted)"

                sSql = sSql & " WHERE (Mandant=" & Me._man.Id & ")"
                sSql = sSql & " AND (JobID=" & Me.JobID & ")"

                oRs = Me._man.MainDevice.GenericConnection.OpenRecordset(sSql)

                ' If no row comes back, ID stays 0 and the increment below makes it 1; with
                ' existing IDs 1 to 3 the result is 4.
                If (Not (oRs.BOF Or oRs.EOF)) Then
                    Me.ID = ToInt32(oRs("ID"))
                End If

                ' The recordset is closed and disposed before the same connection runs the next
                ' statements.
                oRs.Close()
                oRs.Dispose()

                Me.ID = Me.ID + 1
            End If

            If (loUse2ndConnection = True) Then Me._man.MainDevice.Use2ndConnection = True

            Dim strWhere As String
            ' The key triple Mandant, JobID and ID identifies the row; it serves both the
            ' existence check and the UPDATE's WHERE clause.
            strWhere = "(Mandant = " & Me._man.Id & ")"
            strWhere = strWhere & " AND (JobID = " & Me.JobID & ")"
            strWhere = strWhere & " AND (ID = " & Me.ID & ")"

            ' JobID and ID stay on the object after the first save, so a second Save finds the row
            ' and updates it rather than inserting a duplicate.
            If (Me._man.MainDevice.GenericConnection.Lookup.RowExists("ID", "abaMdeProtokoll", strWhere)) Then
                sSql = " UPDATE abaMdeProtokoll"
                sSql = sSql & " SET ProtokollTyp = " & CType(Me.lProtokollTyp, Integer)

                sSql = sSql & ", MdeMachineID = " & ToSqlString(Me.MdeMachineID)
                sSql = sSql & ", MdeSessionId = " & Me.MdeSessionId
                sSql = sSql & ", MdeBelID = " & Me.MdeBelegID

                ' Left cuts the text values to the column widths used here: 3 for the markers and
                ' Wkz, 20 for Empfaenger; Matchcode is already limited by its setter.
                sSql = sSql & ", MdeBelegKennzeichen = " & ToSqlString(Left(MdeBelegKennzeichen, 3))
                sSql = sSql & ", MdeBelegart = " & ToSqlString(Me.MdeBelegArt)
                sSql = sSql & ", Belegnummer = " & ToSqlString(Me.Belegnummer)

                ' A date rejected by IsValidDate is written as NULL instead of a literal.
                If IsValidDate(Me.Belegdatum) Then
                    sSql = sSql & ", Belegdatum = " & DateToAdo(Me.Belegdatum)
                Else
                    sSql = sSql & ", Belegdatum = NULL"
                End If

                ' Belegjahr is a Short and is widened to Integer for the text.
                sSql = sSql & ", Belegjahr = " & CType(Me.Belegjahr, Integer)

                sSql = sSql & ", BelegKennzeichen = " & ToSqlString(Left(Me.Belegkennzeichen, 3))
                sSql = sSql & ", Belegart = " & ToSqlString(Me.Belegart)
                sSql = sSql & ", Empfaenger = " & ToSqlString(Left(Me.Empfaenger, 20))

                sSql = sSql & ", Matchcode = " & ToSqlString(Me.Matchcode)
                sSql = sSql & ", Wkz = " & ToSqlString(Left(Me.Wkz, 3))
                sSql = sSql & ", BelegID = " & Me.BelegID

                sSql = sSql & ", Anzahl1 = " & Me.Anzahl1
                sSql = sSql & ", Anzahl2 = " & Me.Anzahl2

                ' Str always writes a period as decimal separator whatever the culture, and
                ' prefixes a space for non-negative values, e.g. 12.5 becomes " 12.5".
                sSql = sSql & ", Betrag1 = " & Str(Me.Betrag1)
                sSql = sSql & ", Betrag2 = " & Str(Me.Betrag2)

                sSql = sSql & ", Fehlertext = " & ToSqlString(Me.FehlerText)

                sSql = sSql & " WHERE " & strWhere
                Me._man.MainDevice.GenericConnection.ExecuteNonQuery(sSql, True, True)
            Else
                ' The key columns come first; sFields and sValues are built separately, so any
                ' added column must go into both lists at the same position.
                sFields = "Mandant, JobID, ID"
                sValues = Me._man.Id & ", " & Me.JobID & ", " & Me.ID

                sFields = sFields & ", ProtokollTyp"

                sFields = sFields & ", MdeMachineID"
                sFields = sFields & ", MdeSessionId"
                sFields = sFields & ", MdeBelID"

                sFields = sFields & ", MdeBelegKennzeichen"
                sFields = sFields & ", MdeBelegart"
                sFields = sFields & ", Belegnummer"

                sFields = sFields & ", Belegdatum"
                sFields = sFields & ", Belegjahr"

                sFields = sFields & ", BelegKennzeichen"
                sFields = sFields & ", Belegart"
                sFields = sFields & ", Empfaenger"

                sFields = sFields & ", Matchcode"
                sFields = sFields & ", Wkz"
                sFields = sFields & ", BelegID"

                sFields = sFields & ", Anzahl1"
                sFields = sFields & ", Anzahl2"


                sFields = sFields & ", Betrag1"
                sFields = sFields & ", Betrag2"

                sFields = sFields & ", Fehlertext"

                ' Values follow the same order as the field list above, including the same
                ' truncations and NULL handling as the UPDATE branch.
                sValues = sValues & ", " & CType(Me.lProtokollTyp, Integer)
                sValues = sValues & ", " & ToSqlString(Me.MdeMachineID)
                sValues = sValues & ", " & Me.MdeSessionId
                sValues = sValues & ", " & Me.MdeBelegID

                sValues = sValues & ", " & ToSqlString(Left(Me.MdeBelegKennzeichen, 3))
                sValues = sValues & ", " & ToSqlString(Me.MdeBelegArt)
                sValues = sValues & ", " & ToSqlString(Me.Belegnummer)

                If IsValidDate(Me.Belegdatum) Then
                    sValues = sValues & ", " & DateToAdo(Me.Belegdatum)
                Else
                    sValues = sValues & ", NULL"
                End If

                sValues = sValues & ", " & CType(Me.Belegjahr, Integer)

                sValues = sValues & ", " & ToSqlString(Left(Me.Belegkennzeichen, 3))
                sValues = sValues & ", " & ToSqlString(Me.Belegart)
                sValues = sValues & ", " & ToSqlString(Left(Me.Empfaenger, 20))

                sValues = sValues & ", " & ToSqlString(Me.Matchcode)
                sValues = sValues & ", " & ToSqlString(Left(Me.Wkz, 3))
                sValues = sValues & ", " & Me.BelegID

                sValues = sValues & ", " & Me.Anzahl1
                sValues = sValues & ", " & Me.Anzahl2

                sValues = sValues & ", " & Str(Me.Betrag1)
                sValues = sValues & ", " & Str(Me.Betrag2)

                sValues = sValues & ", " & ToSqlString(Me.FehlerText)

                sSql = "INSERT INTO abaMdeProtokoll(" & sFields & ") VALUES (" & sValues & ")"
                Me._man.MainDevice.GenericConnection.ExecuteNonQuery(sSql)
            End If

            If (loUse2ndConnection = True) Then Me._man.MainDevice.Use2ndConnection = False

            ' True is the only value returned; any failure leaves through the exception instead.
            Return True
        Catch

            If (loUse2ndConnection = True) Then Me._man.MainDevice.Use2ndConnection = False
            ' Rethrows the original exception unchanged to the caller.
            Throw
        End Try
    End Function
#End Region
End Class
