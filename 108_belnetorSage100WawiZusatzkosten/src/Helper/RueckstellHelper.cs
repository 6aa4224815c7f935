namespace belnetor.Sage100.Wawi.Zusatzkosten.Helper
{
	using Entities;
	using Extensions;
	using Renlarex.Core.Tools;
	using Renlarex.OfficeLine.Data;
	using Renlarex.OfficeLine.Engine;
	using Renlarex.OfficeLine.Pelriro.Buchungsautomat;
	using Renlarex.OfficeLine.Shared;
	using Renlarex.OfficeLine.Wawi.BelegEngine;
	using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Text;

	/// <summary>
	/// Zusatzkosten - Bildung der Rückstellungen (Funktionen).
	/// </summary>
	public class RueckstellHelper : IDisposable
	{
		#region Felder

        private ApplicationStateInfo _errors;
        private string _sessionName;
        private List<BuchungContainer> _listTransactions;
        private readonly IList<RueckstellungsOpContainer> _listZkRueckstellungsOp;
        private readonly IList<RueckstellungsBuchungContainer> _listZkRueckstellungsBuchungen;
		private bool _disposedValue;

		#endregion

		#region Konstruktor

		/// <summary>
		/// Initializes a new instance of the <see cref="RueckstellHelper"/> class.
		/// </summary>
		public RueckstellHelper()
		{
			_listTransactions = new List<BuchungContainer>();
			_listZkRueckstellungsOp = new List<RueckstellungsOpContainer>();
			_listZkRueckstellungsBuchungen = new List<RueckstellungsBuchungContainer>();
		}

		#endregion

		#region Eigenschaften

		private static short FibuSitzungsTypId
		{
			// The session type comes from a resource string. A value that is not a valid short
			// throws on every access.
			get { return Convert.ToInt16(Properties.Resources.FibuSitzungsTyp); }
		}

		/// <summary>
		/// Holt oder setzt die letzten Fehler.
		/// </summary>
		public ApplicationStateInfo Errors
		{
			// Errors is created on first access, so it is never null. Assigning null just causes a
			// fresh instance on the next read.
			get { return _errors ?? (_errors = new ApplicationStateInfo()); }
			set { _errors = value; }
		}

		/// <summary>
		/// Holt die gemerkten buchhalterischen Buchungen.
		/// </summary>
		public List<BuchungContainer> ListTransactions
		{
			get { return _listTransactions; }
		}

        /// <summary>
        /// Holt die gemerkten Rückstellungs-OPs.
        /// </summary>
        public IList<RueckstellungsOpContainer> ListZkRueckstellungsOp
        {
            get { return _listZkRueckstellungsOp; }
        }

        /// <summary>
        /// Holt die gemerkten Rückstellungs-Buchungen.
        /// </summary>
        public IList<RueckstellungsBuchungContainer> ListZkRueckstellungsBuchungen
        {
            get { return _listZkRueckstellungsBuchungen; }
        }

		/// <summary>
		/// Holt oder setzt den Namen der Belnetor-Sitzung für die Buchungen.
		/// </summary>
		public string SessionName
		{
			get { return _sessionName; }
			set { _sessionName = value; }
		}

		#endregion

		#region Methoden

		#region Public

		/// <summary>
		/// Zusatzkosten - Bildung der Rückstellungen.
		/// </summary>
		/// <param name="man">Aktueller Mandant.</param>
		/// <param name="beleg">Aktueller Beleg.</param>
		public void CreateRueckstellungen(Mandant man, Beleg beleg)
		{
			try
			{
				// Abbruch falls die Belegart nicht im Rückstellungsmodus ist.
				if (BasicFunctions.GetBelegartZusatzkostenRueckstellungenModus(man, beleg.Belegart.Kennzeichen, beleg.Erfassungsart) == ZkEnum.ZusatzkostenBelegartRueckstellungenModus.BelegartOhneRueckstellungen) return;

				// ListTransactions & Liste für ZkRueckstellungsOp und ZkRueckstellungsBuchungen zurücksetzen um die Zusatzkostenliste neu zu erstellen.
				if (ListTransactions.Count > 0) ListTransactions.Clear();
                // The queues from a previous run are cleared first; otherwise their entries would
                // be saved again with this document.
                if (ListZkRueckstellungsOp.Count > 0) ListZkRueckstellungsOp.Clear();
				if (ListZkRueckstellungsBuchungen.Count > 0) ListZkRueckstellungsBuchungen.Clear();

				// ZK-Liste und List auf Rückstellungen filtern.
				ZusatzkostenCollection zusatzkosten = BasicFunctions.GetBelegZusatzkosten(man, beleg);
				// Lines with a zero amount are left out here, so they receive no new accrual.
				IList<ZusatzkostenItem> zk = zusatzkosten.Where(x => x.ZusatzkostenArt.MitRueckstellung && x.GesamtBetragEw != decimal.Zero).ToList();

				// Alle Zeilen auf Rückstellungsbuchungen prüfen und buchen.
				foreach (ZusatzkostenItem zkItem in zk)
				{
					// Falls bereits eine ZK-Rückstellungs-Buchung besteht, deren ID zurücksetzen.
					if (zkItem.RueckstellungId > 0)
					{
						if (RueckstellungsBuchungExists(man, zkItem.RueckstellungId, false))
						{
						}
						// Any earlier accrual booking Id is replaced with -1. The new Id is
						// written when the transactions are saved.
						zkItem.RueckstellungId = -1;
					}

					// Prüfen ob Kreditor vorhanden ist.
					if (string.IsNullOrWhiteSpace(zkItem.Kreditor))
					{
						// Lines without a creditor get neither an accrual booking nor a
						// general-ledger booking.
						continue;
					}

					// Rückstellungsbuchungen anlegen.
					CreateRueckstellungsBuchung(man, beleg, zkItem);

					// Falls der Belegartenmodus die Fibu-Rückstellungsbuchungen nicht sperrt wird die Fibu-Transaktion angelegt.
					if (BasicFunctions.GetBelegartZusatzkostenRueckstellungenModus(man, beleg.Belegart.Kennzeichen, beleg.Erfassungsart) == ZkEnum.ZusatzkostenBelegartRueckstellungenModus.BelegartMitFibuRueckstellungen)
					{
						// Falls bereits eine ZK-Rückstellungs-Fibu-Buchung besteht, deren TAN zurücksetzen.
						if (zkItem.FibuTan > 0)
						{
							if (FibuBuchungExists(man, zkItem.FibuTan))
							{
							}
							zkItem.FibuTan = -1;
						}

						// Prüfen ob Sachkonto und Gegenkonto vorhanden sind. Falls nicht kann aber die Buchung der Zusatzkosten durchgeführt werden.
						if (string.IsNullOrWhiteSpace(zkItem.ZusatzkostenArt.Sachkonto) || string.IsNullOrWhiteSpace(zkItem.ZusatzkostenArt.Gegenkonto))
						{
							// Missing accounts skip only the general-ledger booking. The accrual
							// booking for this line is already queued.
							continue;
						}

						// Fibubuch: Sachkonto- und Gegenkonto sind vorhanden UND bei der Kreditorenrückstellung IST keine ZK-Fibu-Buchung vorhanden?
						if (zkItem.FibuTan > 0)
						{
							continue;
						}
						// Fibu-Rückstellungsbuchung anlegen.
						CreateFibuRueckstellung(man, beleg, zkItem);
					}
				}

				// Transaktionen mit den ermittelten Daten schreiben.
				if (ListTransactions.Count > 0 || ListZkRueckstellungsBuchungen.Count > 0) SaveTransactions(man, beleg, true, false, false);
			}
			catch (Exception ex)
			{
				Errors.AppendException(ex);
				Integration.Logging.TraceLog.LogException(ex);
				throw;
			}
		}

		/// <summary>
		/// Zusatzkosten - Rücknahme der Rückstellungen.
		/// </summary>
		/// <param name="man">Aktueller Mandant.</param>
		/// <param name="beleg">Aktueller Beleg.</param>
		/// <param name="zk">Die gefilterte Liste der Zusatzkosten.</param>
		/// <param name="updateBelegZk">if set to <c>true</c> [update beleg zk].</param>
		public void DeleteRueckstellungen(Mandant man, Beleg beleg, ZusatzkostenCollection zk, bool updateBelegZk)
		{
			if (zk == null) throw new ArgumentNullException("zk");
			try
			{
				// Abbruch falls die Belegart nicht im Rückstellungsmodus ist.
				if (BasicFunctions.GetBelegartZusatzkostenRueckstellungenModus(man, beleg.Belegart.Kennzeichen, beleg.Erfassungsart) == ZkEnum.ZusatzkostenBelegartRueckstellungenModus.BelegartOhneRueckstellungen) return;

				// ListTransactions & Liste für ZkRueckstellungsBuchungen zurücksetzen um die Zusatzkostenliste neu zu erstellen.
				if (ListTransactions.Count > 0) ListTransactions.Clear();
                if (ListZkRueckstellungsOp.Count > 0) ListZkRueckstellungsOp.Clear();
				if (ListZkRueckstellungsBuchungen.Count > 0) ListZkRueckstellungsBuchungen.Clear();

				// ZK-Liste und List auf Rückstellung filtern.
				IList<ZusatzkostenItem> zkList = zk.Where(x => x.ZusatzkostenArt.MitRueckstellung).ToList();

				// Alle Zeilen auf Rückstellungsbuchungen prüfen und stornieren. 
				foreach (ZusatzkostenItem zkItem in zkList)
				{
					// Unlike creation, lines are not filtered on amount here, so lines whose
					// amount has dropped to zero still have their earlier bookings reversed.
					if (zkItem.RueckstellungId > 0)
					{
						DeleteRueckstellung(man, beleg, zkItem);
					}
					if (BasicFunctions.GetBelegartZusatzkostenRueckstellungenModus(man, beleg.Belegart.Kennzeichen, beleg.Erfassungsart) == ZkEnum.ZusatzkostenBelegartRueckstellungenModus.BelegartMitFibuRueckstellungen)
					{
						// The general-ledger reversal runs only in the mode with general-ledger
						// accruals, even if a TAN is stored.
						if (zkItem.FibuTan > 0) DeleteFibuRueckstellung(man, beleg, zkItem);
					}
				}

				// Transaktionen mit den ermittelten Daten schreiben.
				if (ListTransactions.Count > 0 || ListZkRueckstellungsBuchungen.Count > 0) SaveTransactions(man, beleg, false, true, updateBelegZk);
			}
			catch (Exception ex)
			{
				Errors.AppendException(ex);
				Integration.Logging.TraceLog.LogException(ex);
				throw;
			}
		}

		/// <summary>
		/// Prüft ob ein Fibu-Buchungs-Satz existiert.
		/// </summary>
		/// <param name="man">Aktueller Mandant.</param>
		/// <param name="tan">Transaktionsnummer.</param>
		/// <returns>
		/// true wenn Transaktion vorhanden ist.
		/// </returns>
		public static bool FibuBuchungExists(Mandant man, int tan)
		{
			return DataAccess.RueckstellHelperData.FibuBuchungExists(man, tan);
		}

        /// <summary>
        /// Prüft ob zu einer Fibu-Buchungs-Satz Aufloesungsbuchungen existiert.
        /// </summary>
        /// <param name="man">Aktueller Mandant.</param>
        /// <param name="tan">Transaktionsnummer.</param>
        /// <returns>
        /// true wenn Transaktion vorhanden ist.
        /// </returns>
        public static bool FibuBuchungMitAufloesungsbuchungen(Mandant man, int tan)
        {
            return DataAccess.RueckstellHelperData.FibuBuchungMitAufloesungsbuchungen(man, tan);
        }

		/// <summary>
		/// Prüft ob ein Rückstellungs-Buchungs-Satz existiert.
		/// </summary>
		/// <param name="man">Aktueller Mandant.</param>
		/// <param name="tan">Rückstellungs-Buchungs-Id.</param>
		/// <param name="auchStornierte">Parameter wird ignoriert.</param>
		/// <returns>
		/// true wenn Transaktion vorhanden ist.
		/// </returns>
		/// <remarks>
		/// Parameter wird ignoriert.
		/// </remarks>
		public static bool RueckstellungsBuchungExists(Mandant man, int tan, bool auchStornierte)
		{
			return DataAccess.RueckstellHelperData.RueckstellungsBuchungExists(man, tan, auchStornierte);
		}

		#endregion  // Public

		#region Interne/Private

		/// <summary>
		/// Erstellt einen neuen OP-Rückstellungssatz.
		/// </summary>
		/// <param name="man">Aktueller Mandant.</param>
		/// <param name="beleg">Aktueller Beleg.</param>
		/// <param name="zkItem">Aktuelle Zusatzkosten.</param>
		/// <param name="stornoRueckstellungsOpId">Rückstellungs-OP-Id für Stornierungsbuchung.</param>
		/// <returns>
		/// Neue Buchungszeile und neue Objekte wurden angelegt.
		/// </returns>
		private RueckstellungsOpContainer CreateRueckstellungOp(Mandant man, Beleg beleg, ZusatzkostenItem zkItem, int stornoRueckstellungsOpId)
		{
			try
			{
                string rueckstellungsOpNummer = GetRueckstellungsOpNummer(beleg);
                ZusatzkostenRueckstellungenItem rueckstellungsOp = null;
                RueckstellungsOpContainer rueckstellungsOpContainer;
                if (stornoRueckstellungsOpId > 0)
                {
                    // Prüfen ob RückstellungsOp bereits vorhanden ist, mit der Id aus der Rückstellungsbuchung (ohne holden)
                    rueckstellungsOp = DataAccess.ZusatzkostenRueckstellungenData.Get<ZusatzkostenRueckstellungenItem>(man, stornoRueckstellungsOpId, false);
                    // The open item of a reversal must exist. A missing one aborts with an
                    // exception rather than creating a new open item.
                    if (rueckstellungsOp == null) throw new OfficeLineException(string.Format(Properties.Resources.Buchung_X0_laden_fehlgeschlagen_X1, stornoRueckstellungsOpId, man.ApplicationStateInfo.GetDescriptionSummary()));
                    rueckstellungsOpContainer = new RueckstellungsOpContainer(rueckstellungsOp, zkItem);
                    ListZkRueckstellungsOp.Add(rueckstellungsOpContainer);
                    return rueckstellungsOpContainer;
                }

				// Prüfen ob RückstellungsOp bereits vorhanden ist, mit Kreditor und Rückstellungs-OP-Nummer
				int rueckstellungsOpId = DataAccess.RueckstellHelperData.LookupRueckstellungsOp(man, zkItem.Kreditor, rueckstellungsOpNummer, false);
				if (rueckstellungsOpId > 0) rueckstellungsOp = DataAccess.ZusatzkostenRueckstellungenData.Get<ZusatzkostenRueckstellungenItem>(man, rueckstellungsOpId, false);
				// If no open item is found, a new one is prepared with zero sums and Id 0. It is
				// written to the database only in SaveTransactions.
				if (rueckstellungsOp == null)
				{
					rueckstellungsOp = new ZusatzkostenRueckstellungenItem();
					rueckstellungsOp.Mandant = man.Id;
					rueckstellungsOp.Kreditor = zkItem.Kreditor;
					rueckstellungsOp.RueckstellungsOp = rueckstellungsOpNummer;
					rueckstellungsOp.SRueckstellungsbetrag = decimal.Zero;
					rueckstellungsOp.SAufloesungsbetrag = decimal.Zero;
					rueckstellungsOp.IstAusgebucht = false;
				}
				rueckstellungsOpContainer = new RueckstellungsOpContainer(rueckstellungsOp, zkItem);
				ListZkRueckstellungsOp.Add(rueckstellungsOpContainer);
                return rueckstellungsOpContainer;
            }
			catch (Exception ex)
			{
				Integration.Logging.TraceLog.LogException(ex);
				throw;
			}
		}

        /// <summary>
        /// Holt die Buchzeile zum ZusatzkostenRueckstellungenItem (erstellt einen neuen Satz falls nicht gefunden).
        /// </summary>
        /// <param name="man">Aktueller Mandant.</param>
        /// <param name="beleg">Aktueller Beleg.</param>
        /// <param name="zkItem">Aktuelle Zusatzkosten.</param>
        /// <param name="stornoRueckstellungsOpId">Rückstellungs-OP-Id für Storno.</param>
        /// <returns>
        /// Die Buchungszeile Rückstellungen-OP.
        /// </returns>
        private RueckstellungsOpContainer GetRueckstellungOp(Mandant man, Beleg beleg, ZusatzkostenItem zkItem, int stornoRueckstellungsOpId)
        {
            try
            {
                IList<RueckstellungsOpContainer> rueckstellungsOpContainer;
                if (stornoRueckstellungsOpId > 0)
                {
                    rueckstellungsOpContainer = ListZkRueckstellungsOp.Where(p => p.ZkRueckstellungsOp.Id == stornoRueckstellungsOpId).ToList();
                }
                else
                {
                    // Within one run, cost lines with the same creditor share a single open item,
                    // and the first container found for that creditor is reused. Reversals instead
                    // match by the open item Id stored on the original booking.
                    rueckstellungsOpContainer = ListZkRueckstellungsOp.Where(p => p.ZkRueckstellungsOp.Kreditor == zkItem.Kreditor).ToList();
                }
                if (rueckstellungsOpContainer.Count > 0)
                {
                    return rueckstellungsOpContainer[0];
                }
                return CreateRueckstellungOp(man, beleg, zkItem, stornoRueckstellungsOpId);
            }
			catch (Exception ex)
			{
				Integration.Logging.TraceLog.LogException(ex);
				throw;
			}
		}

		/// <summary>
		/// Erstellt eine neue Rückstellungs-Buchungszeile.
		/// </summary>
		/// <param name="man">Aktueller Mandant.</param>
		/// <param name="beleg">Aktueller Beleg.</param>
		/// <param name="zkItem">Aktuelle Zusatzkosten.</param>
		private void CreateRueckstellungsBuchung(Mandant man, Beleg beleg, ZusatzkostenItem zkItem)
		{
			if (zkItem == null) throw new ArgumentNullException("zkItem");
			try
			{
				// Prüfen ob Rückstelllung aktiv ist.
				if (!zkItem.ZusatzkostenArt.MitRueckstellung) return;

				// Prüfen ob ein Betrag vorhanden ist.
				if (zkItem.GesamtBetragEw == decimal.Zero) return;

				// Buchungstext aufbauen.
				string text = GetBuchungstextFromBeleg(man, beleg, zkItem);

				// Beachtung der Konteninversion.
				string gegenKonto = zkItem.ZusatzkostenArt.Gegenkonto;
				string sachKonto = zkItem.ZusatzkostenArt.Sachkonto;

				// Prüfen ob RückstellungsOp bereits vorhanden ist, mit Rückstellungs-OP-Nummer
				RueckstellungsOpContainer rueckstellungsOpContainer = GetRueckstellungOp(man, beleg, zkItem, 0);
                if (rueckstellungsOpContainer == null) throw new OfficeLineException(25020, string.Format(Properties.Resources.errRueckstellungX0NotFound, GetRueckstellungsOpNummer(beleg)));

				// Buchungszeile für die Rückstellung anlegen.
				ZusatzkostenRueckstellungsBuchungenItem buchung = new ZusatzkostenRueckstellungsBuchungenItem();
				buchung.Mandant = zkItem.MandantId;
				buchung.Kreditor = zkItem.Kreditor;
				// For an open item not yet saved this is 0. SaveTransactions replaces it once the
				// open item has an Id.
				buchung.RueckstellungsOpId = rueckstellungsOpContainer.ZkRueckstellungsOp.Id;
				// The accounts are crossed. The booking's Konto takes the cost type's Gegenkonto,
				// and its Gegenkonto takes the Sachkonto. The general-ledger entry uses the same
				// orientation, with the Gegenkonto on the debit side and the Sachkonto on the
				// credit side.
				buchung.Konto = gegenKonto;
				buchung.Gegenkonto = sachKonto;
				buchung.IstRueckstellung = true;
				buchung.IstAufloesung = false;
				buchung.IstStorniert = false;
				buchung.IstOpAusbuchung = false;
				buchung.Buchungsbetrag = zkItem.GesamtBetragEw;
				buchung.Buchungsdatum = beleg.Belegdatum;
				buchung.Buchungstext = text;
				buchung.Belegtyp = Convert.ToInt16(beleg.Erfassungsart);
				buchung.BelId = beleg.GetHandleOrHandleNew();
				buchung.Belegnummer = beleg.BelegnummerFormatiert;
				buchung.Belegmatchcode = beleg.Matchcode;
				buchung.BelegA0Empfaenger = beleg.A0Konto;
				ListZkRueckstellungsBuchungen.Add(new RueckstellungsBuchungContainer(buchung, rueckstellungsOpContainer.ZkRueckstellungsOp, zkItem));
			}
			catch (Exception ex)
			{
				Errors.AppendException(ex);
				Integration.Logging.TraceLog.LogException(ex);
				throw;
			}
		}

		/// <summary>
		/// Erstellt eine neue Fibu-Rückstellungsbuchung.
		/// </summary>
		/// <param name="man">Aktueller Mandant.</param>
		/// <param name="beleg">Aktueller Beleg.</param>
		/// <param name="zkItem">Aktuelle Zusatzkosten.</param>
		private void CreateFibuRueckstellung(Mandant man, Beleg beleg, ZusatzkostenItem zkItem)
		{
			if (zkItem == null) throw new ArgumentNullException("zkItem");
			try
			{
				// Prüfen ob Rückstellung aktiv ist
				if (!zkItem.ZusatzkostenArt.MitRueckstellung) return;

				// Prüfen ob Sach- und Gegenkonto vorhanden ist
				// sollte auf Modell-Ebene durch MarkConditionErrors bereits geprüft werden
				if (string.IsNullOrWhiteSpace(zkItem.ZusatzkostenArt.Sachkonto)) return;
				if (string.IsNullOrWhiteSpace(zkItem.ZusatzkostenArt.Gegenkonto)) return;

				// Prüfen ob ein Betrag vorhanden ist.
				if (zkItem.GesamtBetragEw == decimal.Zero) return;

				// Belnetor-Sitzung bestimmen.
				if (string.IsNullOrEmpty(SessionName)) SessionName = string.Format(Properties.Resources.FibuSessionName);
				// The session name is taken from the resources on the first general-ledger booking
				// and is then kept for all later ones on this instance.
				int sitzungsHandle = GetSitzungsHandle(man, beleg.Periode, FibuSitzungsTypId, beleg.Belegdatum, GetStandardBuchungskreis(man));

				// Buchungstext aufbauen.
				string text = GetBuchungstextFromBeleg(man, beleg, zkItem);

				// Buchungszeile erstellen.
				Transaktion buchung = CreateFibuTransaction(man, sitzungsHandle, 265, zkItem.ZusatzkostenArt.Gegenkonto, zkItem.ZusatzkostenArt.Sachkonto, zkItem.GesamtBetragEw, beleg.Belegdatum, beleg.Periode,
					beleg.BelegnummerFormatiert, text, true, false, beleg.Kostenstelle, beleg.Kostentraeger, false, true);
				if (buchung == null) return;
				ListTransactions.Add(new BuchungContainer(beleg, buchung, zkItem));
			}
			catch (Exception ex)
			{
				Errors.AppendException(ex);
				Integration.Logging.TraceLog.LogException(ex);
				throw;
			}
		}

		/// <summary>
		/// Erstellt eine neue Fibu-Buchungszeile.
		/// </summary>
		/// <param name="man">Aktueller Mandant.</param>
		/// <param name="sitzungsHandle">Belnetor-Sitzung.</param>
		/// <param name="buchungsAttribut">Belnetor Attribut-Wert.</param>
		/// <param name="ktoSoll">Belnetor Kontonr. Soll.</param>
		/// <param name="ktoHaben">Belnetor Kontonr. Haben.</param>
		/// <param name="buchungsBetrag">Belnetor Buchungsbetrag.</param>
		/// <param name="belegdatum">Belnetor Belegdatum.</param>
		/// <param name="periode">Belnetor Periode.</param>
		/// <param name="belegNummer">Belnetor Belegnummer.</param>
		/// <param name="buchungsText">Belnetor Buchungstext.</param>
		/// <param name="istKostenbuchungSoll">Belnetor Kostenbuchung Soll.</param>
		/// <param name="istKostenbuchungHaben">Belnetor Kostenbuchung Haben.</param>
		/// <param name="kostenstellenNummer">Belnetor Kostenstelle.</param>
		/// <param name="kostentraegerNummer">Belnetor Kostenträger.</param>
		/// <param name="istAkzSoll">Belnetor AKZ-Buchung Soll.</param>
		/// <param name="istAkzHaben">Belnetor AKZ-Buchung Haben.</param>
		/// <returns>
		/// Neue Belnetor Buchungszeile.
		/// </returns>
		internal static Transaktion CreateFibuTransaction(Mandant man, int sitzungsHandle, int buchungsAttribut, string ktoSoll, string ktoHaben, decimal buchungsBetrag, DateTime belegdatum,
			int periode, string belegNummer, string buchungsText, bool istKostenbuchungSoll, bool istKostenbuchungHaben, string kostenstellenNummer, string kostentraegerNummer, bool istAkzSoll, bool istAkzHaben)
		{
			Transaktion buchung = new Transaktion(man);
			buchung.AddNew();
			buchung.Buchung.SitzungsHandle = sitzungsHandle;
			buchung.Buchung.Attribut = buchungsAttribut;
			buchung.Buchung.Status = Convert.ToInt16(Transaktion.BuchungsStatus.Freigegeben);
			buchung.Buchung.Journal = GetStandardBuchungskreis(man);
			buchung.Buchung.Periode = periode;
			buchung.Buchung.BuchungsDatum = belegdatum;
			buchung.Buchung.BelegDatum = belegdatum;
			buchung.Buchung.AdressHandle = 0;
			buchung.Buchung.KontoSoll = man.KontenManager.GetKonto(ktoSoll, Convert.ToInt16(KontoType.PlanKonto));
			buchung.Buchung.KontoHaben = man.KontenManager.GetKonto(ktoHaben, Convert.ToInt16(KontoType.PlanKonto));
			buchung.Buchung.BelegNummer = belegNummer;
			buchung.Buchung.BuchungsText = buchungsText;
			buchung.Buchung.Wkz = man.WaehrungsManager.GetEigenwaehrung(buchung.Buchung.Periode).Wkz;
			buchung.Buchung.BuchungsBetrag = buchungsBetrag;
			// Zero amounts produce no transaction, and the caller treats null as nothing to book.
			if (buchung.Buchung.BuchungsBetrag == decimal.Zero) return null;

			#region CheckManager

			Renlarex.OfficeLine.Engine.PeriodenManager period = man.PeriodenManager;
			if (period != null)
			{
				try
				{
					Renlarex.OfficeLine.Engine.Periode p = period.Perioden[(PeriodenWert)buchung.Buchung.Periode];
					// A locked period is replaced by the next open one; see
					// SetzteNichtGesperrteBuchungsperiodeUndDatum.
					if (p.IsGesperrt) SetzteNichtGesperrteBuchungsperiodeUndDatum(man, buchung.Buchung);
				}
				catch (Exception ex)
				{
					Integration.Logging.TraceLog.LogException(ex);
					throw;
				}
			}

			Waehrung cur = man.WaehrungsManager.WaehrungMandant;
			// Rounding can turn a very small amount into zero, which is rejected again below.
			if (cur != null) buchung.Buchung.BuchungsBetrag = cur.RoundCash(buchung.Buchung.BuchungsBetrag);
			if (buchung.Buchung.BuchungsBetrag == decimal.Zero) return null;

			#endregion CheckManager

			#region Kostenbuchung

			if (istKostenbuchungSoll | istKostenbuchungHaben)
			{
				Kostenbuchung kb;
				// If both flags are set, the cost allocation goes only to the debit side. The
				// allocation always carries the full rounded amount.
				if (istKostenbuchungSoll) kb = buchung.Buchung.KostenBuchungenSoll.Add();
				else kb = buchung.Buchung.KostenBuchungenHaben.Add();
				kb.Betrag = buchung.Buchung.BuchungsBetrag;
				kb.KostenstellenNummer = kostenstellenNummer;
				kb.KostentraegerNummer = kostentraegerNummer;
			}

			#endregion Kostenbuchung

			#region AKZ

			if (istAkzSoll | istAkzHaben)
			{
				AkzPosition akzPos;
				// This uses the same precedence as the cost allocation. The document number serves
				// as the AKZ key, and the full rounded amount is assigned.
				if (istAkzSoll) akzPos = buchung.Buchung.AkzPositionenSoll.Add();
				else akzPos = buchung.Buchung.AkzPositionenHaben.Add();
				akzPos.Akz = belegNummer;
				akzPos.Betrag = buchung.Buchung.BuchungsBetrag;
				akzPos.Wkz = buchung.Buchung.Wkz;
			}

			#endregion AKZ

			return buchung;
		}

		/// <summary>
		/// Storniert eine Rückstellungsbuchung.
		/// </summary>
		/// <param name="man">Aktueller Mandant.</param>
		/// <param name="beleg">Aktueller Beleg.</param>
		/// <param name="zkItem">Aktuelle Zusatzkosten.</param>
		private void DeleteRueckstellung(Mandant man, Beleg beleg, ZusatzkostenItem zkItem)
		{
			if (zkItem == null) throw new ArgumentNullException("zkItem");
			try
			{
				// Nur falls Rückstellung aktiv ist.
				if (!zkItem.ZusatzkostenArt.MitRueckstellung) return;

				// Keine Rückstellung vorhanden.
				if (!(zkItem.RueckstellungId > 0)) return;

				// Prüfen ob die Buchung bereits storniert wurde.
				if (!RueckstellungsBuchungExists(man, zkItem.RueckstellungId, false)) return;
				// Missing or already reversed bookings are skipped silently. Only a failed load
				// after the existence check throws.
				if (RueckstellungsBuchungStorniert(man, zkItem.RueckstellungId)) return;

				// Rückstellungsbuchung laden.
				ZusatzkostenRueckstellungsBuchungenItem buchung = DataAccess.ZusatzkostenRueckstellungsBuchungenData.Get<ZusatzkostenRueckstellungsBuchungenItem>(man, zkItem.RueckstellungId, false);
				if (buchung == null) throw new OfficeLineException(string.Format(Properties.Resources.Buchung_X0_laden_fehlgeschlagen_X1, zkItem.RueckstellungId, man.ApplicationStateInfo.GetDescriptionSummary()));
				if (buchung.IstStorniert) return;

                // Prüfen ob Rückstellung bereits vorhanden ist, mit Rückstellungs-OP aus Rückstellungsbuchung
                RueckstellungsOpContainer rueckstellungsOpContainer = GetRueckstellungOp(man, beleg, zkItem, buchung.RueckstellungsOpId);
                if (rueckstellungsOpContainer == null) throw new OfficeLineException(25020, string.Format(Properties.Resources.errRueckstellungX0NotFound, GetRueckstellungsOpNummer(beleg)));

				// Buchungsposition stornieren.
				buchung.IstStorniert = true;
				// The loaded booking is marked as reversed. Saving it later subtracts its amount
				// from the open item's accrual sum.
				ListZkRueckstellungsBuchungen.Add(new RueckstellungsBuchungContainer(buchung, rueckstellungsOpContainer.ZkRueckstellungsOp, zkItem));
			}
			catch (Exception ex)
			{
				Integration.Logging.TraceLog.LogException(ex);
				throw;
			}
		}

		/// <summary>
		/// Storniert eine Fibu-Rückstellungsbuchung.
		/// </summary>
		/// <param name="man">Aktueller Mandant.</param>
		/// <param name="beleg">Aktueller Beleg.</param>
		/// <param name="zkItem">Aktuelle Zusatzkosten.</param>
		private void DeleteFibuRueckstellung(Mandant man, Beleg beleg, ZusatzkostenItem zkItem)
		{
			if (zkItem == null) throw new ArgumentNullException("zkItem");
			try
			{
				// Nur falls Rückstellung aktiv ist.
				if (!zkItem.ZusatzkostenArt.MitRueckstellung) return;

				// Keine Rückstellung vorhanden.
				if (!(zkItem.FibuTan > 0)) return;

				// Prüfen ob die Buchung in Fibu vorhanden ist.
				if (!FibuBuchungExists(man, zkItem.FibuTan)) return;

				// Fibu-Rückstellungsbuchung stornieren.
				Transaktion fibuBuchung = new Transaktion(man);
				if (fibuBuchung.Load(zkItem.FibuTan))
				{
					// The reversal keeps the document's period but is dated today and carries the
					// formatted document number. A returned TAN of 0 means the reversal failed.
					int tan = fibuBuchung.Reverse(zkItem.FibuTan, 0, beleg.Periode, GetStandardBuchungskreis(man),
						DateTime.Today, DateTime.Today, beleg.BelegnummerFormatiert);
					if (tan == 0) throw new OfficeLineException(string.Format(Properties.Resources.Buchung_X0_stornieren_fehlgeschlagen_X1, zkItem.FibuTan, man.ApplicationStateInfo.GetDescriptionSummary()));
				}
				else throw new OfficeLineException(string.Format(Properties.Resources.Buchung_X0_laden_fehlgeschlagen_X1, zkItem.FibuTan, man.ApplicationStateInfo.GetDescriptionSummary()));
				// The loaded transaction is queued so that SaveTransactions saves it and clears
				// the cost line's TAN.
				ListTransactions.Add(new BuchungContainer(beleg, fibuBuchung, zkItem));
			}
			catch (Exception ex)
			{
				Integration.Logging.TraceLog.LogException(ex);
				throw;
			}
		}

        /// <summary>
        /// Erzeugt eine Rückstellungsop-Nummer (ohne Kreditor) aus Vorgang und Belegnummer.
        /// </summary>
        /// <param name="beleg">Aktueller Beleg.</param>
        /// <returns>
        /// Rückstellungsop-Nummer (als 255-Zeichen-Text für die Tabellenablage).
        /// </returns>
        private string GetRueckstellungsOpNummer(Beleg beleg)
        {
            StringBuilder s = new StringBuilder();
            s.AppendFormat("Vorgang  {0}", beleg.VorgangsHandle);
            s.AppendFormat("; Beleg  {0}", beleg.BelegnummerFormatiert);
            // Existing open items are looked up by creditor and this exact text. Changing the
            // format, including the double spaces, stops matches with items already stored.
            // Example: VorgangsHandle 42 and Belegnummer "1001" give "Vorgang  42; Beleg  1001".
            return s.ToString().Left(255);
        }

		/// <summary>
		/// Erzeugt einen Buchungstext direkt aus dem Beleg und den ZK (in Abhängigkeit der Buchung).
		/// </summary>
		/// <param name="man">Mandant.</param>
		/// <param name="beleg">Beleg.</param>
		/// <param name="zkItem">ZK-Zeile.</param>
		/// <returns>
		/// Buchungstext.
		/// </returns>
		private static string GetBuchungstextFromBeleg(Mandant man, Beleg beleg, ZusatzkostenItem zkItem)
		{
			if (man == null) throw new ArgumentNullException("man");
			if (beleg == null) throw new ArgumentNullException("beleg");
			if (zkItem == null) throw new ArgumentNullException("zkItem");
			string text = string.Format("{0} Kostenart '{1}' {2}", beleg.BelegnummerFormatiert, zkItem.Kostenart, zkItem.ZusatzkostenArt.Bezeichnung);
			// The text is truncated to 255 characters for storage. Example: document "1001",
			// Kostenart "K1" and Bezeichnung "Fracht" give "1001 Kostenart 'K1' Fracht".
			if (text.Length > 255) text = text.Left(255);
			return text;
		}

		/// <summary>
		/// Erzeugt für die Fibu-Rückstellungsbuchungen falls nötig eine Buchungssitzung und holt deren Handle.
		/// </summary>
		/// <param name="man">Mandant.</param>
		/// <param name="periode">Periode.</param>
		/// <param name="typ">Art der Sitzung.</param>
		/// <param name="datum">Datum.</param>
		/// <param name="buchungskreis">Buchungskreis.</param>
		/// <returns>
		/// Sitzungs-Handle.
		/// </returns>
		private int GetSitzungsHandle(Mandant man, int periode, short typ, DateTime datum, short buchungskreis)
		{
			// Only the date part is used, so bookings made at different times on the same day
			// share one session.
			datum = datum.Date;
			int sitzungsHandle = DataAccess.RueckstellHelperData.GetSitzungsHandle(man, typ, SessionName, periode, datum);
			// A value of 0 means no session exists yet for this type, name, period and date. A new
			// one is then created with the user name configured for merchandise postings.
			if (sitzungsHandle == 0)
			{
				Sitzung sitz = new Sitzung(man);
				sitzungsHandle = sitz.GetNewHandle(periode, SessionName, datum, buchungskreis, typ, man.PropertyManager.PropertiesAllUsers.BenutzernameBuchungenWarenwirtschaft, true);
			}
			return sitzungsHandle;
		}

		/// <summary>
		/// Holt den Buchungskreis für die erste Mandanten-Fibu.
		/// </summary>
		/// <param name="man">Mandant.</param>
		/// <returns>
		/// Buchungskreisnummer.
		/// </returns>
		private static short GetStandardBuchungskreis(Mandant man)
		{
			return man.GetStandardJournal(true, false);
		}

		/// <summary>
		/// Setzt "analog" <seealso cref="BuchungWawi.SetzteNichtGesperrteBuchungsperiodeUndDatum"/>.
		/// </summary>
		/// <param name="man">Mandant.</param>
		/// <param name="buchung">Fibu-Buchung.</param>
		internal static void SetzteNichtGesperrteBuchungsperiodeUndDatum(Mandant man, Buchung buchung)
		{
			Renlarex.OfficeLine.Engine.PeriodenManager pm = man.PeriodenManager;
			if (pm == null) return;
			try
			{
				// Check - is selected period vaild (not closed)?
				if (!pm.Perioden[(PeriodenWert)buchung.Periode].IsGesperrt)
				{
					return;
				}
				Renlarex.OfficeLine.Engine.Periode p = pm.Perioden[(PeriodenWert)buchung.Periode];
				// The loop walks forward one period at a time up to the last valid period. The
				// first open period is taken, and the booking date moves to its start; the
				// document date is not changed. If no open period follows, the booking keeps its
				// locked period.
				while (p.PeriodenWert < pm.Perioden.LastValidPeriod.PeriodenWert)
				{
					PeriodenWert pw = pm.PeriodeAdd(1, p.PeriodenWert, true);
					p = pm.Perioden[pw];
					if (!p.IsGesperrt)
					{
						buchung.Periode = p.PeriodenWert.Value;
						buchung.BuchungsDatum = p.Beginn;
						break;
					}
				}
			}
			catch (Exception ex)
			{
				Integration.Logging.TraceLog.LogException(ex);
				throw;
			}
		}

		/// <summary>
		/// Prüft ob die Buchung bereits storniert wurde.
		/// </summary>
		/// <param name="man">Mandant.</param>
		/// <param name="tan">Rückstellungs-Buchungs-Id.</param>
		/// <returns>
		/// true wenn storniert.
		/// </returns>
		private bool RueckstellungsBuchungStorniert(Mandant man, int tan)
		{
			return DataAccess.RueckstellHelperData.RueckstellungsBuchungStorniert(man, tan);
		}

		/// <summary>
		/// Speichert Transaktionen (Rückstellungen in Optima und ggf. Fibu-Buchungen).
		/// </summary>
		/// <param name="man">Mandant.</param>
		/// <param name="beleg">Beleg.</param>
		/// <param name="updateFibuTan">Sollen die Tan in den ZK und Rückstellungsbuchungen aktualisiert werden?</param>
		/// <param name="resetFibuTan">Sollen die Tan zurückgesetzt werden?</param>
		/// <param name="updateBelegZk">if set to <c>true</c> [update beleg zk].</param>
		private void SaveTransactions(Mandant man, Beleg beleg, bool updateFibuTan, bool resetFibuTan, bool updateBelegZk)
		{
			bool errorOcurred = false;
			if (ListTransactions.Count == 0 && ListZkRueckstellungsBuchungen.Count == 0) return;
			try
			{
				try
				{
					// Datenbankverbindung starten
					man.MainDevice.Use2ndConnection = true;
					// The connection settings are changed only for the duration of this
					// transaction and are restored on both the commit and the rollback path.
					man.MainDevice.GenericConnection.BeginTransaction();
					man.MainDevice.ConnectionSettings.NoTimeout = true;
					// The flag is true only while the transaction is open and not yet committed.
					// The finally block rolls back exactly when it is still true, so it must be
					// set after BeginTransaction and cleared only after CommitTransaction.
					errorOcurred = true;

					// Liste der Rückstellungsbuchungen ausgeben.
					foreach (RueckstellungsBuchungContainer zkRueckstellung in ListZkRueckstellungsBuchungen)
					{
						// Bisherige Rückstellungs-ID merken.
						int fibuTanOld = zkRueckstellung.ZkItem.RueckstellungId;

                        // Prüfen ob RückstellungsOp bereits vorhanden ist, mit RückstellungsOpId aus der ZkRueckstellungsbuchung (bei Storno).
                        RueckstellungsOpContainer zkRueckstellungsOp;
                        // A reversal must reach the open item of the original booking. A new
                        // booking gets the open item for its creditor, which is the same cached
                        // instance created when the booking was queued.
                        if (zkRueckstellung.ZkRueckstellungsBuchung.IstStorniert)
                            zkRueckstellungsOp = GetRueckstellungOp(man, beleg, zkRueckstellung.ZkItem, zkRueckstellung.ZkRueckstellungsBuchung.RueckstellungsOpId);
                        else
                            zkRueckstellungsOp = GetRueckstellungOp(man, beleg, zkRueckstellung.ZkItem, 0);
                            
						// Prüfen ob RückstellungsOp neu angelegt wurde "VORAB"
						if (zkRueckstellungsOp.ZkRueckstellungsOp.Id == 0)
						{
							// A new accrual open item has Id 0 until it is saved here. It must be
							// saved before the booking so that its generated Id can be copied into
							// every queued booking that points at it. Otherwise those bookings
							// would be stored with RueckstellungsOpId 0.
							DataAccess.ZusatzkostenRueckstellungenData.Save(man, zkRueckstellungsOp.ZkRueckstellungsOp, false);
							// ID auch im ZkRueckstellungsOp-Container setzen
							UpdateRueckstellungOpId(zkRueckstellungsOp);
						}

						// Rückstellungsdaten sichern
						DataAccess.ZusatzkostenRueckstellungsBuchungenData.Save(man, zkRueckstellung.ZkRueckstellungsBuchung, false);

						// Zusatzkosten-Rückstellungs-Op aktualisieren
						UpdateRueckstellungOpSumme(man, zkRueckstellung);

						// RückstellungsBuchung ID holen.
						int zkRueckstellungsBuchungId = zkRueckstellung.ZkRueckstellungsBuchung.Id;

						// Tan in Belegzeile und Rückstellungsbuchung speichern.
						if (updateFibuTan | resetFibuTan)
						{
							// Buchungs-ID in Belegzeile speichern.
							int rueckstellungsBuchungId = 0;
							// When creating, the new accrual booking Id is written to the cost
							// line. When reversing, 0 is written. Creation passes updateFibuTan
							// and deletion passes resetFibuTan.
							if (updateFibuTan) rueckstellungsBuchungId = zkRueckstellungsBuchungId;
							zkRueckstellung.ZkItem.RueckstellungId = rueckstellungsBuchungId;
							DataAccess.RueckstellHelperData.UpdateBelegZusatzkostenRueckstellungId(man, beleg.GetHandleOrHandleNew(), beleg.Erfassungsart, ZkEnum.SaveMode.Standard, zkRueckstellung.ZkItem.Id,
								rueckstellungsBuchungId);
						}

						// Restore- ID an Zusatzkosten-Zeilen mit der bisherigen ID zurückgeben.
						if (updateBelegZk && fibuTanOld != 0)
						{
							// fibuTanOld holds the cost line's accrual booking Id as read before
							// the update above. The document's cost lines are reloaded, and every
							// line still carrying that old Id gets the new value.
							IList<ZusatzkostenItem> zkRueckstellungsBelegzeilen = BasicFunctions.GetBelegZusatzkosten(man, beleg).Where(p => p.RueckstellungId == fibuTanOld).ToList();
							foreach (ZusatzkostenItem item in zkRueckstellungsBelegzeilen)
							{
								if (item.RueckstellungId != zkRueckstellung.ZkItem.RueckstellungId)
								{
									item.RueckstellungId = zkRueckstellung.ZkItem.RueckstellungId;
								}

							}
						}
					}
					// Update der ggf. ausgebuchten Rückstellungs-Ops
					foreach (RueckstellungsOpContainer rueckstellungsOpContainer in ListZkRueckstellungsOp) UpdateRueckstellungOpIstAusgebucht(man, rueckstellungsOpContainer);

					// Liste der Fibu-Buchungen ausgeben.
					foreach (BuchungContainer fibubuchung in ListTransactions)
					{
						// Bisherige Fibu-Tan merken.
						int fibuTanOld = fibubuchung.ZkItem.FibuTan;

						// Fibu-Buchung speichern.
						int idFibu = fibubuchung.UpdateTransaction();
						// A result of 0 means the transaction was not saved. The mandant's error
						// state is copied to Errors and then cleared so it does not carry over
						// into later operations. The throw then leads to the rollback.
						if (idFibu == 0)
						{
							man.ApplicationStateInfo.CopyTo(Errors);
							man.ApplicationStateInfo.Clear();
							throw new OfficeLineException(Properties.Resources.errBuchungSpeichernFehlgeschlagen);
						}

						// Tan in Belegzeile und Rückstellungsbuchung speichern.
						if (updateFibuTan | resetFibuTan)
						{
							// Fibu-Tan in Belegzeile speichern
							int fibuTan = 0;
							if (updateFibuTan) fibuTan = idFibu;

							// Fibu-Tan in ZK-Zeile ändern
							fibubuchung.ZkItem.FibuTan = fibuTan;
							DataAccess.RueckstellHelperData.UpdateBelegZusatzkostenRueckstellungTan(man, fibubuchung.Beleg.GetHandleOrHandleNew(), fibubuchung.Beleg.Erfassungsart, ZkEnum.SaveMode.Standard, fibubuchung.ZkItem.Id,
								fibuTan);
							// Fibu-TAN im zugehörigen ZkRueckstellungsBuchungen-Container setzen
							foreach (RueckstellungsBuchungContainer zkRueckstellung in ListZkRueckstellungsBuchungen)
							{
								// Accrual bookings and general-ledger bookings are linked by the
								// same ZusatzkostenItem instance, not by Id, so both containers
								// must hold the identical object.
								if (zkRueckstellung.ZkItem == fibubuchung.ZkItem)
								{
									if (zkRueckstellung.ZkRueckstellungsBuchung.FibuTan != fibuTan)
									{
										zkRueckstellung.ZkRueckstellungsBuchung.FibuTan = fibuTan;
										DataAccess.RueckstellHelperData.UpdateRueckstellungsBuchungFibuTan(man, zkRueckstellung.ZkRueckstellungsBuchung.Id, fibuTan, 0, false);
									}
								}
							}
						}

						// Restore- ID an Zusatzkosten-Zeilen mit der bisherigen Tan zurückgeben.
						if (updateBelegZk && fibuTanOld != 0)
						{
							// As above for the general-ledger TAN: every reloaded cost line with
							// the old TAN receives the new one, which is 0 after a reversal.
							IList<ZusatzkostenItem> zkFibuBelegzeilen = BasicFunctions.GetBelegZusatzkosten(man, beleg).Where(p => p.FibuTan == fibuTanOld).ToList();
							foreach (ZusatzkostenItem item in zkFibuBelegzeilen)
							{
								item.FibuTan = fibubuchung.ZkItem.FibuTan;
							}
						}
					}

					// Datenbankverbindung committen
					if (errorOcurred)
					{
						man.MainDevice.GenericConnection.CommitTransaction();
						man.MainDevice.ConnectionSettings.NoTimeout = false;
						man.MainDevice.Use2ndConnection = false;
						errorOcurred = false;
					}
				}
				catch (Exception ex)
				{
					// Exceptions from saving are recorded in Errors and logged but not rethrown.
					// The finally block then rolls back everything written in this call, so
					// callers see the failure only through Errors.
					Errors.AppendException(ex);
					Integration.Logging.TraceLog.LogException(ex);
				}
			}
			finally
			{
				// Datenbankverbindung ggf. zurücksetzen (Rollback aller Änderungen)
				if (errorOcurred)
				{
					man.MainDevice.GenericConnection.RollbackTransaction();
					man.MainDevice.Use2ndConnection = false;
					man.MainDevice.ConnectionSettings.NoTimeout = false;
				}
			}
		}

		/// <summary>
		/// Update RueckstellungsOpId des RueckstellungOp-Containers.
		/// </summary>
		/// <param name="zkRueckstellungsOp">RueckstellungOp-Container.</param>
		private void UpdateRueckstellungOpId(RueckstellungsOpContainer zkRueckstellungsOp)
		{
            // Rückstellungen in Liste herausgesucht
            IList<RueckstellungsBuchungContainer> zkRueckstellungsBuchungen = ListZkRueckstellungsBuchungen.Where(p => p.ZkRueckstellungsOp == zkRueckstellungsOp.ZkRueckstellungsOp).ToList();
			// Matching is by object reference, so every queued booking that shares this open item
			// instance receives the new Id, not only the current one.
			foreach (RueckstellungsBuchungContainer zkRueckstellung in zkRueckstellungsBuchungen) zkRueckstellung.ZkRueckstellungsBuchung.RueckstellungsOpId = zkRueckstellungsOp.ZkRueckstellungsOp.Id;
		}

		/// <summary>
		/// Update der ZK-Rückstellungs-OP-Summe. Es wird nur die im Container enthaltene ZkRueckstellungsbuchung verarbeitet.
		/// </summary>
		/// <param name="man">Mandant.</param>
		/// <param name="zkRueckstellungsBuchung">RückstellungsBuchung-Container.</param>
		private void UpdateRueckstellungOpSumme(Mandant man, RueckstellungsBuchungContainer zkRueckstellungsBuchung)
		{
			try
			{
				// ist Rückstellung?
				if (zkRueckstellungsBuchung.ZkRueckstellungsBuchung.IstRueckstellung)
				{
					// A reversal subtracts the amount the booking once added. Example: an open
					// item with an accrual sum of 100 and a reversed booking of 40 ends at 60. The
					// in-memory sum and the database sum are updated from the same booking.
					if (zkRueckstellungsBuchung.ZkRueckstellungsBuchung.IstStorniert) zkRueckstellungsBuchung.ZkRueckstellungsOp.SRueckstellungsbetrag -= zkRueckstellungsBuchung.ZkRueckstellungsBuchung.Buchungsbetrag;
					else zkRueckstellungsBuchung.ZkRueckstellungsOp.SRueckstellungsbetrag += zkRueckstellungsBuchung.ZkRueckstellungsBuchung.Buchungsbetrag;
				}
				// ist Auflösung?
				else if (zkRueckstellungsBuchung.ZkRueckstellungsBuchung.IstAufloesung)
				{
					if (zkRueckstellungsBuchung.ZkRueckstellungsBuchung.IstStorniert) zkRueckstellungsBuchung.ZkRueckstellungsOp.SAufloesungsbetrag -= zkRueckstellungsBuchung.ZkRueckstellungsBuchung.Buchungsbetrag;
					else zkRueckstellungsBuchung.ZkRueckstellungsOp.SAufloesungsbetrag += zkRueckstellungsBuchung.ZkRueckstellungsBuchung.Buchungsbetrag;
				}

				// Update des Rückstellungs-OP SQL-seitig
				DataAccess.RueckstellHelperData.UpdateZusatzkostenRueckstellungOpSumme(man, zkRueckstellungsBuchung.ZkRueckstellungsOp.Id, zkRueckstellungsBuchung.ZkRueckstellungsBuchung.Buchungsbetrag,
					zkRueckstellungsBuchung.ZkRueckstellungsBuchung.IstRueckstellung, zkRueckstellungsBuchung.ZkRueckstellungsBuchung.IstAufloesung,
					zkRueckstellungsBuchung.ZkRueckstellungsBuchung.IstStorniert, false);
			}
			catch (Exception ex)
			{
				Integration.Logging.TraceLog.LogException(ex);
				throw;
			}
		}

		/// <summary>
		/// Update der ZK-Rückstellungs-OP-Status. Es wird nur die im Container enthaltene ZkRueckstellungsbuchung verarbeitet.
		/// </summary>
		/// <param name="man">Mandant.</param>
		/// <param name="zkRueckstellungsOp">RückstellungsBuchung-Container.</param>
		private void UpdateRueckstellungOpIstAusgebucht(Mandant man, RueckstellungsOpContainer zkRueckstellungsOp)
		{
			try
			{
				DataAccess.RueckstellHelperData.UpdateZusatzkostenRueckstellungOpIstAusgebucht(man, zkRueckstellungsOp.ZkRueckstellungsOp.Id, false);
			}
			catch (Exception ex)
			{
				Integration.Logging.TraceLog.LogException(ex);
				throw;
			}
		}

		#endregion  // Interne/Private

		#endregion

		#region Dispose

		/// <summary>
		/// Releases unmanaged and - optionally - managed resources.
		/// </summary>
		/// <param name="disposing"><c>true</c> to release both managed and unmanaged resources; <c>false</c> to release only unmanaged resources.</param>
		protected virtual void Dispose(bool disposing)
		{
			if (!_disposedValue)
			{
				if (disposing)
				{
					if (_errors != null)
					{
						_errors.Clear();
						_errors = null;
					}
					if (_listTransactions != null)
					{
						_listTransactions.Clear();
						// After disposal ListTransactions returns null, so the instance cannot be
						// used for further runs.
						_listTransactions = null;
					}
				}
			}
			// The instance is marked disposed even when called with disposing false.
			_disposedValue = true;
		}

		/// <summary>
		/// Releases all resources used by this <see cref="RueckstellHelper"/> class.
		/// </summary>
		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		#endregion
	}
}
