Imports Renlarex.OfficeLine.Engine
Imports belnetor.OfficeLine.Wawi.RENROZO.PPS.Grobplan.DataAccess


Namespace Entity.GrobplanGrundproduktion
    ''' <summary>
    ''' One planning interval of base production. The constructors load the stored minimum stock,
    ''' fine-plan receipt, memo and workplace rows from the database.
    ''' </summary>
    Public Class GrobplanIntervallGrundproduktion
        Dim _dirty As Boolean
        Private _man As Mandant
        Private _intervall As GrobplanIntervall
        Private _collectionKey As String
        Private _mengeneinheit As String
        Private _mengeneinheitDezimalstellen As Short
        Private _bestandIntervallanfang As Decimal
        Private _zugangFeinplan As Decimal
        Private _memo As String
        Private _mindestbestand As Decimal
        Private _grobPlanIntervallGrundproduktionApCol As GrobplanIntervallGrundproduktionApCollection
        Private _grobPlanIntervallGrundproduktionApIndustrie As GrobplanIntervallGrundproduktionApCollection

        Public Sub New()
            ' not needed
        End Sub

        ''' <summary>
        ''' man is required. intervall is not checked, so Nothing fails at the Clone call.
        ''' </summary>
        Public Sub New(ByVal man As Mandant, ByVal intervall As GrobplanIntervall)
            If man Is Nothing Then
                Throw New ArgumentNullException("man")
            End If
            _man = man
            _intervall = intervall.Clone
            Me.InitKalenderwocheDetails()
        End Sub

        Public Sub New(ByVal man As Mandant, ByVal intervall As Date)
            If man Is Nothing Then
                Throw New ArgumentNullException("man")
            End If
            _man = man
            _intervall = New GrobplanIntervall(intervall)
            Me.InitKalenderwocheDetails()
        End Sub

        Public Sub New(ByVal man As Mandant, ByVal kalenderwoche As Integer)
            If man Is Nothing Then
                Throw New ArgumentNullException("man")
            End If
            _man = man
            _intervall = New GrobplanIntervall(kalenderwoche)
            Me.InitKalenderwocheDetails()
        End Sub

        Public Property Dirty() As Boolean
            Get
                Return False
            End Get
            Set(ByVal value As Boolean)
                _dirty = value
            End Set
        End Property

        Public ReadOnly Property Man() As Mandant
            Get
                Return _man
            End Get
        End Property

        Public ReadOnly Property Intervall() As GrobplanIntervall
            Get
                Return _intervall
            End Get
        End Property

        Public Property CollectionKey() As String
            Get
                ' The key is taken from the interval text on first read and then kept. Setting an
                ' empty string makes the next read take it from the interval again.
                If String.IsNullOrEmpty(_collectionKey) = True Then
                    _collectionKey = _intervall.ToString
                End If
                Return _collectionKey
            End Get
            Set(ByVal value As String)
                _collectionKey = value
            End Set
        End Property

        Public Property Mengeneinheit() As String
            Get
                Return _mengeneinheit
            End Get
            Friend Set(ByVal value As String)
                _mengeneinheit = value
            End Set
        End Property

        Public Property MengeneinheitDezimalstellen() As Short
            Get
                Return _mengeneinheitDezimalstellen
            End Get
            Friend Set(ByVal value As Short)
                _mengeneinheitDezimalstellen = value
            End Set
        End Property

        Public ReadOnly Property Grundproduktionsmenge() As Decimal
            Get
                Dim gpm As Decimal = 0
                ' This sums GrobplanIntervallGrundproduktionApCollection, not the Industrie
                ' collection that Produktionskapazitaet uses. The result is 0 when the collection
                ' is empty.
                For Each grundproduktionAp As GrobplanIntervallGrundproduktionAp In GrobplanIntervallGrundproduktionApCollection
                    gpm = gpm + grundproduktionAp.Grundproduktionsmenge
                Next
                Return gpm
            End Get
        End Property

        Public Property BestandIntervallanfang() As Decimal
            Get
                Return _bestandIntervallanfang
            End Get
            Set(ByVal value As Decimal)
                _bestandIntervallanfang = value
            End Set
        End Property

        Public Property ZugangFeinplan() As Decimal
            Get
                Return _zugangFeinplan
            End Get
            Set(ByVal value As Decimal)
                Me._dirty = True
                _zugangFeinplan = value
            End Set
        End Property

        Public Property Memo() As String
            Get
                Return _memo
            End Get
            Set(ByVal value As String)
                _memo = value
            End Set
        End Property

        Public Property Mindestbestand() As Decimal
            Get
                Return _mindestbestand
            End Get
            Set(ByVal value As Decimal)
                Me._dirty = True
                _mindestbestand = value
            End Set
        End Property

        ''' <summary>
        ''' Wenn Mindestbestand - (BestandIntervallanfang - Grundproduktionsmenge) &lt;= 0 => 0 wählen.
        ''' </summary>
        Public ReadOnly Property GrundproduktionsmengeEmpfohlen() As Decimal
            Get
                ' Example: Mindestbestand 100, opening stock 80 and base production 30 give 100 -
                ' (80 - 30) = 50. With an opening stock of 200 the result would be -70, which is
                ' clamped to 0.
                Return Math.Max(0, Me.Mindestbestand - (Me.BestandIntervallanfang - Me.Grundproduktionsmenge))
            End Get
        End Property

        Public ReadOnly Property DifferenzZugangFeinplanGrundproduktionsmengeEmpfohlen() As Decimal
            Get
                ' A positive value means the fine-plan receipt is above the recommended amount.
                Return ZugangFeinplan - GrundproduktionsmengeEmpfohlen
            End Get
        End Property

        Public ReadOnly Property ProduktionskapazitaetVerfuegbarMenge() As Decimal
            Get
                ' This goes negative when the recommended amount exceeds the summed capacity.
                Return Me.Produktionskapazitaet - Me.GrundproduktionsmengeEmpfohlen
            End Get
        End Property

        Public ReadOnly Property Produktionskapazitaet() As Decimal
            Get
                Dim gpm As Decimal = 0
                For Each grundproduktionAp As GrobplanIntervallGrundproduktionAp In GrobplanIntervallGrundproduktionApIndustrieCollection
                    gpm = gpm + grundproduktionAp.Produktionskapazitaet
                Next
                Return gpm
            End Get
        End Property

        Public ReadOnly Property ToStringProduktionskapazitaetArbeitsplaetze() As String
            Get
                Dim gpm As System.Text.StringBuilder = New System.Text.StringBuilder
                For Each grundproduktionAp As GrobplanIntervallGrundproduktionAp In GrobplanIntervallGrundproduktionApIndustrieCollection
                    If gpm.Length > 0 Then
                        gpm.Append(", ")
                    End If
                    gpm.Append(grundproduktionAp.Arbeitsplatz)
                    ' Produces text like "AP1 (12.5), AP2 (3)". Capacity is rounded to the unit's
                    ' decimal places with Math.Round's default to-even rounding, and the number is
                    ' formatted in the current culture.
                    gpm.AppendFormat(" ({0})", Math.Round(grundproduktionAp.Produktionskapazitaet, Me.MengeneinheitDezimalstellen))
                Next
                Return gpm.ToString
            End Get
        End Property

        Public ReadOnly Property GrobplanIntervallGrundproduktionApCollection() As GrobplanIntervallGrundproduktionApCollection
            Get
                If _grobPlanIntervallGrundproduktionApCol Is Nothing Then
                    _grobPlanIntervallGrundproduktionApCol = New GrobplanIntervallGrundproduktionApCollection
                End If
                Return _grobPlanIntervallGrundproduktionApCol
            End Get
        End Property

        ''' <summary>
        ''' enthält alle Arbeitsplätze mit gültiger Fertigungstechnologie.
        ''' </summary>
        Public ReadOnly Property GrobplanIntervallGrundproduktionApIndustrieCollection() As GrobplanIntervallGrundproduktionApCollection
            Get
                If _grobPlanIntervallGrundproduktionApIndustrie Is Nothing Then
                    _grobPlanIntervallGrundproduktionApIndustrie = New GrobplanIntervallGrundproduktionApCollection
                End If
                Return _grobPlanIntervallGrundproduktionApIndustrie
            End Get
        End Property

#Region "Methoden"

        ''' <summary>
        ''' The order matters: the stored values come first, then the fallback for the receipt, then
        ''' the workplace rows.
        ''' </summary>
        Private Sub InitKalenderwocheDetails()
            ' Grobplandaten lesen
            Try
                Using dr = GrobplanSql.KalenderwochenDetailsSelect(Me.Man, Me.Intervall).ExecuteReader
                    While dr.Read
                        ' Feinplan-Menge kann überschrieben werden, deshalb wird die Menge berechnet und nur bei Bedarf der Wert angepasst.
                        Me._mindestbestand = dr.GetDecimal("Mindestbestand")
                        Me._zugangFeinplan = dr.GetDecimal("ZugangLtFeinplan")
                        Me._memo = dr.GetString("Memo")
                    End While
                End Using
            Catch ex As Exception
                Throw
            End Try

            ' A negative stored receipt is replaced by the amount from the movement table. If that
            ' query returns no row, the negative value stays.
            If Me._zugangFeinplan < 0 Then
                ' Feinplanmenge aus Bewegungstabelle auslesen
                Try
                    Using dr As Renlarex.OfficeLine.Data.IGenericReader = GrobplanSql.GrundproduktionZugangLtFeinplanSelect(Man, Intervall).ExecuteReader()
                        While dr.Read()
                            Me._zugangFeinplan = dr.GetDecimal("Menge")
                        End While
                    End Using
                Catch ex As Exception
                    Throw
                End Try
            End If


            ' Daten zu Grundproduktionsarbeitsplätzen laden
            Try
                Using dr = GrobplanSql.KalenderwochenDetailsApSelect(Me.Man, Me.Intervall.Intervall).ExecuteReader
                    While dr.Read
                        ' loadDetails is False, so piece time and factor come from this row rather
                        ' than from master data. Each setter recomputes capacity, so the value set
                        ' last (Umrechnungsfaktor) decides the final capacity.
                        Dim grundproduktionAp As New GrobplanIntervallGrundproduktionAp(dr.GetString("Arbeitsplatznummer"), Me, False)
                        grundproduktionAp.Stueckzeit = dr.GetDecimal("Stueckzeit")
                        grundproduktionAp.Umrechnungsfaktor = dr.GetDecimal("Umrechnungsfaktor")
                        ' Rows go only into the Industrie collection.
                        ' GrobplanIntervallGrundproduktionApCollection stays empty here, so
                        ' Grundproduktionsmenge starts at 0.
                        Me.GrobplanIntervallGrundproduktionApIndustrieCollection.Add(grundproduktionAp)
                    End While
                End Using
            Catch ex As Exception
                Throw
            End Try

        End Sub

#End Region

    End Class
End Namespace
