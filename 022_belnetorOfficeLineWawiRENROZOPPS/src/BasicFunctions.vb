Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine
Imports belnetor.OfficeLine.Wawi.RENROZO.PPS.Grobplan.DataAccess

''' <summary>
''' The rough plan's own functions beside those of the PPS library (021), whose shared members stay
''' reachable through this class.
''' </summary>
Public Class BasicFunctions
    Inherits belnetor.OfficeLine.Wawi.RENROZO.PPS.BasicFunctions

    ''' <summary>
    ''' Current stock of the base production article groups (property 250207834); 0 when no stock
    ''' row matches.
    ''' </summary>
    Public Shared Function Lagerbestand(ByVal man As Mandant) As Decimal
        Using reader = GrobplanSql.GrundproduktionLagerBestandSelect(man).ExecuteReader()
            If reader.Read() AndAlso Not reader.IsDBNull("Bestand") Then Return ConversionHelper.ToDecimal(reader.GetValue("Bestand"))
        End Using
        Return 0
    End Function

    ''' <summary>
    ''' Takes the order, and with mitUnterbaugruppen its sub-assembly orders, out of capacity planning.
    ''' </summary>
    Public Shared Sub EinlastenUndoFa(ByVal fa As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg, ByVal mitUnterbaugruppen As Boolean)
        fa.EinlastenUndo()
        If mitUnterbaugruppen Then
            For Each unterFa As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg In fa.Belege
                EinlastenUndoFa(unterFa, mitUnterbaugruppen)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sets the planned start and scheduling kind, schedules the order and, with einlasten, loads it
    ''' into capacity planning. Throws when loading fails. The one caller passes 0 as optionen.
    ''' </summary>
    Public Shared Sub UpdateSollstarttermin(ByVal man As Mandant, ByVal fa As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg, ByVal sollstarttermin As DateTime,
                                            ByVal mitUnterbaugruppen As Boolean, ByVal optionen As Integer, ByVal einlasten As Boolean, ByVal terminierungsArt As Short)
        fa.SollStarttermin = sollstarttermin
        fa.TerminierungsArt = terminierungsArt
        fa.Terminieren()
        If einlasten AndAlso Not fa.Einlasten(mitUnterbaugruppen) Then
            Throw New Renlarex.OfficeLine.[Shared].OfficeLineException(25020, fa.Errors.GetDescriptionSummary)
        End If
    End Sub

    ''' <summary>
    ''' An interval may start on a day that is no company holiday (abaFeiertage, Adresse 0).
    ''' </summary>
    Public Shared Function ValidateIntervall(ByVal man As Mandant, ByVal datum As DateTime) As Boolean
        Dim cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand("SELECT 1 FROM abaFeiertage WITH (ReadUnCommitted) WHERE Mandant = @Mandant AND Datum = @Datum AND Adresse = 0", True)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Datum", GetType(DateTime), datum.Date)
        Using reader = cmd.ExecuteReader()
            Return Not reader.Read()
        End Using
    End Function

End Class
