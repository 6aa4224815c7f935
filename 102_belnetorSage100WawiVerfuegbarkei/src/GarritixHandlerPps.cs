/*
 * Handles availability for FABeleg documents through host events. Entry casts the context, takes
 * the Beleg either directly or from the bag entry "FABeleg", and calls one handler per list id.
 * InitVerfuegbarkeitManager creates a manager and stores it on the Beleg; later steps fetch that
 * stored manager, prepare or execute it and copy its errors into the Beleg. The
 * abaVerfuegbarkeitEinlasten flag, set before Einlasten, makes the next BeforeSave and AfterSave
 * skip their checks, and AfterSave clears it. Failed checks mostly set cancel flags in the Beleg's
 * bag instead of changing Entry's result.
 */
using System;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Extensions;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using GarritixContextParameterBag = Renlarex.OfficeLine.Pps.RueckmeldungEngine.GarritixContextParameterBag;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.GARRITIX;

public class GarritixHandlerPps : IGarritixCallback
{
    public bool Entry(IGarritixContext context)
    {
        try
        {
            switch (context.ListId)
            {
                // ############################################################
                //  GARRITIX: 117 BelegCheckMode.AfterLoad
                // ############################################################
                case GarritixDefinitionManager.GarritixListId.BelegAfterLoad:
                    GarritixContextParameterBag ctx_BelegAfterLoad = (GarritixContextParameterBag)context;

                    // Both load events store a new manager created with checkBeforeTerminieren
                    // true, unless the ignore flag holds -1.
                    InitVerfuegbarkeitManager(ctx_BelegAfterLoad.Mandant,
                        (Beleg)ctx_BelegAfterLoad.Bag.ObjectValues["FABeleg"], true);
                    return true;
                // ############################################################
                //  GARRITIX: 142 BelegListAfterLoad
                // ############################################################
                case GarritixDefinitionManager.GarritixListId.BelegListAfterLoad:
                    GarritixContextBeleg ctx_BelegListAfterLoad = (GarritixContextBeleg)context;

                    // Each position's Fertigungsmenge is recorded as loaded before the manager is
                    // created.
                    foreach (BelegPosition pos in ctx_BelegListAfterLoad.Beleg.Positionen)
                        pos.SetFertigungmengeLoaded(pos.Fertigungsmenge);

                    InitVerfuegbarkeitManager(ctx_BelegListAfterLoad.Mandant, ctx_BelegListAfterLoad.Beleg, true);
                    return true;
                // ############################################################
                //  GARRITIX: 115 FaBelegCheckMode.BeforeEinlasten
                // ############################################################
                case GarritixDefinitionManager.GarritixListId.FaBelegCheckBeforeEinlasten:
                    GarritixContextParameterBag ctx_FaBelegCheckBeforeEinlasten = (GarritixContextParameterBag)context;

                    FaBelegBeforeEinlasten(ctx_FaBelegCheckBeforeEinlasten.Mandant,
                        (Beleg)ctx_FaBelegCheckBeforeEinlasten.Bag.ObjectValues["FABeleg"]);
                    return true;
                // ############################################################
                //  GARRITIX: 113 FaBelegCheckMode.BeforeTerminieren
                // ############################################################
                case GarritixDefinitionManager.GarritixListId.FaBelegCheckBeforeTerminieren:
                    GarritixContextParameterBag ctx_FaBelegCheckBeforeTerminieren = (GarritixContextParameterBag)context;

                    // List 113 passes true, so a failed check only cancels Terminieren; list 114
                    // below passes false and rewrites the errors instead.
                    FaBelegTerminieren(ctx_FaBelegCheckBeforeTerminieren.Mandant,
                        (Beleg)ctx_FaBelegCheckBeforeTerminieren.Bag.ObjectValues["FABeleg"], true);
                    return true;
                // ############################################################
                //  GARRITIX: 114 FaBelegCheckMode.BeforeTerminieren_Force
                // ############################################################
                case GarritixDefinitionManager.GarritixListId.FaBelegCheckBeforeTerminieren_Force:
                    GarritixContextParameterBag ctx_FaBelegCheckBeforeTerminieren_Force =
                        (GarritixContextParameterBag)context;

                    FaBelegTerminieren(ctx_FaBelegCheckBeforeTerminieren_Force.Mandant,
                        (Beleg)ctx_FaBelegCheckBeforeTerminieren_Force.Bag.ObjectValues["FABeleg"], false);
                    return true;
                // ############################################################
                //  GARRITIX: 110 FaBelegCheckMode.BeforeSave
                // ############################################################
                case GarritixDefinitionManager.GarritixListId.FaBelegCheckBeforeSave:
                    GarritixContextSave ctx_FaBelegCheckBeforeSave = (GarritixContextSave)context;

                    FaBelegBeforeSave(ctx_FaBelegCheckBeforeSave.Mandant, ctx_FaBelegCheckBeforeSave.Beleg);
                    return true;
                // ############################################################
                //  GARRITIX: 111 FaBelegCheckMode.AfterSave
                // ############################################################
                case GarritixDefinitionManager.GarritixListId.FaBelegCheckAfterSave:
                    GarritixContextSave ctx_FaBelegCheckAfterSave = (GarritixContextSave)context;

                    FaBelegAfterSave(ctx_FaBelegCheckAfterSave.Mandant, ctx_FaBelegCheckAfterSave.Beleg);
                    return true;
                default:
                    // For unhandled list ids, both sides are upper-cased, so the result is true
                    // only when Listname equals "AA" in any casing and false otherwise.
                    return Equals(context.Listname.ToUpper(), "AA".ToUpper());
            }
        }
        catch (Exception ex)
        {
            TraceLog.LogException(ex);
            throw;
        }
    }

    /// <summary>
    /// Creates a manager through PpsVerfuegbarkeitFactory and stores it on the Beleg; when the
    /// ignore flag exists and holds -1, nothing is created or stored.
    /// </summary>
    private void InitVerfuegbarkeitManager(Mandant man, Beleg beleg, bool checkBeforeTerminieren)
    {
        if (beleg.GarritixProperties.ExistParameter("abaVerfuegbarkeitIgnoreVerfuegbarkeit"))
            if (beleg.GarritixProperties.ShortValues["abaVerfuegbarkeitIgnoreVerfuegbarkeit"] == -1)
                return;

        beleg.SetVerfuegbarkeitManager(PpsVerfuegbarkeitFactory.CreateVerfuegbarkeit(man, beleg,
            checkBeforeTerminieren));
    }


    /// <summary>
    /// The Einlasten flag is set first, so the following BeforeSave and AfterSave skip their own
    /// checks. Only when both prepare and execute succeed does the method return with the flag
    /// still set. Otherwise CancelEinlasten is set and the flag is reset to false.
    /// </summary>
    private void FaBelegBeforeEinlasten(Mandant man, Beleg beleg)
    {
        beleg.GarritixProperties.ShortValues["abaVerfuegbarkeitEinlasten"] = true.ToDBBoolean();

        InitVerfuegbarkeitManager(man, beleg, false);

        if (PrepareVerfuegbarkeit(man, beleg))
            if (ExecuteVerfuegbarkeit(man, beleg, false))
                return;

        beleg.Bag.ShortValues["CancelEinlasten"] = true.ToDBBoolean();
        beleg.GarritixProperties.ShortValues["abaVerfuegbarkeitEinlasten"] = false.ToDBBoolean();
    }

    /// <summary>
    /// Works only on a Beleg that IstEingelastet, and creates a fresh manager with the given mode
    /// each time.
    /// </summary>
    private void FaBelegTerminieren(Mandant man, Beleg beleg, bool checkBeforeTerminieren)
    {
        if (!beleg.IstEingelastet)
            return;

        InitVerfuegbarkeitManager(man, beleg, checkBeforeTerminieren);

        // Execute runs only after a successful prepare; a failure in either step leads to the
        // handling below.
        if (PrepareVerfuegbarkeit(man, beleg))
            if (ExecuteVerfuegbarkeit(man, beleg, false))
                return;

        //Federn für die Menschlichkeit lassen, damit die Benutzerabrage nicht immer kommt.
        if (checkBeforeTerminieren)
            beleg.Bag.ShortValues["CancelTerminieren"] = true.ToDBBoolean();
        else
        {
            //OE erwartet zwingend einen int ErrorCode -> rauskopieren
            //man möchte unbedingt Errors statt Warnings vom Bedarfsdecker -> rumwürfeln
            var errors = new ApplicationStateInfo();
            // The Beleg's errors are copied out and cleared, then re-added one by one with number
            // 25020 and severity Error, keeping each description and source.
            beleg.Errors.CopyTo(errors);
            beleg.Errors.Clear();
            foreach (var error in errors)
            {
                beleg.Errors.Add(new ApplicationStateInfoItem(
                    25020, error.Description, error.Source,
                    ApplicationStateSeverity.Error));
            }
        }
    }

    /// <summary>
    /// Skips when the Einlasten flag is set or the Beleg is not eingelastet; otherwise a failed
    /// prepare sets CancelSave in the bag.
    /// </summary>
    private void FaBelegBeforeSave(Mandant man, Beleg beleg)
    {
        if (beleg.GarritixProperties.ExistParameter("abaVerfuegbarkeitEinlasten"))
            if (beleg.GarritixProperties.ShortValues["abaVerfuegbarkeitEinlasten"].ToBoolean())
                return;

        if (!beleg.IstEingelastet)
            return;

        if (!PrepareVerfuegbarkeit(man, beleg))
        {
            beleg.Bag.ShortValues["CancelSave"] = true.ToDBBoolean();
        }
    }

    private void FaBelegAfterSave(Mandant man, Beleg beleg)
    {
        // Clearing the flag here limits the skip to the save that follows Einlasten; later saves
        // check again.
        if (beleg.GarritixProperties.ExistParameter("abaVerfuegbarkeitEinlasten"))
            if (beleg.GarritixProperties.ShortValues["abaVerfuegbarkeitEinlasten"].ToBoolean())
            {
                beleg.GarritixProperties.ShortValues["abaVerfuegbarkeitEinlasten"] = false.ToDBBoolean();
                return;
            }

        if (!beleg.IstEingelastet)
            return;

        // Passing true makes a failed execute throw OfficeLineException 25020 with the manager's
        // error summary.
        ExecuteVerfuegbarkeit(man, beleg, true);
    }

    /// <summary>
    /// Uses the manager stored on the Beleg; without one there is nothing to check, and the result
    /// is true.
    /// </summary>
    private bool PrepareVerfuegbarkeit(Mandant man, Beleg beleg)
    {
        IPpsVerfuegbarkeitManager mgr = beleg.GetVerfuegbarkeitManager();
        if (mgr == null)
            return true;

        if (!PrepareVerfuegbarkeitMgr(mgr, man, beleg))
            return false;

        return true;
    }

    private bool ExecuteVerfuegbarkeit(Mandant man, Beleg beleg, bool throwExOnError)
    {
        IPpsVerfuegbarkeitManager mgr = beleg.GetVerfuegbarkeitManager();
        if (mgr == null)
            return true;

        if (!ExecuteVerfuegbarkeitMgr(mgr, man, beleg))
        {
            if (throwExOnError)
                throw new OfficeLineException(25020,
                    mgr.Errors.GetDescriptionSummary());
            return false;
        }

        return true;
    }

    /// <summary>
    /// The result is true only when the manager's Errors collection is empty after preparing; if it
    /// holds any entry, the entries are first copied to the Beleg.
    /// </summary>
    private bool PrepareVerfuegbarkeitMgr(IPpsVerfuegbarkeitManager mgr, Mandant man, Beleg beleg)
    {
        mgr.PrepareVerfuegbarkeit(man, beleg);
        if (mgr.Errors.Count > 0)
            mgr.Errors.CopyTo(beleg.Errors);

        return mgr.Errors.Count == 0;
    }

    /// <summary>
    /// Same rule as preparing: any entry left in Errors after executing is copied to the Beleg and
    /// makes the result false.
    /// </summary>
    private bool ExecuteVerfuegbarkeitMgr(IPpsVerfuegbarkeitManager mgr, Mandant man, Beleg beleg)
    {
        mgr.ExecuteVerfuegbarkeit(man, beleg);
        if (mgr.Errors.Count > 0)
            mgr.Errors.CopyTo(beleg.Errors);

        return mgr.Errors.Count == 0;
    }
}
