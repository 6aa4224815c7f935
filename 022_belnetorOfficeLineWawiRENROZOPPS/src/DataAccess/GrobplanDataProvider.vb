' Loads coarse production planning data from database readers into a tree of workplaces, the
' articles made on each, the planning intervals per article and the production orders per
' interval, and writes intervals and sequence numbers back. InitGrobplanArbeitsplaetze drives the
' load: for each order row, InitializeGrobplanApCollection finds or creates every tree level, and
' AddElementePsl recurses into the elements of orders whose parts list type is
' Produktionssteuerliste. Once the whole tree is built, RefreshReihenfolge fills the shared list
' of the highest sequence per workplace and interval and numbers the orders that have none. Sort
' then puts workplaces and articles in key order. The remaining functions check interval locks,
' sum capacity, suggest a quantity from free capacity and look up the memo.
Imports belnetor.OfficeLine.Wawi.RENROZO.PPS.Grobplan.Entity
Imports belnetor.OfficeLine.Wawi.RENROZO.PPS.Grobplan.Entity.Grobplan
Imports belnetor.OfficeLine.Wawi.RENROZO.PPS.Grobplan.Entity.GrobplanGrundproduktion
Imports belnetor.OfficeLine.Wawi.RENROZO.PPS.Grobplan.Helper
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.Core.Tools
Imports System.Text
Imports Renlarex.OfficeLine.Wawi.Tools
Imports System.Globalization
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports Renlarex.OfficeLine.Shared
Imports Microsoft.Office.Interop
Imports Renlarex.OfficeLine.Pps.Ressourcenliste
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Data.Devices.Main

Namespace DataAccess
  Public Class GrobplanDataProvider
    ''' <summary>
    ''' Shared cache of "Arbeitsplatz::Intervall::Reihenfolge" strings holding the highest sequence
    ''' number seen per workplace and interval. AddApKwReihenfolge and NextReihenfolge keep at most
    ''' one entry per such pair. The interval part is the date for Arbeitstage intervals and the
    ''' week number otherwise. Because the field is Shared, every caller of the class sees the same
    ''' list.
    ''' </summary>
    Private Shared _apKwReihenfolgeMax As New List(Of String)

    ''' <summary>
    ''' The interval counts as locked as soon as the reader returns any row; the row's columns are
    ''' never read. The Using block disposes the reader before either result is returned.
    ''' </summary>
    Public Shared Function GrobplanIntervallGesperrt(ByVal man As Mandant, ByVal intervall As Date) As Boolean
      Using reader As IGenericReader = GrobplanSql.GrobplanIntervallGesperrtReader(man, intervall)
        If reader.HasRows Then
          Return True
        End If
      End Using

      Return False
    End Function

    Public Shared Sub InitGrobplanArbeitsplaetze(ByVal man As Mandant, ByVal kalenderwochen As GrobplanIntervallCollection, ByVal grobPlanApCollection As GrobplanApCollection)
      Try
        'Grobplan - FA holen
        Using reader = GrobplanSql.GrobplanFaSelect(man, kalenderwochen).ExecuteReader
          ' Nothing is passed as the parent order because these are top-level orders. Element
          ' orders are added later by the recursion inside the loader.
          InitializeGrobplanApCollection(man, kalenderwochen, Nothing, reader, grobPlanApCollection)
        End Using
      Catch ex As Exception
        Throw
      End Try

      ' This runs only after the reader is closed and the whole tree, including recursively added
      ' elements, is built. That way the maxima cover every order before any new number is handed
      ' out.
      RefreshReihenfolge(grobPlanApCollection)
      Sort(grobPlanApCollection)
    End Sub

    Public Shared Function ReadGesamtKapazitaet(ByVal man As Mandant, ByVal arbeitsplatz As String, ByVal intervall As Date, ByVal intervallDauer As GrobplanEnum.GrobplanIntervallDauer) As Decimal
      ' With no rows the result stays 0. Example: rows with Stunden 8, 8 and 4.5 give 20.5.
      ReadGesamtKapazitaet = 0
      Try
        Using reader = GrobplanSql.GesamtkapazitaetSelect(man, arbeitsplatz, intervall, intervallDauer).ExecuteReader
          While reader.Read
            ReadGesamtKapazitaet = ReadGesamtKapazitaet + ConversionHelper.ToDecimal(reader.GetValue("Stunden"))
          End While
        End Using
      Catch ex As Exception
        Throw
      End Try
    End Function

    ''' <summary>
    ''' Berechnet aufgrund einer Freikapazität, einer Ressource und eines Artikels eine vorschlagsweise hinzuzufügende Produktionsmenge
    ''' </summary>
    ''' <param name="arbeitsplatz"></param>
    ''' <param name="artikelnummer"></param>
    ''' <param name="auspraegungId"></param>
    ''' <param name="freiKapazitaet">Freie Kapazität auf der Ressource im Intervall (wie von ReadGesamtKapazitaet zurückgegeben)</param>
    ''' <returns>Vorgeschlagene Produktionsmenge (in Lagermengeneinheit) oder 0, wenn keine Produktionsmenge hinzugefügt werden soll (negative Freikapazität oder kein Aufwand auf der Ressource)</returns>
    ''' <remarks></remarks>
    Public Shared Function ProduktionsmengeVorschlagFreieKapazitaet(ByVal man As Mandant, ByVal arbeitsplatz As String, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal freiKapazitaet As Decimal, ByVal calcMengeToGrobplanMengeneinheit As Boolean) As Decimal
      ' Zero or negative free capacity returns 0 before any database access.
      If freiKapazitaet <= 0 Then
        Return Decimal.Zero
      End If

      'aus Ressource auslesen: Stückzeit und Umrechnungsfaktor, Basismenge
      Dim stuecklistensql As New StringBuilder
      ' Reads the conversion factor and piece time of the work step (RessourceTyp AG) for this
      ' article, variant and workplace. Only the first returned row is used.
      stuecklistensql.Append("SELECT Umrechnungsfaktor")
      stuecklistensql.Append(", Stueckzeit")
      stuecklistensql.Append(" FROM dbo.ELBELORPpsRessourcenPositionen WITH (ReadUnCommitted)")
      stuecklistensql.Append(" WHERE Mandant = @Mandant")
      stuecklistensql.Append("  AND Artikelnummer = @Artikelnummer")
      stuecklistensql.Append("  AND AuspraegungIDKopf = @AuspraegungID")
      stuecklistensql.Append("  AND RessourceNummerAg = @RessourceNummerAg")
      '1.6E
      stuecklistensql.Append("  AND RessourceTyp = 'AG'")

      Dim stueckzeit As Decimal
      Dim umrechnungsfaktor As Decimal
      Dim produktionszeit As Decimal
      Dim vorschlagLosgroesse As Decimal = 0
      Try
        Dim cmdStueckzeit As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(stuecklistensql.ToString, True)
        cmdStueckzeit.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmdStueckzeit.AppendInParameter("Artikelnummer", GetType(String), artikelnummer)
        cmdStueckzeit.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
        cmdStueckzeit.AppendInParameter("RessourceNummerAg", GetType(String), arbeitsplatz)
        Using stueckzeitReader = cmdStueckzeit.ExecuteReader
          ' No resource position for this article on this workplace means there is nothing to
          ' suggest.
          If Not stueckzeitReader.Read Then
            Return 0
          End If

          stueckzeit = stueckzeitReader.GetDecimal("Stueckzeit")
          ' A zero or negative piece time ends here with 0, which also keeps the division below
          ' from dividing by zero.
          If stueckzeit <= 0 Then
            Return 0
          End If

          umrechnungsfaktor = stueckzeitReader.GetDecimal("Umrechnungsfaktor")
          ' A missing factor of 0 is treated as 1 so the suggested quantity is not forced to zero.
          If umrechnungsfaktor = 0 Then
            umrechnungsfaktor = 1
          End If
        End Using
      Catch ex As Exception
        Throw
      End Try

      ' The quantity is the capacity divided by the time per unit, scaled by the factor. Example:
      ' factor 1, Stueckzeit 0.5, free capacity 8 gives (1 / 0.5) * 8 = 16; with factor 10 it
      ' gives 160. No rounding is applied.
      produktionszeit = (umrechnungsfaktor / stueckzeit) * freiKapazitaet

      ' Without the flag the stock-unit quantity is returned unchanged; with it, the article's
      ' quantity conversion turns it into the planning unit.
      If Not calcMengeToGrobplanMengeneinheit Then
        vorschlagLosgroesse = produktionszeit
      Else
        Using mengenHelper As New MengenHelper(man)
          Dim mengenUmrechung = mengenHelper.GetMengenUmrechnung(artikelnummer, auspraegungId)

          vorschlagLosgroesse = mengenUmrechung.LagermengeToGrobplanMenge(produktionszeit)
        End Using
      End If

      Return vorschlagLosgroesse
    End Function

    ''' <summary>
    ''' Builds a detached workplace that is not added to any collection. It gets one article per row
    ''' of the workplace's article query, each with exactly one interval for the given date and
    ''' duration. No orders are loaded and nothing is written.
    ''' </summary>
    Public Shared Function ProduktionsmengeVorschlagFreieKapazitaet(ByVal man As Mandant, ByVal arbeitsplatz As String, ByVal intervall As Date, ByVal intervallDauer As GrobplanEnum.GrobplanIntervallDauer) As Entity.Grobplan.GrobplanAp
      Dim grobplanAp = New Entity.Grobplan.GrobplanAp(man, arbeitsplatz)

      ' Artikel der Ressource holen
      Using reader = GrobplanSql.ArtikelArbeitsplatzSelect(man, arbeitsplatz).ExecuteReader
        While reader.Read
          'GrobplanApArtikel (aktueller Artikel)
          Dim grobplanApArtikel = New Entity.Grobplan.GrobplanApArtikel(reader.GetString("Artikelnummer"), reader.GetInt32("AuspraegungID"), grobplanAp)
          grobplanAp.GrobplanApArtikelCollection.Add(grobplanApArtikel)
          'KW hinzufügen
          Dim grobPlanApArtikelKw As New GrobplanApArtikelIntervall(intervall, intervallDauer, grobplanApArtikel)
          grobplanApArtikel.GrobplanApArtikelIntervallCollection.Add(grobPlanApArtikelKw)
        End While
      End Using

      Return grobplanAp
    End Function

    ''' <summary>
    ''' Nothing ends the call without effect. The Mandant is reached through three Parent links,
    ''' from interval to article to workplace. The element rows go through the same loader with this
    ''' order as parent, so AddFaBeleg links each element back to it. Elements that are themselves
    ''' Produktionssteuerliste recurse again, as deep as the data nests.
    ''' </summary>
    Friend Shared Sub AddElementePsl(ByVal grobPlanApArtikelIntervallFa As GrobplanApArtikelIntervallFa, ByVal kalenderwochen As GrobplanIntervallCollection, ByVal grobPlanApCollection As GrobplanApCollection)
      If grobPlanApArtikelIntervallFa Is Nothing Then
        Return
      End If

      Try
        Using reader = GrobplanSql.GrobplanArtikelElementePslSelect(grobPlanApArtikelIntervallFa.Parent.Parent.Parent.Man, grobPlanApArtikelIntervallFa).ExecuteReader
          InitializeGrobplanApCollection(grobPlanApArtikelIntervallFa.Parent.Parent.Parent.Man, kalenderwochen, grobPlanApArtikelIntervallFa, reader, grobPlanApCollection)
        End Using
      Catch ex As Exception
        Throw
      End Try
    End Sub

    Friend Shared Sub SaveKalenderwochen(ByVal man As Mandant, ByVal kalenderWochen As GrobplanApArtikelIntervallCollection)
      Try
        For Each kw In kalenderWochen
          ' Each week is saved through ExecuteReader, and the reader is disposed at once without
          ' being read.
          GrobplanSql.SaveKalenderwocheCommand(man, kw).ExecuteReader().Dispose()
        Next
      Catch ex As Exception
        Throw
      End Try
    End Sub

    ''' <summary>
    ''' Overload for base production intervals: each interval's row is saved first, then its
    ''' workplace rows are rebuilt.
    ''' </summary>
    Friend Shared Sub SaveKalenderwochen(man As Mandant, kalenderWochen As belnetor.OfficeLine.Wawi.RENROZO.PPS.Grobplan.Entity.GrobplanGrundproduktion.GrobplanIntervallGrundproduktionCollection)
      Try
        For Each kw In kalenderWochen
          GrobplanSql.SaveKalenderwocheCommand(man, kw).ExecuteReader().Dispose()

          'remove all APs for this KW in db
          GrobplanSql.DeleteKalenderwocheApCommand(man, kw).ExecuteNonQuery()

          'insert Aps (de)selected for Industrie (Grobplanindustrie is using the same values)
          For Each ap In kw.GrobplanIntervallGrundproduktionApIndustrieCollection
            GrobplanSql.SaveKalenderwocheApCommand(man, ap).ExecuteReader().Dispose()
          Next
        Next
      Catch ex As Exception
        Throw
      End Try
    End Sub

    Friend Shared Sub SaveReihenfolge(ByVal man As Mandant, ByVal grobplanApArtikelIntervall As GrobplanApArtikelIntervall)
      Try
        For Each grobplanApArtikelIntervallFa In grobplanApArtikelIntervall.GrobplanApArtikelIntervallFaCollection
          ' Reihenfolge takes the new value only after that order's command has run. If an
          ' exception occurs, the remaining orders keep their old Reihenfolge still differing from
          ' ReihenfolgeNeu.
          GrobplanSql.SaveReihenfolgeCommand(man, grobplanApArtikelIntervallFa).ExecuteReader().Dispose()
          grobplanApArtikelIntervallFa.Reihenfolge = grobplanApArtikelIntervallFa.ReihenfolgeNeu
        Next
      Catch ex As Exception
        Throw
      End Try
    End Sub

    ' Ein Element aus dem Reader in die Collection aufnehmen

    Private Shared Function AddAp(ByVal man As Mandant, ByVal reader As IGenericReader, ByVal grobPlanApCollection As GrobplanApCollection) As Entity.Grobplan.GrobplanAp
      ' Find-or-create by Arbeitsplatznummer. The display flags and Verpackungslinie come only
      ' from the first row for a workplace, and later rows for the same workplace do not change
      ' them.
      If grobPlanApCollection.Exists(reader.GetString("Arbeitsplatznummer")) Then
        Return grobPlanApCollection.Item(reader.GetString("Arbeitsplatznummer"))
      Else
        Dim ap As New Entity.Grobplan.GrobplanAp(man, reader.GetString("Arbeitsplatznummer"))
        ap.AnzeigeGrobplan = ConversionHelper.ToBoolean(reader.GetValue("AnzeigeGrobplan"))
        ap.AnzeigeGrundproduktion = ConversionHelper.ToBoolean(reader.GetValue("AnzeigeGrundproduktion"))
        ap.Verpackungslinie = reader.GetString("Verpackungslinie")
        grobPlanApCollection.Add(ap)
        Return ap
      End If
    End Function

    Private Shared Function AddArtikel(ByVal reader As IGenericReader, ByVal grobPlanAp As Entity.Grobplan.GrobplanAp, ByVal mengenHelper As MengenHelper) As Entity.Grobplan.GrobplanApArtikel
      ' The key is Artikelnummer plus AuspraegungID. Decimal places, unit, lot sizes and the
      ' quantity conversion are read only when the article is first created, using the helper
      ' shared across the whole load.
      If grobPlanAp.GrobplanApArtikelCollection.Exists(reader.GetString("Artikelnummer"), reader.GetInt32("AuspraegungID")) Then
        Return grobPlanAp.GrobplanApArtikelCollection.ItemByKey(reader.GetString("Artikelnummer"), reader.GetInt32("AuspraegungID"))
      Else
        Dim artikel As New Entity.Grobplan.GrobplanApArtikel(reader.GetString("Artikelnummer"), reader.GetInt32("AuspraegungID"), grobPlanAp)
        'Rundungsstellen lagereinheit
        artikel.DezimalstellenLager = reader.GetInt16("DezimalstellenLager")
        'lagermengeneinheit
        artikel.Lagermengeneinheit = reader.GetString("Lagermengeneinheit")
        'Mengenumrechnung
        Dim mengenumrechung As MengenUmrechnung = mengenHelper.GetMengenUmrechnung(artikel.Artikelnummer, artikel.AuspraegungId)
        artikel.MengenUmrechnung = mengenumrechung
        'losgroesse_min
        artikel.LosgroesseMinimum = reader.GetDecimal("Minimalelosgroesse")
        'losgroesse_max
        artikel.LosgroesseMaximum = reader.GetDecimal("MaximaleLosgroesse")
        grobPlanAp.GrobplanApArtikelCollection.Add(artikel)
        Return artikel
      End If
    End Function

    ''' <summary>
    ''' Uses the date column as the interval key for Arbeitstage and the week number column
    ''' otherwise. Usually the interval already exists from the other AddKw; a new one is created
    ''' only when the row's interval is outside the requested list.
    ''' </summary>
    Private Shared Function AddKw(ByVal reader As IGenericReader, ByVal grobPlanApArtikel As Entity.Grobplan.GrobplanApArtikel, ByVal intervallDauer As GrobplanEnum.GrobplanIntervallDauer) As Entity.Grobplan.GrobplanApArtikelIntervall
      Dim intervall As GrobplanIntervall

      If intervallDauer = GrobplanEnum.GrobplanIntervallDauer.Arbeitstage Then
        Dim datum = ConversionHelper.ToDateTime(reader.GetValue("GrobplanIntervallDatum"))
        intervall = New GrobplanIntervall(datum, intervallDauer)
        If grobPlanApArtikel.GrobplanApArtikelIntervallCollection.Exists(intervall.Intervall) Then
          Return grobPlanApArtikel.GrobplanApArtikelIntervallCollection.Item(intervall.Intervall)
        End If
      Else
        Dim kw = ConversionHelper.ToInt32(reader.GetValue("GrobplanIntervallKalenderwoche"))
        intervall = New GrobplanIntervall(kw)
        If grobPlanApArtikel.GrobplanApArtikelIntervallCollection.Exists(intervall.Intervall) Then
          Return grobPlanApArtikel.GrobplanApArtikelIntervallCollection.Item(intervall.Intervall)
        End If
      End If

      Dim kalenderwoche = New Entity.Grobplan.GrobplanApArtikelIntervall(intervall.Intervall, intervall.IntervallDauer, grobPlanApArtikel)
      grobPlanApArtikel.GrobplanApArtikelIntervallCollection.Add(kalenderwoche)
      Return kalenderwoche
    End Function

    Private Shared Function AddFaBeleg(ByVal man As Mandant, ByVal reader As IGenericReader, ByVal grobPlanApArtikelIntervall As Entity.Grobplan.GrobplanApArtikelIntervall,
                             ByVal stuecklistenArtikelFa As Entity.Grobplan.GrobplanApArtikelIntervallFa) As Entity.Grobplan.GrobplanApArtikelIntervallFa
      Dim fabelid As Integer = reader.GetInt32("BelID")
      ' An element of a parent order with a negative BelID gets the parent's ID times 1000 instead
      ' of its own. Example: parent -5 gives -5000 for every such element.
      If stuecklistenArtikelFa IsNot Nothing Then
        If stuecklistenArtikelFa.FaBelId < 0 Then
          fabelid = stuecklistenArtikelFa.FaBelId * 1000
        End If
      End If

      Dim grobPlanApFa As New Entity.Grobplan.GrobplanApArtikelIntervallFa(fabelid, grobPlanApArtikelIntervall)
      grobPlanApFa.FertigungsmengeFaMengeneinheit = reader.GetDecimal("Fertigungmenge")
      grobPlanApFa.IstMenge = reader.GetDecimal("Istmenge")
      grobPlanApFa.Sollstarttermin = reader.GetDateTime("Sollstarttermin")
      grobPlanApFa.IstBegonnen = ConversionHelper.ToBoolean(reader.GetInt16("IstBegonnen"))
      grobPlanApFa.IstBeendet = ConversionHelper.ToBoolean(reader.GetInt16("IstBeendet"))
      grobPlanApFa.IstEingelastet = ConversionHelper.ToBoolean(reader.GetInt16("IstEingelastet"))
      grobPlanApFa.FarbeID = reader.GetInt32("FarbeID")
      ' Both sequence fields start from the stored value; RefreshReihenfolge later replaces
      ' ReihenfolgeNeu when it is 0 or less.
      grobPlanApFa.Reihenfolge = reader.GetInt32("USER_Reihenfolge")
      grobPlanApFa.ReihenfolgeNeu = reader.GetInt32("USER_Reihenfolge")
      ' The parts list type decides whether the loader recurses into this order's elements.
      grobPlanApFa.StuecklistenTyp = CType(reader.GetInt16("StuecklistenTyp"), Stuecklistentyp)
      grobPlanApFa.StuecklistenMenge = ConversionHelper.ToDecimal(reader.GetValue("StuecklistenMenge"))

      ' The lock state from the order is the default. The GARRITIX hook below may set or clear it.
      If BasicFunctions.GetFertigungsauftragSperrstatus(man, fabelid) <> SperrStatus.NichtGesperrt Then
        grobPlanApFa.IstGesperrt = True
      End If

      ' The hook may not cancel but may change the lock state, which it reports through
      ' IstGesperrtWertNeu.
      Dim context = New GarritixContextGrobplanApArtikelIntervallFa(grobPlanApFa, fabelid, supportsCancel:=False, supportsIstGesperrt:=True)
      man.ExecuteGARRITIX(GrobplanGarritixHelper.GetDefinitionListname(GrobplanEnum.abaGarritixListId.BelnetorPpsGrobplanApArtikelIntervallAddFertigungsauftrag), context)
      ' The lock flag is overwritten only when the hook actually supplied a value; without one,
      ' the order's own lock status stands.
      If context.SupportsIstGesperrt AndAlso context.IstGesperrtWertNeu.HasValue Then
        If grobPlanApFa.IstGesperrt <> context.IstGesperrtWertNeu.Value Then
          grobPlanApFa.IstGesperrt = context.IstGesperrtWertNeu.Value
        End If
      End If

      ' Cleared after the GARRITIX call, so neither loading nor changes made by the GARRITIX mark the order
      ' as modified.
      grobPlanApFa.Dirty = False

      ' An element order takes over its parent's FarbeID, replacing the one read from its own row.
      If stuecklistenArtikelFa IsNot Nothing Then
        grobPlanApFa.StuecklistenArtikelFa = stuecklistenArtikelFa
        grobPlanApFa.FarbeID = stuecklistenArtikelFa.FarbeID
      End If

      ' No existence check here, so every reader row produces a new order object in its interval.
      grobPlanApArtikelIntervall.GrobplanApArtikelIntervallFaCollection.Add(grobPlanApFa)
      Return grobPlanApFa
    End Function

    ''' <summary>
    ''' Gives the article an interval for every requested period, including periods without orders.
    ''' An empty list adds nothing.
    ''' </summary>
    Private Shared Sub AddKw(ByVal grobPlanApArtikel As Entity.Grobplan.GrobplanApArtikel, ByVal kalenderwochen As GrobplanIntervallCollection)
      If kalenderwochen.Count <= 0 Then
        Return
      End If

      For Each intervall As GrobplanIntervall In kalenderwochen
        If Not grobPlanApArtikel.GrobplanApArtikelIntervallCollection.Contains(intervall.Intervall) Then
          Dim kw = New Entity.Grobplan.GrobplanApArtikelIntervall(intervall.Intervall, intervall.IntervallDauer, grobPlanApArtikel)
          grobPlanApArtikel.GrobplanApArtikelIntervallCollection.Add(kw)
        End If
      Next
    End Sub

    Private Shared Sub InitializeGrobplanApCollection(ByVal man As Mandant, ByVal kalenderwochen As GrobplanIntervallCollection, ByVal stuecklistenArtikelFa As Entity.Grobplan.GrobplanApArtikelIntervallFa, ByVal reader As IGenericReader, ByVal grobPlanApCollection As GrobplanApCollection)
      ' One MengenHelper serves every row of this reader and is disposed when the loop ends; the
      ' interval duration is taken once from the requested periods.
      Using mengenHelper As New MengenHelper(man)
        Dim intervallDauer = kalenderwochen.GetIntervallDauer()
        While reader.Read
          Try
            ' Neuen GrobplanAp hinzufügen

            Dim grobPlanAp = AddAp(man, reader, grobPlanApCollection)


            ' Neuen GrobplanApArtikel hinzufügen (Zugriffsschlüssel: Artikelnummer)

            Dim grobPlanApArtikel = AddArtikel(reader, grobPlanAp, mengenHelper)


            'alle Kalenderwochen eintragen
            AddKw(grobPlanApArtikel, kalenderwochen)

            ' Neue Kalenderwoche hinzufügen (intern wird auf die existierende Kalenderwoche geprüft)

            Dim grobPlanApArtikelKw = AddKw(reader, grobPlanApArtikel, intervallDauer)

            '' Neuen Fertigungsauftrag hinzufügen

            Dim grobPlanApFa = AddFaBeleg(man, reader, grobPlanApArtikelKw, stuecklistenArtikelFa)

            ' Elterelemente prüfen

            If grobPlanApFa.StuecklistenTyp = Stuecklistentyp.Produktionssteuerliste Then
              ' The nested load starts while this reader is still being read, and it uses its own
              ' MengenHelper.
              AddElementePsl(grobPlanApFa, kalenderwochen, grobPlanApCollection)
            End If
          Catch ex As Exception
            Throw
          End Try
        End While
      End Using
    End Sub

    ''' <summary>
    ''' Searches the cache from the end for the workplace and interval. If found, it returns the
    ''' stored value plus 1 and stores that value. Otherwise it returns 1 and adds a new entry.
    ''' Example: "AP1::12::4" yields 5 and becomes "AP1::12::5", so the next call yields 6.
    ''' </summary>
    <CodeAnalysis.SuppressMessage("Microsoft.Globalization", "CA1305:SpecifyIFormatProvider", MessageId:="System.Int32.ToString")>
    Private Shared Function NextReihenfolge(ByVal arbeitsplatz As String, ByVal intervall As GrobplanIntervall) As Integer
      NextReihenfolge = 0
      Dim found As Boolean = False
      For i As Integer = _apKwReihenfolgeMax.Count - 1 To 0 Step -1
        Dim zeile = _apKwReihenfolgeMax.Item(i)
        ' The first field is the workplace, the second the interval and the third the sequence, as
        ' written by GetReihenfolgeText.
        If Expression.Parse(zeile, 1, "::") <> arbeitsplatz Then
          Continue For
        End If

        ' The interval is compared as a date for Arbeitstage and as a week number otherwise,
        ' matching how GetReihenfolgeText writes it.
        If intervall.IntervallDauer = GrobplanEnum.GrobplanIntervallDauer.Arbeitstage Then
          If ConversionHelper.ToDateTime(Expression.Parse(zeile, 2, "::")) <> intervall.Intervall Then
            Continue For
          End If
        Else
          If ConversionHelper.ToInt32(Expression.Parse(zeile, 2, "::")) <> intervall.Kalenderwoche Then
            Continue For
          End If
        End If

        'Nächste Reihenfolge = vorhandene Reihenfolge + 1
        NextReihenfolge = ConversionHelper.ToInt32(Expression.Parse(zeile, 3, "::")) + 1

        'Neue Reihenfolge aktualisieren
        zeile = GetReihenfolgeText(arbeitsplatz, intervall, NextReihenfolge)

        ' Removing and re-adding moves the updated entry to the end, where the backward search
        ' finds it first.
        _apKwReihenfolgeMax.RemoveAt(i)
        _apKwReihenfolgeMax.Add(zeile)
        found = True

        Exit For
      Next

      If Not found Then
        'Nächste Reihenfolge = 1
        NextReihenfolge = 1

        Dim zeile = GetReihenfolgeText(arbeitsplatz, intervall, NextReihenfolge)
        _apKwReihenfolgeMax.Add(zeile)
      End If
    End Function

    ''' <summary>
    ''' Builds the cache entry text; the date and the week number are written in invariant culture
    ''' so the parsers above can read them back.
    ''' </summary>
    <CodeAnalysis.SuppressMessage("Microsoft.Globalization", "CA1305:SpecifyIFormatProvider", MessageId:="System.Int32.ToString")>
    Private Shared Function GetReihenfolgeText(ByVal arbeitsplatz As String, ByVal intervall As GrobplanIntervall, ByVal reihenfolge As Integer) As String
      Dim reihenfolgetext As String

      If intervall.IntervallDauer = GrobplanEnum.GrobplanIntervallDauer.Arbeitstage Then
        reihenfolgetext = String.Format("{0}::{1}::{2}",
          arbeitsplatz,
          intervall.Intervall.ToString(CultureInfo.InvariantCulture),
          reihenfolge.ToString)
      Else
        reihenfolgetext = String.Format("{0}::{1}::{2}",
          arbeitsplatz,
          intervall.Kalenderwoche.ToString(CultureInfo.InvariantCulture),
          reihenfolge.ToString)
      End If

      Return reihenfolgetext
    End Function

#Region "Reihenfolge Maximum"

    ''' <summary>
    ''' Runs two passes over the whole tree. The first pass records the highest existing Reihenfolge
    ''' per workplace and interval across all of that workplace's articles. The second numbers the
    ''' orders whose ReihenfolgeNeu is 0 or less. Example: orders with 3, 7, 0, 0 in one workplace
    ''' and week leave the maximum at 7, and the two unnumbered orders get 8 and 9.
    ''' </summary>
    Private Shared Sub RefreshReihenfolge(ByVal grobPlanApCollection As GrobplanApCollection)
      ' A new list replaces the old one, so maxima from an earlier load do not carry over.
      _apKwReihenfolgeMax = New List(Of String)()

      'Maximum auslesen
      For Each grobPlanAp In grobPlanApCollection
        For Each grobPlanApArtikel In grobPlanAp.GrobplanApArtikelCollection
          For Each apKw In grobPlanApArtikel.GrobplanApArtikelIntervallCollection
            For Each grobPlanApArtikelKW In apKw.GrobplanApArtikelIntervallFaCollection
              AddApKwReihenfolge(grobPlanAp.Arbeitsplatz, apKw.Intervall, grobPlanApArtikelKW.Reihenfolge)
            Next
          Next
        Next
      Next

      'Reihenfolge = Max + 1
      For Each grobPlanAp In grobPlanApCollection
        For Each grobPlanApArtikel In grobPlanAp.GrobplanApArtikelCollection
          For Each apKw In grobPlanApArtikel.GrobplanApArtikelIntervallCollection
            For Each grobPlanApArtikelKW In apKw.GrobplanApArtikelIntervallFaCollection
              If grobPlanApArtikelKW.ReihenfolgeNeu <= 0 Then
                grobPlanApArtikelKW.ReihenfolgeNeu = NextReihenfolge(grobPlanAp.Arbeitsplatz, apKw.Intervall)
              End If
            Next
          Next
        Next
      Next
    End Sub

    <CodeAnalysis.SuppressMessage("Microsoft.Globalization", "CA1305:SpecifyIFormatProvider", MessageId:="System.Int32.ToString")>
    Private Shared Sub AddApKwReihenfolge(ByVal arbeitsplatz As String, ByVal intervall As GrobplanIntervall, ByVal reihenfolge As Integer)
      ' Unnumbered orders (0 or less) leave no entry, so they never raise the maximum.
      If reihenfolge <= 0 Then
        Return
      End If

      Dim found As Boolean = False
      For i As Integer = _apKwReihenfolgeMax.Count - 1 To 0 Step -1
        Dim zeile = _apKwReihenfolgeMax.Item(i)
        If Expression.Parse(zeile, 1, "::") <> arbeitsplatz Then
          Continue For
        End If

        If intervall.IntervallDauer = GrobplanEnum.GrobplanIntervallDauer.Arbeitstage Then
          If ConversionHelper.ToDateTime(Expression.Parse(zeile, 2, "::")) <> intervall.Intervall Then
            Continue For
          End If
        Else
          If ConversionHelper.ToInt32(Expression.Parse(zeile, 2, "::")) <> intervall.Kalenderwoche Then
            Continue For
          End If
        End If

        Dim readReihenfolge = ConversionHelper.ToInt32(Expression.Parse(zeile, 3, "::"))
        ' A larger stored value is kept; an equal or smaller one is replaced by the new value.
        If readReihenfolge > reihenfolge Then
          Return
        End If

        'Neue Reihenfolge aktualisieren
        zeile = GetReihenfolgeText(arbeitsplatz, intervall, reihenfolge)

        _apKwReihenfolgeMax.RemoveAt(i)
        _apKwReihenfolgeMax.Add(zeile)
        found = True

        Exit For
      Next

      If Not found Then
        Dim zeile = GetReihenfolgeText(arbeitsplatz, intervall, reihenfolge)
        _apKwReihenfolgeMax.Add(zeile)
      End If
    End Sub

    Private Shared Sub Sort(ByVal grobPlanApCollection As GrobplanApCollection)
      ' Each item is taken out and added again in key order, so the collections end up in that order.
      For Each ap In grobPlanApCollection.AsQueryable.OrderBy(Function(grobplanAp) grobplanAp.CollectionKey).ToList
        grobPlanApCollection.Remove(ap)
        grobPlanApCollection.Add(ap)
        For Each artikel In ap.GrobplanApArtikelCollection.AsQueryable.OrderBy(Function(grobplanApArtikel) grobplanApArtikel.CollectionKey).ToList
          ap.GrobplanApArtikelCollection.Remove(artikel)
          ap.GrobplanApArtikelCollection.Add(artikel)
        Next
      Next
    End Sub

#End Region


    ''' <summary>
    ''' Passes straight through to GrobplanSql.
    ''' </summary>
    Public Shared Function LookupGrobplanMemo(ByVal man As Mandant, ByVal intervall As Date) As String
      Return GrobplanSql.LookupGrobplanMemo(man, intervall)
    End Function

  End Class

End Namespace
