' Data access for the release state of serial numbers. It covers readers over blocking reasons
' (Sperrgründe), special releases (Sonderfreigaben) and pallets, single-value lookups of status
' and blocking reason, counts, existence checks and builders of write commands. All SQL text and
' commands come from SeriennummernFreigabeSql; this class only runs the selects on the Mandant's
' main device or wraps the commands into lists. Methods that return an IGenericReader hand back an
' open reader the caller must dispose, while the counting methods pass their own reader to
' DisposeReader. The command methods execute nothing: each returns a two-element list for the
' caller to run, and its second entry is always SeriennummerAbaFreigabestatusSetzenCommand for the
' same key.
Imports belnetor.OfficeLine.Wawi.RENROZO.Seriennummern.My

Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared

Imports Renlarex.OfficeLine.Data

Imports System.Data.SqlClient


Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Tools
Imports belnetor.OfficeLine.Integration.abaEnum

Imports System.Collections.Generic

Public Class SeriennummernFreigabeDataProvider

    ''' <summary>
    ''' Returns an open reader over the blocking reasons of one serial; the caller must read and
    ''' dispose it.
    ''' </summary>
    Public Shared Function getSeriennummernSperrgruendeReader(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal seriennummer As String) As IGenericReader
    Return man.MainDevice.GenericConnection.ExecuteReader(SeriennummernFreigabeSql.SeriennummernSperrgruendeSelect(man, artikel, auspraegungId, seriennummer))
  End Function
  ''' <summary>
  ''' Returns an open reader over the special releases of one serial; disposing it is up to the
  ''' caller.
  ''' </summary>
  Public Shared Function getSeriennummernSonderfreigabenReader(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal seriennummer As String) As IGenericReader
    Return man.MainDevice.GenericConnection.ExecuteReader(SeriennummernFreigabeSql.SeriennummernSonderfreigabenSelect(man, artikel, auspraegungId, seriennummer))
  End Function
    ''' <summary>
    ''' Reads abaFreigabeStatus via GetInt16, using the base clause from SeriennummernFreigabeSql,
    ''' and converts the short to the status enum. BasicFunctions.GetFreigabeStatusSeriennummer
    ''' reads the same column with a clause it builds itself.
    ''' </summary>
    Public Shared Function getSeriennummernFreigabeStatus(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal seriennummer As String) As belnetor.OfficeLine.Integration.abaEnum.abaFREIGABE_STATUS
        Dim freigabeStatus As belnetor.OfficeLine.Integration.abaEnum.abaFREIGABE_STATUS
        Dim whereClause As String = SeriennummernFreigabeSql.SeriennummernBaseClause(man, artikel, auspraegungId, seriennummer)
        freigabeStatus = man.MainDevice.Lookup.GetInt16("abaFreigabeStatus", "abaSeriennummern", whereClause.ToString)
        Return freigabeStatus
    End Function
  ''' <summary>
  ''' Returns the USER_Sperrgrund column of the serial's abaSeriennummern row, converted to Integer.
  ''' </summary>
  Public Shared Function GetSeriennummernSperrgrund(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal seriennummer As String) As Integer
    Dim whereClause As String = SeriennummernFreigabeSql.SeriennummernBaseClause(man, artikel, auspraegungId, seriennummer)
        Return ConversionHelper.ToInt32(man.MainDevice.Lookup.GetInt32("USER_Sperrgrund", "abaSeriennummern", whereClause.ToString))
  End Function
  ''' <summary>
  ''' Reads the Anz column from the first row of the pallet-count select; when there is no row the
  ''' result stays 0.
  ''' </summary>
  Public Shared Function SeriennummerCountPaletten(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal seriennummer As String) As Integer
      Dim sql As String
      Dim reader As IGenericReader = Nothing
      Dim anzahl As Integer = 0

      sql = SeriennummernFreigabeSql.SeriennummerCountPalettenSelect(man, artikel, auspraegungId, seriennummer)

      reader = man.MainDevice.GenericConnection.ExecuteReader(sql)
      If reader.Read Then
          ' The count is read by column name, so the select must name its count column Anz.
          anzahl = reader.GetInt32("Anz")
      End If

      DisposeReader(reader)

      Return anzahl
  End Function

  ''' <summary>
  ''' Works like the overload above, but also passes freigabeStatus into the select builder to
  ''' narrow the count.
  ''' </summary>
  Public Shared Function SeriennummerCountPaletten(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal seriennummer As String, ByVal  freigabeStatus As belnetor.OfficeLine.Integration.abaEnum.abaFREIGABE_STATUS) As Integer
      Dim sql As String
      Dim reader As IGenericReader = Nothing
      Dim anzahl As Integer = 0

      sql = SeriennummernFreigabeSql.SeriennummerCountPalettenSelect(man, artikel, auspraegungId, seriennummer, freigabeStatus)

      reader = man.MainDevice.GenericConnection.ExecuteReader(sql)
      If reader.Read Then
          anzahl = reader.GetInt32("Anz")
      End If

      DisposeReader(reader)

      Return anzahl
  End Function

    ''' <summary>
    ''' True when abaSeriennummernSperrgruende has a row matching the clause that
    ''' SeriennummerSperrgrundExistsClause builds from this serial and blocking-reason code.
    ''' </summary>
    public Shared Function SeriennummerSperrgrundExists(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal seriennummer As String, ByVal sperrgrund As Integer) As Boolean
    Dim whereClause As String = SeriennummernFreigabeSql.SeriennummerSperrgrundExistsClause(man, artikel, auspraegungId, seriennummer, sperrgrund)

        Return man.MainDevice.Lookup.RowExists("Artikelnummer", "abaSeriennummernSperrgruende", whereClause)
    End Function
  ''' <summary>
  ''' True when abaSeriennummernSonderfreigaben has a row matching the clause built from this serial
  ''' and special-release code.
  ''' </summary>
  public Shared Function  SeriennummerSonderfreigabeExists(byval man as Mandant, byval artikel as String, byval auspraegungId as integer, byval seriennummer as string, byval sonderfreigabe as integer) as boolean 
    Dim whereClause As String = SeriennummernFreigabeSql.SeriennummerSonderfreigabeExistsClause(man, artikel, auspraegungId, seriennummer, sonderfreigabe)

        Return man.MainDevice.Lookup.RowExists("Artikelnummer", "abaSeriennummernSonderfreigaben", whereClause)
  End Function 
  ''' <summary>
  ''' Counts blocking reasons by stepping through every row of the select that
  ''' getSeriennummernSperrgruendeReader also uses, rather than with a COUNT query; an empty result
  ''' gives 0.
  ''' </summary>
  Public Shared Function SeriennummerCountSperrgruende(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal seriennummer As String) As Integer
    Dim sql As String
    Dim reader As IGenericReader 
        Dim anzahl As Integer = 0
        sql = SeriennummernFreigabeSql.SeriennummernSperrgruendeSelect(man, artikel, auspraegungId, seriennummer)

    reader = man.MainDevice.GenericConnection.ExecuteReader(sql)
    While reader.Read
      anzahl += 1
    End While

    DisposeReader(reader)

    Return anzahl
  End Function
  ''' <summary>
  ''' Counts special releases the same way, row by row over the Sonderfreigaben select; no rows
  ''' gives 0.
  ''' </summary>
  Public Shared Function SeriennummerCountSonderfreigaben(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal seriennummer As String) As Integer
    Dim sql As String
    Dim reader As IGenericReader 
        Dim anzahl As Integer = 0

        sql = SeriennummernFreigabeSql.SeriennummernSonderfreigabenSelect(man, artikel, auspraegungId, seriennummer)

    reader = man.MainDevice.GenericConnection.ExecuteReader(sql)
    While reader.Read
      anzahl += 1
    End While

    DisposeReader(reader)

    Return anzahl
  End Function
  ''' <summary>
  ''' Returns an open reader over the pallet rows selected for this serial; the caller disposes it.
  ''' </summary>
  Public Shared Function SeriennummerGetPalettenReader(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal seriennummer As String) As IGenericReader
    Return man.MainDevice.GenericConnection.ExecuteReader( _
      SeriennummernFreigabeSql.SeriennummerGetPalettenSelect(man, artikel, auspraegungId, seriennummer))
  End Function

  ''' <summary>
  ''' Returns a pallet reader narrowed by a blocking-reason code; it stays open for the caller.
  ''' </summary>
  Public Shared Function SeriennummerGetPalettenMitSperrgrundReader(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal seriennummer As String, ByVal sperrgrund As Integer) As IGenericReader
    Return man.MainDevice.GenericConnection.ExecuteReader( _
      SeriennummernFreigabeSql.SeriennummerGetPalettenMitSperrgrundSelect(man, artikel, auspraegungId, seriennummer, sperrgrund))
  End Function
  ''' <summary>
  ''' Returns a pallet reader narrowed by a special-release code; it stays open for the caller.
  ''' </summary>
  Public Shared Function SeriennummerGetPalettenMitSonderfreigabeReader(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal seriennummer As String, ByVal sonderfreigabe As Integer) As IGenericReader
    Return man.MainDevice.GenericConnection.ExecuteReader( _
      SeriennummernFreigabeSql.SeriennummerGetPalettenMitSonderfreigabeSelect(man, artikel, auspraegungId, seriennummer, sonderfreigabe))
  End Function
  ''' <summary>
  ''' Pairs the status-setting command (blocking reason, release date, status) with
  ''' SeriennummerAbaFreigabestatusSetzenCommand, which is built from the serial key alone. Keep the
  ''' list order when executing.
  ''' </summary>
  Public Shared Function SeriennummerFreigabestatusSetzenCommand(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal seriennummer As String, ByVal sperrgrund As Integer, ByVal freigabeDatum As Date, ByVal freigabeStatus As belnetor.OfficeLine.Integration.abaEnum.abaFREIGABE_STATUS) As System.Collections.Generic.List(Of IGenericCommand)
    Return New List(Of Renlarex.OfficeLine.Data.IGenericCommand)() From { SeriennummernFreigabeSql.SeriennummerFreigabestatusSetzenCommand(man, artikel, auspraegungId, seriennummer, sperrgrund, freigabeDatum, freigabeStatus), SeriennummernFreigabeSql.SeriennummerAbaFreigabestatusSetzenCommand(man, artikel, auspraegungId, seriennummer) } 
  End Function
  ''' <summary>
  ''' Release variant: the first command takes only the release date, followed by the same key-only
  ''' status command.
  ''' </summary>
  Public Shared Function SeriennummerFreigebenCommand(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal seriennummer As String, ByVal freigabeDatum As Date) As System.Collections.Generic.List(Of IGenericCommand)
    Return New List(Of Renlarex.OfficeLine.Data.IGenericCommand)() From { SeriennummernFreigabeSql.SeriennummerFreigebenCommand(man, artikel, auspraegungId, seriennummer, freigabeDatum), SeriennummernFreigabeSql.SeriennummerAbaFreigabestatusSetzenCommand(man, artikel, auspraegungId, seriennummer) } 
  End Function
  ''' <summary>
  ''' Blocking variant: the first command takes the blocking-reason code, followed by the key-only
  ''' status command.
  ''' </summary>
  Public Shared Function SeriennummerSperrenCommand(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal seriennummer As String, ByVal sperrgrund As Integer) As System.Collections.Generic.List(Of IGenericCommand)
    Return New List(Of Renlarex.OfficeLine.Data.IGenericCommand)() From { SeriennummernFreigabeSql.SeriennummerSperrenCommand(man, artikel, auspraegungId, seriennummer, sperrgrund), SeriennummernFreigabeSql.SeriennummerAbaFreigabestatusSetzenCommand(man, artikel, auspraegungId, seriennummer) }
  End Function
  ''' <summary>
  ''' Passes sperren to the builder together with the reason code, its text, measure, comment and
  ''' release date; the second entry is again the key-only status command.
  ''' </summary>
  Public Shared Function SeriennummernSperrgrundSetzenCommand(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal seriennummer As String, ByVal sperren As Boolean, ByVal sperrgrund As Integer, ByVal sperrgrundBezeichnung As String, ByVal massnahme As String, ByVal kommentar As String, ByVal freigabeDatum As Date) As System.Collections.Generic.List(Of IGenericCommand)
          Return New List(Of Renlarex.OfficeLine.Data.IGenericCommand)() From { SeriennummernFreigabeSql.SeriennummernSperrgrundSetzenCommand(man, artikel, auspraegungId, seriennummer, sperren, sperrgrund, sperrgrundBezeichnung, massnahme, kommentar, freigabeDatum), SeriennummernFreigabeSql.SeriennummerAbaFreigabestatusSetzenCommand(man, artikel, auspraegungId, seriennummer) }
  End Function
  ''' <summary>
  ''' Special-release variant: aktiv goes to the builder with the code, its text and release date,
  ''' then comes the key-only status command.
  ''' </summary>
  Public Shared Function SeriennummernSonderfreigabeSetzenCommand(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal seriennummer As String, ByVal aktiv As Boolean, ByVal sonderfreigabe As Integer, ByVal sonderfreigabeBezeichnung As String, ByVal freigabeDatum As Date) As System.Collections.Generic.List(Of IGenericCommand)
    Return New List(Of Renlarex.OfficeLine.Data.IGenericCommand)() From { SeriennummernFreigabeSql.SeriennummernSonderfreigabeSetzenCommand(man, artikel, auspraegungId, seriennummer, aktiv, sonderfreigabe, sonderfreigabeBezeichnung, freigabeDatum), SeriennummernFreigabeSql.SeriennummerAbaFreigabestatusSetzenCommand(man, artikel, auspraegungId, seriennummer) }
  End Function

 End Class
