/*
 * Locks and unlocks accounting periods of a Mandant in two ways. ExecuteOLStandard acts only when
 * the Mandant's lock-mode property is OLStandard and updates the period flag through PeriodeData.
 * For per-user locks, PrepareBenutzerPerioden must run first: it loads the existing user/period
 * rows, adds a row for each missing user and period pair, and with overwrite set updates the
 * existing ones, all kept in BenutzerPerioden. ExecuteBenutzerPerioden then writes that list
 * through BenutzerPeriodeData.Save. Every database call reuses the Mandant's main device
 * connection and transaction.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Data.Entities.Main;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Extension.Entities;
using belnetor.Sage100.Wawi.Extension.Data;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;

namespace belnetor.Sage100.Wawi.Extension.BusinessLogic
{
    public class PeriodeManager
    {
        Mandant _mandant;

        /// <summary>
        /// Reads the all-users property whose key equals Enum.MandantProperty.ModusPeriodenSperrung
        /// and casts it. A stored value other than 1 or 2 gives an unnamed enum value, which
        /// ExecuteOLStandard treats like any mode that is not OLStandard.
        /// </summary>
        public Enum.SperrModus PeriodenSperrModus
        {
            get
            {
                return (Enum.SperrModus)(_mandant.PropertyManager.PropertiesAllUsers.GetInt32(250204305));
            }
        }

        /// <summary>
        /// Selects locking or unlocking in ExecuteOLStandard; the per-user methods do not read it.
        /// </summary>
        public Enum.SperrTyp _sperrTyp;

        /// <summary>
        /// When true, PrepareBenutzerPerioden replaces the flags of existing rows and Save upserts
        /// instead of only inserting missing rows.
        /// </summary>
        public bool _overwrite;

        /// <summary>
        /// Stays null until PrepareBenutzerPerioden runs, so ExecuteBenutzerPerioden has to be
        /// called after it.
        /// </summary>
        List<BenutzerPeriodeItem> _benutzerPerioden;

        public List<BenutzerPeriodeItem> BenutzerPerioden
        {
            get
            {
                return _benutzerPerioden;
            }
        }

        public PeriodeManager(Mandant mandant, Enum.SperrTyp sperrTyp, bool overwrite)
        {
            _mandant = mandant;
            _sperrTyp = sperrTyp;
            _overwrite = overwrite;
        }

        /// <summary>
        /// The year always comes from DateFunctions.ManJahr. Locking affects every period whose
        /// overall number is at most periodeGesamt, and unlocking every period at or above it; with
        /// periodeGesamt 5, locking covers 5 and below, unlocking 5 and above, so period 5 is hit
        /// both ways.
        /// </summary>
        public void ExecuteOLStandard(int periodeGesamt)
        {
            try
            {
                // Returns silently in BenutzerDefiniert or any other mode.
                if (this.PeriodenSperrModus != Enum.SperrModus.OLStandard)
                    return;

                if (_sperrTyp == Enum.SperrTyp.Sperren)
                {
                    PeriodeData.ExecuteSperren(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _mandant.Id, DateFunctions.ManJahr, periodeGesamt);
                }

                if (_sperrTyp == Enum.SperrTyp.Entsperren)
                {
                    PeriodeData.ExecuteEntsperren(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _mandant.Id, DateFunctions.ManJahr, periodeGesamt);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Only builds the list in memory; nothing is written until ExecuteBenutzerPerioden. The
        /// four flag arguments apply equally to each new row and, with overwrite, to each existing
        /// row in range.
        /// </summary>
        public void PrepareBenutzerPerioden(Int16 jahr, Int32 periodeGesamtVon, Int32 periodeGesamtBis, String benutzerVon, String benutzerBis, bool gesperrtVK, bool gesperrtEK, bool gesperrtLager, bool gesperrtPPS, bool alleBenutzer)
        {
            TraceLog.LogVerbose("BEGIN PrepareBenutzerPerioden");
            try
            {
                // Get all existing entries
                _benutzerPerioden = BenutzerPeriodeData.Get(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _mandant.Id, jahr, periodeGesamtVon, periodeGesamtBis, benutzerVon, benutzerBis, alleBenutzer);

                // Get all Users
                var collAllUser = BenutzerPeriodeData.GetBenutzer(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), benutzerVon, benutzerBis, alleBenutzer);

                // get all periods
                var collPerioden = _mandant.MainDevice.Entities.MandantenPerioden.GetList(_mandant.Id)
                                        .Where(p => p.Jahr == jahr
                                            && p.PeriodeGesamt >= periodeGesamtVon
                                            && p.PeriodeGesamt <= periodeGesamtBis).ToList();
                // Every user is paired with every period, so 3 users and 4 periods give 12 pairs,
                // each either added or, with overwrite, updated. A pair counts as existing on a
                // case-insensitive user name match plus equal Periode and Jahr.
                foreach (string benutzerItem in collAllUser)
                {
                    foreach (MandantenPeriodenItem periodeItem in collPerioden)
                    {
                        if (!_benutzerPerioden.Any(p => p.Benutzer.ToUpper() == benutzerItem.ToUpper()
                                                        && p.Periode == periodeItem.Periode
                                                        && p.Jahr == periodeItem.Jahr))
                        {

                            TraceLog.LogVerbose(String.Format("abaMandantenPeriodenBenutzer Benutzer {0} für Periode {1} wird erzeugt.", benutzerItem, periodeItem.PeriodeGesamt));

                            // Jahr comes from the parameter, which equals periodeItem.Jahr because
                            // the period list was filtered on that year.
                            BenutzerPeriodeItem newRow = new BenutzerPeriodeItem() { Mandant = _mandant.Id, Jahr = jahr, Benutzer = benutzerItem, Periode = periodeItem.Periode };
                            newRow.GesperrtEinkauf = gesperrtEK;
                            newRow.GesperrtVerkauf = gesperrtVK;
                            newRow.GesperrtLager = gesperrtLager;
                            newRow.GesperrtProduktion = gesperrtPPS;

                            _benutzerPerioden.Add(newRow);
                        }
                        else
                        {
                            if (_overwrite == true)
                            {
                                // This lookup matches user and Periode only; because the list was
                                // loaded and extended for a single year, it finds the row that the
                                // existence check above matched.
                                BenutzerPeriodeItem updateRow = _benutzerPerioden.FirstOrDefault(p => p.Benutzer.ToUpper() == benutzerItem.ToUpper() && p.Periode == periodeItem.Periode);
                                updateRow.GesperrtEinkauf = gesperrtEK;
                                updateRow.GesperrtVerkauf = gesperrtVK;
                                updateRow.GesperrtLager = gesperrtLager;
                                updateRow.GesperrtProduktion = gesperrtPPS;
                            }
                        }
                    }
                }
                TraceLog.LogVerbose("END PrepareBenutzerPerioden");
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Passes _overwrite on so Save chooses upsert or insert-if-missing consistently with how
        /// the list was prepared.
        /// </summary>
        public void ExecuteBenutzerPerioden()
        {
            try
            {
                TraceLog.LogVerbose("BEGIN ExecuteBenutzerPerioden");
                BenutzerPeriodeData.Save(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _mandant.Id, _benutzerPerioden, _overwrite);
                TraceLog.LogVerbose("END ExecuteBenutzerPerioden");
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

    }
}
