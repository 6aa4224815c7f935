' Provides shared data-access routines for batch records. Every routine takes the Mandant and
' hands SQL construction to ChargenItemSql. Overloads without a variant flag first ask
' ChargenItemSql whether the variant ID is part of the key. GetItem creates an item with the
' mandant's "Charge" user fields, LoadItem runs the select, and Data2Object maps the first row
' onto the item and clears Dirty. Save runs the save command and then clears Dirty.
Option Explicit On
Option Strict On

Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Shared

Public Class ChargenItemDataProvider

  Public Shared Function ChargeMitArtikelVarianten(man As Mandant) As Boolean
    Return ChargenItemSql.ChargeMitArtikelVarianten(man)
  End Function
  ''' <summary>
  ''' Chargen Eintrag exists
  ''' </summary>
  ''' <param name="man">Mandant</param>
  ''' <param name="artikelnummer">artikelnummer</param>
  ''' <param name="auspraegungId">Auspraegung ID</param>
  ''' <returns>Artikel Eintrag exists</returns>
  Public Shared Function ItemExists(man As Mandant, ByVal artikelnummer As String, ByVal auspraegungId As Int32, ByVal charge As String) As Boolean
    ' Reads the variant setting from ChargenItemSql on every call before delegating to the full
    ' overload.
    Dim mitArtikelVarianten = ChargenItemSql.ChargeMitArtikelVarianten(man)
    Return ItemExists(man, artikelnummer, auspraegungId, charge, mitArtikelVarianten)
  End Function


  ''' <summary>
  ''' Chargen Eintrag exists
  ''' </summary>
  ''' <param name="man">Mandant</param>
  ''' <param name="artikelnummer">artikelnummer</param>
  ''' <param name="auspraegungId">Auspraegung ID</param>
  ''' <returns>Artikel Eintrag exists</returns>
  Public Shared Function ItemExists(man As Mandant, ByVal artikelnummer As String, ByVal auspraegungId As Int32, ByVal charge As String, ByVal mitArtikelVarianten As Boolean) As Boolean
    Dim clause As String = ChargenItemSql.ChargenItemClause(man, artikelnummer, auspraegungId, charge, mitArtikelVarianten)

    ' The clause selects the row in ELBELORChargen for this key.
    Return man.MainDevice.Lookup.RowExists("Charge", "ELBELORChargen", clause)
  End Function

  ''' <summary>
  ''' Delete Charge
  ''' </summary>
  ''' <param name="man">Mandant</param>
  ''' <param name="artikelnummer">artikelnummer</param>
  ''' <param name="auspraegungId">Auspraegung ID</param>
  Public Shared Sub Delete(man As Mandant, ByVal artikelnummer As String, ByVal auspraegungId As Int32, ByVal charge As String)
    Dim mitArtikelVarianten = ChargenItemSql.ChargeMitArtikelVarianten(man)
    ' The affected-row count is discarded, so deleting a key that does not exist completes without
    ' error.
    ChargenItemSql.ChargenItemDeleteCommand(man, artikelnummer, auspraegungId, charge, mitArtikelVarianten).ExecuteNonQuery()
  End Sub

  ''' <summary>
  ''' Save Charge
  ''' </summary>
  ''' <param name="man">Mandant</param>
  ''' <param name="chargenItem">chargenItem</param>
  Public Shared Sub Save(man As Mandant, chargenItem As ChargenItem)
    ChargenItemSql.ChargenItemSaveCommand(man, chargenItem).ExecuteNonQuery()
    ' Dirty is cleared only when the command ran without throwing. On failure the item stays
    ' dirty.
    chargenItem.Dirty = False
  End Sub
  ''' <summary>
  ''' Read item
  ''' </summary>
  ''' <param name="man">Mandant</param>
  ''' <param name="artikelnummer">Artikelnummer</param>
  ''' <param name="charge">charge</param>
  Public Shared Function GetItem(man As Mandant, ByVal artikelnummer As String, ByVal auspraegungId As Int32, ByVal charge As String, ByVal mitArtikelVarianten As Boolean) As ChargenItem
    If (man Is Nothing) Then
      Throw New ArgumentNullException("man")
    End If

    ' IsNullOrEmpty means an empty string is rejected the same way as Nothing. The variant ID is
    ' not checked.
    If String.IsNullOrEmpty(artikelnummer) Then
      Throw New ArgumentNullException("artikelnummer")
    End If

    If String.IsNullOrEmpty(charge) Then
      Throw New ArgumentNullException("charge")
    End If

    Try
      Dim userFields As UserDefinedFieldCollection = man.UserDefinedFieldManager.GetUserDefinedFields("Charge")
      Dim chargenItem As New ChargenItem(userFields, mitArtikelVarianten)
      LoadItem(man, chargenItem, artikelnummer, auspraegungId, charge)
      ' LoadItem throws when no row is found, so Nothing is returned only when a row exists but
      ' its Charge column reads back empty after trimming.
      If (String.IsNullOrEmpty(chargenItem.Charge)) Then
        Return Nothing
      End If

      Return chargenItem
    Catch
      Throw
    End Try

  End Function

  Private Shared Sub LoadItem(man As Mandant, chargenItem As ChargenItem, artikelnummer As String, auspraegungId As Int32, charge As String)
    Try
      ' The variant flag stored on the item decides the key used by the select, so it must be set
      ' before this call, as the GetItem constructor does.
      Using reader As IGenericReader = ChargenItemSql.ChargenItemSelectCommand(man, artikelnummer, auspraegungId, charge, chargenItem.ChargeMitArtikelVarianten).ExecuteReader()
        ' Only the first row is mapped. Any further matching rows are ignored.
        If reader.Read() Then
          Data2Object(man, chargenItem, reader)
          Return
        End If

        ' Reached only when the reader had no row. The message carries the key in the same
        ' "article::variant::charge" form as ChargenItem.ToString.
        Throw New OfficeLineException(String.Format(My.Resources.ErrorChargenItemInit, String.Format("{0}::{1}::{2}", artikelnummer, auspraegungId, charge)))
      End Using

    Catch ex As Exception
      Throw
    Finally
    End Try

  End Sub
  ''' <summary>
  ''' Copy data from reader into object
  ''' </summary>
  ''' <param name="man">Mandant</param>
  ''' <param name="chargenItem">chargenItem</param>
  ''' <param name="reader">Db Reader</param>
  Public Shared Sub Data2Object(man As Mandant, chargenItem As ChargenItem, reader As IGenericReader)
    Try

      chargenItem.Artikelnummer = reader.GetString("Artikel")
      ' When variants are off, AuspraegungID keeps the value it already had, which is 0 for items
      ' built by GetItem.
      If chargenItem.ChargeMitArtikelVarianten Then
        chargenItem.AuspraegungID = reader.GetInt32("AuspraegungID")
      End If
      chargenItem.Charge = reader.GetString("Charge")
      chargenItem.Langtext = reader.GetString("Langtext")
      chargenItem.Verfallsdatum = reader.GetDateTime("Verfallsdatum")
      chargenItem.FreigabeStatus = CType(reader.GetInt32("abaFreigabeStatus"), Integration.abaEnum.abaFREIGABE_STATUS)

      ' User fields are matched to columns by name. Fields with no column, or with a DBNull value,
      ' keep their current value.
      For Each ufException As UserDefinedField In chargenItem.UserProperties
        If reader.Contains(ufException.Name) Then
          Try
            If Not reader.IsDBNull(ufException.Name) Then
              ufException.Value = reader.GetValue(ufException.Name)
            Else

            End If
          Catch ex As Exception
            Throw
          End Try
        End If
      Next

      ' The setters above mark the item dirty, so the flag is cleared only after every column has
      ' been mapped. A freshly loaded item therefore reports no changes.
      chargenItem.Dirty = False

    Catch ex As Exception
      Throw
    End Try
  End Sub
End Class
