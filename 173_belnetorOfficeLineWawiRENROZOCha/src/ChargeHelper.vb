' Loads one batch row from ELBELORChargen for a client, article and batch number and exposes its
' columns as read-only properties. The constructor builds the query from the client's id and
' connection, opens a reader and hands its first row to fill, which copies each non-null column
' into a private field. The reader is disposed before the constructor returns or throws. Nothing
' queries the database again, so every property reflects the row as it was at construction time.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.Core.Tools.ConversionHelper

''' <summary>
''' Read-only snapshot of one ELBELORChargen row for client, article and batch, loaded once in the
''' constructor.
''' </summary>
Public Class ChargeHelper
    ''' <summary>
    ''' Supplies the client id for the WHERE clause and the connection the query runs on.
    ''' </summary>
    Private _man As Renlarex.OfficeLine.Engine.Mandant
    ''' <summary>
    ''' Set from the returned row, not from the constructor argument, so it holds the value as
    ''' stored in the database.
    ''' </summary>
    Private _artikel As String
    Private _charge As String
    Private _langtext As String
    Private _verfallsdatum As Date
    Private _faBelID As Integer
    Private _erstelltDatum As DateTime
    ''' <summary>
    ''' Filled from a raw column value through ToInt16, while Sperrgrund and abaFreigabeStatus use
    ''' the typed GetInt16 getter.
    ''' </summary>
    Private _schichtnummer As Short
    Private _schichtID As Integer
    Private _istFreigegeben As Boolean
    Private _freigabedatum As DateTime
    Private _freigegebenVon As String
    Private _probenpalette As String
    Private _maschinenNr As String
    Private _istInaktiv As Boolean
    Private _sperrgrund As Short
    Private _auslieferterminHersteller As DateTime
    Private _auslieferterminZentrallager As DateTime
    Private _auslieferterminVerkaufsstelle As DateTime
    Private _ek As Decimal
    Private _chargeExtern As String
    Private _abaFreigabeStatus As Short

    Public Sub New(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal artikelnummer As String, ByVal charge As String)
        _man = man
        ' Starts as Nothing so the Finally block has a defined value to pass to DisposeReader when
        ' ExecuteReader throws before assigning it.
        Dim r As IGenericReader = Nothing

        Try
            ' Article and batch number pass through SqlStrings.ToSqlString to become string
            ' literals; the client id is an integer inserted as is.
            Dim sql = String.Format("SELECT * FROM ELBELORChargen WHERE Mandant = {0} AND Artikel = {1} AND Charge = {2}", _man.Id, Renlarex.Core.Tools.SqlStrings.ToSqlString(artikelnummer), Renlarex.Core.Tools.SqlStrings.ToSqlString(charge))
            ' The reader comes from the client's main device, so the query runs against that
            ' client's database connection.
            r = _man.MainDevice.GenericConnection.ExecuteReader(sql)

            ' Only the first matching row is read.
            If r.Read() Then
                ' Must run while the reader is still open, because the Finally block disposes it
                ' right after.
                fill(r)
            Else
                ' This exception and any query error are passed on by the Catch below. The
                ' constructor therefore fails for an unknown batch instead of yielding an object
                ' with only default values.
                Throw New NullReferenceException(String.Format(My.Resources.NLS_LoadFailed, "ChargeHelper", artikelnummer & ":" & charge))
            End If
        Catch ex As Exception
            ' A bare Throw rethrows the caught exception with its original stack trace, unlike
            ' Throw ex.
            Throw
        Finally

            ' Runs on success and on every caught error, so the reader is released on both paths.
            Bfct.DisposeReader(r)
        End Try
    End Sub

    ''' <summary>
    ''' A column is copied only when not DBNull. A null leaves the default: Nothing for text,
    ''' Date.MinValue for dates, 0 or False otherwise. A caller cannot tell a stored zero from a
    ''' null.
    ''' </summary>
    Private Sub fill(ByVal reader As IGenericReader)
        ' Column names are looked up by string here, so renaming a column in the table breaks the
        ' load at runtime rather than at compile time.
        If Not reader.IsDBNull("Artikel") Then _artikel = reader.GetString("Artikel")
        If Not reader.IsDBNull("Charge") Then _charge = reader.GetString("Charge")
        If Not reader.IsDBNull("Langtext") Then _langtext = reader.GetString("Langtext")
        If Not reader.IsDBNull("Verfallsdatum") Then _verfallsdatum = reader.GetDateTime("Verfallsdatum")
        If Not reader.IsDBNull("USER_FaBelID") Then _faBelID = reader.GetInt32("USER_FaBelID")
        If Not reader.IsDBNull("USER_ErstelltDatum") Then _erstelltDatum = reader.GetDateTime("USER_ErstelltDatum")
        ' For example, a stored shift number of 3 becomes the Short 3 here, and the Schichtnummer
        ' property returns it as the Integer 3.
        If Not reader.IsDBNull("USER_Schichtnummer") Then _schichtnummer = ToInt16(reader.GetValue("USER_Schichtnummer"))
        If Not reader.IsDBNull("USER_SchichtID") Then _schichtID = ToInt32(reader.GetValue("USER_SchichtID"))
        ' The value is fetched as an object through Item and converted with ToBoolean rather than
        ' read with a typed getter.
        If Not reader.IsDBNull("USER_IstFreigegeben") Then _istFreigegeben = ToBoolean(reader.Item("USER_IstFreigegeben"))
        If Not reader.IsDBNull("USER_Freigabedatum") Then _freigabedatum = reader.GetDateTime("USER_Freigabedatum")
        If Not reader.IsDBNull("USER_FreigegebenVon") Then _freigegebenVon = reader.GetString("USER_FreigegebenVon")
        If Not reader.IsDBNull("USER_Probenpalette") Then _probenpalette = reader.GetString("USER_Probenpalette")
        If Not reader.IsDBNull("USER_MaschinenNr") Then _maschinenNr = reader.GetString("USER_MaschinenNr")
        ' A null in this column leaves the batch reported as active, because the field keeps its
        ' default of False.
        If Not reader.IsDBNull("USER_IstInaktiv") Then _istInaktiv = ToBoolean(reader.Item("USER_IstInaktiv"))
        If Not reader.IsDBNull("USER_Sperrgrund") Then _sperrgrund = reader.GetInt16("USER_Sperrgrund")
        If Not reader.IsDBNull("USER_AuslieferterminHersteller") Then _auslieferterminHersteller = reader.GetDateTime("USER_AuslieferterminHersteller")
        If Not reader.IsDBNull("USER_AuslieferterminZentrallager") Then _auslieferterminZentrallager = reader.GetDateTime("USER_AuslieferterminZentrallager")
        If Not reader.IsDBNull("USER_AuslieferterminVerkaufsstelle") Then _auslieferterminVerkaufsstelle = reader.GetDateTime("USER_AuslieferterminVerkaufsstelle")
        ' A null purchase price reads as 0, the same as a price actually stored as zero.
        If Not reader.IsDBNull("USER_EK") Then _ek = reader.GetDecimal("USER_EK")
        If Not reader.IsDBNull("USER_chargeExtern") Then _chargeExtern = reader.GetString("USER_chargeExtern")
        ' This column has no USER_ prefix, unlike the other custom columns read above.
        If Not reader.IsDBNull("abaFreigabeStatus") Then _abaFreigabeStatus = reader.GetInt16("abaFreigabeStatus")
    End Sub

    ''' <summary>
    ''' Each property below only returns its field, so a column that was null reads as the type's
    ''' default.
    ''' </summary>
    Public ReadOnly Property AbaFreigabeStatus As Short
        Get
            Return _abaFreigabeStatus
        End Get
    End Property

    Public ReadOnly Property Artikel As String
        Get
            Return _artikel
        End Get
    End Property

    Public ReadOnly Property AuslieferterminHersteller As DateTime
        Get
            Return _auslieferterminHersteller
        End Get
    End Property

    Public ReadOnly Property AuslieferterminVerkaufsstelle As DateTime
        Get
            Return _auslieferterminVerkaufsstelle
        End Get
    End Property

    Public ReadOnly Property AuslieferterminZentrallager As DateTime
        Get
            Return _auslieferterminZentrallager
        End Get
    End Property

    Public ReadOnly Property Charge As String
        Get
            Return _charge
        End Get
    End Property

    Public ReadOnly Property Ek As Decimal
        Get
            Return _ek
        End Get
    End Property

    Public ReadOnly Property ErstelltDatum As DateTime
        Get
            Return _erstelltDatum
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 both for a stored 0 and for a null USER_FaBelID.
    ''' </summary>
    Public ReadOnly Property FaBelID As Integer
        Get
            Return _faBelID
        End Get
    End Property

    Public ReadOnly Property Freigabedatum As DateTime
        Get
            Return _freigabedatum
        End Get
    End Property

    Public ReadOnly Property FreigegebenVon As String
        Get
            Return _freigegebenVon
        End Get
    End Property

    ''' <summary>
    ''' Reads False both when the batch is stored as not released and when the column is null.
    ''' </summary>
    Public ReadOnly Property IstFreigegeben As Boolean
        Get
            Return _istFreigegeben
        End Get
    End Property

    Public ReadOnly Property IstInaktiv As Boolean
        Get
            Return _istInaktiv
        End Get
    End Property

    Public ReadOnly Property Langtext As String
        Get
            Return _langtext
        End Get
    End Property

    Public ReadOnly Property MaschinenNr As String
        Get
            Return _maschinenNr
        End Get
    End Property

    Public ReadOnly Property Probenpalette As String
        Get
            Return _probenpalette
        End Get
    End Property

    Public ReadOnly Property ChargeExtern As String
        Get
            Return _chargeExtern
        End Get
    End Property

    ''' <summary>
    ''' Widens the stored Short, so values stay within -32768 to 32767.
    ''' </summary>
    Public ReadOnly Property Schichtnummer As Integer
        Get
            Return _schichtnummer
        End Get
    End Property

    ''' <summary>
    ''' A null USER_Sperrgrund reads as 0, so a caller cannot tell an unset reason from a reason
    ''' code stored as 0.
    ''' </summary>
    Public ReadOnly Property Sperrgrund As Short
        Get
            Return _sperrgrund
        End Get
    End Property

    ''' <summary>
    ''' A null expiry date reads as Date.MinValue, 01/01/0001, which sorts before any real date, so
    ''' a plain comparison with today reports such a batch as already expired.
    ''' </summary>
    Public ReadOnly Property Verfallsdatum As Date
        Get
            Return _verfallsdatum
        End Get
    End Property
End Class
