/*
 * Collects the pallet labels to print for an MDE document and sends them as one print job. The
 * public PalettenPrint entry creates a PalettenPrintManager and queues source pallets first. It
 * then queues target pallets, either from a given follow-up document or from the prepared
 * document's positions, according to the bit flags of the document type's print mode. Every queued
 * pallet passes through PreparePalette, which asks GetPrintConfig for report, printer and
 * quantity. After Execute, the job id is stored on the MDE document, the labels are printed and
 * any errors are written back as warnings.
 */
using belnetor.Mde;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Mde.Print;
using belnetor.Sage100.Wawi.Mde.RENROZO.Builders;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using Renlarex.Core.Tools;
using belnetor.Sage100.Integration;
using Renlarex.Core.ServerEnvironment;
using Renlarex.OfficeLine.Data.DatabaseQueryTables.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Settings.OfficeLine;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.Mde.RENROZO
{
    /// <summary>
    /// Holds no state of its own: managers, builder and documents are passed through every call,
    /// and each PalettenPrint run creates a fresh PalettenPrintManager.
    /// </summary>
    public static class PalettenPrintEngine
    {
        //Kunden/Lieferanten-Stammdatenfeld
        private const string UserFieldVkBelegPalEtikettDrucken = "USER_PalEtikettVkDrucken";
        /// <summary>
        /// The three accepted values of the account user field, compared with == and therefore
        /// case-sensitive; any other non-blank text prints nothing for sales documents.
        /// </summary>
        private const string PalEtikettDruckVkImmer = "immer drucken";
        private const string PalEtikettDruckVkNie = "nie drucken";
        private const string PalEtikettDruckVkNurAnbruch = "nur Anbrüche drucken";

        /// <summary>
        /// Only sales documents (Erfassungsart.Auftrag) are filtered; every other capture type gets
        /// the input back unchanged. The setting comes from druckPalettenKennzeichen when that is
        /// given, otherwise from the user field of the document's account.
        /// </summary>
        private static IEnumerable<PaletteItem> FilterAbfPaletten(Mandant man, Beleg beleg, IEnumerable<PaletteItem> paletten, PalettenManager palMgr, string druckPalettenKennzeichen)
        {
            //Anbrüche ausfiltern wenn verkauft wird
            if (beleg.Erfassungsart == Erfassungsart.Auftrag)
            {
                string palEtikettDrucken = druckPalettenKennzeichen;
                if (string.IsNullOrWhiteSpace(palEtikettDrucken))
                {
                    // Fallback: read the user field from the account (A0Konto) of the document
                    // within the current mandant.
                    palEtikettDrucken = ConversionHelper.ToString(((Renlarex.OfficeLine.Data.Entities.EntityItem)man.MainDevice.Entities.Kontokorrent.GetItem(beleg.A0Konto, man.Id)).UserDefinedFields[UserFieldVkBelegPalEtikettDrucken].Value);
                }

                // "nie drucken" empties the selection, so no target label is printed for this
                // document.
                if (palEtikettDrucken == PalEtikettDruckVkNie)
                {
                    return new List<PaletteItem>();
                }
                else if (palEtikettDrucken == PalEtikettDruckVkImmer)
                {
                    return paletten;
                }
                else if (palEtikettDrucken == PalEtikettDruckVkNurAnbruch || string.IsNullOrWhiteSpace(palEtikettDrucken))
                {
                    // Deferred query: palMgr.ZielPaletten is read when the caller enumerates the
                    // result, not here.
                    return paletten.Where(p => palMgr.ZielPaletten.Contains(p.CollectionKey));
                }
                else
                    return new List<PaletteItem>();
            }

            return paletten;
        }


        //Druck von Abf aus Belegen
        private static void PrepareZielPalettenFromBeleg(Mandant man, IMdeBuildEnginePaletten mdeBuilder, Beleg abfBeleg, PalettenPrintManager palPrintMgr, PalettenManager palMgr, string druckPalettenKennzeichen)
        {
            // The print mode is a set of bit flags on the document type, and a missing mode falls
            // back to NichtDruecken. A mode of 0 returns before the pallet structure is loaded.
            short druckModus = mdeBuilder.MdeBelegart.DruckZielPalettenetikettModus ?? (short)DruckZielPalettenEtikettModus.NichtDruecken;

            if (druckModus == 0)
                return;

            if (palMgr == null)
                return;

            // Loads the full pallet structure of the follow-up document; the labels are taken from
            // these pallets, not from the builder's pallet objects.
            var quell = PalettenDataAbf.GetPalettenFullStructure(man, abfBeleg);
            // Every pallet reference of every flattened position of the prepared document, used
            // only to collect the keys that belong to this run.
            var poss = mdeBuilder.VorbereiteterBeleg.PositionenFlattern().SelectMany(p => p.Referenzen).SelectMany(r => r.Paletten);
            List<PaletteKey> palKeys = new List<PaletteKey>();
            foreach (var p in poss)
            {
                // A position's own pallet gives the default key. If the position carries a
                // movement, the key from the movement result is used instead, so a pallet moved to
                // another Versandeinheit/Belegjahr is matched under its new key.
                long versandeinheit = p.Palette().Versandeinheit;
                short belegjahr = p.Palette().Belegjahr;
                PaletteBewegung bew = p.GetPaletteBewegung();
                if (bew != null)
                {
                    versandeinheit = bew.PalPosResult.Versandeinheit;
                    belegjahr = bew.PalPosResult.Belegjahr;
                }

                palKeys.Add(new PaletteKey() { Versandeinheit = versandeinheit, Belegjahr = belegjahr });
            }


            // A pallet qualifies when its collection key matches a collected key and its status
            // fits a set flag. Example: with only NeuanlagenAutomatischDrucken set, an Added
            // pallet qualifies, while a Modified or unchanged one is dropped.
            var paletten = quell.Where(p =>
                    palKeys.Exists(mp => PaletteItem.GetCollectionKey(mp.Versandeinheit, mp.Belegjahr) == p.CollectionKey)
                    &&
                    (p.EntityStatus == EntityStatus.Added && (druckModus & ((int)DruckZielPalettenEtikettModus.NeuanlagenAutomatischDrucken)) == (int)DruckZielPalettenEtikettModus.NeuanlagenAutomatischDrucken
                    ||
                    p.EntityStatus == EntityStatus.Modified && (druckModus & ((int)DruckZielPalettenEtikettModus.EditiertenAutomatischDrucken)) == (int)DruckZielPalettenEtikettModus.EditiertenAutomatischDrucken)
                                   );
            // The account-based filter is applied after the status filter, so "immer drucken"
            // still prints only pallets that passed the status check.
            paletten = FilterAbfPaletten(man, abfBeleg, paletten, palMgr, druckPalettenKennzeichen);

            //Druck////////////////////////////////////

            foreach (var item in paletten)
            {
                // Stamps the follow-up document's handle, formatted number and process handle into
                // the sales fields for Auftrag, or into the purchase fields for Wareneingang.
                // Other capture types get neither.
                if (abfBeleg.Erfassungsart == Erfassungsart.Auftrag)
                {
                    item.BelIDVK = abfBeleg.Handle;
                    item.BelegnummerVK = abfBeleg.BelegnummerFormatiert;
                    item.VorIdVk = abfBeleg.VorgangsHandle;
                }

                if (abfBeleg.Erfassungsart == Erfassungsart.Wareneingang)
                {
                    item.BelIDEK = abfBeleg.Handle;
                    item.BelegnummerEK = abfBeleg.BelegnummerFormatiert;
                    item.VorIdEk = abfBeleg.VorgangsHandle;
                }

                //Belegwerte
                PalettenDataAbf.OverwriteBelegProperties(item, abfBeleg);
                // OverwriteBelegProperties runs before queueing, so the queued pallet already
                // carries the document values when its print config is built.
                PreparePalette(man, mdeBuilder, item, palPrintMgr);
            }
        }


        //Druck von RVB
        private static void PrepareZielPaletten(Mandant man, IMdeBuildEnginePaletten mdeBuilder, PalettenManager palMgr, PalettenPrintManager palPrintMgr)
        {
            //Drucken
            short druckModus = mdeBuilder.MdeBelegart.DruckZielPalettenetikettModus ?? (short)DruckZielPalettenEtikettModus.NichtDruecken;

            // A print mode of 0 ends here; none of the sections below run.
            if (druckModus == 0)
                return;

            if (palMgr == null)
                return;

            // Deferred query that is re-enumerated in every loop below.
            var poss = mdeBuilder.VorbereiteterBeleg.PositionenFlattern().SelectMany(p => p.Referenzen).SelectMany(r => r.Paletten);

            // Collection keys already queued in this method. The sections run in a fixed order
            // (targets, completed, existing, all), and an earlier section claims a key so later
            // ones skip it.
            List<string> preparedkeys = new List<string>();

            //Zielpaletten
            foreach (PaletteKey key in palMgr.ZielPaletten.Select(b => PaletteItem.GetPaletteKey(b)))
            {
                // The label data comes from the pallet manager's copy of the target pallet, while
                // the Added/Modified decision is made on the position's parent pallet.
                PaletteItem quellPal = palMgr.GetPalette(key.Versandeinheit, key.Belegjahr);
                PaletteItem parentPal = null;

                foreach (var item in poss)
                {
                    PaletteBewegung bew = item.GetPaletteBewegung();

                    // The parent is the movement result's ParentPalette when a movement exists,
                    // otherwise the position's own pallet.
                    parentPal = bew?.PalPosResult.ParentPalette ?? item.Palette();

                    // Only the first position whose parent matches the target key decides; the
                    // break below stops the search for that key.
                    if (parentPal?.Versandeinheit == key.Versandeinheit && parentPal.Belegjahr == key.Belegjahr)
                    {
                        if (preparedkeys.Contains(quellPal.CollectionKey))
                            continue;

                        // The Added case needs NeuanlagenAutomatischDrucken and the Modified case
                        // needs EditiertenAutomatischDrucken; any other status queues nothing.
                        if (parentPal.EntityStatus == EntityStatus.Added && (druckModus & ((int)DruckZielPalettenEtikettModus.NeuanlagenAutomatischDrucken)) == (int)DruckZielPalettenEtikettModus.NeuanlagenAutomatischDrucken)
                        {
                            PreparePalette(man, mdeBuilder, quellPal, palPrintMgr);
                        }
                        else if (parentPal.EntityStatus == EntityStatus.Modified && (druckModus & ((int)DruckZielPalettenEtikettModus.EditiertenAutomatischDrucken)) == (int)DruckZielPalettenEtikettModus.EditiertenAutomatischDrucken)
                        {
                            PreparePalette(man, mdeBuilder, quellPal, palPrintMgr);
                        }

                        // The key is claimed even when neither flag applied. A matched target
                        // pallet that was not printed here is therefore also skipped by the
                        // "existing" and "all" sections.
                        preparedkeys.Add(quellPal.CollectionKey);
                        break;
                    }
                }
            }

            //Abgeschlossene Paletten
            if ((druckModus & ((int)DruckZielPalettenEtikettModus.AbgeschlosseneDrucken)) == (int)DruckZielPalettenEtikettModus.AbgeschlosseneDrucken)
            {
                // Every key held by the pallet manager, target or source; positions whose pallet
                // is in this list are excluded from the completed-pallet section.
                List<PaletteKey> palettenKeys = palMgr.ZielPaletten.Select(b => PaletteItem.GetPaletteKey(b)).ToList();
                palettenKeys.AddRange(palMgr.QuellPaletten.Select(b => PaletteItem.GetPaletteKey(b)));

                //Parent immer drucken wenn abgeschlossen
                //WawiAPI kann nicht alle Attribute setzen.
                foreach (var item in poss.Where(_ => _.Palette() != null && !palettenKeys.Exists(p => p.Versandeinheit == _.Palette().Versandeinheit && p.Belegjahr == _.Palette().Belegjahr)))
                {
                    // Several positions can share one pallet, so each collection key is queued
                    // once.
                    if (preparedkeys.Contains(item.Palette().CollectionKey))
                        continue;
                    else
                    {
                        PreparePalette(man, mdeBuilder, item.Palette(), palPrintMgr);
                        preparedkeys.Add(item.Palette().CollectionKey);
                    }
                }
            }
            //Bestehende Zielpaletten
            if ((druckModus & ((int)DruckZielPalettenEtikettModus.BestehendeDrucken)) == (int)DruckZielPalettenEtikettModus.BestehendeDrucken)
            {
                // Prints every target pallet not yet queued; keys the manager cannot resolve to a
                // pallet are skipped.
                foreach (PaletteKey key in palMgr.ZielPaletten.Select(b => PaletteItem.GetPaletteKey(b)).ToList())
                {
                    PaletteItem quellPal = palMgr.GetPalette(key.Versandeinheit, key.Belegjahr);
                    if (quellPal == null)
                        continue;

                    if (preparedkeys.Contains(quellPal.CollectionKey))
                        continue;

                    PreparePalette(man, mdeBuilder, quellPal, palPrintMgr);
                    preparedkeys.Add(quellPal.CollectionKey);
                }
            }
            //Alle Paletten
            if ((druckModus & ((int)DruckZielPalettenEtikettModus.AllePalettenDrucken)) == (int)DruckZielPalettenEtikettModus.AllePalettenDrucken)
            {
                // Walks Positionen directly rather than the flattened list used above, and skips
                // references without a pallet.
                foreach (var item in mdeBuilder.VorbereiteterBeleg.Positionen.SelectMany(b => b.Referenzen).SelectMany(b => b.Paletten))
                {
                    PaletteItem pal = item.Palette();
                    if (pal == null)
                        continue;

                    if (preparedkeys.Contains(pal.CollectionKey))
                        continue;
                    else
                    {
                        PreparePalette(man, mdeBuilder, pal, palPrintMgr);
                        preparedkeys.Add(pal.CollectionKey);
                    }
                }
            }
        }

        /// <summary>
        /// Runs only when the document type enables source labels and a pallet manager exists. It
        /// queues every source pallet that is not also a target pallet, and does not consult the
        /// keys used by the target sections.
        /// </summary>
        private static void PrepareQuellPaletten(Mandant man, IMdeBuildEnginePaletten mdeBuilder, PalettenManager palMgr, PalettenPrintManager palPrintMgr)
        {
            if (!mdeBuilder.MdeBelegart.IstDruckQuellPalettenetikett)
                return;

            if (palMgr == null)
                return;

            foreach (var keyString in palMgr.QuellPaletten.Where(b => !palMgr.ZielPaletten.Contains(b)))
            {
                PaletteKey key = PaletteItem.GetPaletteKey(keyString);
                var pal = palMgr.GetPalette(key.Versandeinheit, key.Belegjahr);
                PreparePalette(man, mdeBuilder, pal, palPrintMgr);
            }
        }

        /// <summary>
        /// Queues one pallet per call, so each pallet gets its own print configuration. The third
        /// argument passes the negation of the builder's Autoverarbeiten flag.
        /// </summary>
        private static void PreparePalette(Mandant man, IMdeBuildEnginePaletten mdeBuilder, belnetor.RENROZO.Paletten.PaletteItem pal, PalettenPrintManager palPrintMgr)
        {
            var prCon = GetPrintConfig(man, mdeBuilder as belnetor.Sage100.Wawi.Mde.Builders.MdeBuildBase, pal);
            palPrintMgr.AddPaletten(man, new List<PaletteItem>() { pal }, !mdeBuilder.Autoverarbeiten, prCon);
        }

        /// <summary>
        /// Without a flag value, the account user field decides the filtering of sales documents.
        /// </summary>
        public static void PalettenPrint(Mandant man, IMdeBuildEnginePaletten mdeBuilder, Beleg abfBeleg)
        {
            PalettenPrint(man, mdeBuilder, abfBeleg, null);
        }

        /// <summary>
        /// With a follow-up document, target labels come from that document; without one, they come
        /// from the prepared document's positions and the print mode.
        /// </summary>
        public static void PalettenPrint(Mandant man, IMdeBuildEnginePaletten mdeBuilder, Beleg abfBeleg, string druckPalettenKennzeichen)
        {
            try
            {
                // The MDE capturer is preferred, and the editor is used when it is blank; the
                // resolved employee number is passed to Execute.
                string bearbeiter = string.IsNullOrWhiteSpace(mdeBuilder.VorbereiteterBeleg.MdeErfasser) ? mdeBuilder.VorbereiteterBeleg.Bearbeiter : mdeBuilder.VorbereiteterBeleg.MdeErfasser;
                string mitarbeiter = man.GetMitarbeiternummer(bearbeiter);

                var palPrintMgr = new PalettenPrintManager();
                // Source pallets are queued before target pallets.
                PrepareQuellPaletten(man, mdeBuilder, mdeBuilder.PalettenManager, palPrintMgr);

                if (abfBeleg != null)
                    PrepareZielPalettenFromBeleg(man, mdeBuilder, abfBeleg, palPrintMgr, mdeBuilder.PalettenManager, druckPalettenKennzeichen);
                else
                    PrepareZielPaletten(man, mdeBuilder, mdeBuilder.PalettenManager, palPrintMgr);

                // The builder is handed to the print manager under the key "belnetorMdeBuilder"
                // before Execute, so anything reading GarritixProperties during execution can reach it.
                palPrintMgr.GarritixProperties.ObjectValues["belnetorMdeBuilder"] = mdeBuilder;
                // Execute must run before DruckJob is read below; a null DruckJob stores a null
                // job id.
                palPrintMgr.Execute(man, mitarbeiter);

                // Status date, status editor and print job id are written to the MDE document
                // inside the mandant's current connection and transaction.
                mdeBuilder.VorbereiteterBeleg.StatusDatum = DateTime.Now;
                mdeBuilder.VorbereiteterBeleg.StatusBearbeiter = man.GetMitarbeiternummer(man.Benutzer.Name);
                mdeBuilder.VorbereiteterBeleg.PalettenDruckJobId = palPrintMgr.DruckJob?.Id;
                MdeBelegeData.UpdatePalettenDruckJobId(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), mdeBuilder.VorbereiteterBeleg);

                //Paletten Drucken
                palPrintMgr.Print(man, false);

                // Print manager errors do not throw; they become one warning with code 25020 and a
                // summary on the builder's document.
                if (palPrintMgr.Errors.Count > 0)
                    mdeBuilder.Beleg.Errors.AppendWarning(25020, palPrintMgr.Errors.GetDescriptionSummary());
            }
            catch (Exception ex)
            {
                // Any exception is recorded on the document's errors instead of propagating, so
                // callers continue after a failed print.
                mdeBuilder.Beleg.Errors.AddException(ex, (bool)ConfigurationService.CommonSettings.IsDebugMode, true);
            }
            finally
            {
                // Runs on success and on failure, but persists errors only when at least one
                // warning is counted.
                if (mdeBuilder.Beleg.Errors.CountWarnings > 0)
                    MdeBelegeData.UpdateError(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), mdeBuilder.Beleg);
            }
        }


        //Druckt alle Etiketten
        public static void PalettenPrint(Mandant man, IMdeBuildEnginePaletten mdeBuilder)
        {
            // Passes a null follow-up document, so target labels come from the prepared document's
            // positions and the print mode.
            PalettenPrint(man, mdeBuilder, null);
        }

        /// <summary>
        /// Builds the label configuration in a fixed priority order. The document's printer user
        /// field comes first, then the user/document-type settings for the workplace, then the
        /// PrintHelper user defaults; each later source fills only a blank Report or Printer. RFID
        /// settings override afterwards. A config that fails IsValid is completed from the pallet
        /// config tables.
        /// </summary>
        public static List<DruckConfig> GetPrintConfig(Mandant man, belnetor.Sage100.Wawi.Mde.Builders.MdeBuildBase mdeBuilder, belnetor.RENROZO.Paletten.PaletteItem palette)
        {
            DruckConfig tmp = new DruckConfig();
            MdeBeleg mdeBeleg = mdeBuilder.VorbereiteterBeleg;
            int vaterMischpal = 0;

            // The document printer user field is used only when the document type command has a
            // GruppenTyp parameter greater than 0.
            int gruppenTyp = ConversionHelper.ToInt32(mdeBuilder.MdeBelegart.Command.GetParameter("GruppenTyp"));

            if (mdeBuilder.VorbereiteterBeleg.UserDefinedFields.Contains("USER_EtikettDrucker") && gruppenTyp > 0)
            {
                // Contains checks the exact field name; the value is then taken from the first
                // field whose name contains it in any letter case.
                belnetor.Shared.Data.UserDefinedField udfDrucker = mdeBuilder.VorbereiteterBeleg.UserDefinedFields.FirstOrDefault(b => b.Field.ToLower().Contains("USER_EtikettDrucker".ToLower()));
                string drucker = ConversionHelper.ToString(udfDrucker?.Value);

                if (!string.IsNullOrWhiteSpace(drucker))
                {
                    // The stored value is mapped through the group type to a printer name; a blank
                    // result leaves Printer unset.
                    drucker = BasicFunctions.GetPrinterNameByELBELORGruppen(man, drucker, gruppenTyp);
                }

                if (!string.IsNullOrWhiteSpace(drucker))
                    tmp.Printer = drucker;
            }

            // vaterMischpal classifies the pallet. A pallet with child pallets gives 0 (father
            // pallet); otherwise it counts positions with positive MengeBasis, falling back to all
            // positions. Example: 3 positions with 2 positive gives 2 (mixed pallet); 1 positive
            // gives 1 (picking pallet); no positions gives 0.
            if (palette.ChildPaletten.Count > 0)
            {
                vaterMischpal = 0;
            }
            else
            {
                vaterMischpal = palette.Positionen.Where(p => p.MengeBasis > 0m).ToList().Count;
                if (vaterMischpal == 0)
                    vaterMischpal = palette.Positionen.Count;
            }

            // Per-user settings for this document type and capturer; workplaces are compared
            // case-insensitively.
            List<MdeBelegartenUser> benutzerBelegartens = MdeBelegartenUserData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, mdeBeleg.MdeBelegkennzeichen, mdeBeleg.MdeErfasser, true);

            // If no entry exists for the document's workplace but the builder has a workplace
            // configuration, an entry is built from that configuration.
            if (!benutzerBelegartens.Any(b => b.Arbeitsplatz.ToLower() == mdeBeleg.Arbeitsplatz.ToLower()) && mdeBuilder.MdeArbeitsplatz != null)
            {
                //Keinen BenutzerBelegart vorhanden, dann mit Arbeitsplatzkonfiguration erzeugen. Bsp: Podest
                benutzerBelegartens.Add(new MdeBelegartenUser()
                {
                    Kennzeichen = mdeBeleg.MdeBelegkennzeichen,
                    UserName = mdeBuilder.MdeUser?.UserName,
                    Arbeitsplatz = mdeBuilder.MdeArbeitsplatz.Arbeitsplatz,
                    DruckerKom = mdeBuilder.MdeArbeitsplatz.DruckerKom,
                    DruckerMischpalette = mdeBuilder.MdeArbeitsplatz.DruckerMischpalette,
                    DruckerVaterpalette = mdeBuilder.MdeArbeitsplatz.DruckerVaterpalette,
                    EtikettKom = mdeBuilder.MdeArbeitsplatz.EtikettKom,
                    EtikettMischpalette = mdeBuilder.MdeArbeitsplatz.EtikettMischpalette,
                    EtikettVaterpalette = mdeBuilder.MdeArbeitsplatz.EtikettVaterpalette,
                });
            }
           
            var ben = benutzerBelegartens.FirstOrDefault(b => b.Arbeitsplatz.ToLower() == mdeBeleg.Arbeitsplatz.ToLower());
            if (ben != null)
            {
                // Same three-way split as the classification: 0 or less means father pallet, more
                // than 1 means mixed pallet, exactly 1 means picking pallet.
                if (vaterMischpal <= 0)
                {
                    if (string.IsNullOrWhiteSpace(tmp.Report))
                        tmp.Report = ben.EtikettVaterpalette;

                    if (string.IsNullOrWhiteSpace(tmp.Printer))
                        tmp.Printer = ben.DruckerVaterpalette;
                }
                else if (vaterMischpal > 1)
                {
                    if (string.IsNullOrWhiteSpace(tmp.Report))
                        tmp.Report = ben.EtikettMischpalette;
                    if (string.IsNullOrWhiteSpace(tmp.Printer))
                        tmp.Printer = ben.DruckerMischpalette;
                }
                else
                {
                    if (string.IsNullOrWhiteSpace(tmp.Report))
                        tmp.Report = ben.EtikettKom;
                    if (string.IsNullOrWhiteSpace(tmp.Printer))
                        tmp.Printer = ben.DruckerKom;
                }
            }

            // PrintHelper defaults for the MDE user and workplace fill only values still blank
            // after the settings entry.
            if (mdeBuilder.MdeUser != null)
            {
                if (vaterMischpal <= 0)
                {
                    if (string.IsNullOrWhiteSpace(tmp.Report))
                        tmp.Report = PrintHelper.GetEtikett(mdeBuilder.MdeUser, mdeBuilder.MdeArbeitsplatz, Druckbereich.Vaterpalette);
                    if (string.IsNullOrWhiteSpace(tmp.Printer))
                        tmp.Printer = PrintHelper.GetDrucker(mdeBuilder.MdeUser, mdeBuilder.MdeArbeitsplatz, Druckbereich.Vaterpalette);
                }
                else if (vaterMischpal > 1)
                {
                    if (string.IsNullOrWhiteSpace(tmp.Report))
                        tmp.Report = PrintHelper.GetEtikett(mdeBuilder.MdeUser, mdeBuilder.MdeArbeitsplatz, Druckbereich.Mischpalette);
                    if (string.IsNullOrWhiteSpace(tmp.Printer))
                        tmp.Printer = PrintHelper.GetDrucker(mdeBuilder.MdeUser, mdeBuilder.MdeArbeitsplatz, Druckbereich.Mischpalette);
                }
                else
                {
                    if (string.IsNullOrWhiteSpace(tmp.Report))
                        tmp.Report = PrintHelper.GetEtikett(mdeBuilder.MdeUser, mdeBuilder.MdeArbeitsplatz, Druckbereich.Kommissionierpalette);
                    if (string.IsNullOrWhiteSpace(tmp.Printer))
                        tmp.Printer = PrintHelper.GetDrucker(mdeBuilder.MdeUser, mdeBuilder.MdeArbeitsplatz, Druckbereich.Kommissionierpalette);
                }
            }

            //RFID-Sonderbehandlung
            if (BasicFunctions.IsRFIDKunde(man, mdeBeleg))
            {
                // For RFID customers, two mandant properties read by id override any earlier
                // choice. A non-blank report also forces Quantity 1 and turns Preview off.
                string defaultReport = ConversionHelper.ToString(man.PropertyManager.GetValue(250203948));
                string defaultPrinter = ConversionHelper.ToString(man.PropertyManager.GetValue(250203947));

                if (!string.IsNullOrWhiteSpace(defaultReport))
                {
                    tmp.Report = defaultReport;
                    tmp.Quantity = 1;
                    tmp.Preview = false;
                }

                if (!string.IsNullOrWhiteSpace(defaultPrinter))
                    tmp.Printer = defaultPrinter;
            }

            // A config that passes IsValid is returned alone, with a missing Quantity set to 1,
            // and no table lookup is made.
            if (tmp.IsValid)
            {
                if (tmp.Quantity == null)
                    tmp.Quantity = 1;

                return new List<DruckConfig> { tmp };
            }

            // From here the pallet config tables fill whatever is still blank. Father and mixed
            // pallets use mandant-wide entries; picking pallets use article-specific entries.
            var result = new List<DruckConfig>();

            //Vaterpalette
            if (vaterMischpal <= 0)
                tmp.InitFromIfEmpty(PalDruckConfigData.GetForVaterFromMandantProperties(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id));
            //Mischpalette
            else if (vaterMischpal > 1)
                tmp.InitFromIfEmpty(PalDruckConfigData.GetForMischpalette(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id));
            else
            {
                // The picking-pallet case means at least one position exists, so Positionen[0] is
                // reached only when no position has a positive quantity.
                var pos = palette.Positionen.FirstOrDefault(p => p.MengeBasis > 0m) ?? palette.Positionen[0];
                // Article configs are looked up by article number, variant (0 when none), whether
                // the document type is a sales document, and the document's recipient; several
                // entries may come back.
                result.AddRange(PalDruckConfigData.GetForArtikel(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, pos.Artikelnummer, pos.AuspraegungID ?? 0, mdeBuilder.MdeBelegart.IstVKBeleg, mdeBeleg.Empfaenger));
                //Grunddaten - Drucker für Paletten vorgeben
                //Überschreibt nur die leeren Property
                if (result.Any())
                {
                    // The first article entry takes every non-blank value collected so far, and
                    // tmp's Quantity wins when it is above 0.
                    if (!string.IsNullOrWhiteSpace(tmp.Report))
                        result[0].Report = tmp.Report;
                    if (!string.IsNullOrWhiteSpace(tmp.Printer))
                        result[0].Printer = tmp.Printer;
                    if (tmp.Quantity > 0)
                        result[0].Quantity = tmp.Quantity;

                    if (result.Count > 1)
                    {
                        // Further entries only get their blanks filled from tmp. A Quantity that
                        // is not above 0 is replaced by tmp's Quantity, which may itself be null.
                        for (int i = 1; i < result.Count; i++)
                        {
                            if (string.IsNullOrWhiteSpace(result[i].Report))
                                result[i].Report = tmp.Report;
                            if (string.IsNullOrWhiteSpace(result[i].Printer))
                                result[i].Printer = tmp.Printer;
                            if (!(result[i].Quantity > 0))
                                result[i].Quantity = tmp.Quantity;
                        }
                    }
                }
                else
                {
                    // Without article configs, the collected config is printed alone with a
                    // default Quantity of 1.
                    if (tmp.Quantity == null)
                        tmp.Quantity = 1;

                    result.Add(tmp);
                }

                return result;
            }

            // Father and mixed pallets return the single config completed from the mandant tables,
            // with Quantity defaulting to 1.
            if (tmp.Quantity == null)
                tmp.Quantity = 1;

            return new List<DruckConfig>() { tmp };
        }
    }
}
