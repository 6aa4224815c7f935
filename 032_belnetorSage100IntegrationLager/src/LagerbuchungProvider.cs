/*
 * Builds stock booking containers from an article, its variant and a quantity, and saves a batch
 * of them in one database transaction under a stock job. The CreateLagerbuchung overloads fill in
 * defaults for the date, the mandant year, the same-slot check and zero quantities, then pass
 * everything to the fullest overload, which may return null instead of a booking. CreateLagerJob
 * creates the job that SaveLagerbuchungen requires. SaveLagerbuchungen validates each booking,
 * attaches a handler that answers certain message prompts, saves the booking, and commits only
 * when no booking failed; otherwise it rolls back and throws.
 */
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Articles;
using Renlarex.OfficeLine.Data.Entities.Main;
using belnetor.Shared;
using belnetor.Shared.Data;
using ArtikelItem = belnetor.Shared.Data.ArtikelItem;
using belnetor.Shared.FromSage;
using belnetor.Sage100.Integration.Lager.Properties;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Basic;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using System;
using System.Collections.Generic;

namespace belnetor.Sage100.Integration.Lager
{
  public static class LagerbuchungProvider
  {
    /// <summary>
    /// By default the same-slot check stays on and a zero quantity is rejected.
    /// </summary>
    public static LagerplatzBuchungContainer CreateLagerbuchung(
      Mandant man,
      string bewegungsArt,
      ArtikelItem artikel,
      ArtikelVariantItem variant,
      MengePositionItem menge,
      int zielLagerplatz)
    {
      return LagerbuchungProvider.CreateLagerbuchung(man, bewegungsArt, artikel, variant, menge, zielLagerplatz, false);
    }

    public static LagerplatzBuchungContainer CreateLagerbuchung(
      Mandant man,
      string bewegungsArt,
      ArtikelItem artikel,
      ArtikelVariantItem variant,
      MengePositionItem menge,
      int zielLagerplatz,
      bool ignoreCheckUmbuchungSameLagerPlatz)
    {
      // Uses the application date and the mandant year as the defaults for this call.
      return LagerbuchungProvider.CreateLagerbuchung(man, bewegungsArt, artikel, variant, menge, zielLagerplatz, ignoreCheckUmbuchungSameLagerPlatz, DateFunctions.AppDate.Date, DateFunctions.ManJahr, false);
    }

    public static LagerplatzBuchungContainer CreateLagerbuchung(
      Mandant man,
      string bewegungsArt,
      ArtikelItem artikel,
      ArtikelVariantItem variant,
      MengePositionItem menge,
      int zielLagerplatz,
      bool ignoreCheckUmbuchungSameLagerPlatz,
      bool nullMengeAllowed)
    {
      return LagerbuchungProvider.CreateLagerbuchung(man, bewegungsArt, artikel, variant, menge, zielLagerplatz, ignoreCheckUmbuchungSameLagerPlatz, DateFunctions.AppDate.Date, DateFunctions.ManJahr, nullMengeAllowed);
    }

    public static LagerplatzBuchungContainer CreateLagerbuchung(
      Mandant man,
      string bewegungsArt,
      ArtikelItem artikel,
      ArtikelVariantItem variant,
      MengePositionItem menge,
      int zielLagerplatz,
      bool ignoreCheckUmbuchungSameLagerPlatz,
      DateTime bewegungsdatum,
      short mandantenJahr)
    {
      return LagerbuchungProvider.CreateLagerbuchung(man, bewegungsArt, artikel, variant, menge, zielLagerplatz, ignoreCheckUmbuchungSameLagerPlatz, bewegungsdatum, mandantenJahr, false);
    }

    /// <summary>
    /// Returns null when the base quantity is zero and not allowed, when the article is not
    /// stock-managed, or when a transfer has the same source and target slot without the override.
    /// </summary>
    public static LagerplatzBuchungContainer CreateLagerbuchung(
      Mandant man,
      string bewegungsArt,
      ArtikelItem artikel,
      ArtikelVariantItem variant,
      MengePositionItem menge,
      int zielLagerplatz,
      bool ignoreCheckUmbuchungSameLagerPlatz,
      DateTime bewegungsdatum,
      short mandantenJahr,
      bool nullMengeAllowed)
    {
      if (menge.MengeBasis == Decimal.Zero && !nullMengeAllowed)
        return (LagerplatzBuchungContainer) null;
      if (!artikel.Lagerfuehrung)
        return (LagerplatzBuchungContainer) null;
      // An invalid movement date falls back to the application date, and a year of zero or less
      // falls back to the mandant year.
      if (!DateTimeHelper.IsValidDate((object) bewegungsdatum))
        bewegungsdatum = DateFunctions.AppDate.Date;
      if ((int) mandantenJahr <= 0)
        mandantenJahr = DateFunctions.ManJahr;
      LagerplatzBuchungContainer lagerplatzBuchung = new LagerplatzBuchungContainer(man, bewegungsdatum.Date, mandantenJahr);
      lagerplatzBuchung.Lagerbewegungsart = new Lagerbewegungsart(man, bewegungsdatum)
      {
        Bewegungsart = bewegungsArt
      };
      lagerplatzBuchung.Bewegungsart = bewegungsArt;
      lagerplatzBuchung.BuchungsHandle = 0;
      lagerplatzBuchung.Bewegungsdatum = bewegungsdatum.Date;
      lagerplatzBuchung.Artikelnummer = artikel.Artikelnummer;
      lagerplatzBuchung.AuspraegungsHandle = variant.AuspraegungID;
      // The source slot comes from the quantity's slot id, and the target slot comes from the
      // parameter.
      lagerplatzBuchung.HerkunftsLagerplatz = new Lagerplatz(man, bewegungsdatum)
      {
        PlatzHandle = menge.LagerPlatzId
      };
      lagerplatzBuchung.ZielLagerplatz = new Lagerplatz(man, bewegungsdatum)
      {
        PlatzHandle = zielLagerplatz
      };
      lagerplatzBuchung.MengeBasis = menge.MengeBasis;
      // Converts the base quantity into the stock unit; a result of zero is replaced by the base
      // quantity below.
      lagerplatzBuchung.MengeLager = new MengenCalculator(artikel).GetMenge(menge.MengeBasis, ArtikelMengenart.Lager, false);
      // A missing average purchase price counts as 0; for example, 2.50 × 4 base units gives
      // 10.00.
      lagerplatzBuchung.Einstandspreis = variant.MittlererEK.GetValueOrDefault() * menge.MengeBasis;
      lagerplatzBuchung.MittlererEKPreis = variant.MittlererEK.GetValueOrDefault();
      if (lagerplatzBuchung.MengeLager == Decimal.Zero)
        lagerplatzBuchung.MengeLager = menge.MengeBasis;
      // This check runs only after the movement type is set, because IstUmbuchung is read from
      // that type.
      if (lagerplatzBuchung.Lagerbewegungsart.IstUmbuchung && (int) menge.LagerPlatzId == zielLagerplatz && !ignoreCheckUmbuchungSameLagerPlatz)
        return (LagerplatzBuchungContainer) null;
      // With 10.00 in cost and 2 stock units, the unit price is 5.00; the guard covers a zero
      // quantity that is allowed through.
      if (lagerplatzBuchung.MengeLager != Decimal.Zero)
        lagerplatzBuchung.Einzelpreis = lagerplatzBuchung.Einstandspreis / lagerplatzBuchung.MengeLager;
      // Only when the flag value 2 is set are the quantity's serial numbers (and, below, its
      // batches) copied into the booking.
      if (BitOperations.IsTrue((int) artikel.Nachweispflicht.GetValueOrDefault(), 2))
      {
        lagerplatzBuchung.SerienNummernPflichtigkeit = true;
        lagerplatzBuchung.SerienNummernCollection = menge.Seriennummern.ToSeriennummernEintragCollection();
      }
      if (BitOperations.IsTrue((int) artikel.Chargenpflicht.GetValueOrDefault(), 2))
      {
        lagerplatzBuchung.ChargenPflichtigkeit = true;
        lagerplatzBuchung.ChargenCollection = menge.Chargen.ToChargenEintragCollection();
      }
      // For outgoing movements and transfers, an empty withdrawal method means the whole stock
      // quantity is put into AbbuchBestand with handle 0.
      if (lagerplatzBuchung.Lagerbewegungsart.IstAbgang || lagerplatzBuchung.Lagerbewegungsart.IstUmbuchung)
      {
        if (string.IsNullOrEmpty(new LagerFunctions(man, bewegungsdatum, mandantenJahr).Entnahmeverfahren((object) lagerplatzBuchung.Artikelnummer)))
        {
          lagerplatzBuchung.AbbuchBestand.BestandsHandle = 0;
          lagerplatzBuchung.AbbuchBestand.Abbuchmenge = lagerplatzBuchung.MengeLager;
        }
      }
      return lagerplatzBuchung;
    }

    /// <summary>
    /// Throws when a slot needed by the movement type has a handle below 1, or when Referenz is
    /// longer than 31 characters; it then clears the slot and the collections that the type and
    /// flags leave unused.
    /// </summary>
    private static void ValidateLagerplatzBuchung(LagerplatzBuchungContainer lagerPlatzBuchung)
    {
      Lagerbewegungsart lagerbewegungsart = lagerPlatzBuchung.Lagerbewegungsart;
      if ((lagerbewegungsart.IstUmbuchung || lagerbewegungsart.IstZugang) && (int) lagerPlatzBuchung.ZielLagerplatz.PlatzHandle < 1)
        throw new OfficeLineException(Resources.ErrorZielLagerPlatzInvalid);
      if ((lagerbewegungsart.IstUmbuchung || lagerbewegungsart.IstAbgang) && (int) lagerPlatzBuchung.HerkunftsLagerplatz.PlatzHandle < 1)
        throw new OfficeLineException(Resources.ErrorHerkunftsLagerPlatzInvalid);
      // A null Referenz makes the comparison false, so it passes.
      if (lagerPlatzBuchung.Referenz?.Length > 31)
        throw new Exception("Referenz: '" + lagerPlatzBuchung.Referenz + "' zu lang. (Max. 31 Zeichen)");
      if (lagerbewegungsart.IstAbgang)
        lagerPlatzBuchung.ZielLagerplatz = (Lagerplatz) null;
      if (lagerbewegungsart.IstZugang)
        lagerPlatzBuchung.HerkunftsLagerplatz = (Lagerplatz) null;
      if (!lagerPlatzBuchung.ChargenPflichtigkeit)
        lagerPlatzBuchung.ChargenCollection = (ChargenEintragCollection) null;
      if (!lagerPlatzBuchung.SerienNummernPflichtigkeit)
        lagerPlatzBuchung.SerienNummernCollection = (SeriennummernEintragCollection) null;
    }

    /// <summary>
    /// The job gets the application date and the mandant year, while Erfassungsdatum comes from the
    /// system clock.
    /// </summary>
    public static LagerJob CreateLagerJob(Mandant man, string mitarbeiterNummer)
    {
      return new LagerJob(man, DateFunctions.AppDate.Date, DateFunctions.ManJahr)
      {
        Erfassungsdatum = DateTime.Now.Date,
        Benutzer = mitarbeiterNummer
      };
    }

    /// <summary>
    /// An empty list returns before the job is checked, so a null job is accepted in that case; a
    /// null errors collection is replaced by a local one.
    /// </summary>
    public static void SaveLagerbuchungen(
      Mandant man,
      List<LagerplatzBuchungContainer> lagerbuchungen,
      LagerJob job,
      bool ignoreWarnungen,
      ApplicationStateInfo errors,
      out int ok,
      out int failed)
    {
      ok = 0;
      failed = 0;
      if (lagerbuchungen.Count == 0)
        return;
      // Collects the failures of single bookings, which are turned into one exception after the
      // loop.
      ApplicationStateInfo applicationStateInfo = new ApplicationStateInfo();
      if (errors == null)
        errors = new ApplicationStateInfo();
      if (job == null)
        throw new ArgumentNullException("Lagerjob");
      // This flag stays true from BeginTransaction until the commit, so the finally block rolls
      // back on any early exit.
      bool flag = false;
      try
      {
        man.MainDevice.GenericConnection.BeginTransaction();
        flag = true;
        // A job without a handle is saved first, so its JobHandle can be stored on each successful
        // booking.
        if (job.JobHandle == 0)
          job.SaveJobBenutzerFix(man);
        foreach (LagerplatzBuchungContainer buchung in lagerbuchungen)
        {
          LagerbuchungProvider.ValidateLagerplatzBuchung(buchung);
          if (buchung.Message == null)
            buchung.Message = new Message();
          // A handler is added on every pass, so each booking's Message answers the prompts listed
          // in Message_MessageBox.
          buchung.Message.MessageBox += new EventHandler<MessageBoxEventArgs>(LagerbuchungProvider.Message_MessageBox);
          // These locals are passed by ref to Save, and they provide the slot names for the error
          // text.
          Lagerplatz herkunftsLagerplatz = buchung.HerkunftsLagerplatz;
          Lagerplatz zielLagerplatz = buchung.ZielLagerplatz;
          LagerbuchungProvider.ValidateLagerplatzBuchung(buchung);
          buchung.GarritixProperties.ObjectValues["belnetorLagerJob"] = (object) job;
          if (!((Data<LagerplatzBuchungContainer>) buchung).Save(ref herkunftsLagerplatz, ref zielLagerplatz, job, ignoreWarnungen, false, true, true, false))
          {
            // For example, the text may read "summary; Herkunft: A1; Ziel: B2;", depending on
            // which slots are not null.
            string str = ((IErrors) buchung.Errors).GetDescriptionSummary() + ";";
            if (herkunftsLagerplatz != null)
              str = str + " Herkunft: " + herkunftsLagerplatz.Kurzbezeichnung + ";";
            if (zielLagerplatz != null)
              str = str + " Ziel: " + zielLagerplatz.Kurzbezeichnung + ";";
            applicationStateInfo.AppendError(25020, str, Array.Empty<object>());
            ++failed;
          }
          else
          {
            buchung.GarritixProperties.IntegerValues["belnetorLagerJobID"] = job.JobHandle;
            ++ok;
          }
        }
        // A single failed booking aborts the whole batch; the throw leads into the catch below and
        // then to a rollback.
        if (failed > 0)
          throw new OfficeLineException(applicationStateInfo.GetDescriptionSummary());
        man.MainDevice.GenericConnection.CommitTransaction();
        flag = false;
      }
      catch (Exception ex)
      {
        // Every exception, including the failure summary, is appended to errors and thrown again
        // with a formatted message, so callers see an exception even though ok and failed are set.
        errors.AppendError(25020, ex.Message, Array.Empty<object>());
        throw new OfficeLineException(string.Format(Resources.ErrorLagerbuchungSaveFailed, (object) errors.GetDescriptionSummary()));
      }
      finally
      {
        if (flag)
          man.MainDevice.GenericConnection.RollbackTransaction();
      }
    }

    /// <summary>
    /// Sets a fixed answer for the listed message numbers; any other number leaves e.Result
    /// unchanged.
    /// </summary>
    private static void Message_MessageBox(object sender, MessageBoxEventArgs e)
    {
      switch (e.MessageNumber)
      {
        case 41034:
        case 42700:
        case 42703:
          e.Result = (short) 6;
          break;
        case 41183:
        case 41184:
          e.Result = (short) 7;
          break;
      }
    }
  }
}
