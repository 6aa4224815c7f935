' Wraps either a document line item (BelegPosition) or a parts-list entry (BelegStueckliste)
' behind one set of properties, so callers can read and write both kinds the same way. Each
' constructor stores exactly one of the two objects. Every delegating member checks whether _pos
' is Nothing: if it is, the member uses _stueck, otherwise _pos. No values are cached, so reads
' and writes go straight to the wrapped object. Calls are safe in any order until Dispose clears
' both references.
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.OfficeLine.Wawi.LagerEngine

''' <summary>
''' Callers can use istBelegPosition or istBelegStueckliste to tell which kind is wrapped. They can
''' also reach the raw object through BelegPosition or BelegStueckliste for members this wrapper
''' does not forward.
''' </summary>
Public Class AbfBelegPositionsBaseElement
    ''' <summary>
    ''' Set only by the position constructor. Every property tests this field alone to choose the
    ''' target, so _stueck is read only when this is Nothing.
    ''' </summary>
    Private _pos As BelegPosition = Nothing
    ''' <summary>
    ''' Set only by the parts-list constructor. It is dereferenced whenever _pos is Nothing, so it
    ''' must be set for any delegating member to work.
    ''' </summary>
    Private _stueck As BelegStueckliste = Nothing


    ''' <summary>
    ''' Wraps a document line item. Passing Nothing throws ArgumentNullException before any field is
    ''' set.
    ''' </summary>
    Sub New(pos As BelegPosition)

        If IsNothing(pos) Then
            Throw New System.ArgumentNullException("pos")
        ElseIf Not (IsNothing(_stueck)) Then
            Throw New OfficeLineException("Stuecklistenelement bereits zugewiesen.")
        End If

        _pos = pos
    End Sub

    ''' <summary>
    ''' Wraps a parts-list entry. Passing Nothing throws ArgumentNullException, and _pos stays
    ''' Nothing, so every property routes to this entry.
    ''' </summary>
    Sub New(stueck As BelegStueckliste)

        If IsNothing(stueck) Then
            Throw New System.ArgumentNullException("stueck")
        ElseIf Not (IsNothing(_pos)) Then
            Throw New OfficeLineException("Belegposition bereits zugewiesen.")
        End If

        _stueck = stueck
    End Sub

    ''' <summary>
    ''' True only for instances built from a BelegPosition and not yet disposed. After Dispose, both
    ''' this and istBelegStueckliste return False.
    ''' </summary>
    Public ReadOnly Property istBelegPosition As Boolean
        Get
            Return Not (IsNothing(_pos))
        End Get
    End Property

    Public ReadOnly Property istBelegStueckliste As Boolean
        Get
            Return Not (IsNothing(_stueck))
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when a parts-list entry is wrapped or after Dispose.
    ''' </summary>
    Public ReadOnly Property BelegPosition As BelegPosition
        Get
            Return _pos
        End Get
    End Property
    
    Public ReadOnly Property BelegStueckliste As BelegStueckliste
        Get
            Return _stueck
        End Get
    End Property


    ''' <summary>
    ''' Shows the dispatch pattern repeated by the properties below. A Nothing _pos selects the
    ''' parts-list entry, and the getter and setter always choose the same target.
    ''' </summary>
    Public Property Artikelart As Artikelart
        Get
            If IsNothing(_pos) Then
                Return _stueck.Artikelart
            Else
                Return _pos.Artikelart
            End If
        End Get
        Set(value As Artikelart)
            If IsNothing(_pos) Then
                _stueck.Artikelart = value
            Else
                _pos.Artikelart = value
            End If
        End Set
    End Property

    Public Property Artikelnummer As String
        Get
            If IsNothing(_pos) Then
                Return _stueck.Artikelnummer
            Else
                Return _pos.Artikelnummer
            End If
        End Get
        Set(value As String)
            If IsNothing(_pos) Then
                _stueck.Artikelnummer = value
            Else
                _pos.Artikelnummer = value
            End If
        End Set
    End Property

    Public Property AuspraegungsHandle As Integer
        Get
            If IsNothing(_pos) Then
                Return _stueck.AuspraegungsHandle
            Else
                Return _pos.AuspraegungsHandle
            End If
        End Get
        Set(value As Integer)
            If IsNothing(_pos) Then
                _stueck.AuspraegungsHandle = value
            Else
                _pos.AuspraegungsHandle = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the wrapped object's own ParameterBag instead of a copy, so changes made to the
    ''' returned bag act on that object.
    ''' </summary>
    Public ReadOnly Property Bag As ParameterBag
        Get
            If IsNothing(_pos) Then
                Return _stueck.Bag
            Else
                Return _pos.Bag
            End If
        End Get
    End Property

    Public ReadOnly Property BelegHandle As Integer
        Get
            If IsNothing(_pos) Then
                Return _stueck.BelegHandle
            Else
                Return _pos.BelegHandle
            End If
        End Get
    End Property

    Public Property Bezeichnung1 As String
        Get
            If IsNothing(_pos) Then
                Return _stueck.Bezeichnung1
            Else
                Return _pos.Bezeichnung1
            End If
        End Get
        Set(value As String)
            If IsNothing(_pos) Then
                _stueck.Bezeichnung1 = value
            Else
                _pos.Bezeichnung1 = value
            End If
        End Set
    End Property


    Public Property Bezeichnung2 As String
        Get
            If IsNothing(_pos) Then
                Return _stueck.Bezeichnung2
            Else
                Return _pos.Bezeichnung2
            End If
        End Get
        Set(value As String)
            If IsNothing(_pos) Then
                _stueck.Bezeichnung2 = value
            Else
                _pos.Bezeichnung2 = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Passes the Short flag through unchanged on both sides. HatChargenPflicht below is a separate
    ''' read-only Boolean taken from the same wrapped object.
    ''' </summary>
    Public Property ChargenPflicht As Short
        Get
            If IsNothing(_pos) Then
                Return _stueck.ChargenPflicht
            Else
                Return _pos.ChargenPflicht
            End If
        End Get
        Set(value As Short)
            If IsNothing(_pos) Then
                _stueck.ChargenPflicht = value
            Else
                _pos.ChargenPflicht = value
            End If
        End Set
    End Property

    Public Property Einzelpreis As Decimal
        Get
            If IsNothing(_pos) Then
                Return _stueck.Einzelpreis
            Else
                Return _pos.Einzelpreis
            End If
        End Get
        Set(value As Decimal)
            If IsNothing(_pos) Then
                _stueck.Einzelpreis = value
            Else
                _pos.Einzelpreis = value
            End If
        End Set
    End Property

    Public Property Entnahmeverfahren As String
        Get
            If IsNothing(_pos) Then
                Return _stueck.Entnahmeverfahren
            Else
                Return _pos.Entnahmeverfahren
            End If
        End Get
        Set(value As String)
            If IsNothing(_pos) Then
                _stueck.Entnahmeverfahren = value
            Else
                _pos.Entnahmeverfahren = value
            End If

        End Set
    End Property

    ''' <summary>
    ''' Read-only here even though the wrapped objects expose it. Changes to it have to go through
    ''' the BelegPosition or BelegStueckliste properties.
    ''' </summary>
    Public ReadOnly Property Erfassungsart As Erfassungsart
        Get
            If IsNothing(_pos) Then
                Return _stueck.Erfassungsart
            Else
                Return _pos.Erfassungsart
            End If
        End Get
    End Property

    ''' <summary>
    ''' Handle, HandleReferenz and BelegHandle are read-only identifiers forwarded as Integer from
    ''' whichever object is wrapped.
    ''' </summary>
    Public ReadOnly Property Handle As Integer
        Get
            If IsNothing(_pos) Then
                Return _stueck.Handle
            Else
                Return _pos.Handle
            End If
        End Get
    End Property

    Public ReadOnly Property HandleReferenz As Integer
        Get
            If IsNothing(_pos) Then
                Return _stueck.HandleReferenz
            Else
                Return _pos.HandleReferenz
            End If
        End Get
    End Property


    Public ReadOnly Property HatChargenPflicht As Boolean
        Get
            If IsNothing(_pos) Then
                Return _stueck.HatChargenPflicht
            Else
                Return _pos.HatChargenPflicht
            End If
        End Get
    End Property

    Public Property HatLagerfuehrung As Boolean
        Get
            If IsNothing(_pos) Then
                Return _stueck.HatLagerfuehrung
            Else
                Return _pos.HatLagerfuehrung
            End If
        End Get
        Set(value As Boolean)
            If IsNothing(_pos) Then
                _stueck.HatLagerfuehrung = value
            Else
                _pos.HatLagerfuehrung = value
            End If
        End Set
    End Property


    Public Property HatLagerplatzzuordnung As Boolean
        Get
            If IsNothing(_pos) Then
                Return _stueck.HatLagerplatzzuordnung
            Else
                Return _pos.HatLagerplatzzuordnung
            End If
        End Get
        Set(value As Boolean)
            If IsNothing(_pos) Then
                _stueck.HatLagerplatzzuordnung = value
            Else
                _pos.HatLagerplatzzuordnung = value
            End If
        End Set
    End Property

    Public ReadOnly Property HatSeriennummernPflicht As Boolean
        Get
            If IsNothing(_pos) Then
                Return _stueck.HatSeriennummernPflicht
            Else
                Return _pos.HatSeriennummernPflicht
            End If
        End Get
    End Property

    Public Property IstEinzelpreisManuell As Boolean
        Get
            If IsNothing(_pos) Then
                Return _stueck.IstEinzelpreisManuell
            Else
                Return _pos.IstEinzelpreisManuell
            End If
        End Get
        Set(value As Boolean)
            If IsNothing(_pos) Then
                _stueck.IstEinzelpreisManuell = value
            Else
                _pos.IstEinzelpreisManuell = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Hands out and replaces the storage-location collection object itself. A setter call swaps
    ''' the whole collection on the wrapped object.
    ''' </summary>
    Public Property Lagerplatz As LagerPositionCollection
        Get
            If IsNothing(_pos) Then
                Return _stueck.Lagerplatz
            Else
                Return _pos.Lagerplatz
            End If
        End Get
        Set(value As LagerPositionCollection)
            If IsNothing(_pos) Then
                _stueck.Lagerplatz = value
            Else
                _pos.Lagerplatz = value
            End If
        End Set
    End Property


    ''' <summary>
    ''' Maps to different members depending on the wrapped type. For a line item it reads and writes
    ''' Menge, but for a parts-list entry it uses MengeBasis. On a parts-list entry, setting Menge
    ''' to 5 therefore also makes MengeBasis read 5, and the reverse holds too.
    ''' </summary>
    Public Property Menge As Decimal
        Get
            If IsNothing(_pos) Then
                Return _stueck.MengeBasis
            Else
                Return _pos.Menge
            End If
        End Get
        Set(value As Decimal)
            If IsNothing(_pos) Then
                _stueck.MengeBasis = value
            Else
                _pos.Menge = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Uses MengeBasis on both kinds. For a line item this can differ from Menge, but for a
    ''' parts-list entry it is the same value as Menge.
    ''' </summary>
    Public Property MengeBasis As Decimal
        Get
            If IsNothing(_pos) Then
                Return _stueck.MengeBasis
            Else
                Return _pos.MengeBasis
            End If
        End Get
        Set(value As Decimal)
            If IsNothing(_pos) Then
                _stueck.MengeBasis = value
            Else
                _pos.MengeBasis = value
            End If
        End Set
    End Property

    Public Property MengeBasisNks As Short
        Get
            If IsNothing(_pos) Then
                Return _stueck.MengeBasisNks
            Else
                Return _pos.MengeBasisNks
            End If
        End Get
        Set(value As Short)
            If IsNothing(_pos) Then
                _stueck.MengeBasisNks = value
            Else
                _pos.MengeBasisNks = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Private and only meaningful for parts-list entries. For a line item the getter returns 0 and
    ''' the setter discards the value, so line items never get a factor through this wrapper.
    ''' </summary>
    Private Property MengeFaktor As Decimal
        Get
            If IsNothing(_pos) Then
                Return _stueck.MengeFaktor
            Else
                ' Line items get a fixed 0 here, never a value read from _pos.
                Return 0
            End If
        End Get
        Set(value As Decimal)
            ' Only the parts-list branch stores anything. The empty Else means a write does
            ' nothing when a line item is wrapped.
            If IsNothing(_pos) Then
                _stueck.MengeFaktor = value
            Else

            End If
        End Set
    End Property

    Public Property MengeLagerNks As Short
        Get
            If IsNothing(_pos) Then
                Return _stueck.MengeLagerNks
            Else
                Return _pos.MengeLagerNks
            End If
        End Get
        Set(value As Short)
            If IsNothing(_pos) Then
                _stueck.MengeLagerNks = value
            Else
                _pos.MengeLagerNks = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The parts-list member is named MengeneinheitBasis, while the line-item member is
    ''' BasisMengeneinheit. Both are the base unit, so they are mapped to each other.
    ''' </summary>
    Public Property BasisMengeneinheit As String
        Get
            If IsNothing(_pos) Then
                Return _stueck.MengeneinheitBasis
            Else
                Return _pos.BasisMengeneinheit
            End If
        End Get
        Set(value As String)
            If IsNothing(_pos) Then
                _stueck.MengeneinheitBasis = value
            Else
                _pos.BasisMengeneinheit = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Exposed as Integer for both kinds, but a line item stores a Short, so the setter narrows the
    ''' value.
    ''' </summary>
    Public Property Preiseinheit As Integer
        Get
            If IsNothing(_pos) Then
                Return _stueck.Preiseinheit
            Else
                Return _pos.Preiseinheit
            End If
        End Get
        Set(value As Integer)
            If IsNothing(_pos) Then
                _stueck.Preiseinheit = value
            Else
                ' CShort throws OverflowException for values outside -32768 to 32767. For example,
                ' 100 is stored, but 40000 fails on a line item even though a parts-list entry
                ' would accept it.
                _pos.Preiseinheit = CShort(value)
            End If
        End Set
    End Property

    Public ReadOnly Property Preisquotient As Integer
        Get
            If IsNothing(_pos) Then
                Return _stueck.Preisquotient
            Else
                Return _pos.Preisquotient
            End If
        End Get
    End Property


    Public Property SeriennummernPflicht As Short
        Get
            If IsNothing(_pos) Then
                Return _stueck.SeriennummernPflicht
            Else
                Return _pos.SeriennummernPflicht
            End If
        End Get
        Set(value As Short)
            If IsNothing(_pos) Then
                _stueck.SeriennummernPflicht = value
            Else
                _pos.SeriennummernPflicht = value
            End If
        End Set
    End Property

    Public Property UmrechnungsfaktorLagerME As Decimal
        Get
            If IsNothing(_pos) Then
                Return _stueck.UmrechnungsfaktorLagerME
            Else
                Return _pos.UmrechnungsfaktorLagerME
            End If
        End Get
        Set(value As Decimal)
            If IsNothing(_pos) Then
                _stueck.UmrechnungsfaktorLagerME = value
            Else
                _pos.UmrechnungsfaktorLagerME = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' For a parts-list entry this maps to Roherloes. For a line item it maps to VKRoherloes, the
    ''' position's gross-profit member under a different name.
    ''' </summary>
    Public Property Roherloes As Decimal
        Get
            If IsNothing(_pos) Then
                Return _stueck.Roherloes
            Else
                Return _pos.VKRoherloes
            End If
        End Get
        Set(value As Decimal)
            If IsNothing(_pos) Then
                _stueck.Roherloes = value
            Else
                _pos.VKRoherloes = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gives the nested parts list under the same name for both kinds. The parts-list entry calls
    ''' it Stuecklisten, the line item calls it Stueckliste, and the setter replaces the whole
    ''' collection.
    ''' </summary>
    Public Property Stueckliste As BelegStuecklisteCollection
        Get
            If IsNothing(_pos) Then
                Return _stueck.Stuecklisten
            Else
                Return _pos.Stueckliste
            End If
        End Get
        Set(value As BelegStuecklisteCollection)
            If IsNothing(_pos) Then
                _stueck.Stuecklisten = value
            Else
                _pos.Stueckliste = value
            End If
        End Set
    End Property


    Public Property Stuecklistentyp As Stuecklistentyp
        Get
            If IsNothing(_pos) Then
                Return _stueck.Stuecklistentyp
            Else
                Return _pos.Stuecklistentyp
            End If
        End Get
        Set(value As Stuecklistentyp)
            If IsNothing(_pos) Then
                _stueck.Stuecklistentyp = value
            Else
                _pos.Stuecklistentyp = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only line items carry a quantity kind.
    ''' </summary>
    Public ReadOnly Property Mengenart As ArtikelMengenart
        Get
            If IsNothing(_pos) Then
                ' A parts-list entry gets Nothing, which is the type's default value, and not a
                ' value taken from _stueck.
                Return Nothing
            Else
                Return _pos.Mengenart
            End If
        End Get
    End Property

    ''' <summary>
    ''' Read-only. For a parts-list entry it returns the base unit, the same as BasisMengeneinheit.
    ''' For a line item it returns the position's own unit, which can differ from its base unit.
    ''' </summary>
    Public ReadOnly Property Mengeneinheit As String
        Get
            If IsNothing(_pos) Then
                Return _stueck.MengeneinheitBasis
            Else
                Return _pos.Mengeneinheit
            End If
        End Get
    End Property


    ''' <summary>
    ''' Only drops both references and calls nothing on the wrapped objects. After this, _pos is
    ''' Nothing, so every delegating property dereferences the also-cleared _stueck and throws
    ''' NullReferenceException. Only the ist... flags and the two raw-object properties still
    ''' answer.
    ''' </summary>
    Public Sub Dispose()
        _pos = Nothing
        _stueck = Nothing
    End Sub
End Class
