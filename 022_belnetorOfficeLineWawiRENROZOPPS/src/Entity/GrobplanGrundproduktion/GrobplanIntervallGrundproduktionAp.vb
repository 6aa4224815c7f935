Imports belnetor.OfficeLine.Wawi.RENROZO.PPS.Grobplan.DataAccess

Namespace Entity.GrobplanGrundproduktion
    ''' <summary>
    ''' One workplace row of an interval. Its capacity is derived from the total capacity, the
    ''' conversion factor and the piece time, and is recomputed whenever either of the last two is
    ''' set.
    ''' </summary>
    Public Class GrobplanIntervallGrundproduktionAp
        Private _parent As GrobplanIntervallGrundproduktion
        Private _arbeitsplatz As String
        Private _arbeitsplatzMatchcode As String
        Private _arbeitsgangnummer As String
        Private _stueckzeit As Decimal
        Private _umrechnungsfaktor As Decimal
        Private _grundproduktionsmenge As Decimal
        Private _produktionsKapazitaet As Decimal
        Private _id As Integer
        Private _collectionKey As String


        Public ReadOnly Property PosType() As Integer
            Get
                Return 1
            End Get
        End Property

        Public ReadOnly Property Parent() As GrobplanIntervallGrundproduktion
            Get
                Return _parent
            End Get
        End Property

        Public ReadOnly Property Arbeitsplatz() As String
            Get
                Return _arbeitsplatz
            End Get
        End Property

        Public ReadOnly Property ArbeitsplatzMatchcode() As String
            Get
                ' The value is looked up once and then kept. An empty lookup result causes a new
                ' database lookup on every read.
                If String.IsNullOrEmpty(_arbeitsplatzMatchcode) Then
                    Dim filter As String = String.Format("Mandant = {0} AND Arbeitsplatznummer = {1}", Me.Parent.Man.Id, Renlarex.Core.Tools.SqlStrings.ToSqlString(Arbeitsplatz))
                    _arbeitsplatzMatchcode = Me.Parent.Man.MainDevice.GenericConnection.Lookup.GetString("Matchcode", "dbo.ELBELORPpsArbeitsplaetze WITH (ReadUnCommitted)", filter)
                End If
                Return _arbeitsplatzMatchcode
            End Get
        End Property

        Public ReadOnly Property Arbeitsgangnummer() As String
            Get
                If String.IsNullOrEmpty(_arbeitsgangnummer) Then
                    Dim filter As String = String.Format("Mandant = {0} AND Arbeitsplatznummer = {1}", Me.Parent.Man.Id, Renlarex.Core.Tools.SqlStrings.ToSqlString(Arbeitsplatz))
                    _arbeitsgangnummer = Me.Parent.Man.MainDevice.GenericConnection.Lookup.GetString("USER_Arbeitsgangnummer", "dbo.ELBELORPpsArbeitsplaetze WITH (ReadUnCommitted)", filter)
                End If
                Return _arbeitsgangnummer
            End Get
        End Property

        Public Property Stueckzeit() As Decimal
            Get
                Return _stueckzeit
            End Get
            Set(ByVal value As Decimal)
                ' Every assignment marks the parent and, when Stueckzeit > 0, reads the total
                ' capacity from the data provider again.
                Me.Parent.Dirty = True
                _stueckzeit = value
                RecalcProduktionskapazitaet()
            End Set
        End Property

        Public Property Umrechnungsfaktor() As Decimal
            Get
                Return _umrechnungsfaktor
            End Get
            Set(ByVal value As Decimal)
                Me.Parent.Dirty = True
                _umrechnungsfaktor = value
                RecalcProduktionskapazitaet()
            End Set
        End Property

        Public Property Grundproduktionsmenge() As Decimal
            Get
                Return _grundproduktionsmenge
            End Get
            Friend Set(ByVal value As Decimal)
                _grundproduktionsmenge = value
            End Set
        End Property

        Public ReadOnly Property Produktionskapazitaet() As Decimal
            Get
                Return _produktionsKapazitaet
            End Get
        End Property

        Public Property ID() As Integer
            Get
                Return _id
            End Get
            Set(ByVal value As Integer)
                _id = value
            End Set
        End Property

        Public Property CollectionKey() As String
            Get
                ' A key whose ToInt32 value is zero or less is replaced by ID. ID must therefore
                ' be assigned before the key is first read, which the collection's Add does.
                If Renlarex.Core.Tools.ConversionHelper.ToInt32(_collectionKey) <= 0 Then
                    _collectionKey = Me.ID.ToString
                End If
                Return _collectionKey
            End Get
            Set(ByVal value As String)
                _collectionKey = value
            End Set
        End Property


        Public Sub New()
            ' not needed
        End Sub

        Public Sub New(ByVal arbeitsplatz As String, ByVal parent As GrobplanIntervallGrundproduktion, ByVal loadDetails As Boolean)
            If parent Is Nothing Then
                Throw New ArgumentNullException(NameOf(parent))
            End If
            Me._parent = parent
            _arbeitsplatz = arbeitsplatz
            ' With an empty workplace no master data is loaded, and capacity stays 0.
            If String.IsNullOrEmpty(arbeitsplatz) Then
                Exit Sub
            End If
            If loadDetails = True Then
                Me.LoadDetailsFromStammdaten()
            End If
        End Sub

        Public Sub SetArbeitsplatz(ByVal ap As String)
            _arbeitsplatz = ap
            ' The cached lookups are cleared so that LoadDetailsFromStammdaten reads the operation
            ' number of the new workplace.
            _arbeitsgangnummer = String.Empty
            _arbeitsplatzMatchcode = String.Empty
            Me.LoadDetailsFromStammdaten()
            Me.Parent.Dirty = True
        End Sub

        Public Function Clone(ByVal myParent As GrobplanIntervallGrundproduktion) As GrobplanIntervallGrundproduktionAp
            ' Only the workplace, piece time and factor are copied. ID, key and
            ' Grundproduktionsmenge are not, and capacity is recomputed for myParent's interval.
            Dim item As GrobplanIntervallGrundproduktionAp = New GrobplanIntervallGrundproduktionAp(Me.Arbeitsplatz, myParent, False)
            item.Stueckzeit = Me.Stueckzeit
            item.Umrechnungsfaktor = Me.Umrechnungsfaktor
            Return item
        End Function

        Public Overloads Function ToString() As String
            Return String.Format("{0}:{1}", Parent.Intervall.ToString(), Arbeitsplatz)
        End Function

        Private Sub RecalcProduktionskapazitaet()
            _produktionsKapazitaet = 0
            ' A piece time of zero or less gives capacity 0 and avoids a division by zero.
            If Me.Stueckzeit <= 0 Then
                Exit Sub
            End If
            Dim gesamtKapa As Decimal = GrobplanDataProvider.ReadGesamtKapazitaet(Parent.Man, _arbeitsplatz, Me.Parent.Intervall.Intervall, Me.Parent.Intervall.IntervallDauer)
            ' Example: total capacity 2400, factor 1.5 and piece time 4 give 2400 * 1.5 / 4 = 900.
            _produktionsKapazitaet = (gesamtKapa * Me.Umrechnungsfaktor) / Me.Stueckzeit
        End Sub

        Private Sub LoadDetailsFromStammdaten()
            _produktionsKapazitaet = 0
            Dim filter As String = String.Format("Mandant = {0} AND Arbeitsgangnummer = {1}", Me.Parent.Man.Id, Renlarex.Core.Tools.SqlStrings.ToSqlString(Arbeitsgangnummer))
            Me.Umrechnungsfaktor = Me.Parent.Man.MainDevice.GenericConnection.Lookup.GetDecimal("Umrechnungsfaktor", "dbo.ELBELORPpsArbeitsgaenge WITH (ReadUnCommitted)", filter)
            ' A factor of 0 is replaced by 1 so it cannot zero the capacity.
            If Me.Umrechnungsfaktor = 0 Then
                Me.Umrechnungsfaktor = 1
            End If
            ' Stueckzeit is set last, so the final recompute uses the corrected factor.
            Me.Stueckzeit = Me.Parent.Man.MainDevice.GenericConnection.Lookup.GetDecimal("Stueckzeit", "dbo.ELBELORPpsArbeitsgaenge WITH (ReadUnCommitted)", filter)
        End Sub
    End Class


End Namespace
