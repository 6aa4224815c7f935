' Helper part of MdeKommLagerFuellen: it declares the status and progress event signatures and the
' mode enums, computes remaining quantities of MDE article positions, looks up batch stock, and
' splits a position across batch stock entries. Batch stock lives in the shared _chargenBestand
' dictionary, keyed by MakeChargeKey. The Get... lookups read that dictionary.
' CloneMdePos4ChargenBestand then draws quantity from one stock item into a new position on the
' same document and subtracts the assigned part from the original. Dispose clears and sets to
' Nothing the shared collections, including _chargenBestand, so none of these helpers can run
' after it.
Imports System.Collections.Generic
Imports System.Linq
Imports belnetor.OfficeLine.Integration
Imports NLog
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.BelegBasic

Partial Public Class MdeKommLagerFuellen
    Implements IDisposable

#Region " Definition of Events "
    ''' <summary>
    ''' Signatures for the status-text and progress-meter events that report progress of the fill
    ''' run: set and reset the status, then init, update and remove the meter.
    ''' </summary>
    Public Delegate Sub StatusSetEventHandler(ByVal sender As Object, ByVal e As TaskStatusSetEventArgs)
    Public Delegate Sub StatusResetEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Public Delegate Sub MeterInitEventHandler(ByVal sender As Object, ByVal e As TaskMeterInitEventArgs)
    Public Delegate Sub MeterUpdateEventHandler(ByVal sender As Object, ByVal e As TaskMeterUpdateEventArgs)
    Public Delegate Sub MeterRemoveEventHandler(ByVal sender As Object, ByVal e As EventArgs)
#End Region

#Region " Lager-Modes "

    Public Enum MdeLagerMode
        LagerModeStandort = 0
        LagerModeLager = 1
        LagerModeLagerplatz = 2
        LagerModeKommissionierzone = 3
    End Enum

    ''' <summary>
    ''' MdeKommLagerCalcModeMengeLaut is an alias with the same value 0 as
    ''' MdeKommLagerCalcModeBedarf, so both names select the same mode.
    ''' </summary>
    Public Enum MdeKommLagerCalcMode
        MdeKommLagerCalcModeBedarf = 0
        MdeKommLagerCalcModeBestand = 1
        ' name of MdeKommLagerFuellen.Lagerbestand: the quantity according to demand
        MdeKommLagerCalcModeMengeLaut = MdeKommLagerCalcModeBedarf
    End Enum

    ''' <summary>
    ''' ZiellagerEinstellungenVerwenden shares value 0 with the manual assignment, so the two names
    ''' select the same mode.
    ''' </summary>
    Public Enum MdeKommLagerplatzZuordnungsart
        ''' <summary>Die Lagerplätze sind manuell einem Artikel zugewiesen</summary>
        MdeKommLagerplatzZuordnungsartManuell = 0
        ''' <summary>Der Hauptlagerplatz aus dem Artikellager</summary>
        MdeKommLagerplatzZuordnungsartHauptlagerplatzArtikel = 1
        ' name of the MDE release (075): target site, zone and storage from the picking-store settings (the manual assignment)
        ZiellagerEinstellungenVerwenden = MdeKommLagerplatzZuordnungsartManuell
    End Enum

    Public Enum MdeKommissionierlagerChargenMode
        None = 0
        OldestMhd = 1
    End Enum

    ''' <summary>
    ''' SummarizePositions and AddPositions alias values 0 and 1, so each of them equals one of the
    ''' older names.
    ''' </summary>
    Public Enum MdeKommLagerSollbelegLagerposMode
        LagerposModeKumuliert = 0
        LagerposModeDetailliert = 1
        ' names of the MDE release (075)
        SummarizePositions = LagerposModeKumuliert
        AddPositions = LagerposModeDetailliert
    End Enum
#End Region

#Region "Helper functions"

    ''' <summary>
    ''' Builds a new position on the same parent from mdePos and fills it from the single stock item
    ''' bestandsItem. It takes at most mengeChargeRest and adds every quantity actually assigned to
    ''' the caller's ByRef mengeChargeFillSum. mengeChargeRest is ByVal, so consuming it here only
    ''' limits this call.
    ''' </summary>
    Private Function CloneMdePos4ChargenBestand(ByVal mdePos As MdeBelegPosition, ByVal bestandsItem As ChargenBestandsItem, ByVal mengeChargeRest As Decimal, ByRef mengeChargeFillSum As Decimal) As MdeBelegPosition
        Dim mdePos4PickCharge As MdeBelegPosition = Nothing
        mdePos4PickCharge = mdePos.Parent.addPosition()
        mdePos4PickCharge.CopyValues(mdePos)

        If mdePos4PickCharge.HerkunftsLPKennung <> bestandsItem.PlatzId Then
            mdePos4PickCharge.HerkunftsLPKennung = bestandsItem.PlatzId

            ' The KommLagerPlatzId parameter is overwritten only when the clone already carries a
            ' nonzero one. GetMdePosPlatzIdParameter returns 0 when the parameter is absent, and
            ' creates an empty bag if there is none.
            If GetMdePosPlatzIdParameter(mdePos4PickCharge) = 0 Then
                'Das heisst der verwendete Lagerplatz für den Bestand
                'muss hier nicht als Parameter abgelegt werden.
                'Der Bestands-Lagerplatz-Parameter wird später beim Mischbelegbestand
                'überlesen, der Lagerplatz muss aber für die Unterscheidung (GroupBy) weiterhin vorhanden sein.
                'Der Lagerplatzparameter muss später als aufgereihte Mischbelegposition sichtbar sein.
            Else
                SetMdePosPlatzIdParameter(mdePos4PickCharge, bestandsItem.PlatzId)
            End If
        End If

        'Die Menge der zu kommissionierenden Position intern auf 0 setzen.
        'Die Chargenzuweisung ist hier immer als Unterstück zu betrachten.
        'Die Menge der vorherigen Referenzen wird entfernt und neu zugewiesen.
        mdePos4PickCharge.MengeBasis = 0
        mdePos4PickCharge.Menge = 0

        ' Only references whose batch entries do not yet cover their base quantity contribute.
        ' Example: a reference of 10 with batches totalling 3 leaves 7 open, and with
        ' mengeChargeRest 5 the new reference gets 5. Once the rest reaches 0, Math.Min yields 0
        ' and later references are skipped.
        For Each mdePosRef As MdePositionReferenz In mdePos.MdePosReferenzen

            Dim chRefs = mdePosRef.MdePosRefChargen
            Dim mdePosChargenSumOfMenge = chRefs.Sum(Function(c) c.Menge)

            If mdePosChargenSumOfMenge < mdePosRef.MengeBasis Then
                Dim mdePosChargeMengeRest As Decimal = mdePosRef.MengeBasis - mdePosChargenSumOfMenge
                mdePosChargeMengeRest = Math.Min(mdePosChargeMengeRest, mengeChargeRest)

                If mdePosChargeMengeRest > 0 Then
                    Dim mdePosRefNew As MdePositionReferenz = mdePos4PickCharge.addMdePositionReferenz()
                    mdePosRefNew.CopyValues(mdePosRef)
                    mdePosRefNew.MengeBasis = mdePosChargeMengeRest
                    mdePosRefNew.Menge = mdePosRefNew.Parent.ConvertBasisMenge(mdePosRefNew.MengeBasis, _
                        CType(mdePosRefNew.Parent.MengeArt, ArtikelMengenart))

                    Dim fill As Boolean = True
                    ' FillSollbelegPosRefCharge returns the quantity it really assigned from the
                    ' stock item. That quantity, not the requested one, drives the running sum,
                    ' the remaining rest and the clone's base quantity.
                    Dim menge = FillSollbelegPosRefCharge(bestandsItem, mdePos4PickCharge, mdePosChargeMengeRest)
                    mengeChargeFillSum += menge
                    mengeChargeRest -= menge
                    mdePos4PickCharge.MengeBasis += menge

                    ' Menge is recomputed after each reference from the accumulated base quantity,
                    ' so it stays in the position's own unit.
                    mdePos4PickCharge.Menge = mdePos4PickCharge.ConvertBasisMenge(mdePos4PickCharge.MengeBasis, _
                        CType(mdePos4PickCharge.MengeArt, ArtikelMengenart))

                    ' The part just assigned is subtracted from the original position through a
                    ' separate copy made with the current Mandant, not through the clone's own
                    ' reference object. This keeps the original and the clone from counting the
                    ' same quantity twice.
                    If mdePosRefNew.MdePosRefChargen.Count > 0 Then
                        Dim mdePosRefNewForSubstract As New MdePositionReferenz
                        mdePosRefNewForSubstract.Initialize(Mandant)
                        mdePosRefNewForSubstract.CopyValues(mdePosRefNew)
                        MdeBelegHelper.SubstractMdePosRef(mdePos, mdePosRefNewForSubstract, True)
                    End If
                End If

            End If
        Next

        Return mdePos4PickCharge

    End Function

    ''' <summary>
    ''' Remaining quantity of an article position in the requested unit: base quantity minus the
    ''' processed quantity. Positions of any other type give 0. With nothing processed, MengeBasis
    ''' is returned unconverted. The article helper is loaded only when either the position's unit
    ''' or the requested unit is nonzero, and helper errors are raised as an OfficeLineException.
    ''' </summary>
    Public Shared Function CalculateMdePosRestmenge(ByVal man As Mandant, _
        ByVal mdePos As MdeBelegPosition, ByVal mengeart As Renlarex.OfficeLine.Engine.ArtikelMengenart) As Decimal

        Dim artHelper As ArtikelHelperOL = Nothing
        Try

            If mdePos.lPosType <> MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then
                Return 0
            End If

            If mdePos.MengeVerarbeitet = 0 Then
                Return mdePos.MengeBasis
            End If

            Dim needsArtikelHelper = False
            If mdePos.MengeArt <> 0 Then
                needsArtikelHelper = True
            ElseIf CInt(mengeart) <> 0 Then
                needsArtikelHelper = True
            End If
            If needsArtikelHelper Then
                artHelper = mdePos.ArtikelHelper
                If artHelper.Errors.NumberOfErrors > 0 Then
                    Throw New OfficeLineException(artHelper.Errors.GetDescriptionSummary())
                End If
            End If

            Return CalculateMdePosRestmenge2(mdePos, mengeart, artHelper)
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' artikelHelper may be Nothing only if both the position's MengeArt and mengeart are 0,
    ''' because every conversion branch calls it. Example with both 0: MengeBasis 10 and
    ''' MengeVerarbeitet 4 return 6.
    ''' </summary>
    Public Shared Function CalculateMdePosRestmenge2(ByVal mdePos As MdeBelegPosition,
                                                     ByVal mengeart As ArtikelMengenart,
                                                     ByVal artikelHelper As ArtikelHelperOL) As Decimal

        If mdePos.lPosType <> MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then
            Return 0
        End If

        Dim mengeVerarbeitet As Decimal
        If mdePos.MengeArt <> 0 Then
            ' A processed quantity kept in a non-base unit is first converted with unit 0 so that
            ' it can be subtracted from MengeBasis.
            mengeVerarbeitet = artikelHelper.GetMenge(mdePos.MengeVerarbeitet, CType(0, ArtikelMengenart))
        Else
            mengeVerarbeitet = mdePos.MengeVerarbeitet
        End If

        If CInt(mengeart) <> 0 Then
            Return artikelHelper.GetMenge(mdePos.MengeBasis - mengeVerarbeitet, (mengeart))
        Else
            Return mdePos.MengeBasis - mengeVerarbeitet
        End If
    End Function

    ''' <summary>
    ''' Composite dictionary key for _chargenBestand. Example: platz 12, article "A100", variant 0
    ''' and batch "L7" give "12::A100::0::L7". Every lookup must build its key through this function
    ''' to match.
    ''' </summary>
    Private Shared Function MakeChargeKey(ByVal platzId As Integer, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal charge As String) As String
        Return String.Format("{0}::{1}::{2}::{3}", platzId, artikelnummer, auspraegungId, charge)
    End Function

    ''' <summary>
    ''' Returns 0 instead of failing when no stock exists for that place, article, variant and batch
    ''' combination.
    ''' </summary>
    Private Function GetChargenBestandMenge(ByVal platzId As Integer, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal charge As String) As Decimal

        Dim key = MakeChargeKey(platzId, artikelnummer, auspraegungId, charge)
        If _chargenBestand.ContainsKey(key) Then
            Return _chargenBestand(key).Menge
        Else
            Return Decimal.Zero
        End If
    End Function

    Private Function GetChargenBestandItem(ByVal platzId As Integer, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal charge As String) As ChargenBestandsItem
        Dim key = MakeChargeKey(platzId, artikelnummer, auspraegungId, charge)
        If _chargenBestand.ContainsKey(key) Then
            Return _chargenBestand(key)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' aktuell bereits nach Verfallsdatum durch die VIEW VMdeChargen._ChargenBestaende sortiert.
    ''' </summary>
    ''' <param name="artikelnummer"></param>
    ''' <param name="auspraegungId"></param>
    ''' <param name="nurMengeNichtVerwendet">Wenn true, werden nur Bestände zurückgegeben bei denen die Menge > als die bereits verwendete Menge ist</param>
    ''' <returns></returns>
    Private Function GetChargenBestandOrderByVerfallsdatum(ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal nurMengeNichtVerwendet As Boolean) As IDictionary(Of String, ChargenBestandsItem)
        ' Filters all stock of one article variant across every place. When nurMengeNichtVerwendet
        ' is set, entries whose quantity is already fully used are dropped.
        Dim dic = _chargenBestand.Where(
            Function(p) p.Value.Artikelnummer = artikelnummer AndAlso p.Value.AuspraegungId = auspraegungId _
            AndAlso (Not nurMengeNichtVerwendet OrElse p.Value.Menge > p.Value.MengeVerwendet)) _
            .ToDictionary(Function(p) p.Key, Function(p) p.Value)

        ' Dates on or before 2 Jan 1900 count as "no expiry date". Those entries are separated out
        ' here.
        Dim odic = dic.Where(Function(p) p.Value.Verfallsdatum > #1/2/1900#) _
                .ToDictionary(Function(p) p.Key, Function(p) p.Value)

        Dim odicEmpty = dic.Where(Function(p) p.Value.Verfallsdatum <= #1/2/1900#) _
                .ToDictionary(Function(p) p.Key, Function(p) p.Value)

        Dim odicAll = odic.OrderBy(Function(p) p.Value.Verfallsdatum)

        ' Entries without an expiry date are appended after the dated ones, so callers walking the
        ' result reach dated batches first. The keys come from one dictionary, so Add cannot meet
        ' a duplicate.
        For Each pair In odicEmpty
            odic.Add(pair.Key, pair.Value)
        Next

        Return odic
    End Function

#Region "MDE protokoll"

    ''' <summary>
    ''' Stores the picking storage place under the fixed key KommLagerPlatzId, creating the
    ''' parameter bag on first use.
    ''' </summary>
    Private Shared Sub SetMdePosPlatzIdParameter(ByVal mdePos As MdeBelegPosition, ByVal platzId As Integer)
        If mdePos.ParametersBag Is Nothing Then
            mdePos.ParametersBag = New ParameterBag
        End If
        mdePos.ParametersBag.IntegerValues("KommLagerPlatzId") = platzId
    End Sub

    Private Shared Function GetMdePosPlatzIdParameter(ByVal mdePos As MdeBelegPosition) As Integer
        If mdePos.ParametersBag Is Nothing Then
            mdePos.ParametersBag = New ParameterBag
        End If

        Dim plid As Integer = 0

        If mdePos.ParametersBag.ExistParameter("KommLagerPlatzId") Then
            plid = mdePos.ParametersBag.IntegerValues("KommLagerPlatzId")
        End If

        Return plid

    End Function

#End Region

    ''' <summary>
    ''' Releases all cached state: the recordset is closed, each non-null position is disposed, and
    ''' the collections are cleared and set to Nothing. Any exception raised while releasing is
    ''' caught, so disposal itself does not throw.
    ''' </summary>
    Private Sub DisposeObjects()
        _mandant = Nothing
        _message = Nothing
        Try

            If _mrsArtikelLagerMengen IsNot Nothing Then
                _mrsArtikelLagerMengen.Close()
                _mrsArtikelLagerMengen = Nothing
            End If

            If _mdeSollBelege IsNot Nothing Then
                _mdeSollBelege.Clear()
                _mdeSollBelege = Nothing
            End If
            If _mdePositionen IsNot Nothing Then
                For Each p In _mdePositionen.Values
                    If p IsNot Nothing Then
                        p.Dispose()
                    End If
                Next
                _mdePositionen.Clear()
                _mdePositionen = Nothing
            End If

            If _errors IsNot Nothing Then
                _errors.Clear()
                _errors = Nothing
            End If

            If _artikelHelperOlList IsNot Nothing Then
                _artikelHelperOlList.Clear()
                _artikelHelperOlList = Nothing
            End If

            If _sollChargen IsNot Nothing Then
                _sollChargen.Clear()
                _sollChargen = Nothing
            End If

            If _chargenBestand IsNot Nothing Then
                _chargenBestand.Clear()
                _chargenBestand = Nothing
            End If

            If _mdeProtokoll IsNot Nothing Then
                _mdeProtokoll.Clear()
                _mdeProtokoll = Nothing
            End If

        Catch ex As Exception
            'do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Managed state is released only when disposing is True.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            DisposeObjects()
        End If

    End Sub
    ''' <summary>
    ''' Standard IDisposable entry point. It releases managed state and suppresses finalization for
    ''' this instance.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
