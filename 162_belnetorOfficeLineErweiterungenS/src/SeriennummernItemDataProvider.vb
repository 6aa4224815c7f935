' Reads, checks, saves and deletes serial number rows in abaSeriennummern for a Mandant, getting
' clauses and commands from SeriennummernItemSql and moving data into SeriennummernItem objects.
' Each keyed operation needs to know whether AuspraegungID is part of the key; it either asks
' SeriennummerMitArtikelVarianten for the Mandant or takes the flag from the caller. GetItem
' builds an item with the Mandant's "Seriennummer" user fields, LoadItem runs the select, and
' Data2Object copies one reader row into the item. Both Data2Object and Save end by clearing
' Dirty, so a loaded or stored item counts as unchanged.
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports belnetor.OfficeLine.Integration.abaEnum

Public Class SeriennummernItemDataProvider


  ''' <summary>
  ''' erweiterung Seriennummern um Freigabefelder
  ''' </summary>
  ''' <param name="man">OL-Mandant</param>
  ''' <returns>Funktionsrückgabe</returns>
  ''' <remarks></remarks>
  Public Shared Function SeriennummerMitArtikelVarianten(ByVal man As Mandant) As Boolean
    Return SeriennummernItemSql.SeriennummerMitArtikelVarianten(man)
  End Function

  ''' <summary>
  ''' erweiterung Seriennummern um Freigabefelder
  ''' </summary>
  ''' <param name="man">OL Mandant</param>
  ''' <param name="artikelnummer">Artikelnummer</param>
  ''' <param name="auspraegungId">AuspraegungsId</param>
  ''' <param name="seriennummer">Seriennummer</param>
  ''' <returns>Rückgabewert True/False</returns>
  ''' <remarks></remarks>
  Public Shared Function ItemExists(
                         ByVal man As Mandant,
                         ByVal artikelnummer As String,
                         ByVal auspraegungId As Integer,
                         ByVal seriennummer As String) As Boolean
    Dim mitArtikelVarianten = SeriennummernItemSql.SeriennummerMitArtikelVarianten(man)
    ' The flag is looked up on every call here; callers that already hold it can use the
    ' five-argument overload and skip that lookup.
    Return ItemExists(man, artikelnummer, auspraegungId, seriennummer, mitArtikelVarianten)
  End Function

  ''' <summary>
  ''' Return True if the item exists, false otherwise.
  ''' </summary>
  ''' <param name="man"></param>
  ''' <param name="artikelnummer"></param>
  ''' <param name="auspraegungId"></param>
  ''' <param name="seriennummer"></param>
  ''' <param name="mitArtikelVarianten">erweiterung Seriennummern um Freigabefelder</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function ItemExists(
                         ByVal man As Mandant,
                         ByVal artikelnummer As String,
                         ByVal auspraegungId As Integer,
                         ByVal seriennummer As String,
                         ByVal mitArtikelVarianten As Boolean) As Boolean

    Dim clause As String = SeriennummernItemSql.SeriennummernItemClause(
                             man,
                             artikelnummer,
                             auspraegungId,
                             seriennummer,
                             mitArtikelVarianten)
    ' Existence depends only on the clause, whose key is shaped by mitArtikelVarianten, so the
    ' same serial number can give different answers for the two flag values.
    Return man.MainDevice.Lookup.RowExists("Seriennummer", "abaSeriennummern", clause)

  End Function

  Public Shared Sub Delete(ByVal man As Mandant, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal seriennummer As String)
    ' Delete always works out the flag itself, so its key follows the Mandant's own setting rather
    ' than any item's flag.
    Dim mitArtikelVarianten = SeriennummernItemSql.SeriennummerMitArtikelVarianten(man)
    Dim cmd = SeriennummernItemSql.SeriennummernItemDeleteCommand(man, artikelnummer, auspraegungId, seriennummer, mitArtikelVarianten)
    cmd.ExecuteNonQuery()
  End Sub

  Public Shared Sub Save(ByVal man As Mandant, ByVal seriennummernItem As SeriennummernItem)
    Dim cmd = SeriennummernItemSql.SeriennummernItemSaveCommand(man, seriennummernItem)
    cmd.ExecuteNonQuery()
    ' Dirty is cleared only after ExecuteNonQuery returns; if the command throws, the item stays
    ' dirty.
    seriennummernItem.Dirty = False
  End Sub

  ''' <summary>
  ''' Liefert ein SeriennummerEintrag via Seriennummernkey
  ''' </summary>
  ''' <param name="man">OfficeLine Mandant der Anmeldung</param>
  ''' <param name="artikelnummer"></param>
  ''' <param name="auspraegungId"></param>
  ''' <param name="seriennummer"></param>
  ''' <param name="mitArtikelVarianten">abfragen ob mit oder ohne artikelvariante gesucht wird</param>
  ''' <returns>Rückgabewert</returns>
  ''' <remarks></remarks>
  Public Shared Function GetItem(ByVal man As Mandant,
                                 ByVal artikelnummer As String,
                                 ByVal auspraegungId As Integer,
                                 ByVal seriennummer As String,
                                 ByVal mitArtikelVarianten As Boolean) As SeriennummernItem

    If man Is Nothing Then Throw New ArgumentNullException("man")
    ' Empty strings are rejected as well as Nothing, both raising ArgumentNullException;
    ' auspraegungId is not checked, so 0 is accepted.
    If String.IsNullOrEmpty(artikelnummer) Then Throw New ArgumentNullException("artikelnummer")
    If String.IsNullOrEmpty(seriennummer) Then Throw New ArgumentNullException("seriennummer")

    Try

      ' A fresh user field collection is fetched per call so that Data2Object has fields to fill
      ' from the row.
      Dim userProperties As UserDefinedFieldCollection = man.UserDefinedFieldManager.GetUserDefinedFields("Seriennummer")
      Dim item As New SeriennummernItem(userProperties, mitArtikelVarianten)
      LoadItem(man, item, artikelnummer, auspraegungId, seriennummer)

      ' LoadItem throws when no row is found, so Nothing is returned here only when a row was read
      ' but left Seriennummer empty.
      If String.IsNullOrEmpty(item.Seriennummer) Then Return Nothing

      Return item

    Catch exc As Exception
      ' The original exception, including the not-found error from LoadItem, reaches the caller
      ' unchanged.
      Throw
    End Try

  End Function

  ''' <summary>
  ''' Loads a Seriennummer Item
  ''' </summary>
  ''' <param name="man">OfficeLine Mandant der Anmeldung</param>
  ''' <param name="seriennummernItem"></param>
  ''' <param name="artikelnummer"></param>
  ''' <param name="auspraegungId"></param>
  ''' <param name="seriennummer"></param>
  ''' <remarks></remarks>
  Private Shared Sub LoadItem(ByVal man As Mandant, ByVal seriennummernItem As SeriennummernItem, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal seriennummer As String)
    Try
      ' The item's own flag, set by the constructor in GetItem, is passed on, so the select and
      ' Data2Object agree on whether AuspraegungID matters.
      Using reader As IGenericReader = SeriennummernItemSql.SeriennummernItemSelectCommand(man, artikelnummer, auspraegungId, seriennummer, seriennummernItem.SeriennummerMitArtikelVarianten).ExecuteReader()
        If reader.Read Then
          Data2Object(man, seriennummernItem, reader)
        Else
          ' The message uses the same key layout as SeriennummernItem.ToString, for example
          ' "A100::0::SN1".
          Throw New OfficeLineException(String.Format(My.Resources.ErrorSeriennummernItemInit, String.Format("{0}::{1}::{2}", artikelnummer, auspraegungId, seriennummer)))
        End If
      End Using
    Catch exc As Exception
      Throw
    Finally
    End Try
  End Sub

  Public Shared Sub Data2Object(
        ByVal man As Mandant,
        ByVal seriennummernItem As SeriennummernItem,
        ByVal reader As IGenericReader)
    Try
      '1. Spalte Artikelnummer
      '2. Spalte Auspraegungsid
      '3. Spalte Seriennummer
      ' Zweite Spalte vorsichtshalber nicht mit der dritten Spalte verwechseln
      With seriennummernItem
        .Artikelnummer = reader.GetString("Artikelnummer")
        ' Without variants the column is not read, so the item keeps its prior value, 0 for a
        ' newly built item.
        If seriennummernItem.SeriennummerMitArtikelVarianten Then
          .AuspraegungID = reader.GetInt32("AuspraegungID")
        End If
        .Seriennummer = reader.GetString("Seriennummer")
        .Langtext = reader.GetString("Langtext")
        .Charge = reader.GetString("Charge")

        ' The Int32 column value is assigned to the abaFREIGABE_STATUS property through implicit
        ' conversion.
        .FreigabeStatus = reader.GetInt32("abaFreigabeStatus")                    'Freigabeberechtigung für Seriennummern

        ' Only user fields that exist as reader columns and are not DBNull are overwritten; a
        ' DBNull column leaves the field's current value.
        For Each ufd As UserDefinedField In seriennummernItem.UserProperties
          If reader.Contains(ufd.Name) Then
            Try
              If Not reader.IsDBNull(ufd.Name) Then
                ufd.Value = reader.GetValue(ufd.Name)
              Else
                ' nothing to do
              End If
            Catch exc As Exception
              Throw
            End Try
          End If
        Next
      End With
      ' Each setter above marks the item dirty when its value changes, so without this reset every
      ' loaded item would look modified.
      seriennummernItem.Dirty = False
    Catch exc As Exception
      Throw
    End Try
  End Sub

End Class
