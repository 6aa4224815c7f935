' The rest of the Partial class GARRITIXHandler (abaAddIn.vb), which no file of the first commit holds: the rental
' movements of a document are written as one job of the rental engine (135 Verleihbuchungen) when it is saved or its
' transactions are booked, and the job is taken back when the document is opened again or cancelled.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegEngine

Partial Public Class GARRITIXHandler

  ''' <summary>Security application id of the rental module (the licence Verleihbuchungen checks).</summary>
  Private Const _securityAppVerleihung As Integer = 8

  ''' <summary>
  ''' When the document type has a rental movement type (USER_VerleihBewegungsartKennung), a rental job is opened for
  ''' the document (recipient = the document's account) and each article position is added as a movement with its
  ''' lots; the job id goes to the document, the movement id to each position. Errors go to errors, else the document's.
  ''' </summary>
  Private Sub BelegSaveVerleihbewegungen(ByVal man As Mandant, ByVal beleg As Beleg, ByVal errors As ApplicationStateInfo)
    If errors Is Nothing Then errors = beleg.Errors

    Dim bewegungsart As Short = CShort(BasicFunctions.BelegartGetVerleihbewegungsArtKennung(man, beleg.Kennzeichen))
    If bewegungsart = 0 Then Return

    Dim job As Integer = Verleihbuchungen.AbfVerleihbuchungJobInit(man, bewegungsart, beleg.Belegdatum, beleg.BelegnummerFormatiert, String.Empty,
                                                                    0, _securityAppVerleihung, Nothing, errors, True)
    If job = 0 Then Return
    beleg.UserProperty(abaEnum.FIELD_VERLEIH_JOB_ID) = job

    For Each pos As BelegPosition In beleg.Positionen
      If String.IsNullOrEmpty(pos.Artikelnummer) OrElse pos.MengeBasis = 0 Then Continue For
      Dim vb As New Verleihbuchung
      vb.Job = job
      vb.Kennung = bewegungsart
      vb.dtBewegungsdatum = beleg.Belegdatum
      vb.Referenz = beleg.BelegnummerFormatiert
      vb.Artikelnummer = pos.Artikelnummer
      vb.Empfaenger = beleg.A0Konto
      vb.MengeBasis = pos.MengeBasis
      vb.Online = True
      For Each partie As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag In PartieDataProvider.GetPartieCollection(man, pos)
        vb.PartieCollection.Add(partie)
      Next
      If Verleihbuchungen.AbfVerleihbuchungJobAddItem(man, vb) Then
        pos.UserDefinedProperty(abaEnum.FIELD_VERLEIH_BUCHUNG_ID) = vb.ID
      End If
      If Not String.IsNullOrEmpty(vb.Meldungen) Then errors.AppendError(ErrVerleihBuchung, vb.Meldungen)
    Next
  End Sub

  ''' <summary>Deletes the rental job of the document (its movements are taken back out of the rental stock).</summary>
  Private Sub HandleGarritixDeleteBeleg(ByVal ctx As GarritixContextBeleg)
    Dim job As Integer = Renlarex.Core.Tools.ConversionHelper.ToInt32(ctx.Beleg.UserProperty(abaEnum.FIELD_VERLEIH_JOB_ID))
    If job = 0 Then Return
    If Verleihbuchungen.AbfVerleihbuchungJobDelete(ctx.Mandant, job, False, ctx.Beleg.Errors) Then
      ctx.Beleg.UserProperty(abaEnum.FIELD_VERLEIH_JOB_ID) = 0
    End If
  End Sub

End Class
