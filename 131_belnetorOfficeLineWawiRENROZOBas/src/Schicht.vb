' Loads, stores and looks up rows of the abaProduktionSchichten table for one Mandant, one shift
' per Schicht object. A caller fills an object with bInit, which also binds it to the Mandant,
' then edits the properties and calls Save. Save assigns an id and an editor when they are missing
' and writes the row. GetSchichtId needs no object and returns the id of the shift running at a
' given time. All three build SQL text and run it through the Mandant's
' MainDevice.GenericConnection.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.Core.Tools
Imports belnetor.OfficeLine.Integration

Public Class Schicht

    Private Const TAN_NAME_ABASCHICHT As String = "abaSchicht"

    ''' <summary>
    ''' Assigned only in bInit, after its id and Mandant checks pass; Save dereferences it, so Save
    ''' needs such a bInit call first.
    ''' </summary>
    Private _man As Mandant
    Private _schichtID As Int32
    Private _schichtnummer As Int16
    Private _schichtart As Int16
    Private _schichtbeginn As DateTime
    Private _bearbeiter As String

    Public ReadOnly Property SchichtID() As Int32
        Get
            Return _schichtID
        End Get
    End Property

    Public Property Schichtbeginn() As DateTime
        Get
            Return _schichtbeginn
        End Get
        Set(value As DateTime)
            _schichtbeginn = value
        End Set
    End Property

    Public Property Schichtart() As Int16
        Get
            Return _schichtart
        End Get
        Set(value As Int16)
            _schichtart = value
        End Set
    End Property

    Public Property Schichtnummer() As Int16
        Get
            Return _schichtnummer
        End Get
        Set(value As Int16)
            _schichtnummer = value
        End Set
    End Property

    Public Property Bearbeiter() As String
        Get
            Return _bearbeiter
        End Get
        Set(value As String)
            _bearbeiter = value
        End Set
    End Property

    Public Sub New()
        ' -1 marks a shift with no id yet; Save treats any id of 0 or less as new and draws one.
        _schichtID = -1
        _schichtnummer = -1
        _schichtart = -1
        _schichtbeginn = DateTime.Now
        _bearbeiter = ""

    End Sub

    Public Function bInit(ByVal man As Mandant, _
                                ByVal schichtID As Int32) As Boolean
        ' An id of 0 or less returns False before anything is bound or read; a Nothing Mandant
        ' exits with the Boolean default, False.
        If schichtID <= 0 Then
            Return False
        End If
        If man Is Nothing Then Exit Function
        Dim reader As IGenericReader = Nothing
        Try
            ' Bound before the query, so the object keeps the Mandant even when no row matches and
            ' False is returned.
            _man = man
            Dim sql As String = "SELECT * FROM abaProduktionSchichten  WITH(ReadUncommitted) "
            sql &= " WHERE (Mandant=" & man.Id & ")"
            sql &= " AND (SchichtID=" & schichtID & ")"
            reader = _man.MainDevice.GenericConnection.ExecuteReader(sql)
            ' Only the first row is read; when none matches, the fields keep their previous
            ' values.
            If reader.Read Then
                _schichtID = schichtID
                _schichtnummer = ConversionHelper.ToInt16(reader.Item("Schichtnummer"))
                _schichtart = ConversionHelper.ToInt16(reader.Item("Schichtart"))
                _bearbeiter = ConversionHelper.ToString(reader.Item("Bearbeiter"))
                _schichtbeginn = ConversionHelper.ToDateTime(reader.Item("Beginn"))
                Return True
            Else
                Return False
            End If
        Catch
            Throw
        Finally
            DisposeReader(reader)
        End Try
    End Function

    Public Function Save() As Boolean

        Dim sql As New System.Text.StringBuilder
        Dim sqlW As New System.Text.StringBuilder

        'Sind alle Daten vorhanden ?
        If _schichtID <= 0 Then
            ' The id drawn from GetBelnetorTan under the abaSchicht name is kept in _schichtID, so
            ' a second Save updates the same row instead of drawing again.
            _schichtID = Integration.BasicFunctions.GetBelnetorTan(_man, TAN_NAME_ABASCHICHT, 1)
        End If

        ' An empty editor is replaced by the Mandant's current user name before writing.
        If _bearbeiter = "" Then
            _bearbeiter = _man.Benutzer.Name
        End If

        sqlW.AppendFormat(" (Mandant = {0}) AND (SchichtID={1})", _man.Id, _schichtID)

        ' One batch does both cases: it inserts the row when none exists for this Mandant and
        ' SchichtID, then updates it, so Bearbeiter and Beginn are written for a new shift too.
        sql.AppendFormat(" IF NOT EXISTS (SELECT 1 FROM abaProduktionSchichten WHERE {0})", sqlW.ToString)
        sql.Append(" BEGIN ")
        sql.Append("INSERT INTO abaProduktionSchichten (Mandant, SchichtID, Schichtart, Schichtnummer)")
        sql.AppendFormat(" VALUES ({0}, {1}, {2}, {3}) ", _man.Id, SchichtID, Schichtart, Schichtnummer)
        sql.Append(" END ")

        sql.Append(" UPDATE abaProduktionSchichten SET ")
        sql.AppendFormat(" Schichtnummer = {0}", Schichtnummer)
        sql.AppendFormat(", Schichtart = {0}", Schichtart)
        ' Single quotes are doubled so a name containing an apostrophe stays one SQL string
        ' literal.
        sql.AppendFormat(", Bearbeiter = '{0}'", Replace(Bearbeiter, "'", "''"))
        sql.AppendFormat(", Beginn = {0}", DateTimeHelper.DateToAdo(Schichtbeginn, True))
        sql.AppendFormat(" WHERE {0}", sqlW.ToString)

        _man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)

        ' Returns True whenever ExecuteNonQuery comes back; no row count is checked.
        Return True

    End Function

    ''' <summary>
    ''' Schicht zu einem bestimmten Herstellungsdatum raussuchen
    ''' </summary>
    Public Shared Function GetSchichtId(ByVal man As Mandant, ByVal herstellungsdatum As DateTime) As Int32
        Dim sql As New System.Text.StringBuilder
        Dim reader As IGenericReader = Nothing
        Try
            sql.Append("SELECT TOP 1 SchichtID FROM abaProduktionSchichten WITH(ReadUncommitted)")
            sql.AppendFormat(" WHERE (Mandant = {0})", man.Id)
            ' The newest shift that began at or before the date wins: with shifts beginning at
            ' 06:00 and 14:00, a date of 15:30 yields the 14:00 shift.
            sql.AppendFormat(" AND (Beginn <= {0})", DateTimeHelper.DateToAdo(herstellungsdatum, True))
            sql.Append(" ORDER BY Beginn DESC")
            reader = man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)
            ' With no such shift the function ends without a Return and yields 0, which bInit
            ' rejects as an id.
            If reader.Read Then
                Return ConversionHelper.ToInt32(reader.Item("SchichtID"))
            End If
        Catch
            Throw
        Finally
            DisposeReader(reader)
        End Try
    End Function

End Class
