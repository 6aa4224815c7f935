using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using belnetor.Shared.Data;
using Dapper;
namespace belnetor.Mde
{
    public class MdeBelegart
	{
		public string Kennzeichen { get; set; }
        public string Bezeichnung { get; set; }
        /// <summary>This property is obsolete. Not used in MDE.Next.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public string Referenzfeld { get; set; }
        /// <summary>Auch benutzt im Report [/Mde/abaBelegPos]! erst entfernen, falls dort kein Wert mehr erforderlich ist</summary>
        public string Standardtext { get; set; }
        public bool IstEKBeleg { get; set; }
        public bool IstVKBeleg { get; set; }
        public bool IstBestellDispo { get; set; }
        public bool IstLagerbewegung { get; set; }
        public bool IstInventur { get; set; }
        /// <summary>This property is obsolete. Use MultiBelegModus instead.</summary>
        [Obsolete("This property is obsolete. Use MultiBelegModus instead.")]
        public bool IstMultibeleg { get; set; }
        public bool IstOhneEmpfaenger { get; set; }
        /// <summary>This property is obsolete. Use ChargenpflichtModus / NachweispflichtModus instead.</summary>
        [Obsolete("This property is obsolete. Use ChargenpflichtModus / NachweispflichtModus instead.")]
        public bool MitNachweispflicht { get; set; }
        /// <summary>This property is obsolete. Not used in MDE.Next.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public Guid RowGuid { get; set; }
        /// <summary>
        /// Bestandswirkung war bool und wurde auf short gewandelt aber vorsichtshalber aufgrund der Benutzung im eigenen Programm
        /// entsprechend gemappt
        /// </summary>
        public short Bestandswirkung { get; set; }
        public string StandardBelegartKennzeichen { get; set; }
        /// <summary>Bezeichnung aus dem MADStandardBelegarten für den Report. Wird in der DB gespeichert, weil evtl. mehrere Belegarten zusammengeschaltet werden</summary>
        public string StandardBelegartBezeichnung { get; set; }
        public bool IstAutoVerarbeiten { get; set; }
        public bool IstSammelbeleg { get; set; }
        /// <summary>This property is obsolete. Not used in MDE.Next.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public bool MitTransporteinheit { get; set; }
        public bool IstLagerumbuchung { get; set; }
        public short Anzeigeindex { get; set; }		//Sortieren im Netz und im MDE
        public bool MehrfachePalettenInBelegZulaessig { get; set; }
        /// <summary>This property is obsolete. Use MehrfachePalettenInBelegZulaessig instead.</summary>
        [Obsolete("This property is obsolete. Use MehrfachePalettenInBelegZulaessig instead.")]
        public bool MehrfachePalettenInBelegPosZulaessig { get; set; }
        /// <summary>This property is obsolete. Use FreigabeStatusZulaessigModus instead.</summary>
        [Obsolete("This property is obsolete. Use FreigabeStatusZulaessigModus instead.")]
        public bool GesperrtePalettenZulaessig { get; set; }
        public bool Aktiv { get; set; }
        /// <summary>This property is obsolete. Use IstPositionAutoBestaetigen instead.</summary>
        [Obsolete("This property is obsolete. Use IstPositionAutoBestaetigen instead.")]
        public bool IstPalettenPositionAutoBestaetigen { get; set; }
        /// <summary>This property is obsolete. Not used in MDE.Next.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public bool NichtVorhandenePalettenZulaessig { get; set; }
        public bool IstSonderBeleg { get; set; }
        /// <summary>This property is obsolete. Not used in MDE.Next.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public bool IstLagerplatzAenderbar { get; set; }
        /// <summary>This property is obsolete. Not used in MDE.Next.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public bool IstNeuePaletteAnlegenZulaessig { get; set; }
        public bool VorschlagLagerplatz { get; set; }
        /// <summary>This property is obsolete. Not used in MDE.Next.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public int GrundlageID { get; set; } // 0 = ohne, 1 = Allgemein, 2 = Paletten
        public bool IstKommissionierung { get; set; }
        /// <summary>This property is obsolete. Not used in MDE.Next.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public bool IstPalettenFreigabe { get; set; }
        public bool IstDruckQuellPalettenetikett { get; set; }
        /// <summary>This property is obsolete. Use DruckZielPalettenetikettModus instead.</summary>
        [Obsolete("This property is obsolete. Use DruckZielPalettenetikettModus instead.")]
        public bool IstDruckZielPalettenetikett { get; set; }
        /// <summary>This property is obsolete. Not used in MDE.Next.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public bool IstDruckPalettenProtokoll { get; set; }
        public bool IstPPS { get; set; }
        public bool IstPpsRueckmeldung { get; set; }
        /// <summary>This property is obsolete. Not used in MDE.Next.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public bool IstPpsVerladungVK { get; set; }
        public string MdeFolgeBelegart { get; set; }
        /// <summary>This property is obsolete. Not used in MDE.Next.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public bool MitDialogVerfallsdatum { get; set; }
        /// <summary>This property is obsolete. Not used in MDE.Next - configurate user fields in abaMdeBelegartenUserFields.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next - configurate user fields in abaMdeBelegartenUserFields.")]
        public bool MitDialogUserFields { get; set; }
        /// <summary>This property is obsolete. Not used in MDE.Next - supports user fields by default.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next - supports user fields by default.")]
        public bool MitUserFields { get; set; }
        /// <summary>This property is obsolete. Not used in MDE.Next.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public bool IstAktiveCharge { get; set; }
        public int MaxMenge { get; set; }
        /// <summary>This property is obsolete. Use LadungstraegerAbfrageModus instead.</summary>
        [Obsolete("This property is obsolete. Use LadungstraegerAbfrageModus instead.")]
        public bool abaMitLadungstraeger { get; set; }
        /// <summary>This property is obsolete. Not used in MDE.Next.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public bool IstChargenWareneinsatz { get; set; }
        /// <summary>This property is obsolete. Not used in MDE.Next.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public bool IstUnfertigenSollBelegFortsetzen { get; set; }
        /// <summary>This property is obsolete. Use ZeiterfassungModus instead.</summary>
        [Obsolete("This property is obsolete. Use ZeiterfassungModus instead.")]
        public bool IstZeitErfassung { get; set; }
        /// <summary>This property is obsolete. Not used in MDE.Next.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public string InfoLabel1 { get; set; }
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public string InfoField1 { get; set; }
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public bool IstInfoField1Aenderbar { get; set; }
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public string InfoLabel2 { get; set; }
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public string InfoField2 { get; set; }
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public bool IstInfoField2Aenderbar { get; set; }
        /// <summary>This property is obsolete. Not used in MDE.Next.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public bool IstMDEBelegNichtSpeichern { get; set; }
        /// <summary>This property is obsolete. Not used in MDE.Next.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public int PalettenAendern { get; set; } // 0 = NEIN, 1 = Vorbelegt ja, 2 = Auswahl zwischen ja und nein
        /// <summary>This property is obsolete. Not used in MDE.Next.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public bool IstPalettenLagerplatzAktualisieren { get; set; }
        /// <summary>This property is obsolete. Not used in MDE.Next.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public bool IstVerteiltePalettenZusammenfassen { get; set; }
        /// <summary>This property is obsolete. Not used in MDE.Next.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public bool IstSeriennummernInPalettenEinfuegen { get; set; }
        public short IstLagerBestandAnzeigeDialog { get; set; } // 0 = Wars einstellung von mdeListenDaten.Lst - > LagerFindPaletteBas, 1 = Warenbewegung, 2 = Bestandsliste
        /// <summary>This property is obsolete. Not used in MDE.Next.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public bool IstLagerBestandAnzeigeInMengeFeld { get; set; }
        public bool MitPruefungAeltestesVerfallsdatum { get; set; }
        /// <summary>This property is obsolete. Not used in MDE.Next.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public bool MitMHDListeBeiArtikelEingabe { get; set; }
        /// <summary>Destinaton from MadLstListen.Lst</summary>
        public bool? istVerarbeitenNOP { get; set; }
        /// <summary>This property is obsolete. Not used in MDE.Next.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public int? ExportDefinitionId { get; set; }
        /// <summary>Benutzt im Report [/Mde/abaBelegPos]! erst entfernen, falls dort kein Wert mehr erforderlich ist</summary>
        public string DefaultEmpfaenger { get; set; }
        /// <summary>This property is obsolete. Use MengeAenderbarModus instead.</summary>
        [Obsolete("This property is obsolete. Use MengeAenderbarModus instead.")]
        public bool IstMengeArtikelAenderbar { get; set; }
        /// <summary>Destinaton from MadLstListen.Lst</summary>
        public int? PruefPalInBest { get; set; }
        public string DefaultLadungstraeger { get; set; }
        /// <summary>This property is obsolete. Not used in MDE.Next.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public bool MitPalettenPicken { get; set; }
        /// <summary>
        /// Destinaton from MadLstListen.Lst
        /// Benutzen im Report [/Mde/abaBelegPos]! erst entfernen, falls dort kein Wert mehr erforderlich ist
        /// </summary>
        public PalInPalWirkung? PalInPalWirkung { get; set; }
        public bool? MitPalettenSplit { get; set; }
        /// <summary>Destination MadLstListen.Lst</summary>
        public string Command { get; set; }
        public int MengeArt { get; set; }
        public int IstLagerbestandPruefen { get; set; }
        public int? DefaultZiellagerplatzID { get; set; }
        public bool MitUnterschrift { get; set; }
        /// <summary>Destination MadLstListen.Lst</summary>
        public short MitPreis { get; set; }
        /// <summary>This property is obsolete. Use ChargenAnalyseModus instead.</summary>
        [Obsolete("This property is obsolete. Use ChargenAnalyseModus instead.")]
        public bool? MitChargenAnalysen { get; set; }
        /// <summary>This property is obsolete. Not used in MDE.Next.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public bool StammdatenAendern { get; set; }
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public bool PositionMitFarbe { get; set; }
        /// <summary>Destination from MadLstListen.Lst</summary>
        public short? StuecklistenModusPSL { get; set; } // 0 = nicht relevant, 1 = Durchbrechen, 2 = Auffloesen, 3 = Durchbrechen und neuer Beleg, 4 = nur Hauptartikel
        /// <summary>Destination from MadLstListen.Lst</summary>
        public short? StuecklistenModusHSL { get; set; } // s.o.
        /// <summary>Destination from MadLstListen.Lst</summary>
        public short? StuecklistenModusRL { get; set; } // s.o.
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public bool OnlineEtikettierung { get; set; }
        public bool IstSollBeleg { get; set; }
        /// <summary>This property is obsolete. Not used in MDE.Next.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public int SollBelegBrowserID { get; set; }
        public bool IstFalscheArtikelZulaessig { get; set; }
        /// <summary>This property is obsolete. Use SollChargenModus instead.</summary>
        [Obsolete("This property is obsolete. Use SollChargenModus instead.")]
        public int MitSollChargen { get; set; }
        /// <summary>This property is obsolete. Not used in MDE.Next.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public int SelektionSollBelege { get; set; }
        /// <summary>This property is obsolete. Not used in MDE.Next.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public int SelektionSollBelegPositionen { get; set; }
        /// <summary>This property is obsolete. Use SollbelegSperrModus instead.</summary>
        [Obsolete("This property is obsolete. Use SollbelegSperrModus instead.")]
        public bool IstSollbelegNichtSperren { get; set; }
        public bool MitPositionsReferenzen { get; set; }
        public bool IstSollPositionenZusammenfassen { get; set; }
        public int MaxAnzahlPositionen { get; set; }
        public int MinAnzahlPositionen { get; set; }
        public bool GesperrteLagerplaetzeZulaessig { get; set; }
        public short? Reservierung { get; set; }
        public bool IstVersandVK { get; set; }
        /// <summary>This property is obsolete. Not used in MDE.Next.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public short? PpsLagerplatzFestlegen { get; set; }
        public MdeZielbelegFortsetzenModus? ZielbelegFortsetzenModus { get; set; }
        /// <summary>This property is obsolete. Use ZiellagerAbfrageModus instead.</summary>
        [Obsolete("This property is obsolete. Use ZiellagerAbfrageModus instead.")]
        public int MitZielLagerAbfrage { get; set; }
        /// <summary>This property is obsolete. Not used in MDE.Next.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public short? SeriennummernWareneinsatzModus { get; set; }
        public string Beschreibung { get; set; }
        public short? OnlineKommissionierungModus { get; set; }
        public short? AnzeigeGruppe { get; set; }
        public MdeBelegScanMode ScanModus { get; set; }
        /// <summary>This property is obsolete. Not used in MDE.Next.</summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.")]
        public int VersandVKBrowserID { get; set; }
        public MdeOnlineProduktionModus OnlineProduktionModus { get; set; }
        /// <summary>This property is obsolete. Use MengeAenderbarModus instead.</summary>
        [Obsolete("This property is obsolete. Use MengeAenderbarModus instead.")]
        public short MengePalettenAenderbarModus { get; set; }
        /// <summary>
        /// Wird benutzt für Standard SOLL Belege wo Mengen aus Umrechnenfunktionen gescannt werden können z.B. 10 PAL mit je 10 EAN, soll = 100
        /// </summary>
        public short SollVersandeinheitenModus { get; set; }
        public short SollSeriennummernModus { get; set; }
        public string BerichtMdebeleg { get; set; }
        public short LosgroesseModus { get; set; }
        /// <summary>Die Toleranzprüfung</summary>
        public short ToleranzPruefung { get; set; }
        public short ToleranzModus { get; set; }
        public short? ArtikelZuLagerplatzModus { get; set; }
        public MdeSollbelegSperrModus? SollbelegSperrModus { get; set; }
        public short MengeAenderbarModus { get; set; }
        public bool IstPositionAutoBestaetigen { get; set; }
        public string BerichtMdeProtokoll { get; set; }
        public short FreigabeStatusZulaessigModus { get; set; }
        public BerichtMdeProtokollDruckModus? BerichtMdeProtokollDruckModus { get; set; }
        public short? ChargenAnalysenModus { get; set; }
        public short? ZeiterfassungModus { get; set; }
        public short? MengenVorschlagModus { get; set; }
        public string SollbelegView { get; set; }
        public short? ZiellagerAbfrageModus { get; set; } //Mandantenabhängig MitZielLagerAbfrage - 0 = Nie Abfragen, 1 = Abfragen wenn nicht in Auftrag, 2 = Immer abfragen
        ///<summary>
        /// Abfrage Collippflicht ?
        /// 0 = nie Prüfen 
        /// 1 = Prüfen und Fehlermeldung ausgeben 
        /// 2 = Prüfen und MDE-Benutzer auffordern Coll auszusortieren
        ///</summary>
        public short? Collipflicht { get; set; }
        public int? DefaultEntnahmeLagerplatzID { get; set; }
        public string LabelCaptionSearchField { get; set; }
        public short SollChargenModus { get; set; }  // (0 = Nie, 1 = Nur sollchargen zulässig, 2 = muss gepickt werden)
        public short MultiBelegModus { get; set; }
        public short LadungstraegerAbfrageModus { get; set; }
        public short LadungstraegerAbfrageModusPosition { get; set; }
        public bool? IstEmpfaengerAutoBestaetigen { get; set; }
        public string PositionInfoDetailAnzeige { get; set; }
        public string BelegInfoDetailAnzeige { get; set; }
        public short? OnlinekommissionierungMasterModus { get; set; }
        public short? ChargenpflichtModus { get; set; }
        public short? NachweispflichtModus { get; set; }
        public short? DruckZielPalettenetikettModus { get; set; }
        public short OnlineAbfBelegModus { get; set; }
        public short OnlineAbfBelegModusTage { get; set; }

        /// <summary>
        /// Computed from the flags and never persisted; SqlIgnoreProperty keeps it out of generated
        /// SQL.
        /// </summary>
        [SqlIgnoreProperty]
        public MdeBildVerursacherTyp BildVerursacherTyp
        {
            get 
            {
                // The checks run in a fixed order and the first match wins. A type flagged both
                // IstVKBeleg and IstEKBeleg counts as Verkauf, and IstPPS takes precedence over
                // the warehouse flags.
                if (IstVKBeleg)
                    return MdeBildVerursacherTyp.Verkauf;
                else if (IstEKBeleg)
                    return MdeBildVerursacherTyp.Einkauf;
                else if (IstPPS)
                    return MdeBildVerursacherTyp.Produktion;
                else if (IstLagerbewegung || IstLagerumbuchung)
                    return MdeBildVerursacherTyp.Lager;
                else
                    return MdeBildVerursacherTyp.Sonstiges;
            } 
        }
    }

    /// <summary>
    /// Data access for abaMdeBelegarten. All reads use readuncommitted, so they can see uncommitted
    /// rows from other transactions.
    /// </summary>
    public static class MdeBelegartData
    {
		// For Test and migration tool.
		private static string _table;

		/// <summary>Liest alle Belegarten mit allen Spalten</summary>
		/// <param name="conn">Datenbank Verbindung.</param>
		/// <param name="trans">Ist die Datenbank Verbindung in einer Transaktion, dann diesen hier übergeben.</param>
		public static Dictionary<string, MdeBelegart> Get(IDbConnection conn, IDbTransaction trans, bool cache)
		{
			// The table name comes from the static _table when set, otherwise abaMdeBelegarten.
			// _table is only written by the single-item Get, so after one call with another table
			// every later call to this overload reads that table too, across all callers. The
			// cache flag is not evaluated here; every call runs the query again.
			var sql = @"select * from " + (!string.IsNullOrWhiteSpace(_table) ? _table : "abaMdeBelegarten") + @" with (readuncommitted) ";
			// ToDictionary throws on a duplicate or null Kennzeichen, so the whole read fails if
			// the table holds one. Keys keep the case stored in the database, and lookups by key
			// are case-sensitive.
			var	result = conn.Query<MdeBelegart>(sql, transaction: trans, buffered: true)
				.ToDictionary(b => b.Kennzeichen, b => b);
			return result;
		}

		/// <summary>Liest eine (bestimmte) Belegart mit allen Spalten.</summary>
		/// <param name="conn">Datenbank Verbindung.</param>
		/// <param name="trans">Ist die Datenbank Verbindung in einer Transaktion, dann diesen hier übergeben.</param>
		/// <param name="mdeBelegKennzeichen">Der gewünschte mdeBelegKennzeichen</param>
		public static MdeBelegart Get(IDbConnection conn, IDbTransaction trans, string mdeBelegKennzeichen, bool cache = true, string table = "abaMdeBelegarten")
		{
			if (!string.IsNullOrWhiteSpace(table))
				_table = table;

			// The table parameter only overwrites _table when it is non-blank, so passing null or
			// blank keeps whatever table an earlier call set.
			var belegarten = Get(conn, trans, cache);

			// An unknown Kennzeichen raises a plain Exception with the ErrorInitBelegart text
			// rather than returning null. Callers must catch it or check the code beforehand.
			if (belegarten.ContainsKey(mdeBelegKennzeichen))
				return belegarten[mdeBelegKennzeichen];
			else
				throw new Exception(string.Format(belnetor.Mde.Properties.Resources.ErrorInitBelegart, mdeBelegKennzeichen));
		}


		/// <summary>Speichert übergebene MdeBelegart in abaMdeBelegarten</summary>
		/// <param name="conn">Datenbank Verbindung.</param>
		/// <param name="trans">Ist die Datenbank Verbindung in einer Transaktion, dann diesen hier übergeben.</param>
		/// <param name="item">Die Belegart.</param>
		public static void Save(IDbConnection conn, IDbTransaction trans, MdeBelegart item)
		{
			// Builds an upsert keyed on Kennzeichen, so saving an existing Kennzeichen overwrites
			// that row and a new one inserts it. The column list comes from MdeBelegart, so
			// properties marked SqlIgnoreProperty, such as BildVerursacherTyp, are not written.
			var sql = SqlBuilder.GetSqlUpsertString<MdeBelegart>(conn, trans, "abaMdeBelegarten", "Kennzeichen = @Kennzeichen");
			conn.Execute(sql, item, trans);
		}

        /// <summary>
        /// Writes only this one column for the given Kennzeichen and leaves every other setting
        /// untouched. An unknown Kennzeichen updates no row and raises no error.
        /// </summary>
        public static void UpdateDruckZielPalettenetikettModus(IDbConnection conn, IDbTransaction trans, MdeBelegart item)
		{
			var sql = @"update abaMdeBelegarten set DruckZielPalettenetikettModus = @DruckZielPalettenetikettModus where Kennzeichen = @Kennzeichen";
			conn.Execute(sql, new { item.Kennzeichen, item.DruckZielPalettenetikettModus}, trans);
		}

		public static void UpdateFreigabeStatusZulaessig(IDbConnection conn, IDbTransaction trans, MdeBelegart item)
		{
			var sql = @"update abaMdeBelegarten set FreigabeStatusZulaessigModus = @FreigabeStatusZulaessigModus where Kennzeichen = @Kennzeichen";
			conn.Execute(sql, new { item.Kennzeichen, item.FreigabeStatusZulaessigModus }, trans);
		}

		public static void UpdateMengenVorschlagModus(IDbConnection conn, IDbTransaction trans, MdeBelegart item)
		{
			var sql = @"update abaMdeBelegarten set MengenVorschlagModus = @MengenVorschlagModus where Kennzeichen = @Kennzeichen";
			conn.Execute(sql, new { item.Kennzeichen, item.MengenVorschlagModus }, trans);
		}

		/// <summary>Liest die Kennzeichen aller Soll-Belegarten ohne * in Großschreibung und gibt die zurück, die in mdeBelegarten enthalten sind.</summary>
		/// <param name="conn">Datenbank Verbindung.</param>
		/// <param name="trans">Ist die Datenbank Verbindung in einer Transaktion, dann diesen hier übergeben.</param>
		public static List<string> ValidateMdeBelegart(IDbConnection conn, IDbTransaction trans, List<string> mdeBelegarten)
		{
			// Only target-document types whose code has no asterisk are kept, and they are
			// upper-cased before the comparison. The input list must therefore be upper-case too;
			// for example "ab" in mdeBelegarten never matches a stored "AB".
			List<string> belegarten = Get(conn, trans, true)
				.Where(b => b.Value.IstSollBeleg && !b.Value.Kennzeichen.Contains("*"))
				.Select(b => b.Value.Kennzeichen.ToUpper())
				.ToList();

			// Result order follows the dictionary order of the database read, not the order of
			// mdeBelegarten. Duplicates in the input do not multiply the output.
			return belegarten
				.Where(b => mdeBelegarten.Contains(b))
				.ToList();
		}
	}

	public static class MdeBelegartenFreigabeEinstellungenArtikelData
	{
		static List<MdeBelegartenFreigabeEinstellungenArtikelItem> _items;
		static bool _getInitialized;
		static short _getManId;
		static string _getKennzeichen;

		public static IEnumerable<MdeBelegartenFreigabeEinstellungenArtikelItem> Get(IDbConnection conn, IDbTransaction trans, short manId, string kennzeichen)
		{
			// The last call's result is kept and returned again while manId and kennzeichen stay
			// the same; rows changed in the database afterwards are not seen in that case.
			if (_getInitialized && _getManId == manId && _getKennzeichen == kennzeichen)
				return _items;

			_items = new List<MdeBelegartenFreigabeEinstellungenArtikelItem>();

			// Missing group, article and Kennzeichen become '*' as wildcards; the group falls back
			// to the article's own group from ELBELORArtikel. Only rows with Aktiv = -1 are read, and
			// only those for this Kennzeichen or for '*'.
			var sql = @"select m.Aktiv, isnull(isnull(m.Artikelgruppe, a.Artikelgruppe), '*') as Artikelgruppe, isnull(m.Artikelnummer, '*') as Artikelnummer, m.AuspraegungId, m.ID, isnull(m.Kennzeichen, '*') as Kennzeichen, m.Kommentar, m.Mandant, m.Modus " +
						"from abaMdeBelegartenFreigabeEinstellungenArtikel m with(readuncommitted) " +
						"left join ELBELORArtikel a with(readuncommitted) on a.Mandant = m.Mandant and a.Artikelnummer = m.Artikelnummer " +
						"where m.Mandant = @manId and isnull(m.Aktiv, 0) = -1 and isnull(m.Kennzeichen, '*') in ('*', @kennzeichen)";
			var values = conn.Query<MdeBelegartenFreigabeEinstellungenArtikelItem>(sql, new {manId, kennzeichen}, transaction: trans, buffered: true);
			foreach (var v in values)
				_items.Add(v);

			// The flag is set only after the query succeeds, so a failed query leaves the next
			// call to try again.
			_getManId = manId;
			_getKennzeichen = kennzeichen;
			_getInitialized = true;
			return _items;
		}
	}

	/// <summary>
	/// One article approval rule; '*' in Kennzeichen, Artikelgruppe or Artikelnummer matches any
	/// value.
	/// </summary>
	public class MdeBelegartenFreigabeEinstellungenArtikelItem
	{
		public string Kennzeichen { get; set; }
		public short? Mandant { get; set; }
		public string Artikelgruppe { get; set; }
		public string Artikelnummer { get; set; }
		public string AuspraegungId { get; set; }
		public MdeFreigabeModusArtikel Modus { get; set; }
		public bool Aktiv { get; set; }
		public string Kommentar { get; set; }
	}
}
