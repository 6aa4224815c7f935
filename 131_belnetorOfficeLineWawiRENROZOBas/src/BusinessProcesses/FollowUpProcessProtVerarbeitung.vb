' Runs after a report print to mark open rows of one protocol type in tELBELORProtokoll as
' processed, by setting their StatusKz to -1 up to a given ID. Execute reads the print-mode flag
' rpDruckArt, intMaxID and rpProtokollTyp from the variables dictionary. If any of them is
' missing, false or not positive, it returns True without touching the database. It returns False
' only when the context is not an OfficeLineConnectionInfo or when an exception is caught and
' logged.
Imports System.Text
Imports belnetor.OfficeLine.Integration
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.Shared.RealTimeData.Core
Imports Renlarex.Shared.RealTimeData.Common
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.ControlCenter.Shared

Namespace BusinessProcesses

  Public Class FollowUpProcessProtVerarbeitung
    Implements IReportFollowUpProcess

    Function Execute(ByVal context As ApplicationContext, ByVal variables As Dictionary(Of String, Object), ByVal reportParameters As ReportParameters, ByVal namedParameters As NamedParameters) As Boolean Implements IReportFollowUpProcess.Execute

      ' res stays False and is returned only on the two failure paths: a context of the wrong
      ' type, or an exception logged by the outer Catch.
      Dim res As Boolean = False

      Try

        Integration.Tools.TraceLog.Information(String.Format(My.Resources.PrintFollowUpProcessStart, Me.GetType.FullName))

        Dim info As OfficeLineConnectionInfo
        info = TryCast(context, OfficeLineConnectionInfo)

        ' This early return still passes through Finally, so the end trace is written on every
        ' path.
        If IsNothing(info) Then
          Return res
        End If

        ' A missing or false print-mode flag counts as nothing to do, so the method reports
        ' success, not failure.
        If Not variables.ContainsKey("rpDruckArt") Then
          Return True
        End If

        If Not ConversionHelper.ToBoolean(variables("rpDruckArt")) Then
          Return True
        End If

        If Not variables.ContainsKey("intMaxID") Then
          Return True
        End If
        Dim intMaxID As Integer

        intMaxID = ConversionHelper.ToInt32(variables("intMaxID"))

        ' An ID of 0 or below returns True before any SQL is built.
        If Not intMaxID > 0 Then
          Return True
        End If

        If Not variables.ContainsKey("rpProtokollTyp") Then
          Return True
        End If

        Dim intProtokollTyp As Integer
        intProtokollTyp = ConversionHelper.ToInt32(variables("rpProtokollTyp"))

        If Not intProtokollTyp > 0 Then
          Return True
        End If

        ' Only rows whose StatusKz is NULL or 0 are marked, so a second run with the same values
        ' changes nothing. With intMaxID = 500, every open row of the type with ID 1..500 becomes
        ' -1, and rows above 500 stay open.
        Dim sbSQL As New StringBuilder
        sbSQL.Append("UPDATE tELBELORProtokoll")
        sbSQL.Append(" SET StatusKz = -1")
        sbSQL.Append(" WHERE ISNULL(StatusKz, 0) = 0")
        sbSQL.Append("  AND Protokolltyp = @Protokolltyp")
        sbSQL.Append("  AND ID <= @ID")

        Dim cmd As IGenericCommand
        ' DirectCast throws if MainDevice is not a GenericDevice; the outer Catch logs that and
        ' the method returns False.
        cmd = DirectCast(info.Mandant.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sbSQL.ToString)
        cmd.AppendInParameter("Protokolltyp", GetType(Integer), intProtokollTyp)
        cmd.AppendInParameter("ID", GetType(Integer), intMaxID)

        Try
          Integration.Tools.TraceLog.Information(String.Format(My.Resources.PrintFollowUpProcessStartCommand, Me.GetType.FullName, cmd.DynamicSql))
          cmd.ExecuteNonQuery()
          Integration.Tools.TraceLog.Information(String.Format(My.Resources.PrintFollowUpProcessEndeCommand, Me.GetType.FullName))
        Catch ex As Exception
          Throw
        End Try

        Return True

      Catch ex As Exception
        ' Exceptions are not propagated, so the caller sees only False.
        Integration.Tools.TraceLog.[Error](String.Format(My.Resources.PrintFollowUpProcessCritical, Me.GetType.FullName, ex.Message))
      Finally
        Integration.Tools.TraceLog.Information(String.Format(My.Resources.PrintFollowUpProcessEnde, Me.GetType.FullName))
      End Try

      Return res

    End Function

  End Class

End Namespace
