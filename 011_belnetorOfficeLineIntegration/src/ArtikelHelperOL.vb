' Loads one article's master data for a client (Mandant) from ELBELORArtikel when constructed,
' keeps it in private fields and exposes it through properties. Quantities are converted between
' the base unit and the storage, sales and packaging units with the loaded factors and decimal
' places through ArtikelMengen.Transform. Stock bookings for bills of materials are built by
' walking HandelStuecklistenSet, creating a new helper per component and recursing into nested
' macro lists. User-defined fields and the component list are loaded on first use and cached.
' Errors collect in one ApplicationStateInfo, which a caller may pass in and which is handed on to
' every component helper.
Imports Renlarex.OfficeLine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.Core.Tools

Public Class ArtikelHelperOL
    ''' <summary>
    ''' Client context; every query filters on its Id. The constructor rejects Nothing, so later
    ''' members never check it.
    ''' </summary>
    Private _man As Renlarex.OfficeLine.Engine.Mandant
    ''' <summary>
    ''' Error sink. It is set in the constructor and shared with component helpers created in
    ''' FillLagerbuchungen4HandelStueckliste.
    ''' </summary>
    Private _errors As ApplicationStateInfo
    Private _artikelnummer As String
    Private _auspraegungId As Integer
    ''' <summary>
    ''' Conversion factors from the article row. Init replaces a stored 0 with 1, but the public
    ''' setters for the VK and VPVK factors accept any value, including 0.
    ''' </summary>
    Private _umrechnungsfaktorLME As Decimal
    Private _umrechnungsfaktorVK As Decimal
    Private _umrechnungsfaktorVPVK As Decimal
    Private _bestellartikel As Boolean
    Private _verkaufsartikel As Boolean
    Private _fertigungsartikel As Boolean
    ''' <summary>
    ''' Decimal places passed to ArtikelMengen.Transform for the matching unit. The VK value also
    ''' serves both packaging conversions.
    ''' </summary>
    Private _dezimalstellenBasis As Short
    Private _dezimalstellenLager As Short
    Private _dezimalstellenVK As Short
    Private _lagerfuehrung As Boolean
    ''' <summary>
    ''' Read with GetInt16 in Init and widened to Int32.
    ''' </summary>
    Private _chargenpflicht As Int32
    Private _nachweispflicht As Int32
    Private _matchcode As String
    Private _bezeichnung1 As String
    Private _bezeichnung2 As String
    Private _basismengeneinheit As String
    Private _lagermengeneinheit As String
    Private _verkaufsmengeneinheit As String
    Private _verpackungseinheitVK As String
    ''' <summary>
    ''' Decides what HandelStuecklistenSet returns.
    ''' </summary>
    Private _stuecklistentyp As Stuecklistentyp
    Private _userProperties As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
    ''' <summary>
    ''' Cache for HandelStuecklistenSet. It stays Nothing until a list type produces a set.
    ''' </summary>
    Private _stuecklisten As Renlarex.OfficeLine.Data.Entities.Main.ArtikelStuecklisteSet
    Private _platzID As Integer
    Private _lagerplatzzuordnung As Boolean
    Private _artikelgruppe As String

#Region "Properties"
    ''' <summary>
    ''' Shadows rather than Overrides, so a call through an Object reference still uses
    ''' Object.ToString. For article "A100" with variant 3 this returns "A100:3"; with no article
    ''' number it returns the base text.
    ''' </summary>
    Public Shadows Function ToString() As String
        If String.IsNullOrEmpty(_artikelnummer) Then
            Return MyBase.ToString
        End If

        Return String.Format("{0}:{1}", _artikelnummer, _auspraegungId)
    End Function

    Public ReadOnly Property Artikelnummer() As String
        Get
            Return _artikelnummer
        End Get
    End Property

    Public ReadOnly Property AuspraegungId() As Integer
        Get
            Return _auspraegungId
        End Get
    End Property

    Public ReadOnly Property Bestellartikel() As Boolean
        Get
            Return _bestellartikel
        End Get
    End Property

    Public ReadOnly Property Verkaufsartikel() As Boolean
        Get
            Return _verkaufsartikel
        End Get
    End Property

    Public ReadOnly Property Fertigungsartikel() As Boolean
        Get
            Return _fertigungsartikel
        End Get
    End Property

    Public ReadOnly Property DezimalstellenBasis() As Short
        Get
            Return _dezimalstellenBasis
        End Get
    End Property

    Public ReadOnly Property DezimalstellenLager() As Short
        Get
            Return _dezimalstellenLager
        End Get
    End Property

    ''' <summary>
    ''' Writable, so a caller can change the rounding used by GetMengeBasis and GetMenge for both
    ''' packaging units after Init.
    ''' </summary>
    Public Property DezimalstellenVK() As Short
        Get
            Return _dezimalstellenVK
        End Get
        Set(Value As Short)
            _dezimalstellenVK = Value
        End Set
    End Property

    Public ReadOnly Property Matchcode() As String
        Get
            Return _matchcode
        End Get
    End Property

    Public ReadOnly Property Bezeichnung1() As String
        Get
            Return _bezeichnung1
        End Get
    End Property

    Public ReadOnly Property Bezeichnung2() As String
        Get
            Return _bezeichnung2
        End Get
    End Property

    Public ReadOnly Property Chargenpflicht() As Int32
        Get
            Return _chargenpflicht
        End Get
    End Property

    Public ReadOnly Property Nachweispflicht() As Int32
        Get
            Return _nachweispflicht
        End Get
    End Property


    Public ReadOnly Property Lagerfuehrung() As Boolean
        Get
            Return _lagerfuehrung
        End Get
    End Property

    Public ReadOnly Property Basismengeneinheit() As String
        Get
            Return _basismengeneinheit
        End Get
    End Property

    Public ReadOnly Property Lagermengeneinheit() As String
        Get
            Return _lagermengeneinheit
        End Get
    End Property

    ''' <summary>
    ''' Setters replace the loaded value and thereby change what HatVerkaufsmengeneinheit reports.
    ''' </summary>
    Public Property Verkaufsmengeneinheit() As String
        Get
            Return _verkaufsmengeneinheit
        End Get
        Set(ByVal Value As String)
            _verkaufsmengeneinheit = Value
        End Set
    End Property

    Public Property VerpackungseinheitVK() As String
        Get
            Return _verpackungseinheitVK
        End Get
        Set(ByVal Value As String)
            _verpackungseinheitVK = Value
        End Set
    End Property

    Public ReadOnly Property UmrechnungsfaktorLME() As Decimal
        Get
            Return _umrechnungsfaktorLME
        End Get
    End Property

    ''' <summary>
    ''' Setting 0 here bypasses the 0-to-1 substitution that Init applies.
    ''' </summary>
    Public Property UmrechnungsfaktorVK() As Decimal
        Get
            Return _umrechnungsfaktorVK
        End Get
        Set(ByVal Value As Decimal)
            _umrechnungsfaktorVK = Value
        End Set
    End Property

    Public Property UmrechnungsfaktorVPVK() As Decimal
        Get
            Return _umrechnungsfaktorVPVK
        End Get
        Set(ByVal Value As Decimal)
            _umrechnungsfaktorVPVK = Value
        End Set
    End Property

    Public ReadOnly Property PlatzID As Integer
        Get
            Return _platzID
        End Get
    End Property

    Public ReadOnly Property Lagerplatzzuordnung As Boolean
        Get
            Return _lagerplatzzuordnung
        End Get
    End Property

    Public ReadOnly Property StuecklistenTyp As Stuecklistentyp
        Get
            Return _stuecklistentyp
        End Get
    End Property

    ''' <summary>
    ''' Loaded on first access from the user-defined field manager for "Artikel". Init touches it
    ''' when the row is found, so the fields are normally filled from that row.
    ''' </summary>
    Public ReadOnly Property UserProperties() As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
        Get
            If _userProperties Is Nothing Then
                _userProperties = _man.UserDefinedFieldManager.GetUserDefinedFields("Artikel")
            End If

            Return _userProperties
        End Get
    End Property

    ''' <summary>
    ''' Default property, so art("Feld") returns a field value. Any exception from the lookup is
    ''' swallowed, so an unknown name and a field whose value is Nothing both yield Nothing.
    ''' </summary>
    Default Public ReadOnly Property UserDefinedProperty(ByVal name As String) As Object
        Get
            Dim ftvp As Engine.UserDefinedField = Nothing
            Try
                ftvp = UserProperties(name)
            Catch ex As Exception
            End Try

            If Not ftvp Is Nothing Then
                Return ftvp.Value
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property HandelStuecklistenSet As Renlarex.OfficeLine.Data.Entities.Main.ArtikelStuecklisteSet
        Get
            ' Once a set has been produced it is reused; later changes in the database are not
            ' seen by this instance.
            If Not _stuecklisten Is Nothing Then
                Return _stuecklisten
            End If

            ' A trade list yields an empty set, so iterating it books nothing.
            If _stuecklistentyp = Stuecklistentyp.Handelstückliste Then
                _stuecklisten = New Renlarex.OfficeLine.Data.Entities.Main.ArtikelStuecklisteSet()
                Return _stuecklisten
            End If

            ' Only a macro list loads its components from the database. Any other type leaves the
            ' cache Nothing, so the checks repeat on every access.
            If _stuecklistentyp = Stuecklistentyp.Makrostückliste Then
                _stuecklisten = _man.MainDevice.Entities.ArtikelStueckliste.GetList(_artikelnummer, _man.Id, True)
            End If

            Return _stuecklisten
        End Get
    End Property

    Public ReadOnly Property Artikelgruppe As String
        Get
            Return _artikelgruppe
        End Get
    End Property

    ''' <summary>
    ''' False when no storage unit is set, or when it equals the base unit with factor 1. Example:
    ''' base "Stk", storage "Stk", factor 1 gives False; the same units with factor 10 give True.
    ''' String.Equals compares ordinally, so "stk" against "Stk" counts as a different unit.
    ''' </summary>
    Public ReadOnly Property HatLagermengeneinheit() As Boolean
        Get
            If String.IsNullOrWhiteSpace(_lagermengeneinheit) Then
                Return False
            End If

            If String.Equals(_lagermengeneinheit, _basismengeneinheit) Then
                If _umrechnungsfaktorLME = 1 Then
                    Return False
                End If
            End If

            Return True
        End Get
    End Property

    ''' <summary>
    ''' Same rule as HatLagermengeneinheit, applied to the sales unit and the VK factor.
    ''' </summary>
    Public ReadOnly Property HatVerkaufsmengeneinheit() As Boolean
        Get
            If String.IsNullOrWhiteSpace(_verkaufsmengeneinheit) Then
                Return False
            End If

            If String.Equals(_verkaufsmengeneinheit, _basismengeneinheit) Then
                If _umrechnungsfaktorVK = 1 Then
                    Return False
                End If
            End If

            Return True
        End Get
    End Property

    ''' <summary>
    ''' A packaging unit equal to the base unit counts as absent only when both the VK and the VPVK
    ''' factor are 1. Example: VK 1 and VPVK 6 give True.
    ''' </summary>
    Public ReadOnly Property HatVerpackungsmengeneinheit() As Boolean
        Get
            If String.IsNullOrWhiteSpace(_verpackungseinheitVK) Then
                Return False
            End If

            If String.Equals(_verpackungseinheitVK, _basismengeneinheit) Then
                If _umrechnungsfaktorVK = 1 Then
                    If _umrechnungsfaktorVPVK = 1 Then
                        Return False
                    End If
                End If
            End If

            Return True
        End Get
    End Property

    ''' <summary>
    ''' The constructor already ensures a value, so this creation only guards against a missing
    ''' sink.
    ''' </summary>
    Public ReadOnly Property Errors() As ApplicationStateInfo
        Get
            If _errors Is Nothing Then
                _errors = New ApplicationStateInfo()
            End If

            Return _errors
        End Get
    End Property
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Throws ArgumentNullException for a missing client. A missing error sink is replaced by a new
    ''' one. Init runs at once: a missing article only adds error 25020, while database exceptions
    ''' propagate out of the constructor.
    ''' </summary>
    Public Sub New(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal artikelNummer As String, ByVal auspraegungsHandle As Integer, ByVal errors As ApplicationStateInfo)
        If man Is Nothing Then
            Throw New System.ArgumentNullException("Mandant")
        End If

        _errors = errors
        If _errors Is Nothing Then
            _errors = New ApplicationStateInfo()
        End If

        _man = man
        _artikelnummer = artikelNummer
        ' The variant id is not used by Init. It feeds GetLetzterMEK,
        ' ToLagerPositionWithArtikelnummer and ToString.
        _auspraegungId = auspraegungsHandle

        Init()
    End Sub
#End Region

    ''' <summary>
    ''' Returns True when the article row was found and False when it was not. It can be called
    ''' again to reload, but a missing row leaves the previous field values in place.
    ''' </summary>
    Public Function Init() As Boolean

        Dim sb As New System.Text.StringBuilder()
        Dim rs As IGenericRecordset
        Dim noError As Boolean = False

        Try
            ' The ReadUncommitted hint lets the read see uncommitted changes without waiting on
            ' locks.
            sb.Append("SELECT * FROM ELBELORArtikel WITH (ReadUncommitted)")
            sb.AppendFormat(" WHERE (Mandant={0})", _man.Id)
            ' The filter uses client and article number only, so the row is the same for every
            ' variant.
            sb.AppendFormat(" AND (Artikelnummer={0})", SqlStrings.ToSqlString(_artikelnummer))

            rs = _man.MainDevice.GenericConnection.OpenRecordset(sb.ToString)
            With rs
                ' Only the current (first) row of the result is read.
                If Not .BOF And Not .EOF Then
                    _matchcode = .GetString("Matchcode")

                    _bezeichnung1 = .GetString("Bezeichnung1")
                    _bezeichnung2 = .GetString("Bezeichnung2")

                    _dezimalstellenBasis = .GetInt16("DezimalstellenBasis")
                    _umrechnungsfaktorLME = .GetDecimal("UmrechnungsfaktorLME")

                    _dezimalstellenLager = .GetInt16("DezimalstellenLager")
                    _umrechnungsfaktorVK = .GetDecimal("UmrechnungsfaktorVK")

                    _dezimalstellenVK = .GetInt16("DezimalstellenVK")
                    _umrechnungsfaktorVPVK = .GetDecimal("UmrechnungsfaktorVPVK")

                    _bestellartikel = .GetDBBoolean("IstBestellartikel")
                    _verkaufsartikel = .GetDBBoolean("IstVerkaufsartikel")
                    _fertigungsartikel = .GetDBBoolean("IstFertigungsartikel")

                    _chargenpflicht = .GetInt16("Chargenpflicht")
                    _nachweispflicht = .GetInt16("Nachweispflicht")
                    _lagerfuehrung = .GetDBBoolean("Lagerfuehrung")

                    _basismengeneinheit = .GetString("Basismengeneinheit")
                    _lagermengeneinheit = .GetString("Lagermengeneinheit")
                    _verkaufsmengeneinheit = .GetString("Verkaufsmengeneinheit")
                    _verpackungseinheitVK = .GetString("VerpackungseinheitVK")

                    _platzID = .GetInt32("PlatzID")
                    _lagerplatzzuordnung = .GetDBBoolean("Lagerplatzzuordnung")

                    ' The list type column is read as an integer and assigned to the enum.
                    _stuecklistentyp = ConversionHelper.ToInt32(rs("Stuecklistentyp"))

                    _artikelgruppe = .GetString("Artikelgruppe")

                    ' Each user-defined field is filled from the ELBELORArtikel column of the same
                    ' name. Fields without such a column are skipped silently and keep their
                    ' value.
                    For Each u As Renlarex.OfficeLine.Engine.UserDefinedField In UserProperties
                        Try
                            u.Value = rs(u.Name)
                        Catch ex As Exception
                        End Try
                    Next
                Else
                    ' Not finding the article is reported, not thrown, so callers must check the
                    ' result or Errors.
                    Me.Errors.AppendError(25020, String.Format(My.Resources.Resources.ErrorArtikelNotFound, _artikelnummer))
                    noError = True
                End If

                rs.Close()
                rs.Dispose()
            End With

            ' Runs whether or not a row was found, so after Init all three factors are nonzero. A
            ' stored 0 becomes the neutral factor 1.
            If _umrechnungsfaktorLME = 0 Then
                _umrechnungsfaktorLME = 1
            End If

            If _umrechnungsfaktorVK = 0 Then
                _umrechnungsfaktorVK = 1
            End If

            If _umrechnungsfaktorVPVK = 0 Then
                _umrechnungsfaktorVPVK = 1
            End If

            Return Not noError

        Catch exc As Exception
            ' The message is recorded in Errors before the exception is rethrown, so callers see
            ' it in both places.
            Me.Errors.AppendError(25020, exc.Message)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Converts a quantity given in the chosen unit to the base unit, defaulting to the storage
    ''' unit. The True argument selects the to-base direction. The packaging VK case uses the
    ''' product of both factors: VK 6 and VPVK 4 give 24. Any other unit kind returns 0, because
    ''' mengeTMP keeps its default.
    ''' </summary>
    Public Function GetMengeBasis(ByVal menge As Decimal, Optional ByVal mengeart As Renlarex.OfficeLine.Engine.ArtikelMengenart = Engine.ArtikelMengenart.LagerMengeneinheit) As Decimal
        Dim mengeTMP As Decimal

        If mengeart = Engine.ArtikelMengenart.Basismengeneinheit Then
            mengeTMP = menge
        ElseIf mengeart = Engine.ArtikelMengenart.LagerMengeneinheit Then
            mengeTMP = ArtikelMengen.Transform(menge, _umrechnungsfaktorLME, True, _dezimalstellenLager, 0)
        ElseIf mengeart = Engine.ArtikelMengenart.VerpackungsMengeneinheit Then
            mengeTMP = ArtikelMengen.Transform(menge, _umrechnungsfaktorVK, True, _dezimalstellenVK, 0)
        ElseIf mengeart = Engine.ArtikelMengenart.VerpackungsMengeneinheitVK Then
            mengeTMP = ArtikelMengen.Transform(menge, _umrechnungsfaktorVK * _umrechnungsfaktorVPVK, True, _dezimalstellenVK, 0)
        End If

        Return mengeTMP
    End Function

    ''' <summary>
    ''' Inverse of GetMengeBasis. False selects the from-base direction, and the unit kind has no
    ''' default here. Base quantities pass through unrounded, and unhandled unit kinds return 0.
    ''' </summary>
    Public Function GetMenge(ByVal mengeBasis As Decimal, ByVal mengeart As Renlarex.OfficeLine.Engine.ArtikelMengenart) As Decimal
        Dim mengeTMP As Decimal

        If mengeart = Engine.ArtikelMengenart.Basismengeneinheit Then
            mengeTMP = mengeBasis
        ElseIf mengeart = Engine.ArtikelMengenart.LagerMengeneinheit Then
            mengeTMP = ArtikelMengen.Transform(mengeBasis, _umrechnungsfaktorLME, False, _dezimalstellenLager, 0)
        ElseIf mengeart = Engine.ArtikelMengenart.VerpackungsMengeneinheit Then
            mengeTMP = ArtikelMengen.Transform(mengeBasis, _umrechnungsfaktorVK, False, _dezimalstellenVK, 0)
        ElseIf mengeart = Engine.ArtikelMengenart.VerpackungsMengeneinheitVK Then
            mengeTMP = ArtikelMengen.Transform(mengeBasis, _umrechnungsfaktorVK * _umrechnungsfaktorVPVK, False, _dezimalstellenVK, 0)
        End If

        Return mengeTMP
    End Function

    ''' <summary>
    ''' setzt im Mandanten das Verfallsdatum für angegebenen Artikel/Charge
    ''' </summary>
    ''' <param name="Artikelnummer">Artikelnummer</param>
    ''' <param name="Charge">Chargennummer</param>
    ''' <param name="Verfallsdatum">Datum</param>
    Public Sub gSaveChargeVerfallsdatum(ByVal Artikelnummer As String, ByVal Charge As String, ByVal Verfallsdatum As Date)
        Dim sbSQL As New System.Text.StringBuilder

        Dim sbWhere As New System.Text.StringBuilder
        sbWhere.AppendFormat(" Mandant = {0}", _man.Id)
        sbWhere.AppendFormat(" AND Artikel = {0}", SqlStrings.ToSqlString(Artikelnummer))
        sbWhere.AppendFormat(" AND Charge = {0}", SqlStrings.ToSqlString(Charge))

        ' The existence check decides between UPDATE and INSERT. The key is client, the given
        ' article number and batch, not this instance's article.
        If _man.MainDevice.GenericConnection.Lookup.RowExists("Charge", "ELBELORChargen", sbWhere.ToString) Then
            sbSQL.Append("UPDATE ELBELORChargen SET ")
            sbSQL.AppendFormat(" Verfallsdatum = {0}", DateTimeHelper.DateToSqlServer(Verfallsdatum))
            sbSQL.AppendFormat(" WHERE {0} ", sbWhere.ToString)
        Else
            sbSQL.Append("INSERT INTO ELBELORChargen ")
            sbSQL.Append(" (Artikel, Charge, Mandant, Verfallsdatum) ")
            sbSQL.Append(" VALUES ")
            sbSQL.AppendFormat(" ({0}, {1}, {2}, {3}) ", _
                SqlStrings.ToSqlString(Artikelnummer), _
                SqlStrings.ToSqlString(Charge), _
                _man.Id, _
                DateTimeHelper.DateToSqlServer(Verfallsdatum))
        End If
        ' Check and write run as two separate statements on the generic connection.
        _man.MainDevice.GenericConnection.ExecuteNonQuery(sbSQL.ToString())
    End Sub

    ''' <summary>
    ''' Reads MittlererEK from ELBELORArtikelVarianten for this article and this instance's variant,
    ''' and converts the result with ConversionHelper.ToDecimal.
    ''' </summary>
    Public Function GetLetzterMEK() As Decimal
        Dim sbWhere As New System.Text.StringBuilder
        sbWhere.AppendFormat("(Mandant = {0})", _man.Id)
        sbWhere.AppendFormat(" AND (Artikelnummer = {0})", SqlStrings.ToSqlString(_artikelnummer))
        sbWhere.AppendFormat(" AND (AuspraegungID = {0})", _auspraegungId)

        Return ConversionHelper.ToDecimal(_man.MainDevice.GenericConnection.Lookup.GetValue("MittlererEK", "ELBELORArtikelVarianten", sbWhere.ToString, 0))
    End Function

    ''' <summary>
    ''' Appends one booking per non-macro component and recurses into macro components, multiplying
    ''' quantities on the way down. Example: mengeBasis 2 with a component Menge 3 gives 6. If that
    ''' component is a macro list whose item has Menge 5, the leaf gets 30.
    ''' </summary>
    Public Sub FillLagerbuchungen4HandelStueckliste(ByVal mengeBasis As Decimal, ByRef lagerbuchungen As LagerplatzBuchungCollection, ByVal lagerbewegungsart As String, ByVal herkunftlagerplatz As Integer, ByVal zielLagerPlatzId As Integer, ByVal memo As String)
        Dim newLagerbuchung As LagerplatzBuchung

        For Each se As Renlarex.OfficeLine.Data.Entities.Main.ArtikelStuecklisteItem In HandelStuecklistenSet
            ' Each component helper runs its own Init query and shares this instance's Errors, so
            ' missing components are reported in the same sink.
            Dim art As New ArtikelHelperOL(_man, se.Element, se.AuspraegungID, Me.Errors)
            If art.StuecklistenTyp = Stuecklistentyp.Makrostückliste Then
                art.FillLagerbuchungen4HandelStueckliste(mengeBasis * se.Menge, lagerbuchungen, lagerbewegungsart, herkunftlagerplatz, zielLagerPlatzId, memo)
            Else
                ' The position is built on the source location with the scaled base quantity. The
                ' booking goes from herkunftlagerplatz to zielLagerPlatzId.
                newLagerbuchung = BasicFunctions.CreateLagerPlatzBuchung(_man, art.Artikelnummer, _
                                            art.AuspraegungId, art.ToLagerPositionWithArtikelnummer((mengeBasis * se.Menge), herkunftlagerplatz), _
                                               lagerbewegungsart, Nothing, herkunftlagerplatz, zielLagerPlatzId)

                newLagerbuchung.Memo = memo

                ' The key is the current count as text, so keys run "0", "1", "2" across the whole
                ' recursion, as long as the collection's keys follow the same scheme.
                lagerbuchungen.Add(newLagerbuchung, lagerbuchungen.Count.ToString)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Menge is derived from the base quantity with the same conversion GetMenge uses for the
    ''' storage unit. Batch and serial-number collections start empty for the caller to fill.
    ''' </summary>
    Public Function ToLagerPositionWithArtikelnummer(ByVal mengeBasis As Decimal, ByVal lagerPlatzId As Integer) As LagerPositionWithArtikel
        Dim lpos As New LagerPositionWithArtikel()
        lpos.PlatzHandle = lagerPlatzId
        lpos.MengeBasis = mengeBasis
        lpos.Menge = ArtikelMengen.Transform(mengeBasis, Me.UmrechnungsfaktorLME, False, Me.DezimalstellenLager, 0)
        lpos.ChargenCollection = New ChargenEintragCollection
        lpos.SeriennummernEintraege = New SeriennummernEintragCollection
        lpos.Artikelnummer = Me.Artikelnummer
        lpos.AuspraegungId = Me.AuspraegungId
        Return lpos
    End Function

    ''' <summary>
    ''' This needs no instance. Each call runs its own query against ELBELORArtikel.
    ''' </summary>
    Public Shared Function ArtikelChargenPflichtKennzeichen(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal artikelnummer As String) As Int16
        ' Reads the value straight from the database for the given article, independent of any
        ' instance fields.
        Return ConversionHelper.ToInt16(man.MainDevice.Lookup.GetValue("Chargenpflicht", "ELBELORArtikel", String.Format("Mandant = {0} AND Artikelnummer = {1}", man.Id, SqlStrings.ToSqlString(artikelnummer))))
    End Function

    ''' <summary>
    ''' Same pattern as ArtikelChargenPflichtKennzeichen, but it returns the Nachweispflicht column.
    ''' </summary>
    Public Shared Function ArtikelSeriennummernPflichtKennzeichen(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal artikelnummer As String) As Int16
        Return ConversionHelper.ToInt16(man.MainDevice.Lookup.GetValue("Nachweispflicht", "ELBELORArtikel", String.Format("Mandant = {0} AND Artikelnummer = {1}", man.Id, SqlStrings.ToSqlString(artikelnummer))))
    End Function

End Class
