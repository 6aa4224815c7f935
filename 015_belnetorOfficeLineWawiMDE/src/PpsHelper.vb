' 015's own production-order helpers (PpsHelper), as MdeBuildPpsKorrektur, MdeBelegConverterPps and ReservierungHelper call them.
Imports Renlarex.OfficeLine.Engine
Imports Fa = Renlarex.OfficeLine.Pps.Fertigungsauftrag

Public Class PpsHelper

    ''' <summary>Whether the production order is ended (ELBELORPpsFaBelege.IstBeendet).</summary>
    Public Shared Function IstFertigungsauftragBeendet(ByVal man As Mandant, ByVal faBelId As Integer) As Boolean
        Dim fa As New Fa.Beleg(man)
        Return fa.Load(faBelId, False) AndAlso fa.IstBeendet
    End Function

    ''' <summary>Ends the production order.</summary>
    Public Shared Sub BeendeFertigungsauftrag(ByVal man As Mandant, ByVal faBelId As Integer)
        Dim fa As New Fa.Beleg(man)
        fa.BelegBeenden(faBelId, man)
    End Sub

    ''' <summary>Reopens an ended production order; True when it was ended and is open again.</summary>
    Public Shared Function ReaktiviereBeendetenFertigungsauftrag(ByVal man As Mandant, ByVal faBelId As Integer) As Boolean
        Dim fa As New Fa.Beleg(man)
        If Not fa.Load(faBelId, False) OrElse Not fa.IstBeendet Then Return False
        Return fa.Reaktivieren(False, False, True)
    End Function

    ''' <summary>The waste quantity fed back for the order position (feedbacks of kind Verschnitt).</summary>
    Public Shared Function GetVerschnittMengeFaBelegPosition(ByVal man As Mandant, ByVal faPos As Fa.BelegPosition) As Decimal
        Dim cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand("SELECT SUM(Menge) FROM ELBELORPpsRueckmeldungen WHERE Mandant = @man AND BelID = @id AND BelPosID = @pos AND Typ = @typ")
        cmd.AppendInParameter("man", GetType(Short), man.Id)
        cmd.AppendInParameter("id", GetType(Integer), faPos.BelegHandle)
        cmd.AppendInParameter("pos", GetType(Integer), faPos.BelegPositionsHandle)
        cmd.AppendInParameter("typ", GetType(Short), CShort(Renlarex.OfficeLine.Pps.RueckmeldungEngine.RueckmeldungTypType.Verschnitt))
        Dim summe = cmd.ExecuteScalar()
        Return If(summe Is Nothing OrElse IsDBNull(summe), 0D, Convert.ToDecimal(summe))
    End Function

End Class
