/*
 * Builds and saves a sales or purchase target document (`_abfBeleg`) from a prepared MDE document.
 * Preparing first loads an existing target document or creates one, either new or transformed from
 * a reference document. It then routes each MDE position reference with a quantity and article
 * number into a matching parts-list component or a document position, adding base quantities,
 * storage places, lots and serial numbers, and then removes empty positions and copies user
 * fields. Executing completes prices, discounts and storage places, validates and saves the
 * document, stores collis and optionally hands the document over to accounting. Executed writes
 * the saved ids back onto the MDE document and its references through the parameters that
 * AddPosition stored on each reference, and Printing stores pictures and prints.
 */
using Renlarex.Core.Data;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using belnetor.Mde;
using belnetor.Mde.Colli;
using belnetor.Shared.Data;
using belnetor.Shared.Data.Data;
using belnetor.Shared.FromSage;
using belnetor.Shared.Tools;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Telrirel.Helper;
using belnetor.Sage100.Integration.Telrirel.Print.DMS;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Entities;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Print;
using belnetor.Sage100.Wawi.Mde.Helpers;
using belnetor.Sage100.Wawi.Mde.Print;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Devices.Global;
using Renlarex.OfficeLine.Data.Devices.Main;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.RealTimeData.Common;
using ArtikelMengenart = belnetor.Shared.FromSage.ArtikelMengenart;

namespace belnetor.Sage100.Wawi.Mde.Builders
{
    /// <summary>
    /// Holds the target document in `_abfBeleg` for the whole build. Initialize decides sales or
    /// purchase. Preparing fills the document, and Executing, Executed and Printing use it without
    /// a null check, so they expect Preparing to have set it. The protected virtual hooks let
    /// subclasses add pallet handling and react once the document is initialized.
    /// </summary>
    public class MdeBuildAbf : MdeBuildBase
    {
        /// <summary>
        /// Loads an existing target document in InitZielBeleg when a target id is found, and is
        /// disposed together with the document in Dispose.
        /// </summary>
        protected AbfBelegDataProvider _abfBelegProvider = new AbfBelegDataProvider();
        /// <summary>
        /// The document under construction. InitZielBeleg assigns it once, through a load, a
        /// transform or a new creation, and returns early when it is already set, so a subclass may
        /// preset it before Preparing.
        /// </summary>
        protected Beleg _abfBeleg;
        /// <summary>
        /// Parsed in Initialize from the PrintZielbeleg parameter of the MDE document type command
        /// string, and evaluated in Printing to decide whether and how the target document is
        /// printed.
        /// </summary>
        protected ZielBelegDruckenModus _printZielbeleg;
        /// <summary>
        /// Bit flags parsed from the PrintLagerbeleg parameter of the same command string. Printing
        /// maps bits 1, 2, 4 and 8 onto the four storage print options.
        /// </summary>
        protected short _printLagerbeleg;
        /// <summary>
        /// Verkauf when the MDE document type is a sales type, otherwise Einkauf. It selects the
        /// sales or purchase variant of client properties, data lookups and result types throughout
        /// the class.
        /// </summary>
        public Erfassungsart ErfassungsArt { get; protected set; }

        /// <summary>
        /// Copies the header user fields of the MDE document onto the target document and derives a
        /// few standard header fields from them. Preparing calls it after positions are filled and
        /// calculated, so the Versand fallback sees the final position quantities.
        /// </summary>
        private void UpdateUserFields()
        {
            // The bulk copy runs first. The assignments below then map single user fields onto
            // standard document fields, and only when the source value is not blank, so an empty
            // MDE value never clears a value the target already has.
            VorbereiteterBeleg.UserDefinedFields.ToSageUserDefinedFields().Overwrite(_abfBeleg.UserProperties);

            if (VorbereiteterBeleg.UserDefinedFields.Contains("USER_Referenznummer") &&
                !string.IsNullOrWhiteSpace(
                    ConversionHelper.ToString(VorbereiteterBeleg.UserDefinedFields["USER_Referenznummer"].Value)))
                _abfBeleg.Referenznummer =
                    ConversionHelper.ToString(VorbereiteterBeleg.UserDefinedFields["USER_Referenznummer"].Value);

            if (VorbereiteterBeleg.UserDefinedFields.Contains("USER_Lieferschein") &&
                !string.IsNullOrWhiteSpace(
                    ConversionHelper.ToString(VorbereiteterBeleg.UserDefinedFields["USER_Lieferschein"].Value)))
                _abfBeleg.EKLieferschein =
                    ConversionHelper.ToString(VorbereiteterBeleg.UserDefinedFields["USER_Lieferschein"].Value);

            // The location is written only when the MDE document carries a non-blank location and
            // the target document defines USER_Standort. Otherwise the property keeps its current
            // value.
            if (!string.IsNullOrWhiteSpace(VorbereiteterBeleg.Standort) &&
                _abfBeleg.UserProperties.Contains("USER_Standort"))
                _abfBeleg.set_UserProperty("USER_Standort", VorbereiteterBeleg.Standort);

            //Begleitpapiere drucken - MDE-Kommissionierstatus setzen
            if (_abfBeleg.UserProperties.Contains("USER_MdeKommissionierStatus"))
            {
                // The status is chosen in this order: the Neuanlage continuation mode gives
                // Freigegeben; no target print requested (ZielbelegDrucken null or 0) gives
                // Komplett; otherwise Freigegeben, unless the Resteliste mode finds unprocessed
                // MDE entries, which gives Komplett.
                MdeKommissionierstatus status;
                if (MdeBelegart.ZielbelegFortsetzenModus.GetValueOrDefault() == MdeZielbelegFortsetzenModus.Neuanlage)
                    status = MdeKommissionierstatus.Freigegeben;
                else if (VorbereiteterBeleg.ZielbelegDrucken.GetValueOrDefault() == 0)
                    status = MdeKommissionierstatus.Komplett;
                else
                {
                    status = MdeKommissionierstatus.Freigegeben;

                    if (MdeBelegart.ZielbelegFortsetzenModus == MdeZielbelegFortsetzenModus.Resteliste)
                    {
                        // The lookup key is the current MDE document's id, session and machine. A
                        // missing reference document id becomes 0, so the planned-entry check
                        // below then runs against reference id 0.
                        var mdeBelKeyFiltered = new MdeBelegKey
                        {
                            MdeBelID = VorbereiteterBeleg.MdeBelID,
                            SessionID = VorbereiteterBeleg.SessionID,
                            MachineID = VorbereiteterBeleg.MachineID,
                            ReferenzBelId = VorbereiteterBeleg.ReferenzBelID ?? 0
                        };

                        // Either an unprocessed "Ist" entry for this key or an unprocessed "Soll"
                        // entry for the reference document, both checked for "VK", is enough to
                        // switch the status to Komplett. Both checks run, and neither can switch
                        // it back.
                        if (BuildAbfData.UnverarbeiteterMdeBelegIstExists(Mandant, mdeBelKeyFiltered, "VK"))
                            status = MdeKommissionierstatus.Komplett;
                        if (BuildAbfData.UnverarbeiteterMdeBelegSollExists(Mandant, mdeBelKeyFiltered.ReferenzBelId,
                                "VK"))
                            status = MdeKommissionierstatus.Komplett;
                    }
                }

                _abfBeleg.set_UserProperty("USER_MdeKommissionierStatus", status);
            }

            //Druckbereich EtiketteSchritt7Versand einlesen
            if (_abfBeleg.UserProperties.Contains("USER_Versanddrucker"))
                _abfBeleg.set_UserProperty("USER_Versanddrucker",
                    PrintHelper.GetDrucker(MdeUser, MdeArbeitsplatz, Druckbereich.EtiketteSchritt7Versand));

            //Versand prüfen, Kopf hat Vorrang vor Positionen
            if (VorbereiteterBeleg.UserDefinedFields.Contains("USER_Versand") &&
                !string.IsNullOrWhiteSpace(
                    ConversionHelper.ToString(VorbereiteterBeleg.UserDefinedFields["USER_Versand"].Value)))
            {
                // A non-blank header value wins, and the positions are not consulted at all in
                // that case.
                _abfBeleg.Versand = ConversionHelper.ToString(VorbereiteterBeleg.UserDefinedFields["USER_Versand"].Value);
            }
            else
            {
                // The fallback applies only when at least one article position exists and the
                // first position in the list, index 0, defines USER_Versand. Positions further
                // down are not checked for the property before being read.
                if (_abfBeleg.Positionen
                        .Any(b => b.Positionstyp == Positionstyp.Artikelposition))
                    if (_abfBeleg.Positionen[0].UserProperties.Contains("USER_Versand"))
                    {
                        // Collects the distinct, case-sensitive, non-blank Versand values of
                        // positions with a nonzero base quantity. For example "A", "A" and a blank
                        // value give the single value "A", which becomes the document's Versand;
                        // "A" and "B" give two values.
                        var versandArten = _abfBeleg.Positionen
                            .Where(b => b.MengeBasis != 0 &&
                                        !string.IsNullOrWhiteSpace(
                                            ConversionHelper.ToString(b.UserProperties["USER_Versand"].Value)))
                            .Select(b => ConversionHelper.ToString(b.UserProperties["USER_Versand"].Value))
                            .Distinct();
                        if (versandArten.Any())
                        {
                            // Two or more different position values throw and abort Preparing. No
                            // values at all leave the document's Versand unchanged.
                            if (versandArten.Count() > 1)
                                throw new OfficeLineException(
                                    "Mehr als eine Versandart in den Positionen hinterlegt.");

                            _abfBeleg.Versand = versandArten.FirstOrDefault();
                        }
                    }
            }
        }

        /// <summary>
        /// Copies the user fields of one MDE position onto one target position. AddPosition calls
        /// it before the quantities are added; for parts-list components it is called with the
        /// component's parent position.
        /// </summary>
        private static void UpdateUserFields(BelegPosition belegPosition, MdeBelegPosition mdePosition)
        {
            // The bulk copy runs first. The fields below get special handling: a memo, a delivery
            // date, the location and the Versand value, each written only when the source value is
            // usable.
            mdePosition.UserDefinedFields.ToSageUserDefinedFields().Overwrite(belegPosition.UserProperties);

            // The memo goes through set_UserDefinedProperty, and only when the target defines
            // USER_MdeMemo and the MDE memo is not blank.
            if (belegPosition.UserProperties.Contains("USER_MdeMemo") &&
                !string.IsNullOrWhiteSpace(mdePosition.Memo))
                belegPosition.set_UserDefinedProperty("USER_MdeMemo", mdePosition.Memo);

            // A valid date in the position's USER_Liefertermin is applied with SetLiefertermin
            // rather than by plain property assignment. Invalid or missing dates leave the
            // position's date alone.
            if (mdePosition.UserDefinedFields.Contains("USER_Liefertermin") &&
                DateTimeHelper.IsValidDate(mdePosition.UserDefinedFields["USER_Liefertermin"].Value))
                belegPosition.SetLiefertermin(
                    ConversionHelper.ToDateTime(mdePosition.UserDefinedFields["USER_Liefertermin"].Value));

            // The location comes from the MDE document header (Parent), not from the position.
            // Each position receives the same value.
            if (!string.IsNullOrWhiteSpace(mdePosition.Parent.Standort) &&
                belegPosition.UserProperties.Contains("USER_Standort"))
                belegPosition.set_UserProperty("USER_Standort", mdePosition.Parent.Standort);

            //Versand prüfen
            if (mdePosition.UserDefinedFields.Contains("USER_Versand") &&
                !string.IsNullOrWhiteSpace(
                    ConversionHelper.ToString(mdePosition.UserDefinedFields["USER_Versand"].Value)) &&
                belegPosition.UserProperties.Contains("USER_Versand"))
            {
                // This position-level Versand is the value that the header UpdateUserFields
                // collects from the positions when the header itself has none.
                belegPosition.set_UserProperty("USER_Versand",
                    ConversionHelper.ToString(mdePosition.UserDefinedFields["USER_Versand"].Value));
            }
        }

        /// <summary>
        /// Fills HauptvorgangsMatchcode from a universal import record that one of the MDE
        /// document's properties refers to. It does nothing when the matchcode is already set.
        /// </summary>
        private void UpdatePropertiesFromUniveralImport()
        {
            if (!string.IsNullOrWhiteSpace(_abfBeleg.HauptvorgangsMatchcode)) return;
            // The property is matched case-insensitively. Its name must contain "UiBelegReferenz"
            // and its value must contain "ImportID:=". The first match wins.
            var eigenschaft = VorbereiteterBeleg.Eigenschaften.Find(e =>
                e.Eigenschaft.ToUpper().Contains("UiBelegReferenz".ToUpper()) &&
                e.Wert.ToUpper().Contains("ImportID:=".ToUpper()));
            if (eigenschaft == null || string.IsNullOrEmpty(eigenschaft.Eigenschaft)) return;

            // ImportID and ID are read as named parameters out of the property value and converted
            // to integers, and then used as query parameters below.
            var importId = ConversionHelper.ToInt32(Expression.GetParameter(eigenschaft.Wert, "ImportID"));
            var id = ConversionHelper.ToInt32(Expression.GetParameter(eigenschaft.Wert, "ID"));

            try
            {
                // Reads the matchcode with a read-uncommitted table hint, filtered by client,
                // import id and record id. QueryFirstOrDefault returns the default for string,
                // null, when no row matches.
                var cmdText = "select VorgangsMatchcode from abaUIBelege with (Readuncommitted) where " +
                              "Mandant = @Mandant and ImportID = @importId and ID = @id";

                _abfBeleg.HauptvorgangsMatchcode = Mandant.MainDevice.QueryFirstOrDefault<string>(cmdText, new
                {
                    Mandant = Mandant.Id,
                    importId,
                    id
                });
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Records an error instead of throwing. It does so when the MDE document type needs a
        /// recipient but the MDE document has neither a recipient account nor a Vorgang id (null
        /// and 0 both count as missing).
        /// </summary>
        private void ValidateMdeInitialize()
        {
            if (!MdeBelegart.IstOhneEmpfaenger &&
                string.IsNullOrWhiteSpace(VorbereiteterBeleg.Empfaenger) &&
                VorbereiteterBeleg.VorgangID.GetValueOrDefault() == 0)
                Errors.AppendError(25020, Properties.Resources.ErrBelegEmpfaengerFehlt);
        }

        /// <summary>
        /// Final data completion that Executing runs right before ValidateAbf and Save. It adds
        /// missing storage places, fills the import matchcode, may drop absolute discounts,
        /// refreshes non-manual prices and syncs colli fields.
        /// </summary>
        private void CompleteDataBeforeSave()
        {
            AddLagerplaetzeIfRequired();
            UpdatePropertiesFromUniveralImport();
            ResetAbsolutRabattIfRequired();
            UpdateEinzelpreise();
            ColliManager.SyncColliFields(_abfBeleg);

            //Statistikwerte neu ermitteln vor dem Save
            //aufgrund damaligen Bugs immer neu berechnen
            _abfBeleg.IstDirtyStatistik = true;
        }

        /// <summary>
        /// Checks the client's storage method settings against the stock effect of the target
        /// document type. For outgoing posting (-1) the removal method must be 0; for incoming
        /// posting (1) the storage method must be 0, 10 or 20. Other effects pass without a check.
        /// </summary>
        private void ValidateEinAuslagerungMethode()
        {
            if (_abfBeleg.Belegart.LagerbuchungWirkung == -1 &&
                Mandant.PropertyManager.PropertiesAllUsers.LagerwirtschaftAuslagerungsmethode != 0)
                throw new OfficeLineException(25020, Properties.Resources.ErrAuslagerungsmethode);
            if (_abfBeleg.Belegart.LagerbuchungWirkung == 1)
            {
                short[] einlagerungsmethoden = {0, 10, 20};
                if (!einlagerungsmethoden.Contains(Mandant.PropertyManager.PropertiesAllUsers
                        .LagerwirtschaftEinlagerungsmethode))
                    throw new OfficeLineException(25020, Properties.Resources.ErrEinlagerungsmethode);
            }
        }

        /// <summary>
        /// Throws on the first failed rule. Before the document's own Validate runs, it also
        /// re-applies the picking release flag through its setter.
        /// </summary>
        private void ValidateAbf()
        {
            // Rejects only a completely empty build: no MDE positions, load carriers, properties
            // or pictures, and no article position in the target. Any one of these is enough to
            // continue.
            if (!VorbereiteterBeleg.Positionen.Any() &&
                !VorbereiteterBeleg.Ladungstraeger.Any() &&
                !VorbereiteterBeleg.Eigenschaften.Any() &&
                !VorbereiteterBeleg.Bilder.Any() &&
                !_abfBeleg.Positionen.Any(b => b.Positionstyp == Positionstyp.Artikelposition))
                throw new OfficeLineException(25020, "Zielbeleg und MDE-Beleg hat keine Artikel-Positionen.");

            ValidateEinAuslagerungMethode();

            // The period holds the fiscal year above its last three digits. For example a period
            // of 7003 gives 7, which must equal the MDE document's Belegjahr, otherwise the
            // document date lies outside the fiscal year.
            if (ConversionHelper.ToInt16(_abfBeleg.Periode / 1000) !=
                VorbereiteterBeleg.Belegjahr)
                throw new OfficeLineException(string.Format(Properties.Resources.errBelegdatumX0AusserhalbGeschaeftsjahrX1,
                    VorbereiteterBeleg.Belegdatum.GetValueOrDefault().ToShortDateString(),
                    VorbereiteterBeleg.Belegjahr));

            // A set flag is cleared and then set again through SetKommissionierungsfreigabe(true),
            // so the release goes through the setter method instead of staying a bare flag.
            if (_abfBeleg.VKHatKommissionierungsfreigabe)
            {
                _abfBeleg.VKHatKommissionierungsfreigabe = false;
                _abfBeleg.SetKommissionierungsfreigabe(true);
            }

            // A Vorgang id given by the MDE document must match the target's Vorgang. Null or 0
            // skips the check.
            if (VorbereiteterBeleg.VorgangID > 0 && VorbereiteterBeleg.VorgangID != _abfBeleg.VorgangsHandle)
                throw new OfficeLineException(
                    string.Format(Properties.Resources.ErrVorgangMismach, _abfBeleg.VorgangsHandleNew));

            if (!_abfBeleg.Validate()) throw new OfficeLineException(_abfBeleg.Errors.GetDescriptionSummary());
        }

        /// <summary>
        /// Creates a fresh target document of the current type. Initialize, SetKonto and the period
        /// check each throw on failure, so an exception leaves `_abfBeleg` assigned but only partly
        /// initialized.
        /// </summary>
        private void CreateNewZielBeleg()
        {
            // Missing date or year values on the MDE document are passed to Initialize as their
            // defaults.
            _abfBeleg = new Beleg(Mandant, ErfassungsArt, true);
            if (!_abfBeleg.Initialize(VorbereiteterBeleg.Belegkennzeichen,
                    VorbereiteterBeleg.Belegdatum.GetValueOrDefault(),
                    VorbereiteterBeleg.Belegjahr.GetValueOrDefault()))
                throw new OfficeLineException(Properties.Resources.ErrCreateBelegFailed);
            // Sets the recipient account from the MDE document's Empfaenger, and throws with the
            // document's own error summary when the account is rejected.
            if (!_abfBeleg.SetKonto(VorbereiteterBeleg.Empfaenger))
                throw new OfficeLineException(_abfBeleg.Errors.GetDescriptionSummary());

            // Same year rule as in ValidateAbf, but here the period is compared against the new
            // document's own Belegjahr.
            if (ConversionHelper.ToInt16(_abfBeleg.Periode / 1000) != _abfBeleg.Belegjahr)
                throw new OfficeLineException(string.Format(Properties.Resources.errBelegdatumX0AusserhalbGeschaeftsjahrX1,
                    VorbereiteterBeleg.Belegdatum.GetValueOrDefault().ToShortDateString(),
                    VorbereiteterBeleg.Belegjahr));

            // Default texts, mandatory staggered discounts and surcharges are loaded before a
            // Vorgang is attached.
            _abfBeleg.ReadStandardTexte(true);
            _abfBeleg.ReadObligatorischeStaffelrabatte();
            AbfBelegeZuschlaegeHelper.InitZuschlaege(Mandant, _abfBeleg);
            // The document is attached to an existing Vorgang only when the MDE document names one
            // with an id above 0.
            if (VorbereiteterBeleg.VorgangID > 0) _abfBeleg.SetVorgang(Mandant, VorbereiteterBeleg.VorgangID.Value);

            //Fremdwährungskurs auf den aktuellen Kurs setzen
            _abfBeleg.Fremdwaehrungskurs = Mandant.WaehrungsManager.GetWaehrung(_abfBeleg.Wkz).GetRate(
                Mandant.Id, _abfBeleg.Periode,
                WaehrungskursTyp.Standard);
        }

        /// <summary>
        /// Builds the target by transforming the reference document. It then re-reads ZKDs and
        /// surcharges, strips pallet parameters and zeroes quantities, so that only scanned
        /// quantities end up on the document.
        /// </summary>
        private void CreateTransformZielBeleg()
        {
            // A missing reference id becomes 0. CreateZielBeleg calls this method only when the id
            // is above 0.
            var referenzId = VorbereiteterBeleg.ReferenzBelID ?? 0;
            // The transform skips the check of the target document type for picking and uses the
            // current time as application date.
            _abfBeleg = BelegHelper.TransformBeleg(Mandant, ErfassungsArt, referenzId,
                VorbereiteterBeleg.Belegkennzeichen, new BelegHelperBehaviourConfiguration(new BelegTransformBehaviourConfiguration
                {
                    IgnoreCheckZielbelegartFuerKommissionierung = true // Begleitpapiere
                })
                , new ApplicationContext
                {
                    ApplicationDate = DateTime.Now,
                    IsLegacyClient = true
                });
            // Any error recorded during the transform aborts with the full error summary.
            if (_abfBeleg.Errors.Errors.Any())
                throw new OfficeLineException(25020, _abfBeleg.Errors.GetDescriptionSummary());
            // ZKDs is created when missing and then cleared, so FillZkdCollection fills the same
            // collection instance that the document holds; it is passed by ref as col.
            if (_abfBeleg.ZKDs == null)
                _abfBeleg.ZKDs = new BelegZkdCollection();

            _abfBeleg.ZKDs.Clear();
            var col = _abfBeleg.ZKDs;
            BelegManager.FillZkdCollection(Mandant, ErfassungsArt, referenzId, false, 0, ref col);

            // Surcharges copied by the transform are dropped and re-initialized for the target
            // document, as for a new document.
            _abfBeleg.Zuschlaege.Clear();
            AbfBelegeZuschlaegeHelper.InitZuschlaege(Mandant, _abfBeleg);

            //Wawi-Paletten werden beim Transform erzeugt!
            ResetWawiPaletten();

            // Each position is stamped with its reference position handle in
            // USER_ReferenzBelPosID, which GetAbfBelegPosition and ValidateAbfBelegPosition later
            // use to match MDE references.
            foreach (var abfPos in _abfBeleg.Positionen)
            {
                abfPos.UserProperties["USER_ReferenzBelPosID"].Value = abfPos.HandleReferenz;
                // Article and parts-list quantities are reset because AddPosRefToAbfPosition adds
                // scanned quantities onto MengeBasis. Leftover transformed quantities would be
                // counted twice.
                if (abfPos.Positionstyp == Positionstyp.Artikelposition ||
                    abfPos.Positionstyp == Positionstyp.Stueckliste) abfPos.ResetMenge();
            }
        }

        /// <summary>
        /// WaWi-Tabellen werden mit Informationen gefüllt, diese müssen bei der Nachverarbeitung
        /// entfernt werden, da sonst Fehlerhafte Informationen enthalten sind.
        /// </summary>
        private void ResetWawiPaletten()
        {
            // Each parameter is removed only after ExistParameter confirms it, first on the
            // document-level bag and then on every position's bag.
            if (_abfBeleg.GarritixProperties.ExistParameter("belnetorPaletten"))
                _abfBeleg.GarritixProperties.RemoveParameter("belnetorPaletten");

            if (_abfBeleg.GarritixProperties.ExistParameter("belnetorPalettePositionReferencen"))
                _abfBeleg.GarritixProperties.RemoveParameter("belnetorPalettePositionReferencen");

            foreach (var props in _abfBeleg.Positionen.Select(b => b.GARRITIXProperties))
            {
                if (props.ExistParameter("belnetorPaletten"))
                    props.RemoveParameter("belnetorPaletten");
                if (props.ExistParameter("belnetorPalettePositionReferencen"))
                    props.RemoveParameter("belnetorPalettePositionReferencen");
            }
        }

        /// <summary>
        /// A reference id above 0 means transform; null or 0 means a new document. The settings
        /// after that apply to both paths.
        /// </summary>
        private void CreateZielBeleg()
        {
            if (VorbereiteterBeleg.ReferenzBelID > 0)
                CreateTransformZielBeleg();
            else
                CreateNewZielBeleg();

            // The MDE recorder is written to USER_MdeErfasser before InitBelegBearbeiter runs.
            _abfBeleg.UserProperties["USER_MdeErfasser"].Value = VorbereiteterBeleg.MdeErfasser;
            InitBelegBearbeiter();
            InitLiefertermin();

            // Valuta date and SEPA mandate are refreshed after the account and dates are set,
            // since both paths may have changed them.
            _abfBeleg.InitValutaDate();
            _abfBeleg.RefreshSepaMandat();
        }

        /// <summary>
        /// Chooses the document's Bearbeiter from the client's VK or EK setting. The MDE recorder
        /// is the starting value, with the reference document's Bearbeiter and then the current
        /// user name as fallbacks.
        /// </summary>
        private void InitBelegBearbeiter()
        {
            var bearbeiter = VorbereiteterBeleg.MdeErfasser;

            var bearbeiterMode = ErfassungsArt == Erfassungsart.Verkauf
                ? ManPropMde.VkBelegBearbeiter
                : ManPropMde.EkBelegBearbeiter;

            // The client property value is converted to short and cast to MdeBearbeiterMode.
            var bearbeiterModType =
                (MdeBearbeiterMode) ConversionHelper.ToInt16(Mandant.PropertyManager.GetValue((int) bearbeiterMode));

            // NurIstbeleg falls back to LeerGemaessMandantenSetting when the target type books no
            // stock and tracks none of the listed statistics. For sales these are ordered,
            // delivered and returned; for purchases, ordered and delivered.
            if (bearbeiterModType == MdeBearbeiterMode.NurIstbeleg)
                if (ErfassungsArt == Erfassungsart.Verkauf && !_abfBeleg.Belegart.GleichgewichtsStatistikBestellt &&
                    !_abfBeleg.Belegart.GleichgewichtsStatistikGeliefert && !_abfBeleg.Belegart.GleichgewichtsStatistikRetour
                    && !_abfBeleg.Belegart.Lagerbuchung)
                    bearbeiterModType = MdeBearbeiterMode.LeerGemaessMandantenSetting;
                else if (ErfassungsArt == Erfassungsart.Einkauf && !_abfBeleg.Belegart.GleichgewichtsStatistikBestellt &&
                         !_abfBeleg.Belegart.GleichgewichtsStatistikGeliefert && !_abfBeleg.Belegart.Lagerbuchung)
                    bearbeiterModType = MdeBearbeiterMode.LeerGemaessMandantenSetting;

            // ZielbelegartAbhaengig reads the mode from the target document type's
            // USER_MdeUebernahmeBearbeiterZielbeleg. The value read there is not run through the
            // NurIstbeleg check above again.
            if (bearbeiterModType == MdeBearbeiterMode.ZielbelegartAbhaengig)
                bearbeiterModType =
                    (MdeBearbeiterMode) ConversionHelper.ToInt16(_abfBeleg.Belegart.UserProperties(Mandant)["USER_MdeUebernahmeBearbeiterZielbeleg"]
                        .Value);

            // The fallback also runs in any other mode when the MDE recorder is blank. For
            // example, a blank recorder with a reference document whose Bearbeiter is also blank
            // ends with the current user name.
            if (bearbeiterModType == MdeBearbeiterMode.LeerGemaessMandantenSetting || string.IsNullOrWhiteSpace(bearbeiter))
            {
                if (_abfBeleg.HandleReferenzbeleg > 0)
                    bearbeiter = AbfBelegDataProvider.GetOLBearbeiter(Mandant, _abfBeleg.HandleReferenzbeleg,
                        ErfassungsArt);
                if (string.IsNullOrWhiteSpace(bearbeiter))
                    bearbeiter = Mandant.Benutzer.Name;
            }

            _abfBeleg.Bearbeiter = bearbeiter;
        }

        /// <summary>
        /// Sets the document's delivery date from the client's VK or EK mode, with the reference
        /// document's date and the document date as fallbacks. A valid header USER_Liefertermin
        /// overrides all of these.
        /// </summary>
        private void InitLiefertermin()
        {
            var mode = ErfassungsArt == Erfassungsart.Verkauf
                ? ManPropMde.VkLieferterminBearbeiter
                : ManPropMde.EkLieferterminBearbeiter;

            // The client property value is converted to short and cast to MdeLieferterminMode.
            var modeType = (MdeLieferterminMode) ConversionHelper.ToInt16(Mandant.PropertyManager.GetValue((int) mode));

            // The Belegdatum mode falls back to LeerGemaessMandantenSetting when the target type
            // books no stock and tracks neither delivered statistics nor, for sales, returned
            // statistics.
            if (modeType == MdeLieferterminMode.Belegdatum)
                if (ErfassungsArt == Erfassungsart.Verkauf
                    && !_abfBeleg.Belegart.GleichgewichtsStatistikGeliefert
                    && !_abfBeleg.Belegart.GleichgewichtsStatistikRetour
                    && !_abfBeleg.Belegart.Lagerbuchung)
                    modeType = MdeLieferterminMode.LeerGemaessMandantenSetting;
                else if (ErfassungsArt == Erfassungsart.Einkauf 
                    && !_abfBeleg.Belegart.GleichgewichtsStatistikGeliefert
                    && !_abfBeleg.Belegart.Lagerbuchung)
                    modeType = MdeLieferterminMode.LeerGemaessMandantenSetting;

            // ZielbelegartAbhaengig takes the mode from the target document type's
            // USER_MdeUebernahmeLieferterminZielbeleg.
            if (modeType == MdeLieferterminMode.ZielbelegartAbhaengig)
                modeType = (MdeLieferterminMode) ConversionHelper.ToInt16(_abfBeleg.Belegart.UserProperties(Mandant)["USER_MdeUebernahmeLieferterminZielbeleg"].Value);

            // Belegdatum mode uses the date part of the MDE document date. Other modes copy the
            // reference document's delivery date, and only when a reference exists; a null date
            // becomes the default.
            if (modeType == MdeLieferterminMode.Belegdatum)
                _abfBeleg.Liefertermin = VorbereiteterBeleg.Belegdatum.GetValueOrDefault().Date;
            else
            {
                if (VorbereiteterBeleg.ReferenzBelID > 0)
                    _abfBeleg.Liefertermin = AbfBelegDataProvider.GetOLLiefertermin(Mandant,
                        VorbereiteterBeleg.ReferenzBelID.GetValueOrDefault(),
                        ErfassungsArt).GetValueOrDefault();
            }

            // An invalid result, including the default from a missing reference date, is replaced
            // by the MDE document date.
            if (!DateTimeHelper.IsValidDate(_abfBeleg.Liefertermin))
                _abfBeleg.Liefertermin = VorbereiteterBeleg.Belegdatum.GetValueOrDefault().Date;

            // A valid header USER_Liefertermin overrides the computed date and switches the mode
            // to Belegdatum, so the refresh below runs for it.
            if (VorbereiteterBeleg.UserDefinedFields.Contains("USER_Liefertermin") &&
                DateTimeHelper.IsValidDate(VorbereiteterBeleg.UserDefinedFields["USER_Liefertermin"].Value))
            {
                _abfBeleg.Liefertermin =
                    ConversionHelper.ToDateTime(VorbereiteterBeleg.UserDefinedFields["USER_Liefertermin"].Value).Date;
                modeType = MdeLieferterminMode.Belegdatum;
            }

            // RefreshLiefertermin runs only in Belegdatum mode, including the override case. Other
            // modes keep the date as assigned.
            if (modeType == MdeLieferterminMode.Belegdatum)
                _abfBeleg.RefreshLiefertermin();
        }

        /// <summary>
        /// Hook for subclasses. InitZielBeleg calls it last, once the document, its date, delivery
        /// date and bag values are set.
        /// </summary>
        protected virtual void ZielBelegInitialized()
        {
        }

        /// <summary>
        /// Provides `_abfBeleg`. It loads the target found by GetZielBelegId when the id is above
        /// 0, and otherwise creates one. Then it applies the MDE document date and tags the
        /// document with the MDE key and processing flags.
        /// </summary>
        private void InitZielBeleg()
        {
            // Returns at once when the document already exists, so repeated calls or a
            // subclass-preset document are not replaced.
            if (_abfBeleg != null) return;
            var zielbelId =
                BuildAbfData.GetZielBelegId(Mandant, MdeBelegart, VorbereiteterBeleg.ReferenzBelID ?? 0,
                    VorbereiteterBeleg);
            if (zielbelId > 0)
            {
                // An existing target document is loaded and then passed to ResetFibu before
                // positions are added to it.
                _abfBeleg = _abfBelegProvider.GetBeleg(Mandant, ErfassungsArt, zielbelId);
                TelrirelBelegPelriroHadler.ResetFibu(Mandant, _abfBeleg);
            }
            else
            {
                CreateZielBeleg();
            }

            // The date is overwritten even on a loaded document, and the delivery date is
            // recomputed afterwards because it can depend on this date.
            _abfBeleg.Belegdatum = VorbereiteterBeleg.Belegdatum.GetValueOrDefault().Date;
            InitLiefertermin();

            // The MDE key string and the two bag values are written on every call that gets past
            // the guard, for loaded and created documents alike.
            _abfBeleg.GarritixProperties.StringValues["belnetorMdeBelegKey"] = VorbereiteterBeleg.ToMdeBelegKeyParameterString();
            _abfBeleg.Bag.ShortValues["belnetorAutoVerarbeiten"] = ConversionHelper.ToInt16(true);
            // Silent mode mirrors the Autoverarbeiten flag, converted to short.
            _abfBeleg.Bag.ShortValues["belnetorSilentMode"] = ConversionHelper.ToInt16(Autoverarbeiten);
            ZielBelegInitialized();
        }

        /// <summary>
        /// Finds the parts-list component that an MDE reference belongs to. It tries the reference
        /// position's parts list first, then scans the parts lists of all positions in order, and
        /// returns null when nothing matches.
        /// </summary>
        private BelegStueckliste GetAbfBelegPositionStueckliste(MdeBelegPositionReferenz posRef)
        {
            BelegStueckliste stck = null;

            // Uses the reference's own position id, or the one inherited from its parent MDE
            // position.
            var refPosID = GetReferenzBelPosID(posRef);
            if (refPosID > 0)
            {
                //Referenz-Stck-Position Artikelnummer abrufen
                var pos = GetAbfBelegPosition(posRef);
                if (pos != null)
                {
                    pos.HatLagerplatzzuordnung = false;
                    pos.HatArtikelLagerplatzzuordnung = false;
                    stck = GetAbfBelegPositionStueckliste(posRef, pos.Stueckliste);
                }

                if (stck != null) return stck;
            }

            // The fallback scans every position, including the one already tried above, and
            // returns the first component found.
            foreach (var pos in _abfBeleg.Positionen)
            {
                stck = GetAbfBelegPositionStueckliste(posRef, pos.Stueckliste);
                if (stck != null) return stck;
            }

            return null;
        }

        /// <summary>
        /// Searches one parts-list level. With a component reference id it tries, in order, a
        /// direct handle match, a recursive match in sub parts lists, and an article-and-variant
        /// match. Without one it hands over to the article-based search.
        /// </summary>
        private BelegStueckliste GetAbfBelegPositionStueckliste(MdeBelegPositionReferenz posRef,
            BelegStuecklisteCollection stckCol)
        {
            if (stckCol == null)
                return null;

            //Stücklistenzeile mit gleicher Handle-Referenz
            BelegStueckliste result = null;
            if (posRef.ReferenzBelPosStID > 0)
            {
                // A direct match at this level returns without changing MengeFaktor.
                result = stckCol.FirstOrDefault(b => b.HandleReferenz == posRef.ReferenzBelPosStID);
                if (result != null) return result;

                // Only entries typed Stueckliste are descended into, with the same three steps on
                // each deeper level.
                foreach (var subStck in stckCol.Where(b => b.Stuecklistentyp == Stuecklistentyp.Stueckliste))
                {
                    var resultSub = GetAbfBelegPositionStueckliste(posRef, subStck.Stuecklisten);
                    if (resultSub != null)
                    {
                        // A nonzero MDE quantity factor is copied onto the component found in a
                        // sub parts list. A null or zero factor leaves it unchanged.
                        if (posRef.Parent.MengeFaktor.GetValueOrDefault() != 0) resultSub.MengeFaktor = posRef.Parent.MengeFaktor.GetValueOrDefault();
                        return resultSub;
                    }
                }

                // The article-and-variant match is tried only when no entry at this level carries
                // a reference handle, meaning the components were not taken over from a reference
                // document.
                if (!stckCol.Any(b => b.HandleReferenz != 0))
                {
                    //Stücklistenzeile mit gleicher Artikelnummer & Auspraegung falls Stück nicht bezogen wurde
                    result = stckCol.FirstOrDefault(b =>
                        b.Artikelnummer == posRef.Parent.Artikelnummer &&
                        b.AuspraegungsHandle == posRef.Parent.AuspraegungID);
                    if (result != null)
                    {
                        if (posRef.Parent.MengeFaktor.GetValueOrDefault() != 0) result.MengeFaktor = posRef.Parent.MengeFaktor.GetValueOrDefault();
                        return result;
                    }
                }
            }
            else
            {
                return GetAbfBelegPositionStuecklisteSub(posRef, stckCol);
            }

            return null;
        }

        /// <summary>
        /// Depth-first search by article number and variant. Sub parts lists are searched before a
        /// line itself is compared, so a deeper matching component wins over a higher line with the
        /// same article. The first match goes through PrepareAbfBelegPositionStuecklisteSub.
        /// </summary>
        private BelegStueckliste GetAbfBelegPositionStuecklisteSub(MdeBelegPositionReferenz posRef,
            BelegStuecklisteCollection stckCol)
        {
            foreach (var stck in stckCol)
            {
                //Rekursiv alle Substücklisten durchlaufen
                BelegStueckliste result = null;
                if (stck.Stuecklistentyp == Stuecklistentyp.Stueckliste)
                    result = GetAbfBelegPositionStuecklisteSub(posRef, stck.Stuecklisten);

                if (result != null) return result;

                //Stücklistenzeile mit gleicher Artikelnummer & Auspraegung falls Stück nicht bezogen wurde
                if (stck.Artikelnummer != posRef.Parent.Artikelnummer ||
                    stck.AuspraegungsHandle != posRef.Parent.AuspraegungID)
                    continue;

                return PrepareAbfBelegPositionStuecklisteSub(posRef, stck);
            }

            return null;
        }


        /// <summary>
        /// Adds the MDE storage place to a matched component's storage place list. When the
        /// component still has no quantity, it also repoints the first entry to that place.
        /// </summary>
        private BelegStueckliste PrepareAbfBelegPositionStuecklisteSub(MdeBelegPositionReferenz posRef, BelegStueckliste stck)
        {
            if (stck == null) return null;
            // A missing list is created empty. An empty list gets no entry here;
            // AddPosRefToStckPosition adds one later.
            if (stck.Lagerplatz == null) stck.Lagerplatz = new LagerPositionCollection();

            if (stck.Lagerplatz.Count > 0)
            {
                var lagerplatz = stck.Lagerplatz.FirstOrDefault(p => p.PlatzHandle == posRef.Parent.LagerPlatzID);
                if (lagerplatz == null)
                {
                    lagerplatz = new LagerPosition
                    {
                        PlatzHandle = posRef.Parent.LagerPlatzID,
                        Kurzbezeichnung = LagerData.LagerplatzToKurzbezeichnung(Mandant, posRef.Parent.LagerPlatzID),
                        ChargenCollection = new ChargenEintragCollection(),
                        SeriennummernEintraege = new SeriennummernEintragCollection()
                    };
                    stck.Lagerplatz.Add(lagerplatz);
                }


                // At base quantity 0, entry 0 is repointed to the MDE place. This can leave two
                // entries for the same place: the one just added and entry 0.
                if (stck.MengeBasis == 0)
                {
                    stck.Lagerplatz[0].PlatzHandle = posRef.Parent.LagerPlatzID;
                    stck.Lagerplatz[0].Kurzbezeichnung =
                        LagerData.LagerplatzToKurzbezeichnung(Mandant, posRef.Parent.LagerPlatzID);
                }
            }

            //Lagerplatz vergleichen
            if (stck.Lagerplatz.Any() &&
                !stck.Lagerplatz.Any(p => p.PlatzHandle == posRef.Parent.LagerPlatzID)) 
                return null;

            return stck;
        }

        /// <summary>
        /// Returns the reference's own position id when it is above 0. Otherwise it returns the id
        /// from the first reference with an id above 0 on the parent MDE position, and 0 when there
        /// is no parent or none is found.
        /// </summary>
        private int GetReferenzBelPosID(MdeBelegPositionReferenz posRef)
        {
            if (posRef.ReferenzBelPosID > 0) return posRef.ReferenzBelPosID;

            MdeBelegPosition parent;
            if (posRef.Parent.MdeBelPosStID == null || posRef.Parent.MdeBelPosStID <= 0) return 0;

            parent = VorbereiteterBeleg.Positionen.Find(p => p.MdeBelPosID == posRef.Parent.MdeBelPosStID);
            var parentRef = parent?.Referenzen.Find(r => r.ReferenzBelPosID > 0);
            return parentRef?.ReferenzBelPosID ?? 0;
        }

        /// <summary>
        /// Clears Handle and draws a new HandleNew from the parts-list table of the document's
        /// type, recursively for nested components. Copied components thus carry new handles
        /// instead of the source's.
        /// </summary>
        private void ResetStuecklistenElementHandle(BelegStueckliste stck)
        {
            stck.Handle = 0;
            stck.HandleNew = Mandant.MainDevice.GetTan(BelegeTable.get_BelegeStuecklisten(_abfBeleg.Erfassungsart, false), Mandant.Id);

            if (stck.Stuecklistentyp > 0)
                foreach (var subStck in stck.Stuecklisten)
                    ResetStuecklistenElementHandle(subStck);
        }

        /// <summary>
        /// Returns a target position for a reference that matched no existing one. With reference
        /// ids it copies the reference position into the document; otherwise it creates a new
        /// article position with Vorgang and price data. The returned position's quantity is reset
        /// either way.
        /// </summary>
        private BelegPosition CreateBelegPosition(MdeBelegPositionReferenz posRef)
        {
            BelegPosition result = null;

            //Referenzbeleg laden
            if (posRef.ReferenzBelPosID > 0 && posRef.ReferenzBelID > 0 &&
                !_abfBeleg.AddBelegPosition(posRef.ReferenzBelID.Value, posRef.ReferenzBelPosID))
                throw new OfficeLineException(_abfBeleg.Errors.GetDescriptionSummary());

            // The first position carrying that handle reference is reused. Its parts-list handles
            // are renewed and its storage place lists are emptied, so the scanned places replace
            // the copied ones.
            if (posRef.ReferenzBelPosID > 0 && _abfBeleg.Positionen.Any(p => p.HandleReferenz == posRef.ReferenzBelPosID))
            {
                //Werte der LKZ-Position in die MDE-Position kopieren
                result = _abfBeleg.Positionen.First(p => p.HandleReferenz == posRef.ReferenzBelPosID);

                result.SetIstDirtyStueckliste();
                if (result.Stuecklistentyp > 0)
                    foreach (var stck in result.Stueckliste)
                        ResetStuecklistenElementHandle(stck);


                result.LagerplatzLoad.Clear();
                result.Lagerplatz.Clear();

                result.UserProperties["USER_ReferenzBelPosID"].Value = posRef.ReferenzBelPosID;
            }
            else
            {
                // The position is initialized as an article position with the MDE article and
                // variant before Vorgang and price data are added.
                result = new BelegPosition(_abfBeleg);
                result.Initialize(Positionstyp.Artikelposition);
                result.SetArtikel(posRef.Parent.Artikelnummer, posRef.Parent.AuspraegungID);

                // Without a Vorgang position on the reference, the first Vorgang position with the
                // same article and variant is used, and its id is written back onto the MDE
                // reference.
                if (posRef.VorPosID == 0 && _abfBeleg.VorgangsHandle > 0)
                {
                    //Referenzen im Vorgang suchen
                    var vorP = TelrirelVorgangData.GetVorgangPositionsByVorIdAndArtikel(Mandant, _abfBeleg.Erfassungsart,
                        _abfBeleg.VorgangsHandle, result.Artikelnummer, result.AuspraegungsHandle);
                    if (vorP.Any()) posRef.VorPosID = vorP.First().VorPosID;
                }

                if (posRef.VorPosID > 0)
                {
                    // With a Vorgang position, the first document position of that Vorgang
                    // position with a nonzero unit price supplies the price. If none has one, the
                    // price stays as SetArtikel left it.
                    result.SetVorgangspositionsReferenz(posRef.VorPosID.Value);
                    var abfBelPos =
                        TelrirelVorgangData.GetBelegePositionen(Mandant, posRef.VorPosID.Value, ErfassungsArt)
                            .FirstOrDefault(b => b.Einzelpreis != 0);
                    if (abfBelPos != null && abfBelPos.Einzelpreis != 0) result.Einzelpreis = abfBelPos.Einzelpreis;
                }
                else
                {
                    // Without a Vorgang position, the article price is refreshed only when no
                    // framework contract is linked.
                    if (result.RahmenvertragsHandle == 0)
                        result.RefreshArtikelpreis();
                }

                // MDE price and discount override whatever price was set above, subject to the
                // document type's price mode.
                ChangePreis(result, posRef);
                _abfBeleg.Positionen.Add(result);
            }

            // The quantity is reset after both paths so that AddPosRefToAbfPosition adds scanned
            // quantities from zero.
            result.ResetMenge();

            return result;
        }

        /// <summary>
        /// Copies the position data and re-applies the MDE Vorgang position reference when there is
        /// one. The copy is not added to the document here.
        /// </summary>
        private static BelegPosition ClonePosition(BelegPosition belPos, MdeBelegPositionReferenz posRef)
        {
            var bp = belPos.CloneData();
            if (posRef.VorPosID > 0) bp.SetVorgangspositionsReferenz(posRef.VorPosID.Value);
            return bp;
        }

        /// <summary>
        /// Appends a zero-quantity copy carrying the MDE price. This is used when a scan's price or
        /// user fields differ from a matching position, so differently priced scans end up on
        /// separate positions.
        /// </summary>
        private BelegPosition AddPositionCloned(BelegPosition belPos, MdeBelegPositionReferenz posRef)
        {
            var pos = ClonePosition(belPos, posRef);
            pos.ResetMenge();
            ChangePreis(pos, posRef);
            _abfBeleg.Positionen.Add(pos);
            return pos;
        }

        /// <summary>
        /// Returns false when the document type allows no price input. Otherwise it compares unit
        /// price and discount, with null MDE values read as 0. For example, a position priced 5
        /// with an MDE price of null counts as changed.
        /// </summary>
        private bool IsPreisChanged(BelegPosition belPos, MdeBelegPositionReferenz posRef)
        {
            if (MdeBelegart.MitPreis == MdeBelegartPreisaenderung.KeineEingabe) return false;
            if (belPos.Einzelpreis != posRef.Parent.Einzelpreis.GetValueOrDefault()) return true;
            if (belPos.Rabatt != posRef.Parent.Rabatt.GetValueOrDefault()) return true;
            return false;
        }

        /// <summary>
        /// Applies the MDE price and discount and marks the price manual, which also keeps
        /// UpdateEinzelpreise from refreshing it.
        /// </summary>
        private void ChangePreis(BelegPosition belPos, MdeBelegPositionReferenz posRef)
        {
            //Artikelpreis im ABF Beleg nicht ändern, wenn es MdeBeleg keine Preisnachbearbeitung erlaubt
            if (MdeBelegart.MitPreis == MdeBelegartPreisaenderung.KeineEingabe) return;

            //Preise und Rabatte aus dem MdeBeleg werden im Ziel überschrieben
            if (!posRef.Parent.Einzelpreis.HasValue && !posRef.Parent.Rabatt.HasValue) return;
            //Attribut "IsEinzelpreisManuell = true" muss ebenfalls in den ZielBeleg gerendert werden
            belPos.IstEinzelpreisManuell = true;
            // When only one value is given, the other becomes 0. For example, price 4.5 with
            // discount null gives price 4.5 and discount 0.
            belPos.Einzelpreis = posRef.Parent.Einzelpreis.GetValueOrDefault();
            belPos.Rabatt = posRef.Parent.Rabatt.GetValueOrDefault();
        }

        /// <summary>
        /// Finds or makes the target position for a plain MDE reference. It checks positions
        /// stamped with the reference position id, then an article match, and finally creates one
        /// with CreateBelegPosition, so it returns null only if creation does.
        /// </summary>
        private BelegPosition GetAbfBelegPosition(MdeBelegPositionReferenz posRef)
        {
            //Pos ermitteln / LagerplatzObjekte ergänzen
            BelegPosition result = null;


            if (posRef.ReferenzBelPosID > 0)
            {
                BelegPosition changedPos = null;
                var groupVorPos = false;
                // Each position stamped with the same reference position id is looked at, but only
                // the last one in the list decides. It is cloned when its price or user fields
                // differ from the MDE data and reused otherwise.
                var sameVorPosMitEigenLagerZuordnung = _abfBeleg.Positionen.Where(p =>
                    Renlarex.Core.Tools.ConversionHelper.ToInt32(p.UserProperties["USER_ReferenzBelPosID"].Value) == posRef.ReferenzBelPosID);
                foreach (BelegPosition pos in sameVorPosMitEigenLagerZuordnung)
                {
                    if ((IsPreisChanged(pos, posRef)) || !ValidateUserFields(pos, posRef))
                        groupVorPos = true;
                    else
                        groupVorPos = false;
                    changedPos = pos;
                }

                if (groupVorPos && changedPos != null)
                    return AddPositionCloned(changedPos, posRef);
                if (changedPos != null)
                    return changedPos;
            }

            // Without a stamped match, the first article position with the same article and
            // variant that passes ValidateAbfBelegPosition is used.
            foreach (var pos in _abfBeleg.Positionen.Where(p =>
                         p.Positionstyp == Positionstyp.Artikelposition && p.Artikelnummer ==
                         posRef.Parent.Artikelnummer &&
                         p.AuspraegungsHandle == posRef.Parent.AuspraegungID))
            {
                if (!ValidateAbfBelegPosition(pos, posRef)) continue;

                // A null storage place list is replaced by an empty one before it is inspected.
                if (pos.Lagerplatz == null) pos.Lagerplatz = new LagerPositionCollection();

                //Lagerplatz ermitteln
                if (pos.Lagerplatz.Count > 0 && pos.MengeBasis == 0)
                {
                    pos.Lagerplatz[0].PlatzHandle = posRef.Parent.LagerPlatzID;
                    pos.Lagerplatz[0].Kurzbezeichnung =
                        LagerData.LagerplatzToKurzbezeichnung(Mandant, posRef.Parent.LagerPlatzID);
                }
                
                // A differing price yields a priced zero-quantity clone, and the original keeps
                // its own price and quantity.
                if (IsPreisChanged(pos, posRef))
                    result = AddPositionCloned(pos, posRef);
                else
                    result = pos;
                break;
            }

            if (result == null) result = CreateBelegPosition(posRef);

            return result;
        }

        /// <summary>
        /// Adds one MDE reference's quantity to a target position. Along the way it may adjust
        /// conversion factors for colli entry, switch the position to the article unit, and add the
        /// quantity, lots and serial numbers to the position's storage place entry.
        /// </summary>
        private void AddPosRefToAbfPosition(MdeBelegPositionReferenz posRef, BelegPosition belPos)
        {
            var inputMenge = posRef.MengeBasis.GetValueOrDefault();
            var inputMengeLgr = inputMenge;
            var mengeNotEqual = false;

            // Current conversion factors are saved into these user fields when they hold 0. The
            // saved values are the ones read back below for SetMengeart, because the colli logic
            // may overwrite the factors.
            if (belPos.UserProperties.Contains("USER_MengeVKUmrechnung") &&
                ConversionHelper.ToDecimal(belPos.UserProperties["USER_MengeVKUmrechnung"].Value) == 0)
                belPos.set_UserProperty("USER_MengeVKUmrechnung", belPos.UmrechnungsfaktorHandelME);
            if (belPos.UserProperties.Contains("USER_MengeVPUmrechnung") &&
                ConversionHelper.ToDecimal(belPos.UserProperties["USER_MengeVPUmrechnung"].Value) == 0)
                belPos.set_UserProperty("USER_MengeVPUmrechnung", belPos.VKUmrechnungsfaktorVerpackungsME);

            // The base quantity is converted into the position's unit and back. If the round trip
            // differs from the input, for example because the converted value was rounded,
            // mengeNotEqual later switches the position to the article unit.
            inputMengeLgr = belPos.GetMengenCalculator().GetMenge(inputMenge, (ArtikelMengenart) (short) belPos.Mengenart);

            if (inputMenge != belPos.GetMengenCalculator().GetMengeBasis(inputMengeLgr, (ArtikelMengenart) (short) belPos.Mengenart))
                mengeNotEqual = true;

            //Colli Felder müssen VOR Menge hee gesetzt werden, wenn Sage-Mengeneinheiten beim SetMengeart abgezogen
            //werden sollen.
            if (posRef.Collis.Any())
            {
                //Colli-Mengeart nur ermitteln wenn es explizit gesetzt wurde
                var artColli = ArtikelMengenart.Unbekannt;

                // A null USER_MengeArtColli on the article becomes -1 before the cast.
                var itemMengenartArtColl = (ArtikelMengenart)(posRef.Parent.ArtikelItem.UserDefinedFields["USER_MengeArtColli"].GetValue<short>() ?? -1);

                // The colli conversion factor is read before any factor on the position is
                // changed.
                var kommissMngum = ColliManager.GetUmrechnungsfaktorCollies(belPos, posRef);
                var posMengenUmr = 0m;
                // The unit factor comes from quantity totals when MDE and position use the same
                // unit kind or the same unit name. It comes from colli counts or weights when the
                // MDE side uses the article unit or a base unit. Any other combination throws.
                if ((short) posRef.Parent.MengeArt.GetValueOrDefault() == (short) belPos.Mengenart)
                {
                    posMengenUmr = GetUmrechnungBelegPosition(posRef, belPos);
                }
                else if (posRef.Parent.MengeArt.GetValueOrDefault() == ArtikelMengenart.ArtikelMengeneinheit)
                {
                    posMengenUmr = GetUmrechnungBelegPosition(posRef, belPos, false);
                }
                else if (posRef.Parent.Mengeneinheit.ToLower() == belPos.Mengeneinheit.ToLower())
                {
                    posMengenUmr = GetUmrechnungBelegPosition(posRef, belPos);
                    // An article-level colli unit kind that differs from the position's unit kind
                    // is kept in artColli for the override below. Only the two unit-name branches
                    // set it.
                    if ((short) itemMengenartArtColl != (short) belPos.Mengenart)
                        artColli = itemMengenartArtColl;
                }
                else if ((posRef.Parent.Mengeneinheit.ToLower() == belPos.BasisMengeneinheit.ToLower()) ||
                         (belPos.Mengeneinheit.ToLower() == belPos.BasisMengeneinheit.ToLower()))
                {
                    posMengenUmr = GetUmrechnungBelegPosition(posRef, belPos, false);
                    if ((short) itemMengenartArtColl != (short) belPos.Mengenart)
                        artColli = itemMengenartArtColl;
                }
                else
                {
                    throw new OfficeLineException(
                        "Konfigurierte Mengeneinheit in der MDE-Belegart für Colli-Erfassung nicht zulässig.");
                }

                // A nonzero factor goes to the factor of the position's own unit kind. The
                // packaging factor is divided by the trade factor, or by 1 when that is 0; for
                // example 24 with a trade factor of 4 gives 6.
                if (posMengenUmr != 0)
                {
                    switch (belPos.Mengenart)
                    {
                        case Renlarex.OfficeLine.Data.Entities.ArtikelMengenart.Lagermengeneinheit:
                            belPos.UmrechnungsfaktorLagerME = posMengenUmr;
                            break;
                        case Renlarex.OfficeLine.Data.Entities.ArtikelMengenart.Handelsmengeneinheit:
                            belPos.UmrechnungsfaktorHandelME = posMengenUmr;
                            break;
                        case Renlarex.OfficeLine.Data.Entities.ArtikelMengenart.Verpackungsmengeneinheit:
                            belPos.VKUmrechnungsfaktorVerpackungsME = posMengenUmr /
                                                                      (belPos.UmrechnungsfaktorHandelME != 0
                                                                          ? belPos.UmrechnungsfaktorHandelME
                                                                          : 1);
                            break;
                    }

                    // The colli factor then overrides the factor of artColli's unit kind.
                    // Unbekannt, the starting value, matches no case and changes nothing.
                    if (kommissMngum != 0)
                    {
                        switch (artColli)
                        {
                            case ArtikelMengenart.Lagermengeneinheit:
                                belPos.UmrechnungsfaktorLagerME = kommissMngum;
                                break;
                            case ArtikelMengenart.Handelsmengeneinheit:
                                belPos.UmrechnungsfaktorHandelME = kommissMngum;
                                break;
                            case ArtikelMengenart.Verpackungsmengeneinheit:
                                belPos.VKUmrechnungsfaktorVerpackungsME = kommissMngum;
                                break;
                        }
                    }
                }
            }

            // On a mismatch the position is switched to the article unit, using the saved
            // user-field factors and falling back to the current factors when a saved one is 0.
            if (mengeNotEqual)
            {
                var umHLME = 0m;
                var umVKME = 0m;

                if (belPos.UserProperties.Contains("USER_MengeVKUmrechnung"))
                    umHLME = ConversionHelper.ToDecimal(belPos.UserProperties["USER_MengeVKUmrechnung"].Value);
                if (belPos.UserProperties.Contains("USER_MengeVPUmrechnung"))
                    umVKME = ConversionHelper.ToDecimal(belPos.UserProperties["USER_MengeVPUmrechnung"].Value);
                if (umHLME == 0) umHLME = belPos.UmrechnungsfaktorHandelME;
                if (umVKME == 0) umVKME = belPos.VKUmrechnungsfaktorVerpackungsME;
                belPos.SetMengeart(Renlarex.OfficeLine.Data.Entities.ArtikelMengenart.ArtikelMengeneinheit, umHLME, umVKME);
            }
            // The base quantity is added, not assigned, so several references and repeated scans
            // add up on one position.
            belPos.MengeBasis += posRef.MengeBasis.GetValueOrDefault();

            // Quantities are kept per MDE storage place. A missing place entry is added with a new
            // GUID string as its short label and empty lot and serial collections.
            var lagerPos = belPos.Lagerplatz.FirstOrDefault(p => p.PlatzHandle == posRef.Parent.LagerPlatzID);
            if (lagerPos == null)
            {
                lagerPos = new LagerPosition
                {
                    PlatzHandle = posRef.Parent.LagerPlatzID,
                    Kurzbezeichnung = Guid.NewGuid().ToString(),
                    ChargenCollection = new ChargenEintragCollection(),
                    SeriennummernEintraege = new SeriennummernEintragCollection()
                };
                belPos.Lagerplatz.Add(lagerPos);
            }

            lagerPos.MengeBasis += posRef.MengeBasis.GetValueOrDefault();
            // The place's quantity in the position's unit is derived from this reference's base
            // quantity through the MDE position's quantity calculator.
            lagerPos.Menge += posRef.Parent.MengenCalculator.GetMenge(
                posRef.MengeBasis.GetValueOrDefault(),
                (ArtikelMengenart) (short)belPos.Mengenart);

            lagerPos.ChargenCollection.Merge(posRef.Chargen.ToChargenEintragCollection());
            lagerPos.SeriennummernEintraege.Merge(posRef.Serien.ToSerienNummernEintragCollection());

            // Place entries left without quantity are removed before the position's quantities are
            // refreshed.
            belPos.RemoveEmptyLagerPos();
            belPos.RefreshMenge(false);
        }

        /// <summary>
        /// Returns a conversion factor as base quantity per unit across the quantities already on
        /// the position plus this reference.
        /// </summary>
        private decimal GetUmrechnungBelegPosition(MdeBelegPositionReferenz posRef, BelegPosition belPos, bool meIsBelPosMe = true)
        {
            if (meIsBelPosMe)
            {
                // With the position's unit it divides the base totals by the unit totals. For
                // example 12 plus 12 base over 2 plus 2 units gives 6.
                return (belPos.MengeBasis + posRef.MengeBasis.GetValueOrDefault()) /
                       (belPos.Menge + posRef.Menge.GetValueOrDefault());
            }
            else
            {
                // With the article unit it divides the base totals by the collis. For weight units
                // that is the summed colli quantities, otherwise the colli count; the unit must
                // exist in the unit table or the method throws.
                var belartPosMeM = MengeneinheitenData.Get(Mandant, belPos.Mengeneinheit);
                if (belartPosMeM == null)
                {
                    throw new OfficeLineException(
                        $"Die Mengeneinheit {belPos.Mengeneinheit} muss bei Verwendung von Collis in Tabelle 'abaMengeneinheiten' konfiguriert sein.");
                }
                
                var nettoMd = belPos.MengeBasis + posRef.MengeBasis.GetValueOrDefault();
                var anzKom = 0m;

                var totMngSoll = ColliManager.GetCollies(belPos);
                // For example 24 base with colli weights 3 and 5 gives 3. With 2 existing and 2
                // new collis of a non-weight unit it gives 6, and with no collis it returns 1.
                if (ConversionHelper.ToBoolean(belartPosMeM.IstGewichtseinheit.GetValueOrDefault()))
                {
                    anzKom = totMngSoll.Sum(b => b.Menge.GetValueOrDefault()) +
                             posRef.Collis.Sum(b => b.Menge.GetValueOrDefault());
                }
                else
                {
                    anzKom = totMngSoll.Count + posRef.Collis.Count;
                }

                if (anzKom == 0)
                    return 1;
                return nettoMd / anzKom;
            }
        }

        /// <summary>
        /// Adds one reference's quantity to a parts-list component. It adds the base quantity, the
        /// storage place entry, lots and serial numbers, with no unit or colli handling.
        /// </summary>
        private void AddPosRefToStckPosition(MdeBelegPositionReferenz posRef, BelegStueckliste stck)
        {
            stck.MengeBasis += posRef.MengeBasis.GetValueOrDefault();

            var lagerPos = stck.Lagerplatz.FirstOrDefault(p => p.PlatzHandle == posRef.Parent.LagerPlatzID);
            if (lagerPos == null)
            {
                lagerPos = new LagerPosition
                {
                    PlatzHandle = posRef.Parent.LagerPlatzID,
                    Kurzbezeichnung = Guid.NewGuid().ToString(),
                    ChargenCollection = new ChargenEintragCollection(),
                    SeriennummernEintraege = new SeriennummernEintragCollection()
                };
                stck.Lagerplatz.Add(lagerPos);
            }

            lagerPos.MengeBasis += posRef.MengeBasis.GetValueOrDefault();
            // The component's place quantity uses the unit kind of its parent position.
            lagerPos.Menge += posRef.Parent.MengenCalculator.GetMenge(
                posRef.MengeBasis.GetValueOrDefault(),
                (ArtikelMengenart) (short) stck.Parent.Mengenart);

            lagerPos.ChargenCollection.Merge(posRef.Chargen.ToChargenEintragCollection());
            lagerPos.SeriennummernEintraege.Merge(posRef.Serien.ToSerienNummernEintragCollection());
        }

        /// <summary>
        /// Processes one MDE position and, recursively, its parts-list sub positions. Each
        /// reference goes either to a parts-list component or to a document position, and the
        /// target found is stored on the reference for UpdateReferenzenStatus.
        /// </summary>
        private void AddPosition(MdeBelegPosition mdePos, bool isStueckPos = false)
        {
            // Zero-quantity MDE positions are skipped unless IsNullMengeAllowed, and positions
            // without an article number are skipped in every case.
            if (mdePos.MengeBasis == 0 && !IsNullMengeAllowed) return;
            if (string.IsNullOrWhiteSpace(mdePos.Artikelnummer)) return;
            // Sub positions are processed first with isStueckPos set, so all their references are
            // routed to components. The parent's own references are handled afterwards in the loop
            // below.
            if (mdePos.StuecklistenTyp == MdeStuecklistenTypen.Stueckliste)
                foreach (var subPos in mdePos.SubPositionen)
                    AddPosition(subPos, true);

            //Alle Referenzen prüfen
            foreach (var posRef in mdePos.Referenzen)
            {
                //Referenz auf Stückliste?
                if (posRef.ReferenzBelPosStID > 0 || isStueckPos)
                {
                    //Stücklistenkomponenten verarbeiten
                    var stck = GetAbfBelegPositionStueckliste(posRef);
                    // A reference with no matching component aborts the whole build.
                    if (stck == null)
                        throw new OfficeLineException(2502,
                            string.Format("Pos.: {0} Stücklisten-Element zu '{1}' im Abf-Beleg nicht gefunden.",
                                posRef.Parent.PosIndex, posRef.Parent.Artikelnummer));

                    //IDs merken für Callbackmethoden
                    posRef.SetParameter("AbfBelegPositionStueckliste", stck);
                    // The component's parent position is also stored, and it receives the MDE
                    // position's user fields before the component quantity is added.
                    posRef.SetParameter("AbfBelegPosition", stck.Parent);
                    UpdateUserFields(stck.Parent, mdePos);
                    AddPosRefToStckPosition(posRef, stck);

                    PreparePosRefPaletten(posRef, stck);
                    ColliManager.AddCollis(posRef, stck);
                }
                else
                {
                    //Werte der LKZ-Position in die MDE-Position kopieren
                    var pos = GetAbfBelegPosition(posRef);
                    if (pos == null)
                        throw new OfficeLineException(2502,
                            string.Format(
                                "Pos.: {0} Belegposition zu '{1}' im Abf-Beleg nicht gefunden oder hinzufügen fehlgeschlagen.",
                                posRef.Parent.PosIndex, posRef.Parent.Artikelnummer));

                    // Both storage place flags are cleared on the position before quantities and
                    // places from the scan are added.
                    pos.HatLagerplatzzuordnung = false;
                    pos.HatArtikelLagerplatzzuordnung = false;

                    //IDs merken für Callbackmethoden
                    posRef.SetParameter("AbfBelegPosition", pos);
                    UpdateUserFields(pos, mdePos);
                    AddPosRefToAbfPosition(posRef, pos);
                    // Cause quantities and framework contract checks run after the quantity is
                    // added, so they see the new total.
                    RefreshBedarfsVerursacher(pos);
                    ValidateRahmenvertragDetails(pos);

                    // The pallet hook and the colli registration run last, once the quantities are
                    // on the position.
                    PreparePosRefPaletten(posRef, pos);
                    ColliManager.AddCollis(posRef, pos);
                }
            }
        }

        /// <summary>
        /// For purchase positions only, it sets the first cause of type Freibedarf or
        /// Fertigungsbedarf to the position's full base quantity. Other causes are left unchanged.
        /// </summary>
        private static void RefreshBedarfsVerursacher(BelegPosition abfPos)
        {
            if (abfPos.Parent.Erfassungsart != Erfassungsart.Einkauf) return;
            if (abfPos.VerursacherCollection == null) return;
            //Nur für EKs mit Verursacherzuweisung (wie LieferBest., FremdAuftrag)
            var verPos = abfPos.VerursacherCollection.FirstOrDefault(b =>
                b.VerursacherTyp == DispositionBedarfsverursacher.Freibedarf ||
                b.VerursacherTyp == DispositionBedarfsverursacher.Fertigungsbedarf);
            if (verPos != null)
                verPos.MengeBasis = abfPos.MengeBasis;
        }

        /// <summary>
        /// Runs only for positions with a framework contract in a document type that IstRavBelegart
        /// accepts. When the extended contracts schema exists, the contract link is cleared
        /// instead.
        /// </summary>
        private void ValidateRahmenvertragDetails(BelegPosition abfPos)
        {
            if (abfPos.RahmenvertragsHandle <= 0)
                return;

            if (!abfPos.Parent.IstRavBelegart())
                return;

            if (belnetor.Shared.Data.Data.DataSchemaHelper.ErwRahmenvertraegeExists(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction()))
            {
                abfPos.RahmenvertragsHandle = 0;
                return;
            }

            //RAV-Menge auqalisieren
            abfPos.ChangeMengeRAV(abfPos.Menge);

            if (!string.IsNullOrWhiteSpace(abfPos.DataServiceTransfer.RahmenvertragFehler))
                throw new OfficeLineException(25020, abfPos.DataServiceTransfer.RahmenvertragFehler);
        }

        /// <summary>
        /// For sales documents with any absolute discount, it checks whether an invoice with
        /// absolute discount already exists in the Vorgang. If so, it adds a warning and clears all
        /// three absolute discounts and their values.
        /// </summary>
        private void ResetAbsolutRabattIfRequired()
        {
            if (_abfBeleg.Erfassungsart != Erfassungsart.Verkauf) return;
            if (!_abfBeleg.HatAbsolutrabatt1 && !_abfBeleg.HatAbsolutrabatt2 && !_abfBeleg.HatAbsolutrabatt3) return;
            if (!TelrirelVorgangData.RechnungMitAbsolutRabattExists(Mandant, _abfBeleg.Erfassungsart,
                    _abfBeleg.VorgangsHandleNew,
                    _abfBeleg.Belegart.GleichgewichtsStatistikBerechnetWirkung, _abfBeleg.HandleNew)) return;

            Errors.AppendWarning(4066, Properties.Resources.WarningAbsolutrabatt);
            _abfBeleg.HatAbsolutrabatt1 = false;
            _abfBeleg.Rabatt1 = 0;
            _abfBeleg.HatAbsolutrabatt2 = false;
            _abfBeleg.Rabatt2 = 0;
            _abfBeleg.HatAbsolutrabatt3 = false;
            _abfBeleg.Rabatt3 = 0;
            return;
        }

        /// <summary>
        /// Refreshes article prices when the client's VK or EK price-access setting is on. Manually
        /// priced and zero-quantity positions are skipped, and the document is recalculated
        /// afterwards.
        /// </summary>
        private void UpdateEinzelpreise()
        {
            var refreshPrices =
                ConversionHelper.ToBoolean(Mandant.PropertyManager.GetValue(
                    ErfassungsArt == Erfassungsart.Verkauf
                        ? (int) ManPropMde.VkPreisStammdatenzugriff
                        : (int) ManPropMde.EkPreisStammdatenzugriff));
            if (!refreshPrices) return;
            foreach (var pos in _abfBeleg.Positionen.Where(p => !p.IstEinzelpreisManuell && p.MengeBasis != 0))
            {
                pos.RefreshArtikelpreis();
                pos.Calculate();
            }

            _abfBeleg.Calculate(false);
        }

        /// <summary>
        /// Each article position without any storage place receives one at the article's default
        /// place, so every article position carries at least one place before save.
        /// </summary>
        private void AddLagerplaetzeIfRequired()
        {
            foreach (var p in _abfBeleg.Positionen.Where(p =>
                         p.Positionstyp == Positionstyp.Artikelposition &&
                         !p.Lagerplatz.Any()))
            {
                AddLagerplaetzeIfRequired(p, null);
            }
        }

        /// <summary>
        /// Adds one storage place entry. A given nonzero place is used, otherwise the article's
        /// default place, with null read as 0; the same choice is made again for the short label.
        /// </summary>
        private void AddLagerplaetzeIfRequired(BelegPosition belegPosition, int? platzHandle)
        {
            belegPosition.Lagerplatz.Add(new LagerPosition
                {
                    PlatzHandle = platzHandle.GetValueOrDefault() != 0
                        ? platzHandle.GetValueOrDefault()
                        : belegPosition.ArtikelItem(Mandant).PlatzID.GetValueOrDefault(), 
                    Kurzbezeichnung = LagerData.LagerplatzToKurzbezeichnung(Mandant, 
                        platzHandle.GetValueOrDefault() != 0
                            ? platzHandle.GetValueOrDefault()
                            : belegPosition.ArtikelItem(Mandant).PlatzID.GetValueOrDefault()),
                    SeriennummernEintraege = new SeriennummernEintragCollection(),
                    ChargenCollection = new ChargenEintragCollection(),
                }
            );
        }

        /// <summary>
        /// Refreshes parts-list factors and quantities from their components, removes empty storage
        /// places and updates Vorgang references. It runs after all MDE positions have been added.
        /// </summary>
        private void PreparePositions()
        {
            var eigenschaft = EigenschaftData.Get(Mandant.MainDevice.RealConnection(),
                Mandant.MainDevice.RealTransaction(),
                Mandant.Id, 40002, VorbereiteterBeleg.MdeBelegkennzeichen,
                "abaEigenschaften");
            // The first property value for this MDE document type decides the mode. A missing
            // entry or the value 1 counts as "without release", and each refresh call below
            // receives the matching flag.
            var stkOhneFreigabe = !eigenschaft.Any() || ConversionHelper.ToInt16(eigenschaft.First().Wert) == 1;

            foreach (var pos in _abfBeleg.Positionen)
            {
                if (pos.Stuecklistentyp == Stuecklistentyp.Stueckliste)
                {
                    pos.RefreshStuecklistenFaktor(Mandant, (stkOhneFreigabe == false));
                    pos.RefreshMengeFromStuecklisten(stkOhneFreigabe);
                }
                pos.RemoveEmptyLagerPos();
                pos.UpdateVorgangsReferenzen();
            }
        }

        /// <summary>
        /// Fills quantities for positions that got no scan but match an article release rule.
        /// Lagerarchiv1 uses the open Vorgang quantity, and Lagerarchiv2 uses the quantity released
        /// on the reference document.
        /// </summary>
        private void PreparePositionsOhneFreigabe(IEnumerable<VorgangPositionItem> vorgangPositions)
        {
            //Artikelfreigaben prüfen, wenn Menge = 0
            var freigabeArtikel =
                MdeBelegartenFreigabeEinstellungenArtikelData.Get(Mandant.MainDevice.RealConnection(),
                    Mandant.MainDevice.RealTransaction(),
                    Mandant.Id,
                    VorbereiteterBeleg.MdeBelegkennzeichen).Where(b =>
                    b.Modus == MdeFreigabeModusArtikel.Lagerarchiv1 || b.Modus == MdeFreigabeModusArtikel.Lagerarchiv2);

            //Wurde der Zielbeleg aufgrund einer Referenz kopiert?
            //Wenn ja, müssen bereits angelegte Referenzen von der 
            //minimalen Menge der reservierten Ware abgezogen werden
            var belNumRef = "";
            // The reference document's Belegkennzeichen is read from the purchase or the sales
            // side, depending on the document type. It stays blank without a reference.
            if (_abfBeleg.HandleReferenzbeleg > 0)
            {
                if (_abfBeleg.Erfassungsart == Erfassungsart.Einkauf)
                {
                    var belegEk = AbfBelegDataProvider.GetBelegEinkauf(Mandant, _abfBeleg.HandleReferenzbeleg);
                    if (belegEk != null)
                        belNumRef = belegEk.BelegkennzeichenValue;
                }
                else
                {
                    var belegVk = AbfBelegDataProvider.GetBelegVerkauf(Mandant, _abfBeleg.HandleReferenzbeleg);
                    if (belegVk != null)
                        belNumRef = belegVk.BelegkennzeichenValue;
                }
            }

            foreach (var pos in _abfBeleg.Positionen.Where(p => !string.IsNullOrWhiteSpace(p.Artikelnummer) &&
                                                                p.MengeBasis == 0))
            {
                // The first rule whose wildcard patterns match both the article group and the
                // article number applies. Rules without a positive client value are skipped.
                var fa = freigabeArtikel.FirstOrDefault(b =>
                    new Wildcard(ConversionHelper.ToString(b.Artikelgruppe)).IsMatch(pos.Artikelgruppe) &&
                    new Wildcard(ConversionHelper.ToString(b.Artikelnummer)).IsMatch(pos.Artikelnummer));
                if (fa == null || !fa.Mandant.HasValue || fa.Mandant <= 0) continue;

                if (fa.Modus == MdeFreigabeModusArtikel.Lagerarchiv1)
                {
                    var vorPos = vorgangPositions.FirstOrDefault(p => p.VorPosID == pos.VorgangspositionsHandle);
                    if (vorPos == null) continue;
                    // Only still-open Vorgang positions are filled. For example, ordered 10,
                    // delivered 6 and returned 1 gives 10 > 5, so MengeBasis becomes 10 − 6 + 1 =
                    // 5.
                    if (Math.Abs(vorPos.GGBestellt.GetValueOrDefault()) <=
                        Math.Abs(vorPos.GGGeliefert.GetValueOrDefault() - vorPos.GGRetour.GetValueOrDefault())) continue;
                    pos.MengeBasis = vorPos.GGBestellt.GetValueOrDefault() - vorPos.GGGeliefert.GetValueOrDefault() + 
                                     vorPos.GGRetour.GetValueOrDefault();
                }
                else if (fa.Modus == MdeFreigabeModusArtikel.Lagerarchiv2 && _abfBeleg.HandleReferenzbeleg > 0)
                {
                    //Menge in der Istbelegposition darf nicht bereits anderweitig erfüllt sein                        
                    var freMengeIst = BelegFreigabeAbfData.MdeBelegFreigabeMengeErfuellt(
                        Mandant, new[] {belNumRef},
                        _abfBeleg.Erfassungsart, _abfBeleg.HandleReferenzbeleg,
                        false, pos);

                    //Menge in der Statistikbelegposition darf auch nicht bereits anderweitig erfüllt sein
                    var freMengeSoll = BelegFreigabeAbfData.MdeBelegFreigabeMengeErfuellt(
                        Mandant, new[] {_abfBeleg.Kennzeichen},
                        _abfBeleg.Erfassungsart, _abfBeleg.HandleReferenzbeleg,
                        true, pos);
                    // The actual-side release minus the statistic-side release, floored at 0. For
                    // example 8 and 11 give −3, which becomes 0.
                    pos.MengeBasis = freMengeIst - freMengeSoll;
                    if (pos.MengeBasis < 0) pos.MengeBasis = 0;
                }
                else
                {
                    continue;
                }

                // A filled position gets a storage place at the article's default place, then
                // refreshed quantities, Vorgang references and a recalculation.
                AddLagerplaetzeIfRequired(pos, pos.ArtikelItem(Mandant).PlatzID);
                pos.RefreshMenge(true);
                pos.UpdateVorgangsReferenzen();
                pos.Calculate();
            }
        }

        /// <summary>
        /// Runs the cleanup with the document type's statistics check enabled.
        /// </summary>
        public void RemoveEmptyPositions(IEnumerable<VorgangPositionItem> vorgangPositions)
        {
            RemoveEmptyPositions(vorgangPositions, true);
        }

        /// <summary>
        /// Removes zero-quantity article and parts-list positions. Positions whose Vorgang position
        /// is still open stay, with their quantity reset. With the check enabled, the cleanup is
        /// skipped for document types without delivered or returned statistics.
        /// </summary>
        public void RemoveEmptyPositions(IEnumerable<VorgangPositionItem> vorgangPositions,
            bool checkGleichgewichtsStatistik)
        {
            if (checkGleichgewichtsStatistik &&
                !_abfBeleg.Belegart.GleichgewichtsStatistikGeliefert &&
                !_abfBeleg.Belegart.GleichgewichtsStatistikRetour) return;
            // When the client's VK or EK universal import setting is on, every empty position is
            // removed regardless of its Vorgang position.
            var keepPositions = false;
            if (_abfBeleg.Erfassungsart == Erfassungsart.Einkauf)
                keepPositions =
                    ConversionHelper.ToBoolean(Mandant.PropertyManager.GetValue((int) ManPropMde
                        .EkUniversalimportBelegUebernehmen));
            if (_abfBeleg.Erfassungsart == Erfassungsart.Verkauf)
                keepPositions =
                    ConversionHelper.ToBoolean(Mandant.PropertyManager.GetValue((int) ManPropMde
                        .VkUniversalimportBelegUebernehmen));

            // Iterates backwards so that RemoveAt never shifts positions that have not been
            // visited yet.
            for (var i = _abfBeleg.Positionen.Count - 1; i >= 0; i--)
            {
                var pos = _abfBeleg.Positionen[i];
                if (pos.Positionstyp != Positionstyp.Stueckliste && pos.Positionstyp != Positionstyp.Artikelposition)
                    continue;
                if (pos.MengeBasis != 0) continue;

                var vorgangPositionItem =
                    vorgangPositions.FirstOrDefault(p => p.VorPosID == pos.VorgangspositionsHandle);

                if (keepPositions)
                    _abfBeleg.Positionen.RemoveAt(i);
                else if (!ValidateRemoveEmptyPosition(pos, vorgangPositionItem))
                    _abfBeleg.Positionen.RemoveAt(i);
                else
                {
                    // A kept position drops its empty storage places only when it has more than
                    // one, and its quantity is then reset.
                    if (pos.Lagerplatz.Count > 1)
                        pos.RemoveEmptyLagerPos();

                    pos.ResetMenge();
                }
            }
        }

        /// <summary>
        /// Decides whether an existing position may take an MDE reference. It rejects the position
        /// when it is tied to a different reference position, has a different valid delivery date,
        /// has conflicting user field values, or its Vorgang position is no longer usable.
        /// </summary>
        private bool ValidateAbfBelegPosition(BelegPosition pos, MdeBelegPositionReferenz posRef)
        {
            if (pos.HandleReferenz > 0 && posRef.ReferenzBelPosID > 0 &&
                pos.HandleReferenz != posRef.ReferenzBelPosID)
                return false;
            if (Renlarex.Core.Tools.ConversionHelper.ToInt32(pos.UserProperties["USER_ReferenzBelPosID"].Value) > 0 &&
                posRef.ReferenzBelPosID > 0 && Renlarex.Core.Tools.ConversionHelper.ToInt32(pos.UserProperties["USER_ReferenzBelPosID"].Value) !=
                posRef.ReferenzBelPosID)
                return false;
            if (
                posRef.Liefertermin != null
                && DateTimeHelper.IsValidDate(posRef.Liefertermin.GetValueOrDefault())
                && pos.Liefertermin != posRef.Liefertermin)
                return false;
            if (!ValidateUserFields(pos, posRef)) return false;
            if (!ValidateVorgangsposition(pos)) return false;
            return true;
        }

        /// <summary>
        /// Returns false only when a field present on both sides has non-blank values that differ
        /// ignoring case. For example "a" and "A" are compatible, while "A" and "B" conflict.
        /// </summary>
        private static bool ValidateUserFields(BelegPosition pos, MdeBelegPositionReferenz posRef)
        {
            if (posRef.Parent.UserDefinedFields == null) return true;
            foreach (var u in posRef.Parent.UserDefinedFields.Where(b => pos.UserProperties.Contains(b.Field)))
            {
                if (string.IsNullOrWhiteSpace(
                        ConversionHelper.ToString(pos.UserProperties[u.Field].Value))) continue;
                if (string.IsNullOrWhiteSpace(
                        ConversionHelper.ToString(u.Value))) continue;
                if (ConversionHelper.ToString(
                        pos.UserProperties[u.Field].Value).ToLower() !=
                    ConversionHelper.ToString(u.Value).ToLower()) return false;
            }

            return true;
        }

        /// <summary>
        /// Checks the position's Vorgang position against the Vorgang positions with the same
        /// article and variant. A missing Vorgang position rejects; no Vorgang position at all
        /// passes.
        /// </summary>
        private bool ValidateVorgangsposition(BelegPosition pos)
        {
            if (pos.VorgangspositionsHandle == 0) return true;
            var vorPos =
                TelrirelVorgangData.GetVorgangPositionsByVorId(Mandant, pos.Parent.Erfassungsart,
                        pos.Parent.VorgangsHandle)
                    .Where(b => b.Artikelnummer == pos.Artikelnummer && b.AuspraegungID == pos.AuspraegungsHandle);

            var vp = vorPos.FirstOrDefault(b => b.VorPosID == pos.VorgangspositionsHandle);

            if (vp == null) return false;
            //Serienartikel: Rechnung ist angelegt also wieder neuer ZB erstellen
            if (pos.Parent.Belegart.GleichgewichtsStatistikGeliefert &&
                pos.Parent.Belegart.GleichgewichtsStatistikGeliefertWirkung > 0 &&
                vp.GGErfuellt)
                return false;

            // For delivering document types a fulfilled Vorgang position rejects, and an open one
            // passes. For example, ordered 10, delivered 8 and returned 1 is open, since 10 > 7. A
            // closed one still rejects when another position of the same article is open.
            if (pos.Parent.Belegart.GleichgewichtsStatistikGeliefert &&
                pos.Parent.Belegart.GleichgewichtsStatistikGeliefertWirkung > 0)
            {
                if (vp.GGBestellt > vp.GGGeliefert - vp.GGRetour) return true;
                //Nach vollständiger Erfüllung dieser Vorgangsposition aus einem ZB prüfen, ob im selben Vgg andere Positionen existieren,
                //die noch nicht wie die Vorgangsposition fortfahren/erfüllt sind, den zu derenZweck den selben Vgg-ZB nutzen.
                if (vorPos.Any(b => b.VorPosID != pos.VorgangspositionsHandle &&
                                    b.GGBestellt > b.GGGeliefert - b.GGRetour))
                    return false;
            }
            else if (pos.Parent.Belegart.GleichgewichtsStatistikBerechnet &&
                     pos.Parent.Belegart.GleichgewichtsStatistikBerechnetWirkung > 0)
            {
                // Invoicing document types apply the same pattern with delivered minus returned
                // compared to invoiced. For example, delivered 5, returned 0 and invoiced 3
                // passes.
                if (vp.GGGeliefert - vp.GGRetour > vp.GGBerechnet) return true;
                if (vorPos.Any(b => b.VorPosID != pos.VorgangspositionsHandle &&
                                    b.GGGeliefert - b.GGRetour > b.GGBerechnet))
                    return false;
            }


            return true;
        }

        /// <summary>
        /// True means keep the empty position and reset it, false means remove it. Positions
        /// without a Vorgang position or with nothing ordered are kept. A fully delivered or
        /// fulfilled Vorgang position (ordered 10, delivered 10, returned 0) is removed.
        /// </summary>
        private static bool ValidateRemoveEmptyPosition(BelegPosition belPos,
            VorgangPositionItem vorPosItem)
        {
            if (vorPosItem == null) return true; //Positionen ohne Referenzsatz nicht entfernen
            if (vorPosItem.GGBestellt == 0) return true;
            if (vorPosItem.GGGeliefert - vorPosItem.GGRetour >= vorPosItem.GGBestellt || vorPosItem.GGErfuellt)
                return false;
            return true;
        }

        private void UpdateReferenzenStatus()
        {
            //Set Receiver MDE-Beleg IstVerarbeitet
            VorbereiteterBeleg.RefreshIstVerarbeitet(Autoverarbeiten);

            //Verarbeiteten Zielbeleg synchronisieren
            if (!VorbereiteterBeleg.IstVerarbeitet) return;

            // Only a processed MDE document receives the target document's handle, formatted
            // number and Vorgang handle, taken from `_abfBeleg` at the time of the call.
            VorbereiteterBeleg.BelIdELBELOR = _abfBeleg.Handle;
            VorbereiteterBeleg.BelegnummerELBELOR = _abfBeleg.BelegnummerFormatiert;
            VorbereiteterBeleg.VorgangID = _abfBeleg.VorgangsHandle;

            // Each reference of the flattened MDE positions gets the processed flag and document
            // ids. References that AddPosition linked to a position also get that position's
            // handle and Vorgang position handle.
            foreach (var r in VorbereiteterBeleg.PositionenFlattern().SelectMany(p => p.Referenzen))
            {
                var abfPos = r.GetParameter<BelegPosition>("AbfBelegPosition");
                r.IstVerarbeitet = VorbereiteterBeleg.IstVerarbeitet;
                r.BelIdELBELOR = VorbereiteterBeleg.BelIdELBELOR;
                r.BelegnummerELBELOR = VorbereiteterBeleg.BelegnummerELBELOR;
                if (abfPos == null)
                    continue;

                r.BelPosIdELBELOR = abfPos.Handle;
                r.VorPosID = abfPos.VorgangspositionsHandle;
            }
        }

        /// <summary>
        /// Hook for subclasses, called once per reference after its quantity is added to a document
        /// position. It does nothing here.
        /// </summary>
        protected virtual void PreparePosRefPaletten(MdeBelegPositionReferenz referenz, BelegPosition belPos)
        {
        }

        /// <summary>
        /// Component variant of the pallet hook, called after a reference is added to a parts-list
        /// component. It does nothing here.
        /// </summary>
        protected virtual void PreparePosRefPaletten(MdeBelegPositionReferenz referenz, BelegStueckliste stck)
        {
        }

        #region base methods

        /// <summary>
        /// After base initialization it parses both print settings from the MDE document type's
        /// command string and sets ErfassungsArt. The recipient check only records an error and
        /// does not throw.
        /// </summary>
        public override void Initialize(Mandant man, short belegjahr, MdeBeleg mdeBeleg,
            ApplicationStateInfo errors, bool autoVerarbeiten)
        {
            base.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten);
            _printZielbeleg =
                (ZielBelegDruckenModus) ConversionHelper.ToInt16(Expression.GetParameter(MdeBelegart.Command,
                    "PrintZielbeleg"));

            _printLagerbeleg =
                ConversionHelper.ToInt16(Expression.GetParameter(MdeBelegart.Command, "PrintLagerbeleg"));


            ErfassungsArt = MdeBelegart.IstVKBeleg
                ? Erfassungsart.Verkauf
                : Erfassungsart.Einkauf;

            ValidateMdeInitialize();
        }

        /// <summary>
        /// The base check runs first. The device license check runs only if that passes, with the
        /// MDE document's machine and user.
        /// </summary>
        protected override bool SecurityValidation()
        {
            if (!base.SecurityValidation()) return false;
            if (!SecurityHelper.LicValidDevice(Mandant, Errors, "mobile Datenerfassung Handel",
                    belnetor.Mde.SecurityParameter.SecurityApps.Kommissionierung,
                    VorbereiteterBeleg.MachineID, MdeUser)) return false;

            return true;
        }

        /// <summary>
        /// Builds the complete document. It sets up the target first, adds all MDE positions,
        /// refreshes parts lists, fills unscanned released quantities, removes empty positions,
        /// then arranges and calculates the document before the header user fields and forwarding
        /// agent are applied.
        /// </summary>
        protected override void Preparing()
        {
            InitZielBeleg();
            FillPositionen();
            foreach (var mdePos in VorbereiteterBeleg.Positionen) AddPosition(mdePos);
            PreparePositions();
            // The Vorgang positions are read once here and shared by the release fill and the
            // cleanup, which runs without the document-type check.
            var vorgangPositions = TelrirelVorgangData.GetVorgangPositionsByVorId(Mandant, _abfBeleg.Erfassungsart,
                _abfBeleg.VorgangsHandleNew);
            PreparePositionsOhneFreigabe(vorgangPositions);
            RemoveEmptyPositions(vorgangPositions, false);
            belnetor.Sage100.Integration.Telrirel.Helper.TelrirelBelegHelper.ArrangePositionenByRefBeleg(Mandant, _abfBeleg);

            // Calculation runs before the header user fields, so the Versand fallback sees final
            // quantities.
            _abfBeleg.Calculate(true);
            _abfBeleg.InitValutaDate();
            _abfBeleg.RecalcZahlungskonditionen();

            UpdateUserFields();

            belnetor.Sage100.Wawi.Mde.Helpers.AbfBelegHelper.SetSpedition(Mandant, _abfBeleg);
        }

        /// <summary>
        /// Completes, validates and saves the document, then raises errors that follow-up processes
        /// recorded on it even though it is already saved.
        /// </summary>
        protected override void Executing()
        {
            base.Executing();

            CompleteDataBeforeSave();
            ValidateAbf();
            if (!_abfBeleg.Save(Autoverarbeiten)) throw new OfficeLineException(_abfBeleg.Errors.GetDescriptionSummary());

            // A save that reports success but leaves the handle at 0 or below throws.
            if (_abfBeleg.Handle <= 0)
                throw new OfficeLineException("Speichern erfolgreich (ACHTUNG: BelID ist 0)");

            if (_abfBeleg.Errors.NumberOfErrors > 0)
                throw new OfficeLineException("Speichern erfolgreich (Fehler aus Folgeprozess): " + _abfBeleg.Errors.GetDescriptionSummary());

            //Lagerjob Benutzer
            if (_abfBeleg.LagerJob != null)
            {
                // The storage job user is set to the employee number of the MDE recorder and saved
                // separately.
                _abfBeleg.LagerJob.Benutzer =
                    Mandant.GetMitarbeiternummer(VorbereiteterBeleg.MdeErfasser);
                _abfBeleg.LagerJob.SaveJobBenutzerFix(Mandant);
            }

            ColliManager.SaveCollis(_abfBeleg);

            // The document is handed over to accounting only when the client's handover setting is
            // above 0, and errors from the handover throw.
            if (Mandant.PropertyManager.PropertiesAllUsers.SchnittstelleRechnungswesenRechnungsuebergabe > 0)
            {
                _abfBeleg.PelriroUebergabe(_abfBeleg.Belegdatum);
                if (_abfBeleg.Errors.NumberOfErrors > 0)
                    throw new OfficeLineException("Übergabe Rechnungswesen: " +
                        _abfBeleg.Errors.GetDescriptionSummary());
            }

            // Warnings on the saved document are copied as descriptions into AfterExecuteWarnings.
            if (_abfBeleg.Errors.NumberOfWarnings > 0)
                _abfBeleg.Errors.Warnings.ForEach(e => AfterExecuteWarnings.Add(e.Description));
        }

        protected override void Executed()
        {
            //Ergebnis zurückliefern
            var type = _abfBeleg.Erfassungsart == Erfassungsart.Einkauf
                ? MdeResultTyp.ResultTypBelegEk
                : MdeResultTyp.ResultTypBelegVk;
            // The result carries the document's type (EK or VK) and its handle as a string, and is
            // added before the references are updated.
            BelegResults.Add(new MdeBelegResult(type, _abfBeleg.Handle.ToString()));
            UpdateReferenzenStatus();
        }

        protected override void Printing()
        {
            // Pictures are stored before any print, and even when the print mode is Kein.
            SavePicturesToDms();
            base.Printing();
            if (_printZielbeleg == ZielBelegDruckenModus.Kein) return;
            // The delegate modes first run CheckUpdateZielBelegDrucken. Drucken forces the print
            // flag on the MDE document.
            if (_printZielbeleg == ZielBelegDruckenModus.DruckDelegierenBeiUnverarbeiteteBelege ||
                _printZielbeleg == ZielBelegDruckenModus.DruckDelegierenBeiUnverarbeiteteBelegeBackCompability)
            {
                CheckUpdateZielBelegDrucken();
            }

            if (_printZielbeleg == ZielBelegDruckenModus.Drucken)
                VorbereiteterBeleg.ZielbelegDrucken = 1;

            // Nothing is printed when the print flag is null or 0, or when the MDE document is a
            // collective document.
            if (VorbereiteterBeleg.ZielbelegDrucken.GetValueOrDefault() == 0 || VorbereiteterBeleg.IstSammelbeleg) return;

            // Each storage option reads one bit. For example 5 enables the storage order and its
            // cumulated variant.
            var printConfig = new DruckConfigLager
            {
                Lagerauftrag = (_printLagerbeleg & 1) == 1,
                Warenbegleitschein = (_printLagerbeleg & 2) == 2,
                LagerauftragKumuliert = (_printLagerbeleg & 4) == 4,
                WarenbegleitscheinKumuliert = (_printLagerbeleg & 8) == 8
            };

            BelegPrintFunctions.PrintAbfBeleg(Mandant, _abfBeleg,
                VorbereiteterBeleg.MdeErfasser,
                VorbereiteterBeleg.Arbeitsplatz, printConfig);
        }

        /// <summary>
        /// Writes each MDE picture to a temp file named "{MdeBelID}_{Id}.jpg" and stores all the
        /// files in the DMS for the document. Without a defined DMS connection it returns without
        /// writing any file.
        /// </summary>
        protected void SavePicturesToDms()
        {
            try
            {
                using (var dmsHelper = new TelrirelDmsHelper(Mandant))
                {
                    if (!dmsHelper.ConnectionDefined) return;
                    var tmp = System.IO.Path.GetTempPath();
                    var fileNamen = new List<string>();
                    foreach (var item in VorbereiteterBeleg.Bilder)
                    {
                        var filename = System.IO.Path.Combine(tmp, string.Format("{0}_{1}.jpg", item.MdeBelID, item.Id));
                        System.IO.File.WriteAllBytes(filename, item.Bild);
                        fileNamen.Add(filename);
                    }

                    dmsHelper.Connect();
                    dmsHelper.SaveFiles(_abfBeleg, fileNamen.ToArray());
                }
            }
            catch (Exception e)
            {
                Errors.Add(new ApplicationStateInfoItem(25020, e.Message, "MDE.SavePictures2Garritix"));
            }
        }

        /// <summary>
        /// Disposes the document and the provider when they exist.
        /// </summary>
        protected virtual void Dispose(bool onlyNative)
        {
            _abfBeleg?.Dispose();
            _abfBelegProvider?.Dispose();
        }

        /// <summary>
        /// Runs the same disposal and suppresses finalization for this object.
        /// </summary>
        public override void Dispose()
        {
            Dispose(onlyNative: true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
