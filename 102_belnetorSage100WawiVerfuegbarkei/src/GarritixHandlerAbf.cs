/*
 * Checks availability for a Beleg at several points in its life. Entry picks a case by list id,
 * casts the context to the type that event supplies and passes it to a static helper. On creation
 * and on position edits it refreshes delivery dates and the available-today quantity, and on list
 * load it also records each position's loaded base quantity. Before save it prepares one or two
 * availability managers and synchronizes the Bedarfsdecker, which can stop the save. After save it
 * executes the same managers and then the Bedarfsdecker. Exceptions in Entry are logged and
 * rethrown.
 */
using System;
using System.Data;
using System.Globalization;
using System.Linq;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Extensions;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Helpers;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.BelegProxyEngine;
using Renlarex.OfficeLine.Data.Entities;
using Renlarex.OfficeLine.Wawi.ValidationEngine;
using Position = Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.GARRITIX;

public class GarritixHandlerAbf : IGarritixCallback
{
    public bool Entry(IGarritixContext context)
    {
        try
        {
            switch (context.ListId)
            {
                // ############################################################
                //  GARRITIX: 68 BelegCheckMode.AfterCreate
                // ############################################################
                case GarritixDefinitionManager.GarritixListId.SetDefaultLiefertermin:
                    // The cast throws if the host passes a different context type; the catch below
                    // logs that exception and rethrows it.
                    GarritixContextBeleg ctx_NeueBelegPosition = (GarritixContextBeleg)context;
                    BasicFunctions.SetDefaultLiefertermin(ctx_NeueBelegPosition.Mandant,
                        ctx_NeueBelegPosition.Beleg);

                    return true;
                // ############################################################
                //  GARRITIX: 167 BelegListAfterLoad
                // ############################################################
                case GarritixDefinitionManager.GarritixListId.BelegListAfterLoad:
                    GarritixContextBelegProxyAfterLoad ctx_BelegListAfterLoad = (GarritixContextBelegProxyAfterLoad)context;

                    // For each position, the base quantity as it stood at load time is stored as
                    // text in a GARRITIX string property.
                    foreach (Position pos in ctx_BelegListAfterLoad.Beleg.Positionen)
                    {
                        pos.GARRITIXProperties.StringValues["abaVerfuegbarkeitMengeBasisLoaded"] =
                            pos.MengeBasis.ToString();

                        var artikel = pos.ArtikelItem(ctx_BelegListAfterLoad.Mandant);
                        // Positions without an article item are skipped; for the rest, the
                        // available-today value comes from the variant whose AuspraegungID equals
                        // the position's AuspraegungsHandle.
                        if (artikel != null)
                            pos.GARRITIXProperties.DecimalValues["BelnetorMengeVerfuegbarHeute"] = artikel.Varianten
                                .FirstOrDefault(x => x.AuspraegungID == pos.AuspraegungsHandle)!
                                .UserDefinedFields["USER_MengeVerfuegbarHeute"].Value.ToDecimal();
                    }

                    return true;
                // ############################################################
                //  GARRITIX: 63 BelegCheckMode.BeforeSave
                // ############################################################
                case GarritixDefinitionManager.GarritixListId.BelegBeforeSave:
                    {
                        GarritixContextBelegBeforeSave ctx_BelegBeforeSave = (GarritixContextBelegBeforeSave)context;
                        // The helper's result is returned directly, so a false result reaches the
                        // host after the helper has already set DoNotSave.
                        return VkBelegBeforeSave(ctx_BelegBeforeSave);
                    }
                // ############################################################
                //  GARRITIX: 64 BelegCheckMode.AfterSave
                // ############################################################
                case GarritixDefinitionManager.GarritixListId.BelegAfterSave:
                    GarritixContextBeleg ctx_BelegAfterSave = (GarritixContextBeleg)context;
                    // This case always returns true; a failure in VkBelegSave surfaces only as a
                    // rethrown exception.
                    VkBelegSave(ctx_BelegAfterSave);
                    return true;
                // ############################################################
                //  GARRITIX: 76 BelegCheckMode.EditPosition
                // ############################################################
                case GarritixDefinitionManager.GarritixListId.BelegCheckEditPosition:
                    GarritixContextBelegPosition ctx_EditPositionArtikelBenutzer =
                        (GarritixContextBelegPosition)context;
                    SetArtikel(ctx_EditPositionArtikelBenutzer.Mandant, ctx_EditPositionArtikelBenutzer.BelegPosition);
                    return true;
            }
        }
        catch (Exception ex)
        {
            TraceLog.LogException(ex);
            throw;
        }

        // Reached only when the list id matches none of the cases above; such calls are accepted
        // unchanged.
        return true;
    }

    /// <summary>
    /// Recomputes a position after an edit. It refreshes the available-today quantity, applies a
    /// quantity type from the parent if one is set and refreshes delivery dates. When the
    /// Belegart's check field is non-zero, it clears the quantity and asks whether to keep an
    /// article that has warnings. Declining removes one row from the position bag; accepting stores
    /// 1 under a key built from the parent's HandleRangeUnique(1000) plus a fixed suffix.
    /// </summary>
    private static void SetArtikel(Mandant man, Position belPos)
    {
        var artikel = belPos.ArtikelItem(man);
        if (artikel != null)
            belPos.GARRITIXProperties.DecimalValues["BelnetorMengeVerfuegbarHeute"] = artikel.Varianten
                .FirstOrDefault(x => x.AuspraegungID == belPos.AuspraegungsHandle)!.UserDefinedFields[
                    "USER_MengeVerfuegbarHeute"].Value.ToDecimal();

        // The quantity type is applied only when the parent's user property exists and is not
        // blank; its value is converted to short and cast to ArtikelMengenart for MengenCalc.
        if (belPos.Parent.UserProperties.Contains("USER_MengeArtVkPos") &&
            !(string.IsNullOrWhiteSpace(ConversionHelper.ToString(belPos.Parent.UserProperties["USER_MengeArtVkPos"].Value))))
        {
            short artVk = belPos.Parent.UserProperties["USER_MengeArtVkPos"].Value.ToInt16();
            belPos.MengenCalc((ArtikelMengenart)artVk, true);
        }

        // The position is refreshed before its parent document, so the parent refresh runs on the
        // updated position.
        belPos.RefreshLiefertermin(man);
        belPos.Parent.RefreshLiefertermin(man);

        string checkField =
            BasicFunctions.GetCheckField(
                Enums.BelegCheckMode
                    .EditPosition); //BelegCheckMode.EditPosition = 3 für GARRITIX 76 BelegCheckEditPosition

        // With no check field configured, no question is asked and the position stays as
        // recomputed above.
        if (string.IsNullOrWhiteSpace(checkField))
            return;

        if (belPos.Parent.Belegart
                .UserProperties(man)[checkField]
                .Value.ToInt16() ==
            0) //0 = Verfügbarkeit ohne Benutzerabfrage anzeigen
            return;

        //Menge löschen -> abfrage nach Artikel ausgelöst
        belPos.ResetMenge();

        string warnings;

        // When only complete delivery is allowed, the status check gets the position alone;
        // otherwise it also gets the base quantity cast to int, which drops any fraction (2.75
        // becomes 2).
        if (belPos.Parent.AllowOnlyCompleteDelivery)
            warnings = belPos.CheckLieferstatus(belPos);
        else
            warnings = belPos.CheckLieferstatus(belPos, (int)belPos.MengeBasis, false);

        // An empty or whitespace warning text means no question is asked.
        if (string.IsNullOrWhiteSpace(warnings))
            return;

        //a.3.1. ….. Benutzerabfrage “Artikel ……. nicht lieferbar. Trotzdem anlegen?”

        //"Artikel #0 ist nicht lieferbar. Trotzdem anlegen?"
        if (!belPos.ConfirmMessage(25006, AccessModus.UserQuestion,
                belPos.ArtikelItem(man).EindeutigeArtikelnummer.ToString(CultureInfo.InvariantCulture)
                , warnings))
        {
            // Declining removes one row from the bag's table, accepts the table changes and moves
            // the bag back to position 0.
            Helper.DeleteNSuccessiveRows(belPos.Bag.Table, 1);
            belPos.Bag.Table.AcceptChanges();
            belPos.Bag.Position = 0;
        }
        else
        {
            //b. JA
            //i. Menge 0
            // bereits auf Menge 0
            //ii.  haken bei “ABa-VerfüLief2LE-Warn_gezeigt”
            belPos.GARRITIXProperties.ShortValues[belPos.Parent.HandleRangeUnique(1000) + "_ABaVerfüLief2LE-Warn_gezeigt"] =
                1;
        }
    }

    /// <summary>
    /// If the fixtermin query applies and the Beleg has no valid Fixtermin, it is set to the first
    /// delivery date and every article position's date is refreshed. Then the Beleg's date is
    /// refreshed, the managers are prepared and the Bedarfsdecker is synchronized. Any exception is
    /// logged, appended as error 25020 and stops the save through DoNotSave and a false result
    /// instead of propagating.
    /// </summary>
    private static bool VkBelegBeforeSave(GarritixContextBelegBeforeSave ctx)
    {
        try
        {
            if(BasicFunctions.MitAbfrageFixtermin(ctx.Mandant, ctx.Beleg) 
                && !ctx.Beleg.GetBelegFixtermin().IsValidDate())
            {
                ctx.Beleg.SetBelegFixtermin(ctx.Beleg.LieferterminFirst());
                foreach (var pos in ctx.Beleg.PositionenArtikel())
                {
                    pos.RefreshLiefertermin(ctx.Mandant);
                }
            }

            ctx.Beleg.RefreshLiefertermin(ctx.Mandant);

            // Either lookup may yield null; the ?. comparison below and the preparing helper both
            // accept that.
            IAbfVerfuegbarkeitManager termin = ctx.Beleg.GetVerfuegbarkeitManager(ctx.Mandant);
            IAbfVerfuegbarkeitManager bestand =
                ctx.Beleg.GetVerfuegbarkeitManager(ctx.Mandant, (short)ArtikelMengenart.Bestand);

            // Both lookups may return the same manager, or (each lookup makes new managers) a second
            // one of the same kind; preparing only one of them then avoids running the preparation
            // twice (safety stock is reduced and saved in it).
            if (termin?.GetType() != bestand?.GetType())
            {
                if (!PrepareVerfuegbarkeitMgr(termin, ctx))
                    return false;
            }

            // The Bestand manager is always prepared; a false result means the helper has already
            // set DoNotSave and the message.
            if (!PrepareVerfuegbarkeitMgr(bestand, ctx))
                return false;

            // Vor dem Anlegen einmal von Hand den Bedarfsdecker starten, damit die Verfügbarkeiten bis
            // zum AfterSave schon aktualisiert sind.
            // Das mag irrsinnig erscheinen, ist aber nötig, weil es in Sage zeitweise vorkommt, dass
            // sie den Beleg im GARRITIX_BelegBeforeSave eine Milisekunde modifizieren, sodass der
            // Bedarfsdecker das nicht zu 100% mitbekommt, und nicht entstehen versucht.
            BedarfsdeckerManager.Synchronize(ctx.Mandant, ctx.Beleg);
            return true;
        }
        catch (Exception ex)
        {
            TraceLog.LogException(ex);

            ctx.Beleg.Errors.AppendError(25020, ex.Message);
            ctx.Message = ex.Message;
            ctx.DoNotSave = true;
            return false;
        }
    }

    /// <summary>
    /// Executes the termin manager only when it is a different object from the Bestand manager,
    /// then the Bestand manager, then the Bedarfsdecker. On an exception, an error item is added to
    /// the Beleg and the exception is logged and rethrown.
    /// </summary>
    private void VkBelegSave(GarritixContextBeleg ctx)
    {
        try
        {
            // Get
            IAbfVerfuegbarkeitManager vkBedarfsTermin = ctx.Beleg.GetVerfuegbarkeitManager(ctx.Mandant);
            IAbfVerfuegbarkeitManager vkBedarfsBestand =
                ctx.Beleg.GetVerfuegbarkeitManager(ctx.Mandant, (short)ArtikelMengenart.Bestand);

            // Execute
            if(!ReferenceEquals(vkBedarfsTermin,vkBedarfsBestand))
                if (!ExecuteVerfuegbarkeitMgr(vkBedarfsTermin, ctx.Mandant, ctx.Beleg))
                    return;

            // ExecuteVerfuegbarkeitMgr returns true both for a null manager and after running one,
            // so control goes on to the Bedarfsdecker.
            if (!ExecuteVerfuegbarkeitMgr(vkBedarfsBestand, ctx.Mandant, ctx.Beleg))
                return;

            //Der Bedarfsdecker soll nicht "verprovisorisierbar" sein. Daher die Exception explizit fangen/um sie zu loggen,
            //da wir ein Anliegen haben, dass der Mensch sie in den Errors sieht.
            try
            {
                BedarfsdeckerManager.Execute(ctx.Mandant, ctx.Beleg);
            }
            catch (Exception ex)
            {
                // A Bedarfsdecker failure is recorded here with severity Error and rethrown; the
                // outer catch then adds a second item with severity Stop, so the Beleg carries
                // both entries for the same exception.
                ctx.Beleg.Errors.Add(new ApplicationStateInfoItem(ApplicationStateSeverity.Error)
                {
                    Number = 25020, Description = ex.Message, Source = ex.StackTrace
                });
                throw;
            }
        }
        catch (Exception ex)
        {
            TraceLog.LogException(ex);

            ctx.Beleg.Errors.Add(new ApplicationStateInfoItem(ApplicationStateSeverity.Stop)
            {
                Number = 25020, Description = ex.Message, Source = ex.StackTrace
            });
            throw;
        }
    }

    /// <summary>
    /// Prepares one manager and turns its outcome into save control. The ignore flag defaults to
    /// false when absent and the warning texts from an earlier run are cleared. After preparation,
    /// warnings are stored on the Beleg, while errors can stop the save.
    /// </summary>
    private static bool PrepareVerfuegbarkeitMgr(IAbfVerfuegbarkeitManager mgr, GarritixContextBelegBeforeSave ctx)
    {
        if (mgr == null)
            return true;

        if (!ctx.Beleg.GarritixProperties.ExistParameter("belnetorIgnoreWarningVerfuegbarkeit"))
            ctx.Beleg.GarritixProperties.ShortValues["belnetorIgnoreWarningVerfuegbarkeit"] = false.ToDBBoolean();

        mgr.PrepareVerfuegbarkeit(ctx.Mandant, ctx.Beleg);

        // reset last available warningtext.
        ctx.Beleg.GarritixProperties.StringValues["abaVerfuegbarkeitWarningAfterSave"] = "";
        ctx.Beleg.set_UserProperty("USER_VerfuegbarkeitWarnung", "");
        // When any warning exists, the warnings branch runs even if errors are present as well, so
        // errors stop the save only when there are no warnings and the ignore flag is not set.
        if (mgr.Errors.Any())
        {
            TraceLog.LogError(mgr.Errors.GetDescriptionSummary());

            if (mgr.Errors.Warnings.Any())
            {
                // Do not ask, but write warning into GARRITIXProperty
                var warnings = string.Join(Environment.NewLine,
                    mgr.Errors.Warnings.Select(i => i.Description));
                // The joined warnings are cut to 250 characters (a 300-character text keeps its
                // first 250) and written to both the GARRITIX property and the user property.
                if (warnings.Length > 250)
                    warnings = warnings.Left(250);

                ctx.Beleg.GarritixProperties.StringValues["abaVerfuegbarkeitWarningAfterSave"] = warnings;
                ctx.Beleg.set_UserProperty("USER_VerfuegbarkeitWarnung", warnings);
            }
            else if (mgr.Errors.Errors.Any() &&
                     !ctx.Beleg.GarritixProperties.ShortValues["belnetorIgnoreWarningVerfuegbarkeit"].ToBoolean())
            {
                // The errors are copied to the Beleg, the message gets their summary, and
                // DoNotSave stops the save.
                mgr.Errors.CopyTo(ctx.Beleg.Errors);
                ctx.Message = mgr.Errors.GetDescriptionSummary();
                ctx.DoNotSave = true;
                return false;
            }
        }

        return true;
    }

    /// <summary>
    /// A null manager means there is nothing to execute; the result is true either way and does not
    /// depend on what ExecuteVerfuegbarkeit reports.
    /// </summary>
    private static bool ExecuteVerfuegbarkeitMgr(IAbfVerfuegbarkeitManager mgr, Mandant man, Beleg beleg)
    {
        if (mgr == null)
            return true;

        mgr.ExecuteVerfuegbarkeit(man, beleg);

        return true;
    }
}
