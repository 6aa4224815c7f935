' Holds a rough production plan as a tree of workplaces, articles, time intervals and
' production-order entries, and turns it into saved production-order documents. A constructor
' first fills the interval list with calendar weeks or working days; InitializeGrobplanCollection
' then builds the workplace tree over those intervals, and the later calls all read and change
' that shared tree. SynchronizeFaVerschiebungen moves or adds order entries inside the tree,
' InitializeGrundproduktion totals base-production quantities per interval and workplace, and
' Execute creates or updates the order documents for changed entries. Execute, SaveGrundproduktion
' and SaveReihenfolge each write inside their own database transaction and roll back if any step
' fails.
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports Renlarex.OfficeLine.Pps.Ressourcenliste
Imports Renlarex.Core.Tools
Imports System.Text
Imports belnetor.OfficeLine.Wawi.RENROZO.PPS.Grobplan.Entity
Imports belnetor.OfficeLine.Wawi.RENROZO.PPS.Grobplan.Helper
Imports belnetor.OfficeLine.Wawi.RENROZO.PPS.Grobplan.DataAccess.GrobplanDataProvider

Namespace BusinessLogic

  Partial Public Class GrobplanManager
    Inherits Renlarex.OfficeLine.Engine.BaseCore

#Region "Attribute"

    ''' <summary>
    ''' Created on first use of MengenHelper, and only once a Mandant is set.
    ''' </summary>
    Private _mengenHelper As MengenHelper
    ''' <summary>
    ''' Time buckets of the plan, filled by InitKalenderwochen or InitArbeitstage; the workplace
    ''' tree and new order entries are built against this list.
    ''' </summary>
    Private _intervallCollection As GrobplanIntervallCollection
    ''' <summary>
    ''' Root of the plan tree; InitializeGrobplanCollection swaps it for a new instance, which drops
    ''' all earlier entries.
    ''' </summary>
    Private _grobPlanCol As GrobplanApCollection
    ''' <summary>
    ''' Base-production totals per interval, keyed by the interval's string form; rebuilt by
    ''' InitializeGrundproduktion.
    ''' </summary>
    Private _grobPlanIntervallGrundproduktionCol As Entity.GrobplanGrundproduktion.GrobplanIntervallGrundproduktionCollection
#End Region

#Region "Konstruktor"

    ''' <summary>
    ''' Leaves the interval list empty, so the plan has no buckets until one is filled another way.
    ''' </summary>
    Public Sub New()
      MyBase.New()

    End Sub

    ''' <summary>
    ''' Builds the interval list as calendar weeks, starting at the given week number.
    ''' </summary>
    Public Sub New(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal kalenderwocheStart As Integer)
      MyBase.New(man)

      InitKalenderwochen(kalenderwocheStart)
    End Sub

    ''' <summary>
    ''' Builds the interval list as working days, starting at the date part of the given value.
    ''' </summary>
    Public Sub New(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal datumStart As DateTime)
      MyBase.New(man)

      InitArbeitstage(datumStart)
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Returns Nothing while Man is Nothing; once created, the same helper is reused even if Man
    ''' changes later.
    ''' </summary>
    Public ReadOnly Property MengenHelper() As MengenHelper
      Get
        If Man IsNot Nothing AndAlso
           _mengenHelper Is Nothing Then _mengenHelper = New MengenHelper(Man)
        Return _mengenHelper
      End Get
    End Property

    Public ReadOnly Property IntervallCollection() As GrobplanIntervallCollection
      Get
        If _intervallCollection Is Nothing Then _intervallCollection = New GrobplanIntervallCollection

        Return _intervallCollection
      End Get
    End Property

    Public ReadOnly Property GrobplanApCollection() As GrobplanApCollection
      Get
        If _grobPlanCol Is Nothing Then _grobPlanCol = New GrobplanApCollection

        Return _grobPlanCol
      End Get
    End Property

    Public ReadOnly Property GrobPlanIntervallGrundproduktionCollection() As belnetor.OfficeLine.Wawi.RENROZO.PPS.Grobplan.Entity.GrobplanGrundproduktion.GrobplanIntervallGrundproduktionCollection
      Get
        If _grobPlanIntervallGrundproduktionCol Is Nothing Then _grobPlanIntervallGrundproduktionCol = New Entity.GrobplanGrundproduktion.GrobplanIntervallGrundproduktionCollection

        Return _grobPlanIntervallGrundproduktionCol
      End Get
    End Property

#End Region

#Region "öffentliche Methoden"

    ''' <summary>
    ''' Errors are logged to Errors rather than thrown, so callers must check Errors to see whether
    ''' the tree was built.
    ''' </summary>
    Public Sub InitializeGrobplanCollection()
      Try

        _grobPlanCol = New GrobplanApCollection

        ' The tree is built over the current IntervallCollection, so the constructor must have
        ' filled the intervals before this runs.
        InitGrobplanArbeitsplaetze(Man, IntervallCollection, _grobPlanCol)
      Catch ex As Exception
        basTools.LogError(ex, Errors)
      End Try
    End Sub

    ''' <summary>
    ''' Clears the base-production totals and rebuilds them from every interval of every article,
    ''' but only for workplaces flagged AnzeigeGrundproduktion.
    ''' </summary>
    Public Sub InitializeGrundproduktion()
      Dim count As Integer = 0

      GrobPlanIntervallGrundproduktionCollection.Clear()

      For Each _grobplanAp As Entity.Grobplan.GrobplanAp In Me.GrobplanApCollection
        If Not _grobplanAp.AnzeigeGrundproduktion Then Continue For

        For Each _grobplanArtikel As Entity.Grobplan.GrobplanApArtikel In _grobplanAp.GrobplanApArtikelCollection
          For Each _grobPlanApArtikelIntervall As Entity.Grobplan.GrobplanApArtikelIntervall In _grobplanArtikel.GrobplanApArtikelIntervallCollection
            count += 1
            Debug.Print($"Durchlauf: {count}")

            AddGrobplanApArtikelIntervallToGrundproduktion(_grobPlanApArtikelIntervall)
          Next
        Next
      Next

      ' With no intervals there is no first entry to seed with stock, so the method stops here.
      If GrobPlanIntervallGrundproduktionCollection.Count = 0 Then Exit Sub

      ' Only the entry added first gets the current stock; RecalcBestandIntervallanfang then
      ' carries the opening stock forward from that interval.
      GrobPlanIntervallGrundproduktionCollection(0).BestandIntervallanfang = BasicFunctions.Lagerbestand(Me.Man)
      GrobPlanIntervallGrundproduktionCollection.RecalcBestandIntervallanfang(GrobPlanIntervallGrundproduktionCollection(0).Intervall.Intervall,
                                                                              GrobPlanIntervallGrundproduktionCollection(0).BestandIntervallanfang)
    End Sub

    ''' <summary>
    ''' Applies pending order moves to the tree. Entries flagged as new are always added; other
    ''' moves are applied only when dirty and with more than zero pallets, and the rest are dropped
    ''' when the move lists are cleared.
    ''' </summary>
    Public Sub SynchronizeFaVerschiebungen(ByVal grobplanFaVerschiebungen As GrobplanFaVerschiebungCollection)
      Try
        For Each _grobplanFaVerschiebung As Entity.Grobplan.GrobplanFaVerschiebung In grobplanFaVerschiebungen
          If _grobplanFaVerschiebung.IstNeuerFa Then
            AddFaVerschiebung(_grobplanFaVerschiebung)
          ElseIf _grobplanFaVerschiebung.Dirty AndAlso
                 _grobplanFaVerschiebung.AnzahlPaletten > 0 Then
            Dim added As Boolean = False
            ' The move hangs below its source interval, so Parent.Parent.Parent is the workplace
            ' and Parent.Parent the article; if either is missing from the tree the move is
            ' skipped.
            Dim grobplanAp As Entity.Grobplan.GrobplanAp = Me.GrobplanApCollection.ItemByKey(_grobplanFaVerschiebung.Parent.Parent.Parent.Arbeitsplatz)
            If grobplanAp Is Nothing Then Continue For

            Dim grobplanArtikel As Entity.Grobplan.GrobplanApArtikel = grobplanAp.GrobplanApArtikelCollection.ItemByKey _
              (_grobplanFaVerschiebung.Parent.Parent.Artikelnummer, _grobplanFaVerschiebung.Parent.Parent.AuspraegungId)
            If grobplanArtikel Is Nothing Then Continue For

            Dim grobplanIntervall As Entity.Grobplan.GrobplanApArtikelIntervall = grobplanArtikel.GrobplanApArtikelIntervallCollection.ItemByKey(_grobplanFaVerschiebung.Parent.Intervall.Intervall)
            If grobplanIntervall IsNot Nothing Then
              ' Walks backwards so that RemoveAt cannot shift an entry that has not been checked
              ' yet.
              For idx As Integer = grobplanIntervall.GrobplanApArtikelIntervallFaCollection.Count - 1 To 0 Step -1
                If grobplanIntervall.GrobplanApArtikelIntervallFaCollection(idx).FaBelId = _grobplanFaVerschiebung.FaBelId Then
                  Try
                    ' Same interval: the entry is updated in place and its bill-of-material
                    ' entries refreshed. Different interval: the entry is removed here, and
                    ' AddFaVerschiebung below recreates it in the target interval.
                    If grobplanIntervall.Intervall.Intervall = _grobplanFaVerschiebung.Intervall.Intervall Then
                      grobplanIntervall.GrobplanApArtikelIntervallFaCollection(idx).AnzahlPaletten = _grobplanFaVerschiebung.AnzahlPaletten

                      If _grobplanFaVerschiebung.Einlasten Then grobplanIntervall.GrobplanApArtikelIntervallFaCollection(idx).Einlasten()

                      Me.GrobplanApCollection.RefreshStuecklistenArtikelInklElemente(grobplanIntervall.GrobplanApArtikelIntervallFaCollection(idx))

                      added = True
                    Else
                      ' Keeps the loaded state when the order moves, so the recreated entry is
                      ' loaded again in its new interval.
                      If grobplanIntervall.GrobplanApArtikelIntervallFaCollection(idx).IstEingelastet Then _grobplanFaVerschiebung.Einlasten = True

                      ' Dependent bill-of-material entries go first, because they refer to the
                      ' entry that is removed next.
                      RemoveStuecklistenElemente(grobplanIntervall.GrobplanApArtikelIntervallFaCollection(idx))

                      grobplanIntervall.GrobplanApArtikelIntervallFaCollection.RemoveAt(idx)
                    End If
                  Catch
                    Throw
                  End Try

                  Exit For
                End If
              Next
            End If

            ' Also runs when no entry with the move's FaBelId was found, so such a move is added
            ' as a new entry in its target interval.
            If Not added Then AddFaVerschiebung(_grobplanFaVerschiebung)
          End If
        Next

      Catch ex As Exception
        basTools.LogError(ex, Errors)
        ' On error the move lists are left in place rather than cleared, so the moves are still
        ' pending afterwards.
        Exit Sub
      End Try

      ClearFaVerschiebungen()
    End Sub

    ''' <summary>
    ''' Saves the plan in two phases. Changed entries are first gathered into order documents; then
    ''' every document is recalculated, rescheduled and saved in a single transaction, together with
    ''' the interval data.
    ''' </summary>
    Public Sub Execute()
      If GrobplanApCollection.Count <= 0 Then Exit Sub

      Me.Errors.Clear()

      Dim faBelege As New List(Of Beleg)
      Dim grobplanKwCollection As New GrobplanApArtikelIntervallCollection

      '1. Alle Belegdaten ermitteln
      Try


        For Each _grobplanAP As Entity.Grobplan.GrobplanAp In Me.GrobplanApCollection
          For Each _grobPlanArtikel As Entity.Grobplan.GrobplanApArtikel In _grobplanAP.GrobplanApArtikelCollection
            ' Keeps the interval collection of the first article that has at least one interval;
            ' only that collection is passed to SaveKalenderwochen below.
            If grobplanKwCollection.Count <= 0 Then grobplanKwCollection = _grobPlanArtikel.GrobplanApArtikelIntervallCollection

            For Each _grobplanArtikelKw As Entity.Grobplan.GrobplanApArtikelIntervall In _grobPlanArtikel.GrobplanApArtikelIntervallCollection
              For Each _grobplanArtikelKwFa As Entity.Grobplan.GrobplanApArtikelIntervallFa In _grobplanArtikelKw.GrobplanApArtikelIntervallFaCollection
                If Not _grobplanArtikelKwFa.Dirty Then Continue For

                ' Entries that point to a StuecklistenArtikelFa never produce a document of their
                ' own here.
                If _grobplanArtikelKwFa.StuecklistenArtikelFa IsNot Nothing Then Continue For

                AddFaBeleg(_grobplanArtikelKwFa, faBelege)
              Next
            Next
          Next
        Next
      Catch ex As Exception
        ' An error while gathering is only logged; phase 2 still saves the documents gathered
        ' before the failure.
        basTools.LogError(ex, Errors)
      End Try

      '2. Intervallweise Speichervorgang starten
      Dim transactionOpen As Boolean = False

      Try
        Dim lastErrorMessage As String = ""

        Man.MainDevice.GenericConnection.BeginTransaction()
        transactionOpen = True

        For Each faBeleg As Beleg In faBelege
          Dim einlasten As Boolean = False
          ' The Einlasten flag is set in the Bag by AddFaBeleg or configEinlasten; documents
          ' without it are treated as not to be loaded.
          If faBeleg.Bag.ExistParameter("Einlasten") Then einlasten = Renlarex.Core.Tools.ConversionHelper.ToBoolean(faBeleg.Bag.ShortValues("Einlasten"))

          ' A handle above zero marks an existing document, which uses the change setting for
          ' subassemblies; a new document uses the creation setting.
          Dim mitUnterbaugruppen As Boolean = If(faBeleg.BelegHandle > 0, AenderungUnterbaugruppen, ErzeugungUnterbaugruppen)

          If einlasten And faBeleg.IstEingelastet Then
            'bereits eingelastete Produktionsaufträge auflassen, somit kann der Starttermin in der Vergangenheit liegen
            BasicFunctions.EinlastenUndoFa(faBeleg, mitUnterbaugruppen)
          End If

          faBeleg.Recalc(mitUnterbaugruppen)

          Try
            'UpdateSollstarttermin führt zu einer Reservierung
            'durch die Reservierung werden die Produktionsaufträge auf den Load-Status versetzt 
            'und dadurch in den verschiedenen Listen nicht mehr berücksichtigt. 
            'Die Produktionsaufträge stehen also nicht mehr zu verfügung und können nicht eingelastet werden. 
            BasicFunctions.UpdateSollstarttermin(Man, faBeleg, faBeleg.SollStarttermin, mitUnterbaugruppen, 0, einlasten, 1)
          Catch obEx As Exception
            'nur den lastErrorMessage in das errors collection, damit eine Rückmeldung in der BackgroundWorkerFrm bei Refresh angezeigt wird
            If String.IsNullOrEmpty(lastErrorMessage) OrElse Not String.Equals(lastErrorMessage, obEx.Message) Then
              ' Only a message that differs from the one logged just before is added. For example,
              ' messages A, A, B, A are logged as A, B, A.
              basTools.LogError(obEx, Errors)

              lastErrorMessage = obEx.Message
            End If

            ' Clears the document's own errors so that saveBeleg does not throw on this scheduling
            ' error and the save still goes ahead.
            faBeleg.Errors.Clear()
          End Try

          ' An exception from saveBeleg ends the loop, and the Finally block rolls back every
          ' document saved so far.
          saveBeleg(faBeleg, mitUnterbaugruppen)
        Next

        SaveKalenderwochen(Man, grobplanKwCollection)

        If transactionOpen Then
          Man.MainDevice.GenericConnection.CommitTransaction()
          transactionOpen = False
        End If
      Catch ex As Exception
        basTools.LogError(ex, Errors)
      Finally
        ' transactionOpen is still True only if an exception came before the commit, so this rolls
        ' back only failed runs.
        If transactionOpen Then Man.MainDevice.GenericConnection.RollbackTransaction()
      End Try
    End Sub

    ''' <summary>
    ''' Writes the base-production totals in a single transaction; an empty collection writes
    ''' nothing and leaves Errors as it was.
    ''' </summary>
    Public Sub SaveGrundproduktion()
      If GrobPlanIntervallGrundproduktionCollection.Count <= 0 Then Exit Sub

      Me.Errors.Clear()

      Dim transactionOpen As Boolean = False
      Try
        Man.MainDevice.GenericConnection.BeginTransaction()
        transactionOpen = True

        SaveKalenderwochen(Man, GrobPlanIntervallGrundproduktionCollection)

        If transactionOpen Then
          Man.MainDevice.GenericConnection.CommitTransaction()
          transactionOpen = False
        End If
      Catch ex As Exception
        basTools.LogError(ex, Errors)
      Finally
        If transactionOpen Then Man.MainDevice.GenericConnection.RollbackTransaction()
      End Try
    End Sub

    ''' <summary>
    ''' Saves the sequence only for intervals whose start equals the given date, across every
    ''' workplace and article, in one transaction.
    ''' </summary>
    Public Sub SaveReihenfolge(ByVal intervall As DateTime)
      Dim transactionOpen As Boolean = False

      Try
        Man.MainDevice.GenericConnection.BeginTransaction()
        transactionOpen = True

        For Each _grobplanAp As Entity.Grobplan.GrobplanAp In Me.GrobplanApCollection
          For Each _grobPlanArtikel As Entity.Grobplan.GrobplanApArtikel In _grobplanAp.GrobplanApArtikelCollection
            For Each _grobplanArtikelKw As Entity.Grobplan.GrobplanApArtikelIntervall In _grobPlanArtikel.GrobplanApArtikelIntervallCollection
              ' This is an exact DateTime match, so a value with a time part matches no interval.
              If _grobplanArtikelKw.Intervall.Intervall <> intervall Then Continue For

              DataAccess.GrobplanDataProvider.SaveReihenfolge(Man, _grobplanArtikelKw)
            Next
          Next
        Next

        If transactionOpen Then
          Man.MainDevice.GenericConnection.CommitTransaction()
          transactionOpen = False
        End If
      Catch ex As Exception
        basTools.LogError(ex, Errors)
      Finally
        If transactionOpen Then Man.MainDevice.GenericConnection.RollbackTransaction()
      End Try
    End Sub

#End Region

#Region "private Funktionen/ Methoden"

    ''' <summary>
    ''' Creates a new production-order document for one entry and quantity; the document is already
    ''' created when it is returned, and the caller adds it to the save list.
    ''' </summary>
    Private Function GetNewFaBeleg(ByVal grobplanApArtikelIntervallFa As Entity.Grobplan.GrobplanApArtikelIntervallFa,
                               ByVal fertigungsmenge As Decimal) As Beleg
      Dim faBeleg As New Beleg(Man) With {.LossgroessenBeachten = LosgroessenBeachten,
                                          .Artikelnummer = grobplanApArtikelIntervallFa.Parent.Parent.Artikelnummer,
                                          .AuspraegungsHandle = grobplanApArtikelIntervallFa.Parent.Parent.AuspraegungId
                                         }
      ' The variant is picked by quantity first; a non-empty variant that also takes the
      ' Auspraegung into account replaces it when it differs.
      faBeleg.Variante = RessourcenTools.VarianteMenge(Man, faBeleg.Artikelnummer, fertigungsmenge)

      Dim varianteOnlyWithItem As String = RessourcenTools.VarianteMenge(Man, faBeleg.Artikelnummer, fertigungsmenge, faBeleg.AuspraegungsHandle, True)
      If Not String.IsNullOrWhiteSpace(varianteOnlyWithItem) AndAlso varianteOnlyWithItem <> faBeleg.Variante Then faBeleg.Variante = varianteOnlyWithItem

      ' The article number is quoted with SqlStrings.ToSqlString because it is put straight into
      ' the filter text.
      Dim where As String = String.Format("Mandant = {0} AND Artikelnummer = {1}", Man.Id, SqlStrings.ToSqlString(faBeleg.Artikelnummer))

      faBeleg.Bezeichnung1 = Man.MainDevice.GenericConnection.Lookup.GetString("Bezeichnung1", "dbo.ELBELORArtikel WITH (ReadUnCommitted)", where)
      faBeleg.Bezeichnung2 = Man.MainDevice.GenericConnection.Lookup.GetString("Bezeichnung2", "dbo.ELBELORArtikel WITH (ReadUnCommitted)", where)

      ' A dimension text is only set when there is an Auspraegung, that is, a handle above zero.
      If faBeleg.AuspraegungsHandle > 0 Then faBeleg.DimensionsText = Man.WawiMethods.GetArtikelVariantenText(faBeleg.AuspraegungsHandle, CType(1, Renlarex.OfficeLine.Engine.ArtikelVariantenTextType), faBeleg.Artikelnummer)

      faBeleg.Sollmenge = fertigungsmenge
      faBeleg.Fertigungsmenge = faBeleg.Sollmenge

      faBeleg.SollStarttermin = grobplanApArtikelIntervallFa.Sollstarttermin
      faBeleg.TerminierungsArt = 1
      faBeleg.UserDefinedField("USER_Reihenfolge") = grobplanApArtikelIntervallFa.Reihenfolge

      faBeleg.Memo = grobplanApArtikelIntervallFa.Memo

      ' Subassemblies follow the creation setting; any document error afterwards is raised as
      ' OfficeLineException 25020.
      faBeleg.Create(ErzeugungUnterbaugruppen, True)

      If faBeleg.Errors.Count > 0 Then Throw New Renlarex.OfficeLine.[Shared].OfficeLineException(25020, faBeleg.Errors.GetDescriptionSummary)

      ' Sets the Einlasten flag on this document and on all its sub-documents, so that Execute can
      ' read it later.
      configEinlasten(faBeleg, grobplanApArtikelIntervallFa.IstEingelastet)

      Return faBeleg
    End Function

    ''' <summary>
    ''' Splits a quantity into lot sizes when LosgroessenBeachten is on. Example with minimum 100
    ''' and maximum 500: 80 gives [100], 1200 gives [500, 500, 200], and 1050 gives [500, 500, 100],
    ''' because the rest of 50 is raised to the minimum.
    ''' </summary>
    Private Function Fertigungsmengen(ByVal grobplanApArtikel As Entity.Grobplan.GrobplanApArtikel, ByVal menge As Decimal) As List(Of Decimal)
      Dim result As New List(Of Decimal)

      If Not LosgroessenBeachten Then
        result.Add(menge)

        Return result
      End If

      If grobplanApArtikel.LosgroesseMinimum > 0 Then
        If menge < grobplanApArtikel.LosgroesseMinimum Then
          'auf Mindestmenge erhöhen
          result.Add(grobplanApArtikel.LosgroesseMinimum)

          Return result
        End If
      End If

      ' Without a maximum above zero the quantity is never split.
      If grobplanApArtikel.LosgroesseMaximum <= 0 Then
        result.Add(menge)

        Return result
      End If

      Dim fertigungsmenge As Decimal = menge

      Do
        If grobplanApArtikel.LosgroesseMaximum >= fertigungsmenge Then
          result.Add(fertigungsmenge)

          Exit Do
        End If

        'wenn nötig, aufsplitten
        result.Add(grobplanApArtikel.LosgroesseMaximum)
        fertigungsmenge -= grobplanApArtikel.LosgroesseMaximum

        ' A rest at or below the minimum is raised to the minimum and ends the split; with a
        ' minimum of 0 this instead ends the loop once the rest reaches zero.
        If fertigungsmenge <= grobplanApArtikel.LosgroesseMinimum Then
          result.Add(grobplanApArtikel.LosgroesseMinimum)

          Exit Do
        End If

        If fertigungsmenge <= 0 Then Exit Do
      Loop

      Return result
    End Function

    ''' <summary>
    ''' Returns the total for the interval, creating and registering it with its unit and its
    ''' workplace row if it is not there yet; a Mengenart without a unit code throws.
    ''' </summary>
    Private Function GetGrobplanKwGrundproduktion(ByVal grobPlanApArtikelIntervall As Entity.Grobplan.GrobplanApArtikelIntervall) As Entity.GrobplanGrundproduktion.GrobplanIntervallGrundproduktion
      If GrobPlanIntervallGrundproduktionCollection.Contains(grobPlanApArtikelIntervall.Intervall.ToString) Then Return GrobPlanIntervallGrundproduktionCollection.Item(grobPlanApArtikelIntervall.Intervall.ToString)

      Dim grobPlanKwGrundproduktion As New Entity.GrobplanGrundproduktion.GrobplanIntervallGrundproduktion(Man, grobPlanApArtikelIntervall.Intervall)

      Select Case Mengenart
        Case GrobplanEnum.GrobplanMengenart.Basis
          grobPlanKwGrundproduktion.Mengeneinheit = "BME"

        Case GrobplanEnum.GrobplanMengenart.Lager
          grobPlanKwGrundproduktion.Mengeneinheit = "LME"

        Case GrobplanEnum.GrobplanMengenart.Handel
          grobPlanKwGrundproduktion.Mengeneinheit = "VK"

        Case GrobplanEnum.GrobplanMengenart.Verpackung
          grobPlanKwGrundproduktion.Mengeneinheit = "VP"

        Case GrobplanEnum.GrobplanMengenart.GewichtKilogramm
          grobPlanKwGrundproduktion.Mengeneinheit = "kg"

        Case GrobplanEnum.GrobplanMengenart.GewichtTonnen
          grobPlanKwGrundproduktion.Mengeneinheit = "t"

        Case Else
          Throw New Exception($"Mengenart '{Mengenart}' für Grobplan nicht ünterstützt.")
      End Select

      grobPlanKwGrundproduktion.MengeneinheitDezimalstellen = MengeneinheitDezimalstellen
      ' Marked as not dirty, so a total that was only just created is not counted as a change.
      grobPlanKwGrundproduktion.Dirty = False
      getGrobplanKwGrundproduktionAp(grobPlanKwGrundproduktion, grobPlanApArtikelIntervall.Parent.Parent.Arbeitsplatz)

      GrobPlanIntervallGrundproduktionCollection.Add(grobPlanKwGrundproduktion)

      Return grobPlanKwGrundproduktion
    End Function

    ''' <summary>
    ''' Gets the row for the workplace, or creates it and adds it to the interval's workplace list.
    ''' </summary>
    Private Function getGrobplanKwGrundproduktionAp(ByVal grobPlanIntervallGrundproduktion As Entity.GrobplanGrundproduktion.GrobplanIntervallGrundproduktion,
                                                    ByVal arbeitsplatz As String) As Entity.GrobplanGrundproduktion.GrobplanIntervallGrundproduktionAp
      Dim result As Entity.GrobplanGrundproduktion.GrobplanIntervallGrundproduktionAp = grobPlanIntervallGrundproduktion.GrobplanIntervallGrundproduktionApCollection.GetItemForArbeitsplatz(arbeitsplatz)
      If result IsNot Nothing Then Return result

      result = New Entity.GrobplanGrundproduktion.GrobplanIntervallGrundproduktionAp(arbeitsplatz, grobPlanIntervallGrundproduktion, False)
      grobPlanIntervallGrundproduktion.GrobplanIntervallGrundproduktionApCollection.Add(result)

      Return result
    End Function

    ''' <summary>
    ''' Returns 0 when no article groups are configured or the id is negative, so new orders that
    ''' have not been saved yet add nothing; a load failure throws OfficeLineException 25020.
    ''' </summary>
    Private Function ProduktionsmengeGrundproduktion(ByVal faBelId As Integer) As Decimal
      If String.IsNullOrEmpty(ArtikelgruppenGrundproduktion) Then Return 0
      If faBelId < 0 Then Return 0

      Dim faBeleg As New Beleg(Man)
      If Not faBeleg.Load(faBelId) Then Throw New Renlarex.OfficeLine.[Shared].OfficeLineException(25020, faBeleg.Errors.GetDescriptionSummary)

      Return ProduktionsmengeGrundproduktion(faBeleg)
    End Function

    ''' <summary>
    ''' Adds up the quantities of all sub-documents recursively, plus those of positions with
    ''' resource type "MA" at each level.
    ''' </summary>
    Private Function ProduktionsmengeGrundproduktion(ByVal faBeleg As Beleg) As Decimal
      Dim result As Decimal = 0

      For Each _beleg As Beleg In faBeleg.Belege
        result += ProduktionsmengeGrundproduktion(_beleg)
      Next

      For Each _position As BelegPosition In faBeleg.Positionen
        If _position.RessourceTyp <> "MA" Then Continue For

        result += ProduktionsmengeGrundproduktion(_position.RessourceNummer, _position.AuspraegungsHandle, _position.Fertigungsmenge)
      Next

      Return result
    End Function

    ''' <summary>
    ''' Converts an article's production quantity into the plan unit, but only when the article's
    ''' group is listed in ArtikelgruppenGrundproduktion; an unknown article gives 0.
    ''' </summary>
    Private Function ProduktionsmengeGrundproduktion(ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal fertigungsmenge As Decimal) As Decimal
      If String.IsNullOrWhiteSpace(ArtikelgruppenGrundproduktion) Then Return 0

      Dim sb As New StringBuilder

      sb.Append("SELECT dbo.ELBELORArtikel.Artikelgruppe")
      sb.Append(" FROM dbo.ELBELORArtikel WITH (ReadUnCommitted)")
      sb.Append(" WHERE dbo.ELBELORArtikel.Mandant = @Mandant")
      sb.Append("  AND dbo.ELBELORArtikel.Artikelnummer = @Artikelnummer")

      Dim command As Renlarex.OfficeLine.Data.IGenericCommand = Man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)
      command.AppendInParameter("Mandant", GetType(Short), Man.Id)
      command.AppendInParameter("Artikelnummer", GetType(String), artikelnummer)

      Try
        Using reader As Renlarex.OfficeLine.Data.IGenericReader = command.ExecuteReader
          If reader.Read Then
            ' The list is split on commas without trimming, so "A, B" holds " B" and does not
            ' match group "B".
            If Not ArtikelgruppenGrundproduktion.Split(","c).Contains(reader.GetString("Artikelgruppe")) Then Return 0

            Dim mengenUmrechnung As MengenUmrechnung = MengenHelper.GetMengenUmrechnung(artikelnummer, auspraegungId)

            Return mengenUmrechnung.LagermengeToGrobplanMenge(fertigungsmenge)
          End If
        End Using

        Return 0
      Catch ex As Exception
        Throw
      End Try
    End Function

    ''' <summary>
    ''' Removes, in the same interval of every article, all entries whose StuecklistenArtikelFa is
    ''' this exact object; an article without that interval is skipped.
    ''' </summary>
    Private Sub RemoveStuecklistenElemente(ByVal stuecklistenArtikelFa As Entity.Grobplan.GrobplanApArtikelIntervallFa)
      For Each _grobplanAp As Entity.Grobplan.GrobplanAp In GrobplanApCollection
        For Each _grobplanArtikel As Entity.Grobplan.GrobplanApArtikel In _grobplanAp.GrobplanApArtikelCollection
          Dim grobplanArtikelKw As Entity.Grobplan.GrobplanApArtikelIntervall = _grobplanArtikel.GrobplanApArtikelIntervallCollection(stuecklistenArtikelFa.Parent.Intervall.Intervall)
          If grobplanArtikelKw Is Nothing Then Continue For

          For idx As Integer = grobplanArtikelKw.GrobplanApArtikelIntervallFaCollection.Count - 1 To 0 Step -1
            Dim _grobplanArtikelKwFa As Entity.Grobplan.GrobplanApArtikelIntervallFa = grobplanArtikelKw.GrobplanApArtikelIntervallFaCollection(idx)

            If stuecklistenArtikelFa Is _grobplanArtikelKwFa.StuecklistenArtikelFa Then grobplanArtikelKw.GrobplanApArtikelIntervallFaCollection.RemoveAt(idx)
          Next
        Next
      Next
    End Sub

    ''' <summary>
    ''' Adds weeks until AnzahlIntervalleVorschau of them pass ValidateIntervall; weeks that fail
    ''' validation are skipped and not counted.
    ''' </summary>
    Private Sub InitKalenderwochen(ByVal kalenderwocheStart As Integer)
      IntervallCollection.Clear()
      Dim kalenderwoche As Integer = kalenderwocheStart
      Dim anzahl As Integer = 1

      Do
        Dim kwStart As Date = CalendarWeekDIN1355.FromInt32(kalenderwoche).FirstDayDate

        If BasicFunctions.ValidateIntervall(Man, kwStart) Then
          Dim intervall As GrobplanIntervall = New GrobplanIntervall(kwStart, GrobplanEnum.GrobplanIntervallDauer.Kalenderwochen)
          IntervallCollection.Add(intervall)
          If anzahl >= AnzahlIntervalleVorschau Then Exit Do

          anzahl += 1
        End If

        ' Moves to the next week by adding one week to the current week's first day and converting
        ' back, so year boundaries are taken care of by CalendarWeekDIN1355.
        kalenderwoche = CalendarWeekDIN1355.FromDate(DateAdd(DateInterval.WeekOfYear, 1, CalendarWeekDIN1355.FromInt32(kalenderwoche).FirstDayDate)).ToInt32
      Loop
    End Sub

    ''' <summary>
    ''' Adds days until AnzahlIntervalleVorschau of them are both valid and working days; days that
    ''' fail either check are skipped.
    ''' </summary>
    Private Sub InitArbeitstage(ByVal datumStart As DateTime)
      IntervallCollection.Clear()
      Dim datum As DateTime = datumStart.Date
      Dim anzahlWochentage As Integer = 1

      Do
        datum = datum.Date
        Dim tagNummer As Short = CShort(datum.DayOfWeek)
        ' Sunday is mapped to 7, so Monday to Saturday are 1 to 6. With AnzahlWerktage = 5, only
        ' Monday to Friday pass, and a Saturday start first gives the following Monday.
        If datum.DayOfWeek = DayOfWeek.Sunday Then tagNummer = 7

        If tagNummer <= AnzahlWerktage Then
          If BasicFunctions.ValidateIntervall(Man, datum) Then
            Dim intervall As GrobplanIntervall = New GrobplanIntervall(datum, GrobplanEnum.GrobplanIntervallDauer.Arbeitstage)
            IntervallCollection.Add(intervall)

            If anzahlWochentage >= AnzahlIntervalleVorschau Then Exit Do

            anzahlWochentage += 1
          End If
        End If

        datum = DateAdd(DateInterval.Day, 1, datum)
      Loop
    End Sub

    ''' <summary>
    ''' Sub-documents are saved recursively only when subassemblies are included; a document error
    ''' throws and stops the save.
    ''' </summary>
    Private Sub saveBeleg(ByVal faBeleg As Beleg, ByVal mitUnterbaugruppen As Boolean)
      Try
        faBeleg.Save(False)
        If faBeleg.Errors.Count > 0 Then Throw New Renlarex.OfficeLine.[Shared].OfficeLineException(25020, faBeleg.Errors.GetDescriptionSummary)
      Catch ex As Exception
        Throw
      End Try

      If mitUnterbaugruppen Then
        For Each _faBeleg As Beleg In faBeleg.Belege
          saveBeleg(_faBeleg, mitUnterbaugruppen)
        Next
      End If
    End Sub

    ''' <summary>
    ''' A negative FaBelId means the order does not exist yet: the quantity is split into lots and
    ''' one new document is created per lot. Otherwise the existing document is loaded and updated.
    ''' </summary>
    Private Sub AddFaBeleg(ByVal grobplanApArtikelIntervallFa As Entity.Grobplan.GrobplanApArtikelIntervallFa, ByVal faBelege As List(Of Beleg))
      Dim belege As List(Of Decimal)
      Dim faBeleg As Beleg

      If grobplanApArtikelIntervallFa.FaBelId < 0 Then
        belege = Fertigungsmengen(grobplanApArtikelIntervallFa.Parent.Parent, grobplanApArtikelIntervallFa.FertigungsmengeFaMengeneinheit)

        For Each _beleg As Decimal In belege
          faBeleg = GetNewFaBeleg(grobplanApArtikelIntervallFa, _beleg)
          faBelege.Add(faBeleg)
        Next
      Else
        faBeleg = New Beleg(Man)
        ' The Load result is not checked here; any failure is detected through faBeleg.Errors just
        ' below.
        faBeleg.Load(grobplanApArtikelIntervallFa.FaBelId, AenderungUnterbaugruppen)
        If faBeleg.Errors.Count > 0 Then Throw New Renlarex.OfficeLine.[Shared].OfficeLineException(25020, faBeleg.Errors.GetDescriptionSummary)

        faBeleg.Fertigungsmenge = grobplanApArtikelIntervallFa.FertigungsmengeFaMengeneinheit
        faBeleg.SollStarttermin = grobplanApArtikelIntervallFa.Sollstarttermin
        faBeleg.UserDefinedField("USER_Reihenfolge") = grobplanApArtikelIntervallFa.Reihenfolge

        If faBeleg.Bag Is Nothing Then faBeleg.Bag = New Renlarex.OfficeLine.[Shared].ParameterBag
        ' Only the top-level document gets the flag here, unlike configEinlasten, which also sets
        ' it on sub-documents.
        faBeleg.Bag.ShortValues("Einlasten") = CShort(grobplanApArtikelIntervallFa.IstEingelastet)

        faBelege.Add(faBeleg)
      End If
    End Sub

    ''' <summary>
    ''' Sets the same flag on the document and, recursively, on every sub-document.
    ''' </summary>
    Private Sub configEinlasten(ByVal faBeleg As Beleg, ByVal einlasten As Boolean)
      If faBeleg.Bag Is Nothing Then faBeleg.Bag = New Renlarex.OfficeLine.[Shared].ParameterBag

      faBeleg.Bag.ShortValues("Einlasten") = CShort(einlasten)

      For Each _faBeleg As Beleg In faBeleg.Belege
        configEinlasten(_faBeleg, einlasten)
      Next
    End Sub

    ''' <summary>
    ''' Recreates a moved order in its target interval, which is taken from the move's own Intervall
    ''' and not from its parent; if the workplace, article or target interval is missing, nothing is
    ''' added.
    ''' </summary>
    Private Sub AddFaVerschiebung(ByVal grobplanFaVerschiebung As Entity.Grobplan.GrobplanFaVerschiebung)
      Dim grobplanAp As Entity.Grobplan.GrobplanAp = GrobplanApCollection.ItemByKey(grobplanFaVerschiebung.Parent.Parent.Parent.Arbeitsplatz)
      If grobplanAp Is Nothing Then Exit Sub

      Dim grobplanArtikel As Entity.Grobplan.GrobplanApArtikel = grobplanAp.GrobplanApArtikelCollection.ItemByKey(grobplanFaVerschiebung.Parent.Parent.Artikelnummer,
                                                                                                         grobplanFaVerschiebung.Parent.Parent.AuspraegungId)
      If grobplanArtikel Is Nothing Then Exit Sub

      Dim grobplanIntervall As Entity.Grobplan.GrobplanApArtikelIntervall = grobplanArtikel.GrobplanApArtikelIntervallCollection.ItemByKey(grobplanFaVerschiebung.Intervall.Intervall)
      If grobplanIntervall Is Nothing Then Exit Sub

      Dim neuerGrobplanFa As Entity.Grobplan.GrobplanApArtikelIntervallFa

      ' With quantity correction the pallet count is used as the amount; otherwise the original
      ' production quantity is used.
      If grobplanFaVerschiebung.MitMengenkorrektur Then
        neuerGrobplanFa = grobplanIntervall.AddNewFa(grobplanFaVerschiebung.AnzahlPaletten, grobplanFaVerschiebung.Sollstarttermin, grobplanFaVerschiebung.Einlasten,
                                                     GrobplanEnum.abaModusMengenAenderung.AnzahlPaletten, IntervallCollection, GrobplanApCollection, False)
      Else
        neuerGrobplanFa = grobplanIntervall.AddNewFa(grobplanFaVerschiebung.Fertigungsmenge, grobplanFaVerschiebung.Sollstarttermin, grobplanFaVerschiebung.Einlasten,
                                                     GrobplanEnum.abaModusMengenAenderung.Fertigungsmenge, IntervallCollection, GrobplanApCollection, False)
      End If

      If grobplanFaVerschiebung.IstNeuerFa Then
        If grobplanFaVerschiebung.FaBelId > 0 Then neuerGrobplanFa.Memo = $"Herkunfts-Prod.-Auftrag: {grobplanFaVerschiebung.FaBelId}"
      Else
        ' A moved existing order keeps its FaBelId, so Execute loads and updates that document
        ' instead of creating a new one.
        neuerGrobplanFa.FaBelId = grobplanFaVerschiebung.FaBelId
      End If

      ' Bill-of-material element entries are only added for production bills of material.
      If neuerGrobplanFa.StuecklistenTyp <> Renlarex.OfficeLine.Wawi.Tools.Stuecklistentyp.ProduktionsStueckliste Then Exit Sub

      AddElementePsl(neuerGrobplanFa, Me.IntervallCollection, Me.GrobplanApCollection)
    End Sub

    ''' <summary>
    ''' Empties the move list of every interval once the moves have been applied.
    ''' </summary>
    Private Sub ClearFaVerschiebungen()
      For Each _grobplanAp As Entity.Grobplan.GrobplanAp In Me.GrobplanApCollection
        For Each _grobPlanArtikel As Entity.Grobplan.GrobplanApArtikel In _grobplanAp.GrobplanApArtikelCollection
          For Each _grobplanArtikelKw As Entity.Grobplan.GrobplanApArtikelIntervall In _grobPlanArtikel.GrobplanApArtikelIntervallCollection
            _grobplanArtikelKw.GrobplanFaVerschiebungCollection.Clear()
          Next
        Next
      Next
    End Sub

    ''' <summary>
    ''' Adds the base-production quantity of every order in this interval to the matching interval
    ''' and workplace total.
    ''' </summary>
    Private Sub AddGrobplanApArtikelIntervallToGrundproduktion(ByVal grobPlanApArtikelIntervall As Entity.Grobplan.GrobplanApArtikelIntervall)
      Dim grobPlanKwGrundproduktion As Entity.GrobplanGrundproduktion.GrobplanIntervallGrundproduktion = GetGrobplanKwGrundproduktion(grobPlanApArtikelIntervall)
      Dim grobPlanKwGrundproduktionAp As Entity.GrobplanGrundproduktion.GrobplanIntervallGrundproduktionAp = getGrobplanKwGrundproduktionAp(grobPlanKwGrundproduktion,
                                                                                                                                            grobPlanApArtikelIntervall.Parent.Parent.Arbeitsplatz)

      For Each _grobPlanKwFa As Entity.Grobplan.GrobplanApArtikelIntervallFa In grobPlanApArtikelIntervall.GrobplanApArtikelIntervallFaCollection
        grobPlanKwGrundproduktionAp.Grundproduktionsmenge += ProduktionsmengeGrundproduktion(_grobPlanKwFa.FaBelId)
      Next
    End Sub

#End Region

  End Class

End Namespace
