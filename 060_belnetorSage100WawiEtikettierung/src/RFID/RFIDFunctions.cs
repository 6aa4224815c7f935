using System;

using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Data;
using Renlarex.Core.Tools;

using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Logging;
using belnetor.OfficeLine.Integration;

using belnetor.Sage100.Wawi.Etikettierung.Properties;

namespace belnetor.Sage100.Wawi.Etikettierung.RFID
{
	/// <summary>
	/// Allgemeiner RFID Helper - kümmert sich um die Integration der verschiedenen RFID Reader
	/// </summary>
	public class RFIDFunctions
	{
		#region Constanten

		public const Int16 AnzahlVersucheBeiFehler = 100;

		#endregion

		#region Member

		// Mandant #
		private Mandant _mandant;

		// Artikel #
		private string _artikelnummer;

		// RFIDReader Herkunft Hersteller #
		private RFIDReaderHersteller _hersteller;

		// RFIDReader Anschlussart #
		private RFIDReaderAnschluss _anschluss;

		// RFDReader Schnittstelle #
		private string _port;

		// SGTIN #
		private string _sgtin;

		// Reader zur Zeit belegt #
		private bool _isBusy;

		// Anzahl der zu schreibenden Etiketten #
		private Int16 _etikettenZuSchreiben;

		// Anzahl der geschriebenen Etiketten #
		private Int16 _etikettenBeschrieben;

		// Aufgetretene Fehler #
		private ApplicationStateInfo _errors;

		// Instanz Reader-Konkretisierung (Metratec, CAEN, etc.)
		private dynamic _readerClass;

		#endregion

		#region Properties

		public Mandant Mandant
		{
			get { return _mandant; }
		}

		public string Artikelnummer
		{
			get { return _artikelnummer; }
		}

		public RFIDReaderHersteller Hersteller
		{
			get { return _hersteller; }
		}

		public RFIDReaderAnschluss Anschluss
		{
			get { return _anschluss; }
		}

		public string Port
		{
			get { return _port; }
		}

		public string SGTIN
		{
			get { return _sgtin; }
		}

		public bool IsBusy
		{
			get { return _isBusy; }
		}

		public Int16 EtikettenZuSchreiben
		{
			get { return _etikettenZuSchreiben; }
		}

		public Int16 EtikettenBeschrieben
		{
			get { return _etikettenBeschrieben; }
			set { _etikettenBeschrieben = value; }
		}

		public ApplicationStateInfo Errors
		{
			get
			{
				if (_errors == null)
					_errors = new ApplicationStateInfo();
				return _errors;
			}
		}

		#endregion

		/// <summary>
		/// Konstruktor für den RFID-Helper
		/// </summary>
		/// <param name="mandant">Übergabe, wir brauchen hier die ID!</param>
		public RFIDFunctions(Mandant mandant)
            : this(mandant, "", null)
        {
        }

		public RFIDFunctions(Mandant mandant, string artikelnummer, ApplicationStateInfo errors)
		{
            _mandant = mandant;
			if (_mandant == null)
				throw new ArgumentNullException("Mandant");

			_artikelnummer = artikelnummer;
			_errors = errors;
			if (_errors == null)
				_errors = new ApplicationStateInfo();

			// Einstellungen lesen #
            _hersteller = (RFIDReaderHersteller)ConversionHelper.ToInt16(_mandant.PropertyManager.GetValue(250200318));
            _anschluss = (RFIDReaderAnschluss)ConversionHelper.ToInt16(_mandant.PropertyManager.GetValue(250200316));
			_port = ConversionHelper.ToString(_mandant.PropertyManager.GetValue(250200317));

			// RFID Reader Instanz mit Hersteller erzeugen #
			try
			{
				// An unknown vendor leaves _readerClass null, so later calls on it throw and are
				// recorded as errors in those methods' catch blocks.
				switch (_hersteller)
				{
					case RFIDReaderHersteller.CAEN:
						// The driver receives this helper so it can read Port, Anschluss and the
						// label counters.
						_readerClass = ObjectFactory.Create("belnetor.Sage100.Wawi.Etikettierung, belnetor.Sage100.Wawi.Etikettierung.RFID.CAEN", new Object[] { this });
						break;

					case RFIDReaderHersteller.metraTec:
						_readerClass = ObjectFactory.Create("belnetor.Sage100.Wawi.Etikettierung, belnetor.Sage100.Wawi.Etikettierung.RFID.metraTec", new Object[] { this });
						break;
				}
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				_errors.AppendError(25020, Resources.ErrRFIDReaderInit);
			}
		}

		/// <summary>
		/// RFID Reader - Anzahl zu schreibender Etiketten
		/// </summary>
		/// <param name="etikettenZuSchreiben">Auftrag Mengen</param>
		public void SetzteAnzahlEtikettenZuSchreiben(Int16 etikettenZuSchreiben)
		{
			_etikettenZuSchreiben = etikettenZuSchreiben;
		}
		    
		/// <summary>
		/// Schreibvorgang EPC-Etiketten anstoßen
		/// </summary>
		public void Write()
		{
			// Errors from earlier calls, including init errors, are discarded here; an errors
			// object passed to the constructor no longer sees what happens in Write.
			_errors = new ApplicationStateInfo();

			try
			{
				_isBusy = true;

				_readerClass.Write();
			}
			catch (Exception e)
			{
				TraceLog.LogException(e);
				_errors.AppendError(25020, Resources.ErrRFIDWrite);
			}
			finally
			{
				// Resets the busy flag even when the driver fails.
				_isBusy = false;
			}
		}

		#region Private / Protected Methods
        
		/// <summary>
		///  Reader Treiber öffnen
		/// </summary>
		public void ConnectReader()
		{
			try
			{
				_readerClass.connectReader();
			}
			catch (Exception e)
			{
				TraceLog.LogException(e);
				_errors.AppendError(25020, Resources.ErrRFIDReaderConnect);
			}
		}

		/// <summary>
		/// Reader Treiber schließen
		/// </summary>
		public void CloseReader()
		{
			try
			{
				_readerClass.closeReader();
			}
			catch (Exception e)
			{
				TraceLog.LogException(e);
				_errors.AppendError(25020, Resources.ErrRFIDReaderConnect);
			}
		}

		/// <summary>
		/// SGTIN erstellen und vorformatieren (Header, PartitionID) #
		/// </summary>
		public void BuildSGTIN()
		{
			// Header Konstantenwert #
			string header = "00110000";

			// PartitionID Konstantenwert #
			string partitionId = "011";

			// Filter Konstantenwert #
			string filter = "101";

			// Variablen #
			string companyPrefix;
			string itemReference;
			string serial;
			string sgtin = string.Empty;

			try
			{
				// Artikel Seriennummer aus der Datenbank lesen #
				IGenericCommand cmd = _mandant.MainDevice.GenericConnection.CreateCommand(GenericCommandType.StoredProcedure, "dbo.spAbaSGTIN", true);
				cmd.AppendInParameter("Mandant", _mandant.Id.GetType(), _mandant.Id);
				cmd.AppendInParameter("Artikel", _artikelnummer.GetType(), _artikelnummer.ToString());
				cmd.AppendOutParameter("Serial", this.GetType());
				cmd.ExecuteNonQuery();

				// Serial sieht so aus xyzab (bugfix 12-March-2008 04:16PM) # 
				int serialNumber = ConversionHelper.ToInt32(ConversionHelper.ToInt32(cmd.GetParameterValue("Serial")).ToString("d12"));

				// Serialnumber in Binär konvertieren #
				serial = valueToBinary(serialNumber, 38);

				// EAN-Nummer nach Artikelnummer lesen #
				string query = String.Format("Mandant = {0} AND Artikelnummer = {1} AND AuspraegungID = {2}", _mandant.Id, SqlStrings.ToSqlString(_artikelnummer), 0);
				string EANNummer = ConversionHelper.ToString(_mandant.MainDevice.Lookup.GetValue("EANNummer", "ELBELORArtikelVarianten", query));

				// Aufbau der DecNumber zur CompanyPrefix und der ItemReference von der EAN Num getrennt in 24 und 20 Stellen, von ganz links #

				// CompanyPrefix #
				companyPrefix = valueToBinary(ConversionHelper.ToInt32(EANNummer.Substring(0, 7)), 24);

				// ItemReference #
				itemReference = "0" + EANNummer.Substring(7, 5);
				// Example: digits "67890" give "067890", so the value is 67890; five digits stay
				// below 2^20 = 1,048,576.
				itemReference = valueToBinary(ConversionHelper.ToInt32(itemReference), 20);

				// SGTIN Build #
				string bin = string.Format("{0}{1}{2}{3}{4}{5}", header, partitionId, filter, companyPrefix, itemReference, serial);
				sgtin = Bin.Conversion.BinToHex(bin);

				// _sgtin is only set after every step succeeded; on failure it keeps its previous
				// value.
				_sgtin = sgtin;
			}
			catch (Exception exp)
			{
				// Every failure leaves as OfficeLineException carrying the original message, so
				// callers must catch it; it is not recorded in Errors.
				OfficeLineException exp2 = new OfficeLineException(String.Format(Resources.ErrSGTINBuild, exp.Message));
				TraceLog.LogException(exp2);
				throw exp2;
			}
		}

		/// <summary>
		/// Integer Wert in binärzahl umrechnen
		/// </summary>
		/// <param name="zahl">Dezimalzahl</param>
		/// <param name="anzahlStellen">maximale Anzahl der Stellen (= Länge von links aufgefüllt mit "0"</param>
		/// <returns></returns>
		private string valueToBinary(int zahl, int anzahlStellen)
		{
			byte byteWert = 0;
			string binaer = string.Empty;
			// Emits exactly anzahlStellen bits, most significant first, taken from the low end of
			// zahl; higher bits are dropped without error. Example: 5 with 4 places gives "0101",
			// 18 with 4 places gives "0010".
			for (int i = 1; i <= anzahlStellen; i++)
			{
				byteWert = Convert.ToByte(zahl & 1);
				binaer = byteWert.ToString() + binaer;
				zahl = Convert.ToInt32((zahl - byteWert) / 2);
			}

			return binaer;
		}

		#endregion
	}
}
