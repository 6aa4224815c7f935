' Models one planning interval, either a single working day or a DIN 1355 calendar week, plus a
' keyed collection of such intervals. The typed constructors route through SetIntervallDatum or
' SetIntervallKw, which keep the start date and the week number in step. The collection keys each
' item by CollectionKey, which falls back to the start date. It joins items into
' separator-delimited text through each interval's string overloads. GetIntervallDauer derives one
' duration for the whole set.
Imports Renlarex.Shared.Core
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Wawi.Tools
Imports System.Globalization
Imports System.Collections.ObjectModel
Imports System.Text

Public Class GrobplanIntervall

#Region " Members "
    ''' <summary>
    ''' Start date of the interval: the day itself for working days, or the first day of the DIN
    ''' week for calendar weeks.
    ''' </summary>
    Private _intervall As DateTime
    Private _intervallDauer As GrobplanEnum.GrobplanIntervallDauer
    Private _kalenderwoche As Integer
    ''' <summary>
    ''' Stays at its default until the CollectionKey getter or setter fills it; CopyFrom does not
    ''' copy it.
    ''' </summary>
    Private _collectionKey As DateTime
#End Region
#Region " Ctor "
    ''' <summary>
    ''' Leaves every field at its default, so the duration is Kalenderwochen, the first enum member;
    ''' Clone then fills the fields through CopyFrom.
    ''' </summary>
    Public Sub New()
        ' ct
    End Sub

    ''' <summary>
    ''' A Kalenderwochen interval is normalised to the week that contains intervallStart, so any day
    ''' of that week yields the same Intervall and Kalenderwoche; any duration other than the two
    ''' known members throws.
    ''' </summary>
    Public Sub New(intervallStart As Date, intervallDauer As GrobplanEnum.GrobplanIntervallDauer)
        If intervallDauer = GrobplanEnum.GrobplanIntervallDauer.Arbeitstage Then
            _intervallDauer = intervallDauer
            SetIntervallDatum(intervallStart)
        ElseIf intervallDauer = GrobplanEnum.GrobplanIntervallDauer.Kalenderwochen Then
            Dim dinKw As CalendarWeekDIN1355 = CalendarWeekDIN1355.FromDate(intervallStart)
            _intervallDauer = intervallDauer
            SetIntervallKw(dinKw.ToInt32)
        Else
            Throw New ArgumentOutOfRangeException("intervallDauer")
        End If

    End Sub

    Public Sub New(intervallStart As Date)
        _intervallDauer = GrobplanEnum.GrobplanIntervallDauer.Arbeitstage
        SetIntervallDatum(intervallStart)
    End Sub

    ''' <summary>
    ''' The week number is taken as given and turned into a start date by SetIntervallKw.
    ''' </summary>
    Public Sub New(kalenderwoche As Integer)
        _intervallDauer = GrobplanEnum.GrobplanIntervallDauer.Kalenderwochen

        SetIntervallKw(kalenderwoche)
    End Sub

#End Region
#Region " Set... "
    Private Sub SetIntervallDatum(datum As Date)
        ' Dropping the time part keeps Intervall a pure date, so two times on the same day give
        ' equal default CollectionKey values.
        datum = datum.Date
        _intervall = datum
        _kalenderwoche = CalendarWeekDIN1355.FromDate(datum).ToInt32
    End Sub

    Private Sub SetIntervallKw(kw As Integer)
        ' The date is derived from the week number, so Intervall is the week's first day whatever
        ' day the caller started from.
        Dim dt As Date = CalendarWeekDIN1355.FromInt32(kw).FirstDayDate
        _intervall = dt
        _kalenderwoche = kw
    End Sub
#End Region
#Region " Properties "
    Public ReadOnly Property Intervall As DateTime
        Get
            Return _intervall
        End Get
    End Property

    Public ReadOnly Property IntervallDauer As GrobplanEnum.GrobplanIntervallDauer
        Get
            Return _intervallDauer
        End Get

    End Property

    Public ReadOnly Property Kalenderwoche As Integer
        Get
            Return _kalenderwoche
        End Get
    End Property

    ''' <summary>
    ''' The getter falls back to Intervall whenever the stored key fails DateTimeHelper.IsValidDate,
    ''' and it keeps that value. KeyedCollection reads the key once on Add, so setting it later does
    ''' not re-key an item already in a collection.
    ''' </summary>
    Public Property CollectionKey As DateTime
        Get
            If Not Renlarex.Core.Tools.DateTimeHelper.IsValidDate(_collectionKey) Then
                _collectionKey = _intervall
            End If
            Return _collectionKey
        End Get
        Set(value As DateTime)
            _collectionKey = value
        End Set
    End Property

#End Region

    Public Function Clone() As GrobplanIntervall
        Dim cl As New GrobplanIntervall
        cl.CopyFrom(Me)
        Return cl
    End Function

    ''' <summary>
    ''' Copies the duration, start date and week, but not the collection key, so a clone keys itself
    ''' by its Intervall unless its key is set.
    ''' </summary>
    Public Sub CopyFrom(iv As GrobplanIntervall)
        _intervallDauer = iv.IntervallDauer
        _intervall = iv.Intervall
        _kalenderwoche = iv.Kalenderwoche
    End Sub


#Region " ToString "
    ''' <summary>
    ''' Both known durations give the invariant short date (MM/dd/yyyy); only an unlisted duration
    ''' value reaches the full date-and-time branch.
    ''' </summary>
    Public Function IntervallToString() As String
        ' Standard ToString für CSV-Ausgabe
        If _intervallDauer = GrobplanEnum.GrobplanIntervallDauer.Arbeitstage Then
            Return _intervall.ToString("d", CultureInfo.InvariantCulture)
        ElseIf _intervallDauer = GrobplanEnum.GrobplanIntervallDauer.Kalenderwochen Then
            Return _intervall.ToString("d", CultureInfo.InvariantCulture)
        Else
            Return _intervall.ToString(CultureInfo.InvariantCulture)
        End If
    End Function

    Public Function IntervallToString(useInvariantCulture As Boolean) As String
        If useInvariantCulture Then
            Return IntervallToString()
        ElseIf _intervallDauer = GrobplanEnum.GrobplanIntervallDauer.Arbeitstage Then
            Return _intervall.ToString("d", CultureInfo.CurrentCulture)
        ElseIf _intervallDauer = GrobplanEnum.GrobplanIntervallDauer.Kalenderwochen Then
            Return _intervall.ToString("d", CultureInfo.CurrentCulture)
        Else
            Return _intervall.ToString(CultureInfo.CurrentCulture)
        End If
    End Function

    ''' <summary>
    ''' Working days render as the invariant short date, and every other duration renders as the
    ''' bare week number.
    ''' </summary>
    Public Overloads Function ToString() As String
        ' Standard ToString für CSV-Ausgabe
        If _intervallDauer = GrobplanEnum.GrobplanIntervallDauer.Arbeitstage Then
            Return (Me.IntervallToString(True))
        Else
            Return _kalenderwoche.ToString(CultureInfo.InvariantCulture)
        End If
    End Function

    Public Overloads Function ToString(useInvariantCulture As Boolean) As String
        If useInvariantCulture Then
            Return ToString()
        ElseIf _intervallDauer = GrobplanEnum.GrobplanIntervallDauer.Arbeitstage Then
            ' Unlike IntervallToString(False), this current-culture working-day form uses the
            ' general date-and-time format, so it includes the time.
            Return _intervall.ToString(CultureInfo.CurrentCulture)
        Else
            Return _kalenderwoche.ToString(CultureInfo.CurrentCulture)
        End If
    End Function

#End Region
End Class

Public Class GrobplanIntervallCollection
    Inherits KeyedCollection(Of Date, GrobplanIntervall)

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' KeyedCollection.Add reads CollectionKey here; a second item with an equal key throws
    ''' ArgumentException.
    ''' </summary>
    Public Overloads Sub Add(item As GrobplanIntervall)
        MyBase.Add(item)
    End Sub

    Public Overloads Sub Clear()
        MyBase.Clear()
    End Sub

    Public Overloads Function Exists(key As DateTime) As Boolean
        Return Me.Contains(key)
    End Function

    Protected Overrides Function GetKeyForItem(item As GrobplanIntervall) As DateTime
        Return item.CollectionKey
    End Function

    ''' <summary>
    ''' Uses invariant culture with a comma separator; an empty collection yields an empty string.
    ''' </summary>
    Public Overloads Function ToString() As String
        Return ToString(True, ",")
    End Function

    Public Overloads Function ToString(useInvariantCulture As Boolean, separator As String) As String
        Dim sb As New StringBuilder
        For Each iv As GrobplanIntervall In Me
            ' The separator goes only between items, never before the first one or after the last
            ' one.
            If sb.Length > 0 Then sb.Append(separator)
            sb.Append(iv.ToString(useInvariantCulture))
        Next
        Return sb.ToString()
    End Function

    Public Function IntervallToString(useInvariantCulture As Boolean, separator As String) As String
        Dim sb As New StringBuilder
        For Each iv As GrobplanIntervall In Me
            If sb.Length > 0 Then sb.Append(separator)
            sb.Append(iv.IntervallToString(useInvariantCulture))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Returns Kalenderwochen when only weekly items exist and Arbeitstage when only working-day
    ''' items exist; a mixed or empty collection falls through to Kalenderwochen.
    ''' </summary>
    Public Function GetIntervallDauer() As GrobplanEnum.GrobplanIntervallDauer

        If Me.Items.Any(Function(p) p.IntervallDauer = GrobplanEnum.GrobplanIntervallDauer.Kalenderwochen) _
        AndAlso Not Me.Items.Any(Function(p) p.IntervallDauer = GrobplanEnum.GrobplanIntervallDauer.Arbeitstage) Then
            Return GrobplanEnum.GrobplanIntervallDauer.Kalenderwochen
        ElseIf Me.Items.Any(Function(p) p.IntervallDauer = GrobplanEnum.GrobplanIntervallDauer.Arbeitstage) _
          AndAlso Not Me.Items.Any(Function(p) p.IntervallDauer = GrobplanEnum.GrobplanIntervallDauer.Kalenderwochen) Then
            Return GrobplanEnum.GrobplanIntervallDauer.Arbeitstage
        Else

            Return GrobplanEnum.GrobplanIntervallDauer.Kalenderwochen
        End If


    End Function


End Class
