' Shared helpers for article serial numbers. They read a serial's release status and record which
' WE-prefixed serial was used up in an outgoing serial. They also tell from the document-type
' tables whether a document kind shows the serial dialog, and convert between separate article,
' Auspraegung ID and serial values and their '::'-joined string. InsertWareneinsatzSeriennummer is
' the write path: it asks SeriennummernWareneinsatzVorhanden whether the pairing already exists,
' fills a missing machine ID and link ID, creates the incoming serial item when the article
' requires serials, and only then saves. BuildWareneinsatzSeriennummerObject prepares the object
' that Insert expects but stores nothing.
Imports belnetor.OfficeLine.Wawi.RENROZO.Seriennummern.My
Imports Renlarex
Imports System.Text
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.Core.Tools

Imports Renlarex.OfficeLine.Data

Imports System.Runtime.InteropServices

Imports System.Linq

Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.abaEnum
Imports belnetor.OfficeLine.Integration.Tools

Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Wawi.LagerEngine

Imports belnetor.OfficeLine.Wawi.RENROZO.Basic

#Region "Class BasicFunctions"

Public Class BasicFunctions

  ''' <summary>
  ''' Builds a WHERE clause over Mandant, article, Auspraegung ID and serial, with strings quoted by
  ''' SqlStrings.ToSqlString. It reads the single abaFreigabeStatus column from abaSeriennummern
  ''' through the generic connection's lookup, converts it with ConversionHelper.ToInt16 and casts
  ''' that to the release-status enum.
  ''' </summary>
  Public Shared Function GetFreigabeStatusSeriennummer(man As Renlarex.OfficeLine.Engine.Mandant, artikel As String, auspraegungId As Integer, Seriennummer As String) As abaEnum.abaFREIGABE_STATUS
    Dim whereBuilder As New StringBuilder
    whereBuilder.AppendFormat("Mandant = {0}", man.Id)
    whereBuilder.AppendFormat(" AND Artikelnummer = {0}", SqlStrings.ToSqlString(artikel))
    whereBuilder.AppendFormat(" AND AuspraegungID = {0}", auspraegungId)
    whereBuilder.AppendFormat(" AND Seriennummer = {0}", SqlStrings.ToSqlString(Seriennummer))

    GetFreigabeStatusSeriennummer =
      CType(ConversionHelper.ToInt16(man.MainDevice.GenericConnection.Lookup.GetValue("abaFreigabeStatus", "abaSeriennummern", whereBuilder.ToString)), abaEnum.abaFREIGABE_STATUS)
  End Function

  ''' <summary>
  ''' Gives the same result as GetFreigabeStatusSeriennummer; it only forwards its arguments.
  ''' </summary>
  Public Shared Function GetSeriennummerFreigabestatus(man As Renlarex.OfficeLine.Engine.Mandant, artikelnummer As String, auspraegungId As Integer, seriennummer As String) As abaEnum.abaFREIGABE_STATUS
    Return GetFreigabeStatusSeriennummer(man, artikelnummer, auspraegungId, seriennummer)
  End Function
  ''' <summary>
  ''' Reports whether abaSeriennummernWareneinsatz already holds a row linking this serial (article,
  ''' Auspraegung ID, serial) to the given WE article, WE Auspraegung ID and WE serial; all seven
  ''' key values must match.
  ''' </summary>
  Public Shared Function SeriennummernWareneinsatzVorhanden(ByVal man As Mandant, _
                                                          ByVal artikel As String, _
                                                          ByVal auspraegungId As Integer, _
                                                          ByVal seriennummer As String, _
                                                          ByVal weArtikel As String, _
                                                          ByVal weAuspraegungId As Integer, _
                                                          ByVal weSeriennummer As String) As Boolean

    SeriennummernWareneinsatzVorhanden = false

    ' An empty article or serial on either side returns False without querying, so an incomplete
    ' key is never reported as an existing link.
    If (Info.IsNullOrEmpty(artikel) Or Info.IsNullOrEmpty(seriennummer)) Then
      Exit Function
    End If
    If (Info.IsNullOrEmpty(weArtikel) Or Info.IsNullOrEmpty(weSeriennummer)) Then
      Exit Function
    End If

    Dim whereBuilder As New StringBuilder
    whereBuilder.AppendFormat("Mandant = {0}", man.Id)
    whereBuilder.AppendFormat("  AND Artikelnummer = {0}", SqlStrings.ToSqlString(artikel))
    whereBuilder.AppendFormat("  AND AuspraegungID = {0}", auspraegungId)
    whereBuilder.AppendFormat("  AND Seriennummer = {0}", SqlStrings.ToSqlString(seriennummer))
    whereBuilder.AppendFormat("  AND WEArtikelnummer = {0}", SqlStrings.ToSqlString(weArtikel))
    whereBuilder.AppendFormat("  AND WEAuspraegungID = {0}", weAuspraegungId)
    whereBuilder.AppendFormat("  AND WESeriennummer = {0}", SqlStrings.ToSqlString(weSeriennummer))

    ' The READUNCOMMITTED table hint lets the check also see rows that other transactions have
    ' written but not yet committed.
    SeriennummernWareneinsatzVorhanden = man.MainDevice.Lookup.RowExists("WESeriennummer", "abaSeriennummernWareneinsatz WITH (ReadUnCommitted)", whereBuilder.ToString)
  End Function
  ''' <summary>
  ''' Creates an unsaved link object keyed by the outgoing serial and fills the WE-side key, remark
  ''' and date; Arbeitsplatznummer is always set to an empty string. Pass the result to
  ''' InsertWareneinsatzSeriennummer to store it.
  ''' </summary>
  Public Shared Function BuildWareneinsatzSeriennummerObject( _
                                                          ByVal man As Mandant, _
                                                          ByVal artikel As String, _
                                                          ByVal auspraegungId As Integer, _
                                                          ByVal seriennummer As String, _
                                                          ByVal weArtikel As String, _
                                                          ByVal weAuspraegungId As Integer, _
                                                          ByVal weSeriennummer As String, _
                                                          ByVal bemerkungen As String, _
                                                          datum As Date) As SeriennummernWareneinsatz

    dim wareneinsatzSeriennummer as new SeriennummernWareneinsatz( _
        man, _
        artikel, _
        auspraegungId, _
        seriennummer)
    With wareneinsatzSeriennummer
      .WEArtikelnummer = weArtikel
      .WEAuspraegungId = weAuspraegungId
      .WESeriennummer = weSeriennummer
      .Arbeitsplatznummer = ""
      .Bemerkungen = bemerkungen
      .Datum = datum

    End With

    return wareneinsatzSeriennummer
  End Function
  ''' <summary>
  ''' Returns True when the link exists afterwards, whether it was already there or was saved now.
  ''' Errors from saving reach the caller as exceptions rather than as False.
  ''' </summary>
  Public Shared Function InsertWareneinsatzSeriennummer( _
                                                          ByVal man As Mandant, _
                                                          ByVal wareneinsatzSerienNr As SeriennummernWareneinsatz) As Boolean

    InsertWareneinsatzSeriennummer = FALSE

    'Seriennummer namentlich prüfen
    If (SeriennummernWareneinsatzVorhanden(man, _
                                         wareneinsatzSerienNr.Artikelnummer, _
                                         wareneinsatzSerienNr.AuspraegungId, _
                                         wareneinsatzSerienNr.Seriennummer, _
                                         wareneinsatzSerienNr.WEArtikelnummer, _
                                         wareneinsatzSerienNr.WEAuspraegungID, _
                                         wareneinsatzSerienNr.WESeriennummer)) Then

      ' A link with the same seven key values is left as it is, so calling Insert twice for one
      ' pairing writes only once.
      InsertWareneinsatzSeriennummer = TRUE
      Exit Function

    End If

    'user ist null wenn aus serienNrDlg aufgerufen
    If String.IsNullOrEmpty(wareneinsatzSerienNr.MachineID) Then
      ' Without a machine ID the row is attributed to the literal <System>, the same text as
      ' NEUE_SERIENNUMMER_USER_FREIGEGEBENVON.
      wareneinsatzSerienNr.MachineID = "<System>"
    End If
    ' A zero or negative ID counts as unassigned, and a new one is drawn via GetSeriennummernTan
    ' for table abaSeriennummernWareneinsatz with a count of 1. A positive preset ID is kept.
    If Not (wareneinsatzSerienNr.WareneinsatzID > 0) Then
      wareneinsatzSerienNr.WareneinsatzID = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.GetSeriennummernTan(man, "abaSeriennummernWareneinsatz", 1)
    End If

    Dim whereArtikel As String = String.Format("Mandant = {0} AND Artikelnummer = {1}", _
                                              man.Id, _
                                              SqlStrings.ToSqlString(wareneinsatzSerienNr.WEArtikelnummer))
    ' The WE article's Seriennummernpflicht is read from ELBELORArtikel with 0 as the fallback. An
    ' article without a value therefore counts as not requiring serials and skips the item
    ' creation below.
    Dim iSNPflicht As Int16 = ConversionHelper.ToInt16(man.MainDevice.Lookup.GetValue("Seriennummernpflicht", "ELBELORArtikel", whereArtikel.ToString, 0))
    If iSNPflicht <> 0 Then
      ' For articles that require serials, the incoming serial must exist as a serial item before
      ' the link is saved. A missing one is built here from its article, Auspraegung ID and serial
      ' and stored.
      If Not belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.SeriennummerExist( _
                                              man, _
                                              wareneinsatzSerienNr.WEArtikelnummer, _
                                              wareneinsatzSerienNr.WEAuspraegungId, _
                                              wareneinsatzSerienNr.WESeriennummer) Then

        Dim sn As SeriennummernItem = New SeriennummernItem( _
                                                          man, _
                                                          wareneinsatzSerienNr.WEArtikelnummer, _
                                                          wareneinsatzSerienNr.WEAuspraegungId, _
                                                          wareneinsatzSerienNr.WESeriennummer)
        belnetor.OfficeLine.Erweiterungen.Seriennummern.SeriennummernItemDataProvider.Save(man, sn)

      End If
    End If
    Try
      ' Saving comes last, after the link ID and the incoming serial item are in place.
      SeriennummernDataProvider.SaveSeriennummerWareneinsatz(man, wareneinsatzSerienNr)
    Catch ex As Exception
      Throw
    End Try

    InsertWareneinsatzSeriennummer = TRUE

  End Function

  ''' <summary>
  ''' Tells whether a document kind, identified by its Kennzeichen, has abaMitSeriennummernDialog
  ''' set in the purchase or sales document-type table.
  ''' </summary>
  Public Shared Function BelegartMitSeriennummernDialog( _
                                                       ByVal man As Mandant, _
                                                       ByVal kennzeichen As String, _
                                                       ByVal erfassungsart As Erfassungsart _
                                                       ) As Boolean

    BelegartMitSeriennummernDialog = FALSE
    'kennzeichen
    If Info.IsNullOrEmpty(kennzeichen) Then
      Exit Function
    End If
    Dim tabelle As String = ""
    'tabelle
    If erfassungsart = Erfassungsart.Einkauf Then
      tabelle = "KHKEKBelegarten"
    ElseIf erfassungsart = Erfassungsart.Verkauf Then
      tabelle = "KHKVKBelegarten"
    Else
      Exit Function
    End If
    'lookup
    BelegartMitSeriennummernDialog = ConversionHelper.ToBoolean(man.MainDevice.Lookup.GetValue("abaMitSeriennummernDialog", tabelle, getBelegartClause(kennzeichen).ToString, 0))

  End Function
  ''' <summary>
  ''' Returns a builder rather than a string, so callers must call ToString on it.
  ''' </summary>
  Private Shared Function getBelegartClause(kennzeichen As String) As StringBuilder
    getBelegartClause = New StringBuilder
    getBelegartClause.AppendFormat("Kennzeichen = {0}", SqlStrings.ToSqlString(kennzeichen))
  End Function
  ''' <summary>
  ''' Splits a '::'-joined value into the ByRef outputs. When Expression.Count reports 2 parts they
  ''' are article and serial, and the Auspraegung ID stays 0. With 3 parts the middle one is
  ''' converted to the Auspraegung ID.
  ''' </summary>
  Public Shared Sub ArtSeriennummer2ArtikelSeriennummer(ByVal ArtSeriennummer As String, _
                                                        ByRef artikel As String, _
                                                        ByRef auspraegungId As Integer, _
                                                        ByRef seriennummer As String)

    'Diese Funktion zerlegt die übergebene Artikelnummer
    'und ggf. die Seriennummer (artikelnummer::auspraegungId::serienNummer)
    'und füllt die übergebenen Parameter.

    Try

      ' On null or empty input the outputs keep whatever the caller passed in, because the reset
      ' below is skipped.
      If String.IsNullOrEmpty(ArtSeriennummer) Then
        Exit Sub
      End If
      ' Outputs are cleared before parsing, so an input with any other part count leaves them
      ' empty and 0.
      artikel = ""
      auspraegungId = 0
      seriennummer = ""


      Select Case Renlarex.Core.Tools.Expression.Count(ArtSeriennummer, "::")
        Case 2
          artikel = Renlarex.Core.Tools.Expression.Parse(ArtSeriennummer, 1, "::")
          seriennummer = Renlarex.Core.Tools.Expression.Parse(ArtSeriennummer, 2, "::")
        Case 3
          artikel = Renlarex.Core.Tools.Expression.Parse(ArtSeriennummer, 1, "::")
          auspraegungId = ConversionHelper.ToInt32(Renlarex.Core.Tools.Expression.Parse(ArtSeriennummer, 2, "::"))
          seriennummer = Renlarex.Core.Tools.Expression.Parse(ArtSeriennummer, 3, "::")
        Case Else
          Exit Sub
      End Select

    Catch ex As Exception
      Throw
    End Try

  End Sub
  ''' <summary>
  ''' Always produces three parts. Str puts a leading space before non-negative numbers and Trim
  ''' removes it, so article A1, ID 5 and serial SN7 give A1::5::SN7.
  ''' </summary>
  Public Shared Function ArtikelSeriennummer2ArtSeriennummer(ByVal artikel As String, _
                                                            ByVal auspraegungId As Integer, _
                                                            ByVal seriennummer As String _
                                                            ) As String

    '*** Die Werte der Artikelnummer und der Seriennummer werden zusammengesetzt
    ArtikelSeriennummer2ArtSeriennummer = ""
    ArtikelSeriennummer2ArtSeriennummer = artikel & "::" & Trim(Str(auspraegungId)) & "::" & seriennummer

  End Function
  ''' <summary>
  ''' Upgrades a two-part value to the three-part form. Values with any other part count come back
  ''' unchanged, and empty input returns an empty string.
  ''' </summary>
  Public Shared Function ArtSeriennummerFillUpAuspraegungId(ByVal artSeriennummerOld As String, 
                                                            optional auspraegungId As Integer = 0
                                                            ) As String
    Dim artikel As String = ""
    Dim iAuspraegungId As Integer = 0
    Dim seriennummer As String = ""

    If String.IsNullOrEmpty(artSeriennummerOld) Then
      return String.empty
    End if

    If Renlarex.Core.Tools.Expression.Count(artSeriennummerOld, "::") = 2 Then
      ' With no ID given, the parser writes into auspraegungId itself. A two-part input leaves it
      ' at 0, so A1::SN7 becomes A1::0::SN7.
      If auspraegungId = 0 Then
        ArtSeriennummer2ArtikelSeriennummer(artSeriennummerOld, _
                                            artikel, _
                                            auspraegungId, _
                                            seriennummer)

      Else
        ' With an ID given, the parsed ID goes into a local that is then ignored, so the caller's
        ' value survives: A1::SN7 with 5 becomes A1::5::SN7.
        ArtSeriennummer2ArtikelSeriennummer(artSeriennummerOld, _
                                            artikel, _
                                            iAuspraegungId, _
                                            seriennummer)

      End If

      Return ArtikelSeriennummer2ArtSeriennummer(artikel, _
                                                auspraegungId, _
                                                seriennummer)
    Else
      Return artSeriennummerOld
    End If

  End Function

End Class

#End Region
