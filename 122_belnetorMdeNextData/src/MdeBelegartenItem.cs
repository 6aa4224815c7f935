/*
 * Holds the settings of one MDE document type as a flat record, with SqlTableInstruction naming
 * abaMdeBelegarten and Kennzeichen marked as key. Many switches are Int16 columns that use -1 for
 * on and 0 for off. These have a Bool companion marked SqlIgnoreProperty that converts between the
 * two, so callers work with booleans while the Int16 value sits in the column. Further settings
 * live in the Eigenschaften dictionary keyed by int ids and are read through GetProperty with a
 * fallback value; the nested Properties class names some of those ids. Clone makes a shallow copy,
 * so the Eigenschaften, Artikeln and Favoriten collections stay shared with the source.
 */
using belnetor.Extensions.Data;
using System;
using System.Collections.Generic;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaMdeBelegarten")]
    public class MdeBelegartenItem
    {
        /// <summary>
        /// SollbelegView, AnzeigeGruppeItem and Favorite carry SqlIgnoreProperty, like the Bool
        /// companions and the collections at the end.
        /// </summary>
        [SqlIgnoreProperty]
        public string SollbelegView { get; set; }

        [SqlIgnoreProperty]
        public MdeBelegartenAnzeigegruppeItem AnzeigeGruppeItem { get; set; }

        /// <summary>
        /// Favorite is a plain flag set from outside; nothing in this class fills it from the
        /// Favoriten list.
        /// </summary>
        [SqlIgnoreProperty]
        public bool Favorite { get; set; }
        public T GetProperty<T>(int propId, T @default)
        {
            try
            {
                // Checking ContainsKey before the indexer avoids a KeyNotFoundException for ids
                // that were never loaded. A null Eigenschaften throws here and is caught below.
                if (Eigenschaften.ContainsKey(propId))
                {
                    var val = Eigenschaften[propId];

                    // A stored null counts the same as a missing key.
                    if (val == null)
                        return @default;

                    // The typeof comparison picks the bool path at run time; for every other T the
                    // text goes straight to ChangeType.
                    if (typeof(T) == typeof(bool))
                    {
                        // Any nonzero number counts as true, not only -1 as in the Bool companions
                        // of the columns. A value outside the Int16 range, such as "40000",
                        // overflows and ends in the catch.
                        var bValue = (Int16)Convert.ChangeType(val, typeof(Int16)) != 0;
                        // ChangeType turns the bool into T, which a plain cast from bool to an
                        // open T will not compile.
                        return (T)Convert.ChangeType(bValue, typeof(T));
                    }

                    return (T)Convert.ChangeType(val, typeof(T));
                }
                return @default;
            }
            catch
            {
                // Every failure, including FormatException, InvalidCastException and
                // OverflowException from Convert, is swallowed, so callers cannot tell a bad value
                // from a missing one.
                return @default;
            }
        }

        /// <summary>
        /// Same lookup with default(T) as the fallback, so a missing or unreadable id gives false
        /// for bool, 0 for numbers and null for string.
        /// </summary>
        public T GetProperty<T>(int propId)
        {
            return GetProperty<T>(propId, default);
        }

        /// <summary>
        /// Property ids (see Eigenschaften) under the names the production time recording reads.
        /// </summary>
        public static class Properties
        {
            /// <summary>
            /// global:: is needed because inside this class the plain name Eigenschaften resolves
            /// to the dictionary property, not to the type holding the id constants. Being const,
            /// these values are copied into callers at compile time.
            /// </summary>
            public const int MengeReadOnly = global::belnetor.Mde.Next.Data.Eigenschaften.IstZeiterfassungMengeGesperrt;
            public const int GutMengeReadOnly = global::belnetor.Mde.Next.Data.Eigenschaften.IstZeiterfassungGutmengeGesperrt;
            public const int DurationreadOnly = global::belnetor.Mde.Next.Data.Eigenschaften.IstZeiterfassungGesamtzeitGesperrt;
            public const int StartreadOnly = global::belnetor.Mde.Next.Data.Eigenschaften.IstZeiterfassungZeitStartGesperrt;
            public const int EndreadOnly = global::belnetor.Mde.Next.Data.Eigenschaften.IstZeiterfassungZeitEndeGesperrt;
            public const int ShowMitarbeiterWorkflow = global::belnetor.Mde.Next.Data.Eigenschaften.IstPPSZeitErfassungMitarbeiterBeibehalten;
            public const int AutomatischeEingabe = global::belnetor.Mde.Next.Data.Eigenschaften.IstPositionAutoInit;
        }

        /// <summary>
        /// Values of SollChargenModus; 0 shows no target batches.
        /// </summary>
        public enum SollChargenModi : short
        {
            Keine = 0
        }

        /// <summary>
        /// Kennzeichen is the record's key; Clone copies it unchanged, so a clone carries the same
        /// key as its source.
        /// </summary>
        [Key]
        public string Kennzeichen { get; set; }
        public string Bezeichnung { get; set; }
        public string Referenzfeld { get; set; }
        public string Standardtext { get; set; }
        public Int16 IstEKBeleg { get; set; }

        [SqlIgnoreProperty]
        public bool IstEKBelegBool { get { return IstEKBeleg == -1 || IstBestellDispo == -1; } }

        public Int16 IstVKBeleg { get; set; }
        /// <summary>
        /// Like the other Bool companions below, only -1 reads as true, so a stored 1 reads as
        /// false. Setting true writes -1 and false writes 0; the companion carries
        /// SqlIgnoreProperty while the Int16 column does not.
        /// </summary>
        [SqlIgnoreProperty]
        public bool IstVKBelegBool { get { return IstVKBeleg == -1; } set { if (value) this.IstVKBeleg = -1; else IstVKBeleg = 0; } }
        public Int16 IstBestellDispo { get; set; }
        [SqlIgnoreProperty]
        public bool IstBestellDispoBool { get { return IstBestellDispo == -1; } set { if (value) this.IstBestellDispo = -1; else IstBestellDispo = 0; } }
        public Int16 IstLagerbewegung { get; set; }
        [SqlIgnoreProperty]
        public bool IstLagerbewegungBool { get { return IstLagerbewegung == -1; } set { if (value) this.IstLagerbewegung = -1; else IstLagerbewegung = 0; } }
        public Int16 IstInventur { get; set; }
        [SqlIgnoreProperty]
        public bool IstInventurBool { get { return IstInventur == -1; } set { if (value) this.IstInventur = -1; else IstInventur = 0; } }
        /// <summary>
        /// Typed as an enum, while most other modes here are raw Int16 values.
        /// </summary>
        public MultiBelegMode MultiBelegModus { get; set; }
        public Int16 IstOhneEmpfaenger { get; set; }
        [SqlIgnoreProperty]
        public bool IstOhneEmpfaengerBool { get { return IstOhneEmpfaenger == -1; } set { if (value) this.IstOhneEmpfaenger = -1; else IstOhneEmpfaenger = 0; } }
        public Int16 ChargenpflichtModus { get; set; }
        public Int16 NachweispflichtModus { get; set; }
        public Int16 Bestandswirkung { get; set; }
        public string StandardBelegartKennzeichen { get; set; }
        public string StandardBelegartBezeichnung { get; set; }
        public Int16 IstAutoVerarbeiten { get; set; }
        [SqlIgnoreProperty]
        public bool IstAutoVerarbeitenBool { get { return IstAutoVerarbeiten == -1; } set { if (value) this.IstAutoVerarbeiten = -1; else IstAutoVerarbeiten = 0; } }
        public Int16 IstSammelbeleg { get; set; }
        /// <summary>
        /// The blank line after this attribute does not detach it; it still applies to
        /// IstSammelbelegBool.
        /// </summary>
        [SqlIgnoreProperty]

        public bool IstSammelbelegBool { get { return IstSammelbeleg == -1; } set { if (value) this.IstSammelbeleg = -1; else IstSammelbeleg = 0; } }
        public Int16 MitTransporteinheit { get; set; }
        [SqlIgnoreProperty]
        public bool MitTransporteinheitBool { get { return MitTransporteinheit == -1; } set { if (value) this.MitTransporteinheit = -1; else MitTransporteinheit = 0; } }
        public Int16 IstLagerumbuchung { get; set; }
        [SqlIgnoreProperty]
        public bool IstLagerumbuchungBool { get { return IstLagerumbuchung == -1; } set { if (value) this.IstLagerumbuchung = -1; else IstLagerumbuchung = 0; } }
        public Int16 Anzeigeindex { get; set; }
        public Int16 MehrfachePalettenInBelegZulaessig { get; set; }
        [SqlIgnoreProperty]
        public bool MehrfachePalettenInBelegZulaessigBool { get { return MehrfachePalettenInBelegZulaessig == -1; } set { if (value) this.MehrfachePalettenInBelegZulaessig = -1; else MehrfachePalettenInBelegZulaessig = 0; } }
        public Int16 MehrfachePalettenInBelegPosZulaessig { get; set; }
        [SqlIgnoreProperty]
        public bool MehrfachePalettenInBelegPosZulaessigBool { get { return MehrfachePalettenInBelegPosZulaessig == -1; } set { if (value) this.MehrfachePalettenInBelegPosZulaessig = -1; else MehrfachePalettenInBelegPosZulaessig = 0; } }
        public Int16 Aktiv { get; set; }
        [SqlIgnoreProperty]
        public bool AktivBool { get { return Aktiv == -1; } set { if (value) this.Aktiv = -1; else Aktiv = 0; } }
        public Int16 NichtVorhandenePalettenZulaessig { get; set; }
        [SqlIgnoreProperty]
        public bool NichtVorhandenePalettenZulaessigBool { get { return NichtVorhandenePalettenZulaessig == -1; } set { if (value) this.NichtVorhandenePalettenZulaessig = -1; else NichtVorhandenePalettenZulaessig = 0; } }

        public Int16 IstSonderBeleg { get; set; }
        [SqlIgnoreProperty]
        public bool IstSonderBelegBool { get { return IstSonderBeleg == -1; } set { if (value) this.IstSonderBeleg = -1; else IstSonderBeleg = 0; } }
        public Int16 IstLagerplatzAenderbar { get; set; }
        [SqlIgnoreProperty]
        public bool IstLagerplatzAenderbarBool { get { return IstLagerplatzAenderbar == -1; } set { if (value) this.IstLagerplatzAenderbar = -1; else IstLagerplatzAenderbar = 0; } }
        public Int16 IstNeuePaletteAnlegenZulaessig { get; set; }
        [SqlIgnoreProperty]
        public bool IstNeuePaletteAnlegenZulaessigBool { get { return IstNeuePaletteAnlegenZulaessig == -1; } set { if (value) this.IstNeuePaletteAnlegenZulaessig = -1; else IstNeuePaletteAnlegenZulaessig = 0; } }
        public Int16 VorschlagLagerplatz { get; set; }
        [SqlIgnoreProperty]
        public bool VorschlagLagerplatzBool { get { return VorschlagLagerplatz == -1; } set { if (value) this.VorschlagLagerplatz = -1; else VorschlagLagerplatz = 0; } }
        public int GrundlageID { get; set; }
        public Int16 IstKommissionierung { get; set; }
        [SqlIgnoreProperty]
        public bool IstKommissionierungBool { get { return IstKommissionierung == -1; } set { if (value) this.IstKommissionierung = -1; else IstKommissionierung = 0; } }
        public Int16 IstPalettenFreigabe { get; set; }
        [SqlIgnoreProperty]
        public bool IstPalettenFreigabeBool { get { return IstPalettenFreigabe == -1; } set { if (value) this.IstPalettenFreigabe = -1; else IstPalettenFreigabe = 0; } }
        public Int16 IstPPS { get; set; }
        [SqlIgnoreProperty]
        public bool IstPPSBool { get { return IstPPS == -1; } set { if (value) this.IstPPS = -1; else IstPPS = 0; } }
        public Int16 IstPpsRueckmeldung { get; set; }
        [SqlIgnoreProperty]
        public bool IstPpsRueckmeldungBool { get { return IstPpsRueckmeldung == -1; } set { if (value) this.IstPpsRueckmeldung = -1; else IstPpsRueckmeldung = 0; } }
        public Int16 IstPpsVerladungVK { get; set; }
        [SqlIgnoreProperty]
        public bool IstPpsVerladungVKBool { get { return IstPpsVerladungVK == -1; } set { if (value) this.IstPpsVerladungVK = -1; else IstPpsVerladungVK = 0; } }
        public string MdeFolgeBelegart { get; set; }

        public Int16 MitDialogUserFields { get; set; }
        [SqlIgnoreProperty]
        public bool MitDialogUserFieldsBool { get { return MitDialogUserFields == -1; } set { if (value) this.MitDialogUserFields = -1; else MitDialogUserFields = 0; } }
        public Int16 IstAktiveCharge { get; set; }
        [SqlIgnoreProperty]
        public bool IstAktiveChargeBool { get { return IstAktiveCharge == -1; } set { if (value) this.IstAktiveCharge = -1; else IstAktiveCharge = 0; } }
        public int MaxMenge { get; set; }
        public Int16 abaMitLadungstraeger { get; set; }
        [SqlIgnoreProperty]
        public bool abaMitLadungstraegerBool { get { return abaMitLadungstraeger == -1; } set { if (value) this.abaMitLadungstraeger = -1; else abaMitLadungstraeger = 0; } }

        public Int16 IstChargenWareneinsatz { get; set; }
        [SqlIgnoreProperty]
        public bool IstChargenWareneinsatzBool { get { return IstChargenWareneinsatz == -1; } set { if (value) this.IstChargenWareneinsatz = -1; else IstChargenWareneinsatz = 0; } }

        public Int16 IstZeitErfassung { get; set; }
        [SqlIgnoreProperty]
        public bool IstZeitErfassungBool { get { return IstZeitErfassung == -1; } set { if (value) this.IstZeitErfassung = -1; else IstZeitErfassung = 0; } }

        public string InfoLabel1 { get; set; }
        public string InfoField1 { get; set; }
        public Int16 IstInfoField1Aenderbar { get; set; }
        [SqlIgnoreProperty]
        public bool IstInfoField1AenderbarBool { get { return IstInfoField1Aenderbar == -1; } set { if (value) this.IstInfoField1Aenderbar = -1; else IstInfoField1Aenderbar = 0; } }
        public string InfoLabel2 { get; set; }
        public string InfoField2 { get; set; }
        public Int16 IstInfoField2Aenderbar { get; set; }
        [SqlIgnoreProperty]
        public bool IstInfoField2AenderbarBool { get { return IstInfoField2Aenderbar == -1; } set { if (value) this.IstInfoField2Aenderbar = -1; else IstInfoField2Aenderbar = 0; } }
        public Int16 IstMDEBelegNichtSpeichern { get; set; }
        [SqlIgnoreProperty]
        public bool IstMDEBelegNichtSpeichernBool { get { return IstMDEBelegNichtSpeichern == -1; } set { if (value) this.IstMDEBelegNichtSpeichern = -1; else IstMDEBelegNichtSpeichern = 0; } }
        /// <summary>
        /// Unlike the -1 flags, 1 and 2 both read as true here and -1 reads as false. Setting true
        /// always writes 1, so a stored 2 becomes 1 after a true assignment.
        /// </summary>
        public Int16 IstLagerBestandAnzeigeDialog { get; set; }
        [SqlIgnoreProperty]
        public bool IstLagerBestandAnzeigeDialogBool { get { return IstLagerBestandAnzeigeDialog == 1 || IstLagerBestandAnzeigeDialog == 2; } set { if (value) this.IstLagerBestandAnzeigeDialog = 1; else IstLagerBestandAnzeigeDialog = 0; } }

        public Int16 IstLagerBestandAnzeigeInMengeFeld { get; set; }
        [SqlIgnoreProperty]
        public bool IstLagerBestandAnzeigeInMengeFeldBool { get { return IstLagerBestandAnzeigeInMengeFeld == -1; } set { if (value) this.IstLagerBestandAnzeigeInMengeFeld = -1; else IstLagerBestandAnzeigeInMengeFeld = 0; } }
        public Int16 MitPruefungAeltestesVerfallsdatum { get; set; }
        [SqlIgnoreProperty]
        public bool MitPruefungAeltestesVerfallsdatumBool { get { return MitPruefungAeltestesVerfallsdatum == -1; } set { if (value) this.MitPruefungAeltestesVerfallsdatum = -1; else MitPruefungAeltestesVerfallsdatum = 0; } }

        public Int16 MitMHDListeBeiArtikelEingabe { get; set; }
        [SqlIgnoreProperty]
        public bool MitMHDListeBeiArtikelEingabeBool { get { return MitMHDListeBeiArtikelEingabe == -1; } set { if (value) this.MitMHDListeBeiArtikelEingabe = -1; else MitMHDListeBeiArtikelEingabe = 0; } }

        public string DefaultEmpfaenger { get; set; }
        public int? PruefPalInBest { get; set; }
        public string DefaultLadungstraeger { get; set; }
        public Int16 MitPalettenPicken { get; set; }
        [SqlIgnoreProperty]
        public bool MitPalettenPickenBool { get { return MitPalettenPicken == -1; } set { if (value) this.MitPalettenPicken = -1; else MitPalettenPicken = 0; } }
        public int? PalInPalWirkung { get; set; }
        public int MengeArt { get; set; }
        /// <summary>
        /// An int with no Bool companion, so its value is used as stored rather than mapped from
        /// -1.
        /// </summary>
        public int IstLagerbestandPruefen { get; set; }
        public int? DefaultZiellagerplatzID { get; set; }
        public int? DefaultEntnahmeLagerplatzID { get; set; }
        public Int16 MitUnterschrift { get; set; }
        [SqlIgnoreProperty]
        public bool MitUnterschriftBool { get { return MitUnterschrift == -1; } set { if (value) this.MitUnterschrift = -1; else MitUnterschrift = 0; } }
        public Int16 MitPreis { get; set; }
        /// <summary>
        /// Nullable so an absent value stays distinct from 0; MitChargenAnalysenBool keeps that
        /// third state.
        /// </summary>
        public Int16? MitChargenAnalysen { get; set; }
        [SqlIgnoreProperty]
        public bool? MitChargenAnalysenBool
        {
            // null stays null; otherwise only -1 gives true, so 0 or 1 both give false.
            get
            {
                if (MitChargenAnalysen == null)
                    return null;
                else
                    return (int?)MitChargenAnalysen == -1;
            }

            // Assigning null clears the column instead of writing 0, so a later read still gives
            // null.
            set
            {
                if (value == null)
                    MitChargenAnalysen = null;
                else if (value == true)
                    MitChargenAnalysen = -1;
                else
                    MitChargenAnalysen = 0;
            }
        }

        public Int16 StammdatenAendern { get; set; }
        [SqlIgnoreProperty]
        public bool StammdatenAendernBool { get { return StammdatenAendern == -1; } set { if (value) this.StammdatenAendern = -1; else StammdatenAendern = 0; } }

        public Int16 OnlineEtikettierung { get; set; }
        [SqlIgnoreProperty]
        public bool OnlineEtikettierungBool { get { return OnlineEtikettierung == -1; } set { if (value) this.OnlineEtikettierung = -1; else OnlineEtikettierung = 0; } }

        public Int16 IstSollBeleg { get; set; }
        [SqlIgnoreProperty]
        public bool IstSollBelegBool { get { return IstSollBeleg == -1; } set { if (value) this.IstSollBeleg = -1; else IstSollBeleg = 0; } }
        public int SollBelegBrowserID { get; set; }
        public Int16 IstFalscheArtikelZulaessig { get; set; }
        [SqlIgnoreProperty]
        public bool IstFalscheArtikelZulaessigBool { get { return IstFalscheArtikelZulaessig == -1; } set { if (value) this.IstFalscheArtikelZulaessig = -1; else IstFalscheArtikelZulaessig = 0; } }
        public int MitSollChargen { get; set; }
        public int SelektionSollBelege { get; set; }
        public int SelektionSollBelegPositionen { get; set; }
        public Int16 IstSollPositionenZusammenfassen { get; set; }
        [SqlIgnoreProperty]
        public bool IstSollPositionenZusammenfassenBool { get { return IstSollPositionenZusammenfassen == -1; } set { if (value) this.IstSollPositionenZusammenfassen = -1; else IstSollPositionenZusammenfassen = 0; } }
        /// <summary>
        /// This class does not check MinAnzahlPositionen against MaxAnzahlPositionen or against
        /// zero; both are stored as given.
        /// </summary>
        public int MaxAnzahlPositionen { get; set; }
        public int MinAnzahlPositionen { get; set; }
        public Int16 GesperrteLagerplaetzeZulaessig { get; set; }
        [SqlIgnoreProperty]
        public bool GesperrteLagerplaetzeZulaessigBool { get { return GesperrteLagerplaetzeZulaessig == -1; } set { if (value) this.GesperrteLagerplaetzeZulaessig = -1; else GesperrteLagerplaetzeZulaessig = 0; } }
        public Int16 IstVersandVK { get; set; }
        [SqlIgnoreProperty]
        public bool IstVersandVKBool { get { return IstVersandVK == -1; } set { if (value) this.IstVersandVK = -1; else IstVersandVK = 0; } }
        /// <summary>
        /// Nullable Int16 modes such as this one have no Bool companion; null and each number are
        /// left for callers to interpret.
        /// </summary>
        public Int16? PpsLagerplatzFestlegen { get; set; }
        public Int16? ZielbelegFortsetzenModus { get; set; }
        public int MitZielLagerAbfrage { get; set; }
        public Int16? SeriennummernWareneinsatzModus { get; set; }
        public Int16? OnlineKommissionierungModus { get; set; }
        public Int16? OnlinekommissionierungMasterModus { get; set; }
        public Int16? AnzeigeGruppe { get; set; }
        public Int16 ScanModus { get; set; }
        public int VersandVKBrowserID { get; set; }
        public OnlineProduktionModus OnlineProduktionModus { get; set; }
        public Int16 SollVersandeinheitenModus { get; set; }
        public Int16 SollSeriennummernModus { get; set; }
        public Int16 ToleranzPruefung { get; set; }
        public Int16? ArtikelZuLagerplatzModus { get; set; }
        public Int16? SollbelegSperrModus { get; set; }
        public Int16 MengeAenderbarModus { get; set; }
        public Int16 IstPositionAutoBestaetigen { get; set; }
        [SqlIgnoreProperty]
        public bool IstPositionAutoBestaetigenBool { get { return IstPositionAutoBestaetigen == -1; } set { if (value) this.IstPositionAutoBestaetigen = -1; else IstPositionAutoBestaetigen = 0; } }
        public Int16 IstEmpfaengerAutoBestaetigen { get; set; }
        [SqlIgnoreProperty]
        public bool IstEmpfaengerAutoBestaetigenBool { get { return IstEmpfaengerAutoBestaetigen == -1; } set { if (value) this.IstEmpfaengerAutoBestaetigen = -1; else IstEmpfaengerAutoBestaetigen = 0; } }
        public Int16 FreigabeStatusZulaessigModus { get; set; }
        public Int16? ChargenAnalysenModus { get; set; }
        public Int16 ZeiterfassungModus { get; set; }
        [SqlIgnoreProperty]
        public Int16 ZeiterfassungModusCheckValue { get => (Int16)Math.Abs(ZeiterfassungModus); }
        public Int16 MengenVorschlagModus { get; set; }
        public Int16? ZiellagerAbfrageModus { get; set; }
        public Int16 Collipflicht { get; set; }
        public string LabelCaptionSearchField { get; set; }
        public string PositionInfoDetailAnzeige { get; set; }
        public string BelegInfoDetailAnzeige { get; set; }
        public Int16 LadungstraegerAbfrageModus { get; set; }
        public Int16 LadungstraegerAbfrageModusPosition { get; set; }
        /// <summary>
        /// Stored as a plain Int16, so compare with SollChargenModi by casting, for example
        /// SollChargenModus == (short)SollChargenModi.Keine for the 0 case.
        /// </summary>
        public Int16 SollChargenModus { get; set; }
        public string DefaultLadungstraegerMaster { get; set; }
        public Int16 OnlineAbfBelegModus { get; set; }
        public Int16 OnlineAbfBelegModusTage { get; set; }

        /// <summary>
        /// MemberwiseClone copies fields one level deep. Reassigning a number or string on the
        /// clone leaves the source alone, but Eigenschaften, Artikeln, Favoriten and
        /// AnzeigeGruppeItem are the same instances in both, so adding to the clone's Eigenschaften
        /// also changes the source. The as cast cannot yield null because MemberwiseClone returns
        /// an object of this instance's own type.
        /// </summary>
        public MdeBelegartenItem Clone()
        {
            return MemberwiseClone() as MdeBelegartenItem;
        }

        #region Zuordnungen

        /// <summary>
        /// Maps property ids, such as the constants in Properties, to their raw text. It starts
        /// empty so GetProperty finds no key instead of failing. Keys are unique, so each id holds
        /// one value.
        /// </summary>
        [SqlIgnoreProperty]
        public Dictionary<int, string> Eigenschaften { get; set; } = new Dictionary<int, string>();

        /// <summary>
        /// Starts empty and, like Favoriten, is shared with any Clone of this object.
        /// </summary>
        [SqlIgnoreProperty]
        public List<MdeBelegartenArtikelItem> Artikeln { get; set; } = new List<MdeBelegartenArtikelItem>();

        /// <summary>
        /// Kept apart from the Favorite flag; neither updates the other.
        /// </summary>
        [SqlIgnoreProperty]
        public List<BelegartenUserFavoritenItem> Favoriten { get; set; } = new List<BelegartenUserFavoritenItem>();
        #endregion

    }
}
