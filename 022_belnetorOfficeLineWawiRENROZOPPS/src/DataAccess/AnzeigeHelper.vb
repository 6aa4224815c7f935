Imports System.Text
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine

Namespace DataAccess

    ''' <summary>
    ''' A user's display settings of the rough plan (abaPpsGrobplanKonfigurationAnzeige): which work
    ''' centres show in the rough plan and in the base production view.
    ''' </summary>
    Public Class AnzeigeHelper
        Private ReadOnly _anzeigeGrobplan As New List(Of String)
        Private ReadOnly _anzeigeGrundproduktion As New List(Of String)
        Private _konfiguriert As Boolean

        Public Sub New(ByVal man As Mandant, ByVal userName As String)
            Using reader = GrobplanSql.GrobplanKonfigurationAnzeigeSelect(man, userName).ExecuteReader()
                While reader.Read()
                    _konfiguriert = True
                    If ConversionHelper.ToBoolean(reader.GetValue("AnzeigeGrobplan")) Then _anzeigeGrobplan.Add(reader.GetString("Arbeitsplatznummer"))
                    If ConversionHelper.ToBoolean(reader.GetValue("AnzeigeGrundproduktion")) Then _anzeigeGrundproduktion.Add(reader.GetString("Arbeitsplatznummer"))
                End While
            End Using
        End Sub

        ''' <summary>
        ''' The select column AnzeigeGrobplan or AnzeigeGrundproduktion on v1.Arbeitsplatznummer: -1 for
        ''' the user's work centres of that view, else 0. Without settings for the user every work
        ''' centre shows.
        ''' </summary>
        Public Function GetCase(ByVal modus As GrobplanEnum.abaAnzeigeModus) As String
            Dim spalte As String = If(modus = GrobplanEnum.abaAnzeigeModus.Grobplan, "AnzeigeGrobplan", "AnzeigeGrundproduktion")
            Dim arbeitsplaetze As List(Of String) = If(modus = GrobplanEnum.abaAnzeigeModus.Grobplan, _anzeigeGrobplan, _anzeigeGrundproduktion)
            If Not _konfiguriert Then Return String.Format("-1 AS {0}", spalte)
            If arbeitsplaetze.Count = 0 Then Return String.Format("0 AS {0}", spalte)

            Dim sql As New StringBuilder("CASE WHEN v1.Arbeitsplatznummer IN (")
            sql.Append(String.Join(", ", arbeitsplaetze.Select(Function(ap) SqlStrings.ToSqlString(ap))))
            sql.AppendFormat(") THEN -1 ELSE 0 END AS {0}", spalte)
            Return sql.ToString
        End Function
    End Class

End Namespace
