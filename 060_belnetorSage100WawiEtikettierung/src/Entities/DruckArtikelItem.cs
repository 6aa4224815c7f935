/*
 * Builds the data record for one article label from several sources: sales or purchase document
 * positions, bill-of-materials lines, batch or serial entries, variants, article master data,
 * stock bookings, production orders, order positions and completion reports. Each Get overload
 * creates a new item through the (connection, transaction) constructor and fills the article
 * fields in its object initializer. It then calls the Add helpers in a fixed order, filling
 * document details, account data, batch or serial data, nutrients and storage place. Most
 * overloads end with RefreshLanguage, which translates texts into the item's Sprache. Before
 * printing, callers stamp the job keys with SetDruckProperties and copy printer settings with
 * SetDruckConfig; Clone copies an item together with its child rows.
 */
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.BuildEngine;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Pps;
using belnetor.Sage100.Integration.Print;
using belnetor.Sage100.Wawi.Etikettierung.Data;
using belnetor.Sage100.Wawi.Etikettierung.Properties;
using belnetor.Shared.Data;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Beleg = Renlarex.OfficeLine.Wawi.BelegEngine.Beleg;
using BelegPosition = Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition;

namespace belnetor.Sage100.Wawi.Etikettierung.Entities
{	
	/// <summary>
	/// One label's data: article and price fields on the item itself, document context in
	/// DruckEtikettDetails, and child rows for batch analyses and nutrients. The Get overloads are
	/// instance methods that return a new item and leave the instance they are called on unchanged.
	/// </summary>
	public class DruckArtikelItem : UserDefinedFieldEntityBase
	{
        #region Datum Felder
        /// <summary>
        /// Backing field for Verfallsdatum; the getter may overwrite it with the lower bound, so a
        /// read can change what is stored.
        /// </summary>
        private DateTime? _verfallsdatum;
        #endregion
        #region UserDefinedFields Felder

        #endregion
        #region Public Felder

        #endregion
		#region Eigenschaften

		#region primitive Werttypen
		/// <summary>
		/// Key handed to UserDefinedFieldsProvider in the (connection, transaction) constructor to
		/// load the user-defined fields that belong to this entity.
		/// </summary>
		public override string UserDefinedFieldsClassName
		{
			// Changing this string changes which user-defined field set is loaded for every new
			// item.
			get { return "abaEtikettendruck"; }
		}
		#endregion

        #region primitive Werttypen
        /// <summary>
        /// Set to 0 by the Get overloads and given its real value only by SetDruckProperties, which
        /// also copies it to the detail and child rows.
        /// </summary>
        public int ID { get; internal set; }

        /// <summary>
        /// Print job key; like ID and ConnID it is written together with the child rows in
        /// SetDruckProperties so all rows of one label share the same keys.
        /// </summary>
        public int DruckJobId { get; internal set; }

        public int ConnID { get; internal set; }

        public Int16 Mandant { get; set; }

        public string Artikelnummer { get; set; }

        /// <summary>
        /// Barcode payload: the prefix from Resources.AIElementArtikelnummer followed directly by
        /// the article number, with no separator; a null article number yields the prefix alone
        /// because string.Format prints null as empty.
        /// </summary>
        public string ArtikelnummerBarcode
        {
            get 
            {
                return string.Format("{0}{1}", Resources.AIElementArtikelnummer, Artikelnummer);    
            }
        }

        /// <summary>
        /// Human-readable form of the same content, with the prefix wrapped in parentheses and the
        /// article number appended.
        /// </summary>
        public string ArtikelnummerBarcodeFormatiert
        {
            get
            {
                return string.Format("({0}){1}", Resources.AIElementArtikelnummer, Artikelnummer);
            }
        }

        /// <summary>
        /// Same payload as ArtikelnummerBarcode plus one trailing character whose code is read from
        /// Resources.AIElementFNC1CharacterASCII.
        /// </summary>
        public string ArtikelnummerBarcodeFNC1
        {
            get
            {
                // int.Parse runs on each read; a resource value that is not a whole number throws
                // FormatException, and the parsed number is cast straight to a char.
                return string.Format("{0}{1}{2}", Resources.AIElementArtikelnummer, Artikelnummer, (char)int.Parse(Resources.AIElementFNC1CharacterASCII));
            }
        }

        public int AuspraegungId { get; set; }

        public string Bezeichnung1 { get; set; }

        public string Bezeichnung2 { get; set; }

        public string Matchcode { get; set; }

        public string VariantenText { get; set; }
        
        /// <summary>
        /// Price in the currency named by Wkz; the production overloads set it to null and
        /// AddStammdatenKontokorrentProperties may replace it later.
        /// </summary>
        public decimal? Einzelpreis { get; set; }
        
        public string Wkz { get; set; }
        
        /// <summary>
        /// Price converted into the mandant's own currency; its code is kept in WkzEW.
        /// </summary>
        public decimal? EinzelpreisEW { get; set; }
        
        public string WkzEW { get; set; }
        
        public decimal? UmrechnungsfaktorVK { get; set; }
        
        public decimal? UmrechnungsFaktorLME { get; set; }
        
        public decimal? UmrechnungsfaktorVPVK { get; set; }
        
        public string Basismengeneinheit { get; set; }
        
        public string Lagermengeneinheit { get; set; }
        
        public string Verkaufsmengeneinheit { get; set; }
        
        public string VerpackungseinheitVK { get; set; }
        
        public Int16? DezimalstellenBasis { get; set; }
        
        public Int16? DezimalstellenLager { get; set; }
        
        public Int16? DezimalstellenVK { get; set; }
        
        public Int16 DezimalstellenPreis { get; set; }
        
        /// <summary>
        /// Raw EAN as read from the variant, the source item or the caller; the formatted
        /// properties below pad it.
        /// </summary>
        public string EANNummer { get; set; }

        /// <summary>
        /// Left-pads the EAN with zeros to 13 characters; null gives thirteen zeros, "12345" gives
        /// "0000000012345", and a longer value is returned as is because PadLeft never truncates.
        /// </summary>
        public string EANNummerFormatiert
        {
            get
            {
                return EANNummer == null ? "".PadLeft(13, '0') : EANNummer.PadLeft(13, '0');
            }
        }

        /// <summary>
        /// EAN barcode payload built from the padded EAN, so a missing EAN still yields the prefix
        /// plus thirteen zeros.
        /// </summary>
        public string EANNummerBarcode
        {
            get 
            {
                return string.Format("{0}{1}", Resources.AIElementEANHandelseinheit, EANNummerFormatiert);    
            }
        }

        public string EANNummerBarcodeFormatiert
        {
            get
            {
                return string.Format("({0}){1}", Resources.AIElementEANHandelseinheit, EANNummerFormatiert);
            }
        }
        
        public string Mandantenadresse { get; set; }
        
        /// <summary>
        /// Numeric mode: 0 none, 1 batch, 2 serial number; the barcode and text properties below
        /// switch on these values.
        /// </summary>
        public Int16 ChargeSeriennummerModus { get; set; }

        [SqlIgnoreProperty]
        public string ChargeSeriennummerModusText
        {
            get 
            {
                // Maps 1 to "C" and 2 to "S"; 0 and any other value give an empty string.
                switch (ChargeSeriennummerModus)
                {
                    case 0:
                        return string.Empty;
                    case 1:
                        return "C";
                    case 2:
                        return "S";
                    default:
                        return string.Empty;
                }
            }
        }
        
        /// <summary>
        /// Batch or serial number; which of the two it is depends on ChargeSeriennummerModus.
        /// </summary>
        public string ChargeSeriennummer { get; set; }


        /// <summary>
        /// Mode 1 uses the batch prefix, mode 2 the serial prefix, any other mode returns null so
        /// the label gets no code; with mode 1 and a null number the result is the prefix alone.
        /// </summary>
        public string ChargeSeriennummerBarcode
        {
            get 
            {
                if (ChargeSeriennummerModus == 1)               //Charge
                    return string.Format("{0}{1}", Resources.AIElementCharge, ChargeSeriennummer);
                else if (ChargeSeriennummerModus == 2)          //Seriennummer
                    return string.Format("{0}{1}", Resources.AIElementSeriennummer, ChargeSeriennummer);
                else
                    return null;
            }
        }

        /// <summary>
        /// Parenthesised, human-readable counterpart of ChargeSeriennummerBarcode with the same
        /// mode rules and the same null result outside modes 1 and 2.
        /// </summary>
        public string ChargeSeriennummerBarcodeFormatiert
        {
            get
            {
                if (ChargeSeriennummerModus == 1)               //Charge
                    return string.Format("({0}){1}", Resources.AIElementCharge, ChargeSeriennummer);
                else if (ChargeSeriennummerModus == 2)          //Seriennummer
                    return string.Format("({0}){1}", Resources.AIElementSeriennummer, ChargeSeriennummer);
                else
                    return null;
            }
        }

        /// <summary>
        /// Like ChargeSeriennummerBarcode with the trailing character from
        /// Resources.AIElementFNC1CharacterASCII; the resource is parsed only for modes 1 and 2, so
        /// other modes never hit a parse error.
        /// </summary>
        public string ChargeSeriennummerBarcodeFNC1
        {
            get
            {
                if (ChargeSeriennummerModus == 1)               //Charge
                    return string.Format("{0}{1}{2}", Resources.AIElementCharge, ChargeSeriennummer, (char)int.Parse(Resources.AIElementFNC1CharacterASCII));
                else if (ChargeSeriennummerModus == 2)          //Seriennummer
                    return string.Format("{0}{1}{2}", Resources.AIElementSeriennummer, ChargeSeriennummer, (char)int.Parse(Resources.AIElementFNC1CharacterASCII));
                else
                    return null;
            }
        }

        /// <summary>
        /// Expiry date of the batch; set from the batch table, the source item or the stored batch
        /// of a production order.
        /// </summary>
        public DateTime? Verfallsdatum 
        {
            get
            {
                // Any date before 1900-01-01 is raised to that date and written back to the field,
                // so DateTime.MinValue comes back as 1900-01-01; null stays null. Both day and
                // month are 01, so the culture-dependent parse gives the same date whichever order
                // the culture uses.
                if (_verfallsdatum != null && _verfallsdatum < Convert.ToDateTime("01.01.1900"))
                    _verfallsdatum = Convert.ToDateTime("01.01.1900");

                return _verfallsdatum;
            }
            set
            {
                _verfallsdatum = value;
            }
        }

        /// <summary>
        /// Two-digit day, month and year separated by dots; null becomes DateTime.MinValue, so the
        /// text reads 01.01.01.
        /// </summary>
        public string VerfallsdatumFormatiert
        {
            get
            {
                return Verfallsdatum.GetValueOrDefault().ToString("dd.MM.yy");
            }
        }

        public string VerfallsdatumBarcode
        {
            get 
            {
                // Appends the date as yyMMdd after the expiry prefix; a null date gives 010101,
                // while a clamped date gives 000101.
                return string.Format("{0}{1}", Resources.AIElementVerfallsdatum, Verfallsdatum.GetValueOrDefault().ToString("yyMMdd"));    
            }
        }

        public string VerfallsdatumBarcodeFormatiert
        {
            get
            {
                // Same date digits as VerfallsdatumBarcode with the prefix in parentheses.
                return string.Format("({0}){1}", Resources.AIElementVerfallsdatum, Verfallsdatum.GetValueOrDefault().ToString("yyMMdd"));
            }
        }
		
		/// <summary>
		/// Filled from the position or order first and from article master data as fallback; blank
		/// values become null.
		/// </summary>
		public string Dimensionstext { get; set; }
        
        public string Langtext { get; set; }
        
        /// <summary>
        /// Account of the supplier or customer whose article number and names appear in the Kto
        /// fields; also used to look up the customer article record.
        /// </summary>
        public string Kto { get; set; }
        
        public string KtoArtikelnummer { get; set; }
        
        public string KtoBezeichnung1 { get; set; }
        
        public string KtoBezeichnung2 { get; set; }
        
        /// <summary>
        /// Account whose price list is used in AddStammdatenKontokorrentProperties;
        /// RefreshKundenDetailsByVerursacherBelPosId sets it to the same account as Kto.
        /// </summary>
        public string KtoVKPreis { get; set; }
        
        /// <summary>
        /// Read from the article's user-defined field USER_EtikettPreis; the two production
        /// overloads that load the whole order force it to false after the initializer.
        /// </summary>
        public bool MitPreisDrucken { get; set; }
        
        /// <summary>
        /// Storage place handle; when it is positive, AddLagerplatzProperties fills Lagerkennung
        /// and Kurzbezeichnung from it.
        /// </summary>
        public Int32? Lagerplatz { get; set; }
        
        public string Lagerkennung { get; set; }
        
        public string Kurzbezeichnung { get; set; }
        
        public string Hersteller { get; set; }

        public string HArtikelnummer { get; set; }
        
        public EtikettModes EtikettModus { get; set; }
        
        public string Benutzername { get; set; }

        /// <summary>
        /// This and the following printer fields are copied from the EtikettConfig in
        /// SetDruckConfig.
        /// </summary>
        public int? AnzahlEtiketten { get; set; }
        
        /// <summary>
        /// Taken from EtikettConfigData.GetEtikettenFaktor for the current EtikettModus, so it
        /// depends on the mode set at build time.
        /// </summary>
        public decimal Faktor { get; set; }
        
        public int Standardanzahl { get; set; }
        
        public bool DruckMitVorschau { get; set; }
        
        public string BerichtName { get; set; }

        public string DruckerName { get; set; }

        public string NaehrwertHinweis { get; set; }

        public string NaehrwertZutaten { get; set; }

        /// <summary>
        /// Rich-text ingredients; NaehrwertZutatenIsRichtext is true only when this text is not
        /// blank.
        /// </summary>
        public string NaehrwertZutatenRTF { get; set; }

        public bool NaehrwertZutatenIsRichtext { get; set; }

        /// <summary>
        /// The nutrient unit and portion fields are read from user-defined fields of the article
        /// variant in AddStammdatenNaehrwertProperties.
        /// </summary>
        public string NaehrwertMEProHundert { get; set; }

        public string NaehrwertMEProPortion { get; set; }

        public decimal NaehrwertPortionMenge { get; set; }

        public int NaehrwertPortionMengeNks { get; set; }

        public bool IstGedruckt { get; set; }

        public bool IstTemporaer { get; set; }

        #endregion

		#region Klassentypen

        /// <summary>
        /// Target language for RefreshLanguage; it comes from the document, the customer's address
        /// or the causing sales document, and nothing is translated while it is blank.
        /// </summary>
        [SqlIgnoreProperty]
        public string Sprache { get; set; }

        /// <summary>
        /// Document context for the label; AddBelegDetailProperties replaces the instance created
        /// by the constructor, and some Add helpers then write Menge into it.
        /// </summary>
        [SqlIgnoreProperty]
        public DruckArtikelItemDetailItem DruckEtikettDetails { get; set; }

        /// <summary>
        /// Analysis rows for a batch, filled only by AddChargenAnalysenProperties.
        /// </summary>
        [SqlIgnoreProperty]
        public List<DruckArtikelItemChargenAnalysen> DruckEtikettChargenAnalysen { get; set; }

        [SqlIgnoreProperty]
        public List<DruckArtikelItemNaehrwert> DruckEtikettNaehrwerte { get; set; }
        #endregion
        #region nicht primitive Werttypen
        /// <summary>
        /// Own copy of the printer configuration, made by SetDruckConfig.
        /// </summary>
        [SqlIgnoreProperty]
        public EtikettConfig Config { get; set; }
        #endregion
        #endregion
		
		#region Methoden

		#region Konstruktoren
		/// <summary>
		/// Leaves DruckEtikettDetails and both lists null; Clone dereferences them and would fail
		/// on such an item, while SetDruckProperties checks each for null.
		/// </summary>
		public DruckArtikelItem() { }

		/// <summary>
		/// Creates empty child collections and a detail item on the given connection, so the Add
		/// helpers can append and assign without null checks.
		/// </summary>
		public DruckArtikelItem(IDbConnection conn, IDbTransaction trans) 
		{
            DruckEtikettDetails = new DruckArtikelItemDetailItem(conn, trans);
            DruckEtikettChargenAnalysen = new List<DruckArtikelItemChargenAnalysen>();
            DruckEtikettNaehrwerte = new List<DruckArtikelItemNaehrwert>();
            // Loads the user-defined field set named by UserDefinedFieldsClassName inside the same
            // transaction.
            UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(conn, trans, UserDefinedFieldsClassName);
        }
        #endregion

        /// <summary>
        /// Produces a copy whose detail item and child rows are separate objects, so stamping or
        /// translating the copy does not touch the original.
        /// </summary>
        public DruckArtikelItem Clone()
        {
            // MemberwiseClone copies reference fields as references, so UserDefinedFields and
            // Config stay shared with the original unless replaced below or in SetDruckConfig.
            DruckArtikelItem druckArtikelItem = (DruckArtikelItem)MemberwiseClone();

            // Requires DruckEtikettDetails and both lists to be non-null, as the (connection,
            // transaction) constructor ensures.
            druckArtikelItem.DruckEtikettDetails = DruckEtikettDetails.Clone();
            druckArtikelItem.DruckEtikettChargenAnalysen = new List<DruckArtikelItemChargenAnalysen>();
            druckArtikelItem.DruckEtikettNaehrwerte = new List<DruckArtikelItemNaehrwert>();

            foreach (DruckArtikelItemChargenAnalysen cItem in DruckEtikettChargenAnalysen)
                druckArtikelItem.DruckEtikettChargenAnalysen.Add(cItem.Clone());

            foreach (DruckArtikelItemNaehrwert nwItem in DruckEtikettNaehrwerte)
                druckArtikelItem.DruckEtikettNaehrwerte.Add(nwItem.Clone());

            return druckArtikelItem;
        }

		/// <summary>
		/// Builds a label for a position of a sales or purchase document, optionally for one batch
		/// or serial entry taken from the given storage position.
		/// </summary>
		public DruckArtikelItem Get(Mandant mandant, Beleg beleg, BelegPosition position, LagerPosition lagerposition, ChargenEintrag charge, SeriennummernEintrag serienNr, string username, EtikettModes etikettMode, ChargeSerienNrModes chargeSerienNrMode)
		{
            // Article master and variant records supply the fallback texts, EAN, units, decimal
            // places and conversion factors.
            Renlarex.OfficeLine.Data.Entities.Main.ArtikelItem artikelItem = mandant.MainDevice.Entities.Artikel.GetItem(position.Artikelnummer, mandant.Id);
            ArtikelVariantenItem artikelVarianteItem = mandant.MainDevice.Entities.ArtikelVarianten.GetItem(position.Artikelnummer, mandant.Id, position.AuspraegungsHandle);
            
            // Names and matchcode come from the position, which may differ from master data; every
            // unit field, including the storage, sales and packaging units, is set to the base
            // unit here.
            DruckArtikelItem druckArtikelItem = new DruckArtikelItem(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction())
            {
                ID = 0,
                DruckJobId = 0,
                ConnID = 0,                
                Mandant = mandant.Id,
                Artikelnummer = position.Artikelnummer,
                AuspraegungId = position.AuspraegungsHandle,
                Bezeichnung1 = position.Bezeichnung1,
				Bezeichnung2  = !String.IsNullOrWhiteSpace(position.Bezeichnung2) ? position.Bezeichnung2 : null,
                Matchcode = position.Matchcode,
                EANNummer = artikelVarianteItem.EANNummer,
                VariantenText = !String.IsNullOrWhiteSpace(position.AuspraegungText) ? position.AuspraegungText : null,
                Mandantenadresse = PrintFunctions.GetMandantenAnschrift(mandant, 0),

                Dimensionstext = !String.IsNullOrWhiteSpace(position.Dimensionstext) ? position.Dimensionstext : 
								 !String.IsNullOrWhiteSpace(artikelItem.DimensionstextValue) ? artikelItem.DimensionstextValue : null,
                
                Langtext = !String.IsNullOrWhiteSpace(position.Langtext) ? position.Langtext : 
                           !String.IsNullOrWhiteSpace(artikelItem.Langtext) ? artikelItem.Langtext : null,
                
                Lagerplatz = lagerposition.PlatzHandle,
				Hersteller = !String.IsNullOrWhiteSpace(artikelItem.Hersteller) ? artikelItem.Hersteller : null,
                HArtikelnummer = !String.IsNullOrWhiteSpace(artikelItem.HArtikelnummer) ? artikelItem.HArtikelnummer : null,
				Wkz = beleg.Wkz,
                MitPreisDrucken = ConversionHelper.ToBoolean(artikelItem.UserDefinedFields["USER_EtikettPreis"].Value),
                Basismengeneinheit = artikelItem.Basismengeneinheit,
                Lagermengeneinheit = artikelItem.Basismengeneinheit,
                Verkaufsmengeneinheit = artikelItem.Basismengeneinheit,
                VerpackungseinheitVK = artikelItem.Basismengeneinheit,
                DezimalstellenBasis = artikelItem.DezimalstellenBasis,
                DezimalstellenLager = artikelItem.DezimalstellenLager,
                DezimalstellenVK = artikelItem.DezimalstellenVK,
                DezimalstellenPreis = artikelItem.DezimalstellenPreis,
                UmrechnungsFaktorLME = artikelItem.UmrechnungsFaktorLME,
                UmrechnungsfaktorVK = artikelItem.UmrechnungsfaktorVK,
                UmrechnungsfaktorVPVK = artikelItem.UmrechnungsfaktorVPVK,
				EtikettModus = etikettMode,
                Benutzername = username,
                Sprache = beleg.Sprache,
            };

            // Price rules: on a sales document the mandant property decides between the position's
            // own price and a price computed for the customer account; every other document type
            // gets a price computed without an account.
            if (beleg.Erfassungsart == BelegErfassungsArten.Verkauf)
            {
                //kunden Einzelpreis bestimmen
                if (ConversionHelper.ToBoolean(mandant.PropertyManager.GetValue(250200306)))
                    druckArtikelItem.Einzelpreis = position.Einzelpreis;
                else
                {
                    //Kunden-Einzelpreis holen, falls vorhanden
                    druckArtikelItem.Einzelpreis = BasicFunctions.GetEinzelpreis(mandant, position.Artikelnummer, position.AuspraegungsHandle,
                                                                                    position.Menge, beleg.Wkz, beleg.A0Konto);
                }
            }
            else
            {
                // Passing an empty account makes GetEinzelpreis calculate without a customer; the
                // position quantity is handed over as the price quantity.
                druckArtikelItem.Einzelpreis = BasicFunctions.GetEinzelpreis(mandant, position.Artikelnummer, position.AuspraegungsHandle,
                                                                                position.Menge, beleg.Wkz, string.Empty);
            }

            // The currency and period of the position's document determine the exchange rate used
            // for the own-currency price.
            Waehrung alteWaehrung = mandant.WaehrungsManager.GetWaehrung(position.Parent.Wkz);
            var faktor = alteWaehrung.GetRate(mandant.Id, position.Parent.Periode);

            // Convert.ToDecimal turns a null price into 0, so EinzelpreisEW is the converted value
            // of 0 rather than null when no price was found.
            druckArtikelItem.EinzelpreisEW = mandant.WaehrungsManager.ConvertToEigenwaehrung(Convert.ToDecimal(druckArtikelItem.Einzelpreis), alteWaehrung, faktor, position.Parent.Periode);
            druckArtikelItem.WkzEW = mandant.WaehrungsManager.WaehrungEUR.Wkz;

            // Details must be attached first because AddBelegChargeSerienNrProperties writes Menge
            // into DruckEtikettDetails, replacing the position quantity with the batch quantity or
            // 1 for a serial number.
            AddBelegDetailProperties(mandant, druckArtikelItem, position);
            AddBelegKontokorrentProperties(mandant, druckArtikelItem, beleg);
            AddBelegChargeSerienNrProperties(mandant, druckArtikelItem,charge, serienNr, chargeSerienNrMode);
            AddStammdatenNaehrwertProperties(mandant, druckArtikelItem);
            AddLagerplatzProperties(mandant, druckArtikelItem);
           
			// Runs last so that texts added by the helpers, such as nutrient names and the
			// document type, are translated too.
			RefreshLanguage(mandant, druckArtikelItem);
            
			return druckArtikelItem;
		}

        /// <summary>
        /// Builds a label for a bill-of-materials line of a document position; article data comes
        /// from the line, document data from the position.
        /// </summary>
        public DruckArtikelItem Get(Mandant mandant, Beleg beleg, BelegPosition position,  BelegStueckliste stueckliste, LagerPosition lagerposition, ChargenEintrag charge, SeriennummernEintrag serienNr, string username, EtikettModes etikettMode, ChargeSerienNrModes chargeSerienNrMode)
        {
            // Article, variant and variant display text are read for the line's article, not for
            // the position's article.
            Renlarex.OfficeLine.Data.Entities.Main.ArtikelItem artikelItem = mandant.MainDevice.Entities.Artikel.GetItem(stueckliste.Artikelnummer, mandant.Id);
            ArtikelVariantenItem artikelVarianteItem = mandant.MainDevice.Entities.ArtikelVarianten.GetItem(stueckliste.Artikelnummer, mandant.Id, stueckliste.AuspraegungsHandle);
            // The variant display text is used because the bill-of-materials line supplies no
            // variant text of its own.
            VariantenAnzeigeTexteItem varianteItem = mandant.MainDevice.Entities.VariantenAnzeigeTexte.GetItem(stueckliste.AuspraegungsHandle, mandant.Id);
            
            // Dimensionstext and Langtext fall back only to master data here; as in the position
            // overload, all unit fields take the base unit.
            DruckArtikelItem druckArtikelItem = new DruckArtikelItem(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction())
            {
                ID = 0,
                DruckJobId = 0,
                ConnID = 0,
                Mandant = mandant.Id,
                Artikelnummer = stueckliste.Artikelnummer,
                AuspraegungId = stueckliste.AuspraegungsHandle,
                Bezeichnung1 = stueckliste.Bezeichnung1,
                Bezeichnung2 = !String.IsNullOrWhiteSpace(stueckliste.Bezeichnung2) ? stueckliste.Bezeichnung2 : null,
                Matchcode = artikelItem.Matchcode,
                EANNummer = artikelVarianteItem.EANNummer,
                VariantenText = !String.IsNullOrWhiteSpace(varianteItem.AuspraegungTextValue) ? varianteItem.AuspraegungTextValue : null,
                Mandantenadresse = PrintFunctions.GetMandantenAnschrift(mandant, 0),
                Dimensionstext = !String.IsNullOrWhiteSpace(artikelItem.Dimensionstext) ? artikelItem.Dimensionstext : null,
                Langtext = !String.IsNullOrWhiteSpace(artikelItem.Langtext) ? artikelItem.Langtext : null,
                Lagerplatz = lagerposition.PlatzHandle,
                Hersteller = !String.IsNullOrWhiteSpace(artikelItem.Hersteller) ? artikelItem.Hersteller : null,
                HArtikelnummer = !String.IsNullOrWhiteSpace(artikelItem.HArtikelnummerValue) ? artikelItem.HArtikelnummer : null,
                Wkz = beleg.Wkz,
                MitPreisDrucken = ConversionHelper.ToBoolean(artikelItem.UserDefinedFields["USER_EtikettPreis"].Value),
                Basismengeneinheit = artikelItem.Basismengeneinheit,
                Lagermengeneinheit = artikelItem.Basismengeneinheit,
                Verkaufsmengeneinheit = artikelItem.Basismengeneinheit,
                VerpackungseinheitVK = artikelItem.Basismengeneinheit,
                DezimalstellenBasis = artikelItem.DezimalstellenBasis,
                DezimalstellenLager = artikelItem.DezimalstellenLager,
                DezimalstellenVK = artikelItem.DezimalstellenVK,
                DezimalstellenPreis = artikelItem.DezimalstellenPreis,
                UmrechnungsFaktorLME = artikelItem.UmrechnungsFaktorLME,
                UmrechnungsfaktorVK = artikelItem.UmrechnungsfaktorVK,
                UmrechnungsfaktorVPVK = artikelItem.UmrechnungsfaktorVPVK,
                EtikettModus = etikettMode,
                Benutzername = username,
                Sprache = beleg.Sprache,
               
            };

            // Same decision as for positions, except that the computed price uses the line's base
            // quantity.
            if (beleg.Erfassungsart == BelegErfassungsArten.Verkauf)
            {
                //kunden Einzelpreis bestimmen
                if (ConversionHelper.ToBoolean(mandant.PropertyManager.GetValue(250200306)))
                    druckArtikelItem.Einzelpreis = position.Einzelpreis;
                else
                {
                    //Kunden-Einzelpreis holen, falls vorhanden
                    druckArtikelItem.Einzelpreis = BasicFunctions.GetEinzelpreis(mandant,
                        stueckliste.Artikelnummer, stueckliste.AuspraegungsHandle,
                        stueckliste.MengeBasis, beleg.Wkz, beleg.A0Konto);
                }
            }
            else
            {
                

                // Purchase and other document types compute the price without an account, using
                // the line's base quantity.
                druckArtikelItem.Einzelpreis = BasicFunctions.GetEinzelpreis(mandant,
                   stueckliste.Artikelnummer, stueckliste.AuspraegungsHandle,
                   stueckliste.MengeBasis, beleg.Wkz, string.Empty);
            }

            // Currency and period still come from the position's document.
            Waehrung alteWaehrung = mandant.WaehrungsManager.GetWaehrung(position.Parent.Wkz);
            var faktor = alteWaehrung.GetRate(mandant.Id, position.Parent.Periode);
            druckArtikelItem.EinzelpreisEW = mandant.WaehrungsManager.ConvertToEigenwaehrung(Convert.ToDecimal(druckArtikelItem.Einzelpreis), alteWaehrung, faktor, position.Parent.Periode);
            druckArtikelItem.WkzEW = mandant.WaehrungsManager.WaehrungEUR.Wkz;

            // Passing the line makes the detail record carry its handle and reference in
            // BelPosStID and ReferenzBelPosStID.
            AddBelegDetailProperties(mandant, druckArtikelItem, position, stueckliste);
            AddBelegKontokorrentProperties(mandant, druckArtikelItem, beleg);
            AddBelegChargeSerienNrProperties(mandant, druckArtikelItem, charge, serienNr, chargeSerienNrMode);
            AddStammdatenNaehrwertProperties(mandant, druckArtikelItem);
            AddLagerplatzProperties(mandant, druckArtikelItem);

            RefreshLanguage(mandant, druckArtikelItem);
            
            return druckArtikelItem;
        }

        /// <summary>
        /// Builds a label for a batch or serial entry from master data, with an optional account
        /// for customer texts and another for the price.
        /// </summary>
        public DruckArtikelItem Get(Mandant mandant, ChargeSerienNrItem item, string username, string kto, string ktoVkPreis, bool standardEan, EtikettModes etikettMode)
        {

            // Only keys and user data are set here; AddStammdatenArtikelProperties fills the
            // article fields afterwards.
            DruckArtikelItem druckArtikelItem = new DruckArtikelItem(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction())
            {
                Mandant = mandant.Id,
                Mandantenadresse = PrintFunctions.GetMandantenAnschrift(mandant, 0),
                Benutzername = username,
                EtikettModus = etikettMode,
                Artikelnummer = item.Artikelnummer,
                AuspraegungId = item.AuspraegungId
            };

            // Must run before the EAN override below, because it replaces EANNummer with the
            // variant EAN or the passed value.
            AddStammdatenArtikelProperties(mandant, druckArtikelItem, standardEan);

            // A non-blank EAN on the entry overrides the one from master data; a blank entry keeps
            // the master value.
            if (!String.IsNullOrWhiteSpace(item.EANNummer))
                druckArtikelItem.EANNummer = item.EANNummer;

            AddStammdatenNaehrwertProperties(mandant, druckArtikelItem);
            // Sets the mode and number from the entry; for batches it also takes the entry's
            // expiry date and loads batch analyses.
            AddStammdatenChargeSerienNrProperties(mandant, druckArtikelItem, item);
            // Fills customer texts, the price for the price account and possibly Sprache before
            // RefreshLanguage reads it.
            AddStammdatenKontokorrentProperties(mandant, druckArtikelItem, kto, ktoVkPreis);
            AddLagerplatzProperties(mandant, druckArtikelItem);
            RefreshLanguage(mandant, druckArtikelItem);

            return druckArtikelItem;
        }

        /// <summary>
        /// Builds a label for an article variant from master data; unlike the batch entry overload
        /// it has no EAN override and no batch data.
        /// </summary>
        public DruckArtikelItem Get(Mandant mandant, VariantenItem item, string username, string kto, string ktoVkPreis, bool standardEan, EtikettModes etikettMode)
        {
            DruckArtikelItem druckArtikelItem = new DruckArtikelItem(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction())
            {
                Mandant = mandant.Id,
                Mandantenadresse = PrintFunctions.GetMandantenAnschrift(mandant, 0),
                Benutzername = username,
                EtikettModus = etikettMode,
                Artikelnummer = item.Artikelnummer,
                AuspraegungId = item.AuspraegungId
            };

            AddStammdatenArtikelProperties(mandant, druckArtikelItem, standardEan);
            AddStammdatenNaehrwertProperties(mandant, druckArtikelItem);
            AddStammdatenKontokorrentProperties(mandant, druckArtikelItem, kto, ktoVkPreis);
            AddLagerplatzProperties(mandant, druckArtikelItem);
            RefreshLanguage(mandant, druckArtikelItem);

            return druckArtikelItem;
        }

        /// <summary>
        /// Builds a label for an article without variant; eannummer is used only when standardEan
        /// is false.
        /// </summary>
        public DruckArtikelItem Get(Mandant mandant, ArtikelItem item, string username, string kto, string ktoVkPreis, bool standardEan, EtikettModes etikettMode, string eannummer = null)
        {
            // AuspraegungId 0 makes AddStammdatenArtikelProperties set VariantenText to an empty
            // string.
            DruckArtikelItem druckArtikelItem = new DruckArtikelItem(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction())
            {
                Mandant = mandant.Id,
                Mandantenadresse = PrintFunctions.GetMandantenAnschrift(mandant, 0),
                Benutzername = username,
                EtikettModus = etikettMode,
                Artikelnummer = item.Artikelnummer,
                AuspraegungId = 0
            };

            AddStammdatenArtikelProperties(mandant, druckArtikelItem, standardEan, eannummer);
            AddStammdatenNaehrwertProperties(mandant, druckArtikelItem);
            AddStammdatenKontokorrentProperties(mandant, druckArtikelItem, kto, ktoVkPreis);
            AddLagerplatzProperties(mandant, druckArtikelItem);
            RefreshLanguage(mandant, druckArtikelItem);

            return druckArtikelItem;
        }

        /// <summary>
        /// Builds a label for a stock booking, optionally with a batch or serial entry.
        /// </summary>
        public DruckArtikelItem Get(Mandant mandant, LagerplatzBuchung buchung, ChargenEintrag charge, SeriennummernEintrag serienNr, string username, EtikettModes etikettMode, ChargeSerienNrModes chargeSerienNrMode)
		{
            // Article, variant and variant text are read for the booked article and variant.
            Renlarex.OfficeLine.Data.Entities.Main.ArtikelItem artikelItem = mandant.MainDevice.Entities.Artikel.GetItem(buchung.Artikelnummer, mandant.Id);
            ArtikelVariantenItem artikelVarianteItem = mandant.MainDevice.Entities.ArtikelVarianten.GetItem(buchung.Artikelnummer, mandant.Id, buchung.AuspraegungsHandle);
            VariantenAnzeigeTexteItem varianteItem = mandant.MainDevice.Entities.VariantenAnzeigeTexte.GetItem(buchung.AuspraegungsHandle, mandant.Id);
            
            // The booking's price is used in both price fields and labelled with the WaehrungEUR
            // code for both, with no currency conversion; Sprache and Kto stay unset.
            DruckArtikelItem druckArtikelItem = new DruckArtikelItem(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction())
            {
                ID = 0,
                DruckJobId = 0,
                ConnID = 0,
                Mandant = mandant.Id,
                Artikelnummer = buchung.Artikelnummer,
                AuspraegungId = buchung.AuspraegungsHandle,
                Bezeichnung1 = artikelItem.Bezeichnung1Value,
                Bezeichnung2 = !String.IsNullOrWhiteSpace(artikelItem.Bezeichnung2) ? artikelItem.Bezeichnung2 : null,
                Matchcode = artikelItem.Matchcode,
                EANNummer = artikelVarianteItem.EANNummer,
                VariantenText = !String.IsNullOrWhiteSpace(varianteItem.AuspraegungTextValue) ? varianteItem.AuspraegungTextValue : null,

                Mandantenadresse = PrintFunctions.GetMandantenAnschrift(mandant, 0),
                Dimensionstext = !String.IsNullOrWhiteSpace(artikelItem.Dimensionstext) ? artikelItem.Dimensionstext : null,
                Langtext = !String.IsNullOrWhiteSpace(artikelItem.Langtext) ? artikelItem.Langtext : null,
                Lagerplatz = null, //NULL da keine Verknüpfung in API Lagerplatzbuchung
				Hersteller = !String.IsNullOrWhiteSpace(artikelItem.Hersteller) ? artikelItem.Hersteller : null,
                HArtikelnummer = !String.IsNullOrWhiteSpace(artikelItem.HArtikelnummerValue) ? artikelItem.HArtikelnummer : null,
                MitPreisDrucken = ConversionHelper.ToBoolean(artikelItem.UserDefinedFields["USER_EtikettPreis"].Value),
                Basismengeneinheit = artikelItem.Basismengeneinheit,
                Lagermengeneinheit = artikelItem.Basismengeneinheit,
                Verkaufsmengeneinheit = artikelItem.Basismengeneinheit,
                VerpackungseinheitVK = artikelItem.Basismengeneinheit,
                DezimalstellenBasis = artikelItem.DezimalstellenBasis,
                DezimalstellenLager = artikelItem.DezimalstellenLager,
                DezimalstellenVK = artikelItem.DezimalstellenVK,
                DezimalstellenPreis = artikelItem.DezimalstellenPreis,
                UmrechnungsFaktorLME = artikelItem.UmrechnungsFaktorLME,
                UmrechnungsfaktorVK = artikelItem.UmrechnungsfaktorVK,
                UmrechnungsfaktorVPVK = artikelItem.UmrechnungsfaktorVPVK,
				EtikettModus = etikettMode,
                Benutzername = username,
                Wkz = mandant.WaehrungsManager.WaehrungEUR.Wkz,
                Einzelpreis = buchung.Einzelpreis,
                EinzelpreisEW = buchung.Einzelpreis,
                WkzEW = mandant.WaehrungsManager.WaehrungEUR.Wkz
            };
            
            // DruckEtikettDetails is still the empty detail from the constructor, so only the
            // quantity written here appears in it.
            AddBelegChargeSerienNrProperties(mandant, druckArtikelItem, charge, serienNr, chargeSerienNrMode);
            AddStammdatenNaehrwertProperties(mandant, druckArtikelItem);
            // Returns at once because Lagerplatz is null in this overload.
            AddLagerplatzProperties(mandant, druckArtikelItem);
            
            return druckArtikelItem;
		}

        /// <summary>
        /// Builds a label for a production order's finished article, with the batch template held
        /// on the order.
        /// </summary>
        public DruckArtikelItem Get(Mandant mandant, Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg beleg, string username, EtikettModes etikettMode)
		{
			DruckArtikelItem druckArtikelItem;
            // The article and variant of the order supply texts, EAN, units and the batch
            // obligation checked below.
            Renlarex.OfficeLine.Data.Entities.Main.ArtikelItem artikelItem = mandant.MainDevice.Entities.Artikel.GetItem(beleg.Artikelnummer, mandant.Id);
            ArtikelVariantenItem artikelVarianteItem = mandant.MainDevice.Entities.ArtikelVarianten.GetItem(beleg.Artikelnummer, mandant.Id, beleg.AuspraegungsHandle);
			VariantenAnzeigeTexteItem varianteItem = mandant.MainDevice.Entities.VariantenAnzeigeTexte.GetItem(beleg.AuspraegungsHandle, mandant.Id);
            
            // Order texts take precedence; Dimensionstext falls back to master data. All unit
            // fields receive the base unit.
            druckArtikelItem = new DruckArtikelItem(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction())
            {
                ID = 0,
                DruckJobId = 0,
                ConnID = 0,
                Mandant = mandant.Id,
                Artikelnummer = beleg.Artikelnummer,
                AuspraegungId = beleg.AuspraegungsHandle,
                Bezeichnung1 = beleg.Bezeichnung1,
				Bezeichnung2 = !String.IsNullOrWhiteSpace(beleg.Bezeichnung2) ? beleg.Bezeichnung2 : null,
                Matchcode = beleg.Matchcode,
                EANNummer = artikelVarianteItem.EANNummer,
                VariantenText = !String.IsNullOrWhiteSpace(varianteItem.AuspraegungTextValue) ? varianteItem.AuspraegungTextValue : null,
                Mandantenadresse = PrintFunctions.GetMandantenAnschrift(mandant, 0),
                Dimensionstext = !String.IsNullOrWhiteSpace(beleg.DimensionsText) ? beleg.DimensionsText : !String.IsNullOrWhiteSpace(artikelItem.DimensionstextValue) ? artikelItem.DimensionstextValue : null,
                Langtext = !String.IsNullOrWhiteSpace(artikelItem.Langtext) ? artikelItem.Langtext : null,
                Lagerplatz = beleg.PlatzHandle,
				Hersteller = !String.IsNullOrWhiteSpace(artikelItem.Hersteller) ? artikelItem.Hersteller : null,
                HArtikelnummer = !String.IsNullOrWhiteSpace(artikelItem.HArtikelnummerValue) ? artikelItem.HArtikelnummer: null,
                MitPreisDrucken = ConversionHelper.ToBoolean(artikelItem.UserDefinedFields["USER_EtikettPreis"].Value),
                Basismengeneinheit = artikelItem.Basismengeneinheit,
                Lagermengeneinheit = artikelItem.Basismengeneinheit,
                Verkaufsmengeneinheit = artikelItem.Basismengeneinheit,
                VerpackungseinheitVK = artikelItem.Basismengeneinheit,
                DezimalstellenBasis = artikelItem.DezimalstellenBasis,
                DezimalstellenLager = artikelItem.DezimalstellenLager,
                DezimalstellenVK = artikelItem.DezimalstellenVK,
                DezimalstellenPreis = artikelItem.DezimalstellenPreis,
                UmrechnungsFaktorLME = artikelItem.UmrechnungsFaktorLME,
                UmrechnungsfaktorVK = artikelItem.UmrechnungsfaktorVK,
                UmrechnungsfaktorVPVK = artikelItem.UmrechnungsfaktorVPVK,
				EtikettModus = etikettMode,
                Benutzername = username
			};

			// Overrides the price values from the initializer; labels from this overload carry no
			// price unless a later step sets one.
			druckArtikelItem.MitPreisDrucken = false;
			druckArtikelItem.Wkz = null;
			druckArtikelItem.Einzelpreis = null;
			druckArtikelItem.EinzelpreisEW = null;
			druckArtikelItem.WkzEW = null;
			// Starts without batch data so that the label shows no batch unless the checks below
			// find one.
			druckArtikelItem.ChargeSeriennummerModus = 0;

            // A batch is printed only for articles whose batch obligation is 1 or 3, and only
            // when the order carries a non-blank "USER_ChargePalVorlage". The expiry date is then
            // taken from the stored batch, if one exists.
            if (artikelItem.ChargenpflichtValue == 1 || artikelItem.ChargenpflichtValue == 3)
            {
                // Checked first so the indexer is only used when the order defines the field.
                if (beleg.UserDefinedFields.Any(p => p.Name == "USER_ChargePalVorlage"))
                {
                    string charge = ConversionHelper.ToString(beleg.UserDefinedFields["USER_ChargePalVorlage"].Value);

                    if (!String.IsNullOrWhiteSpace(charge))
                    {
                        druckArtikelItem.ChargeSeriennummer = charge;
                        druckArtikelItem.ChargeSeriennummerModus = 1; //Charge

                        // Looks up the stored batch by article, variant and batch number inside
                        // the current transaction.
                        ChargeItem ci = ChargeData.GetCharge(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, beleg.Artikelnummer, beleg.AuspraegungsHandle, charge);

                        // If the batch is not stored yet, Verfallsdatum stays null.
                        if(ci != null)
                            druckArtikelItem.Verfallsdatum = ci.Verfallsdatum;
                    }
                }
            }
            
            // Creates the detail record for the order, with the order's finished quantity and
            // position 0.
            AddBelegDetailProperties(mandant, druckArtikelItem, beleg);
			AddStammdatenNaehrwertProperties(mandant, druckArtikelItem);
            AddLagerplatzProperties(mandant, druckArtikelItem);
            // Replaces the detail's unit with the article's storage unit, since the order detail
            // does not set one.
            druckArtikelItem.DruckEtikettDetails.Mengeneinheit = artikelItem.LagermengeneinheitValue;

            // BelID was set to the order handle in AddBelegDetailProperties, so this loads the
            // same order again; .Value expects BelID to be set.
            Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg verursacherBeleg = FertigungsAuftragProvider.Get(mandant, druckArtikelItem.DruckEtikettDetails.BelID.Value);

            // When the order cannot be loaded, the item is returned as built so far.
            if (verursacherBeleg == null)
                return druckArtikelItem;

            //if (verursacher vorhanden)
            if (beleg.VerursacherTyp == DispositionBedarfsverursacher.VerkaufsBeleg)
                RefreshKundenDetailsByVerursacherBelPosId(mandant, verursacherBeleg.VerursacherHandle, druckArtikelItem, druckArtikelItem.DruckEtikettDetails);

            // Runs after the customer lookup, which may have set Sprache from the causing sales
            // document.
            RefreshLanguage(mandant, druckArtikelItem);

			return druckArtikelItem;
		}

        /// <summary>
        /// Builds a label for an article position of a production order, such as a material or
        /// resource line.
        /// </summary>
        public DruckArtikelItem Get(Mandant mandant, Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg beleg, Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition position, string username, EtikettModes etikettMode)
		{
			DruckArtikelItem druckArtikelItem;
			// The position's resource number is treated as the article number, with variant 0 for
			// all three lookups.
			Renlarex.OfficeLine.Data.Entities.Main.ArtikelItem artikelItem = mandant.MainDevice.Entities.Artikel.GetItem(position.RessourceNummer, mandant.Id);
			ArtikelVariantenItem artikelVarianteItem = mandant.MainDevice.Entities.ArtikelVarianten.GetItem(position.RessourceNummer, mandant.Id, 0);
			VariantenAnzeigeTexteItem varianteItem = mandant.MainDevice.Entities.VariantenAnzeigeTexte.GetItem(0, mandant.Id);

			// Price comes from the position's planned unit price in the position's currency, with
			// no own-currency values.
			druckArtikelItem = new DruckArtikelItem(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction())
			{
				ID = 0,
				DruckJobId = 0,
				ConnID = 0,
				Mandant = mandant.Id,
				Artikelnummer = position.RessourceNummer,
				AuspraegungId = 0,
                Matchcode = position.Matchcode,
                Bezeichnung1 =artikelItem.Bezeichnung1,
				Bezeichnung2  = !String.IsNullOrWhiteSpace(artikelItem.Bezeichnung2) ? artikelItem.Bezeichnung2 : null,
				EANNummer = artikelVarianteItem.EANNummer,
                VariantenText = !String.IsNullOrWhiteSpace(varianteItem.AuspraegungText) ? varianteItem.AuspraegungText : null,                  
                Mandantenadresse = PrintFunctions.GetMandantenAnschrift(mandant, 0),
                Dimensionstext = !String.IsNullOrWhiteSpace(position.Dimensionstext) ? position.Dimensionstext : null,
                Langtext = !String.IsNullOrWhiteSpace(artikelItem.Langtext) ? artikelItem.Langtext : null,
                Lagerplatz = position.PlatzHandle,
				Hersteller = !String.IsNullOrWhiteSpace(artikelItem.Hersteller) ? artikelItem.Hersteller : null,
                HArtikelnummer = !String.IsNullOrWhiteSpace(artikelItem.HArtikelnummerValue) ? artikelItem.HArtikelnummer: null,				
                MitPreisDrucken = ConversionHelper.ToBoolean(artikelItem.UserDefinedFields["USER_EtikettPreis"].Value),
                Basismengeneinheit = artikelItem.Basismengeneinheit,
                Lagermengeneinheit = artikelItem.Basismengeneinheit,
                Verkaufsmengeneinheit = artikelItem.Basismengeneinheit,
                VerpackungseinheitVK = artikelItem.Basismengeneinheit,
                DezimalstellenBasis = artikelItem.DezimalstellenBasis,
                DezimalstellenLager = artikelItem.DezimalstellenLager,
                DezimalstellenVK = artikelItem.DezimalstellenVK,
                DezimalstellenPreis = artikelItem.DezimalstellenPreis,
                UmrechnungsFaktorLME = artikelItem.UmrechnungsFaktorLME,
                UmrechnungsfaktorVK = artikelItem.UmrechnungsfaktorVK,
                UmrechnungsfaktorVPVK = artikelItem.UmrechnungsfaktorVPVK,
				EtikettModus = etikettMode,
                Benutzername = username,
                Wkz = position.Wkz,
                Einzelpreis = position.SollEinzelpreis,
				EinzelpreisEW = null,
				WkzEW = null
			};

            // Detail quantity is the position quantity times its conversion factor.
            AddBelegDetailProperties(mandant, druckArtikelItem, beleg, position);
            AddStammdatenNaehrwertProperties(mandant, druckArtikelItem);
            AddLagerplatzProperties(mandant, druckArtikelItem);

            // As in the order overload, the storage unit of the article replaces the detail unit.
            druckArtikelItem.DruckEtikettDetails.Mengeneinheit = artikelItem.LagermengeneinheitValue;

            // BelID holds the order handle set by AddBelegDetailProperties; the second customer
            // lookup below has no effect once Kto is filled.
            Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg verursacherBeleg = FertigungsAuftragProvider.Get(mandant, druckArtikelItem.DruckEtikettDetails.BelID.Value);

            if (verursacherBeleg == null)
                return druckArtikelItem;

            //if (verursacher vorhanden)
            if (beleg.VerursacherTyp == DispositionBedarfsverursacher.VerkaufsBeleg)
                RefreshKundenDetailsByVerursacherBelPosId(mandant, verursacherBeleg.VerursacherHandle, druckArtikelItem, druckArtikelItem.DruckEtikettDetails);

            RefreshLanguage(mandant, druckArtikelItem);

			return druckArtikelItem;
		}

        /// <summary>
        /// Builds a label for a completion report of a production order, optionally for one batch
        /// or serial entry.
        /// </summary>
        public DruckArtikelItem Get(Mandant mandant, Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg beleg, Rueckmeldung rueckmeldung, LagerPosition lagerposition, ChargenEintrag charge, SeriennummernEintrag serienNr, string username, EtikettModes etikettMode, ChargeSerienNrModes chargeSerienNrMode)
		{
            Renlarex.OfficeLine.Data.Entities.Main.ArtikelItem artikelItem = mandant.MainDevice.Entities.Artikel.GetItem(beleg.Artikelnummer, mandant.Id);
            ArtikelVariantenItem artikelVarianteItem = mandant.MainDevice.Entities.ArtikelVarianten.GetItem(beleg.Artikelnummer, mandant.Id, beleg.AuspraegungsHandle);
            VariantenAnzeigeTexteItem varianteItem = mandant.MainDevice.Entities.VariantenAnzeigeTexte.GetItem(beleg.AuspraegungsHandle, mandant.Id);
            
            // The only overload that copies the article's separate storage, sales and packaging
            // units instead of using the base unit for all of them.
            DruckArtikelItem druckArtikelItem = new DruckArtikelItem(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction())
            {
                ID = 0,
                DruckJobId = 0,
                ConnID = 0,
                Mandant = mandant.Id,
                Artikelnummer = beleg.Artikelnummer,
				AuspraegungId = beleg.AuspraegungsHandle,
				Bezeichnung1 = beleg.Bezeichnung1,
				Bezeichnung2 = !String.IsNullOrWhiteSpace(beleg.Bezeichnung2) ? beleg.Bezeichnung2 : null,
                Matchcode = beleg.Matchcode,
                EANNummer = artikelVarianteItem.EANNummer,
                VariantenText = !String.IsNullOrWhiteSpace(varianteItem.AuspraegungTextValue) ? varianteItem.AuspraegungTextValue : null,
                Mandantenadresse = PrintFunctions.GetMandantenAnschrift(mandant, 0),
                Dimensionstext = !String.IsNullOrWhiteSpace(beleg.DimensionsText) ? beleg.DimensionsText : !String.IsNullOrWhiteSpace(artikelItem.DimensionstextValue) ? artikelItem.DimensionstextValue : null,
                Langtext = !String.IsNullOrWhiteSpace(artikelItem.Langtext) ? artikelItem.Langtext : null,
                Lagerplatz = beleg.PlatzHandle,
				Hersteller = !String.IsNullOrWhiteSpace(artikelItem.Hersteller) ? artikelItem.Hersteller : null,
                HArtikelnummer = !String.IsNullOrWhiteSpace(artikelItem.HArtikelnummerValue) ? artikelItem.HArtikelnummer: null,                
                MitPreisDrucken = ConversionHelper.ToBoolean(artikelItem.UserDefinedFields["USER_EtikettPreis"].Value),
                Basismengeneinheit = artikelItem.Basismengeneinheit,
                Lagermengeneinheit = artikelItem.Lagermengeneinheit,
                Verkaufsmengeneinheit = artikelItem.Verkaufsmengeneinheit,
                VerpackungseinheitVK = artikelItem.VerpackungseinheitVK,
                DezimalstellenBasis = artikelItem.DezimalstellenBasis,
                DezimalstellenLager = artikelItem.DezimalstellenLager,
                DezimalstellenVK = artikelItem.DezimalstellenVK,
                DezimalstellenPreis = artikelItem.DezimalstellenPreis,
                UmrechnungsFaktorLME = artikelItem.UmrechnungsFaktorLME,
                UmrechnungsfaktorVK = artikelItem.UmrechnungsfaktorVK,
                UmrechnungsfaktorVPVK = artikelItem.UmrechnungsfaktorVPVK,
				EtikettModus = etikettMode,
                Benutzername = username
			};

			// Clears the prices taken from the initializer; AddStammdatenKontokorrentProperties
			// below can set them again.
			druckArtikelItem.MitPreisDrucken = false;
			druckArtikelItem.Wkz = null;
			druckArtikelItem.Einzelpreis = null;
			druckArtikelItem.EinzelpreisEW = null;
			druckArtikelItem.WkzEW = null;

            // The detail takes the reported quantity and the storage unit already set in the
            // initializer.
            AddBelegDetailProperties(mandant, druckArtikelItem, beleg, rueckmeldung);
			
			// Loads the order by its handle; if it cannot be loaded, the item is returned without
			// account, batch, nutrient or storage place data.
			Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg verursacherBeleg = FertigungsAuftragProvider.Get(mandant, beleg.BelegHandle);

			if (verursacherBeleg == null)
				return druckArtikelItem;

			//if (verursacher vorhanden)
			if (beleg.VerursacherTyp == DispositionBedarfsverursacher.VerkaufsBeleg)
				RefreshKundenDetailsByVerursacherBelPosId(mandant, verursacherBeleg.VerursacherHandle, druckArtikelItem, druckArtikelItem.DruckEtikettDetails);

			// Passes the item's own Kto and KtoVKPreis, which
			// RefreshKundenDetailsByVerursacherBelPosId fills from the causing sales document;
			// with a known price account a price is computed again.
			AddStammdatenKontokorrentProperties(mandant, druckArtikelItem, druckArtikelItem.Kto, druckArtikelItem.KtoVKPreis);
            // Runs after the detail was attached, so a batch or serial entry overrides the
            // reported quantity.
            AddBelegChargeSerienNrProperties(mandant, druckArtikelItem, charge, serienNr, chargeSerienNrMode);
			AddStammdatenNaehrwertProperties(mandant, druckArtikelItem);
            AddLagerplatzProperties(mandant, druckArtikelItem);

            RefreshLanguage(mandant, druckArtikelItem);
            
			return druckArtikelItem;
		}

        #region "Add-Hilfsmethoden"
        /// <summary>
        /// Fills article texts, EAN, units and factors from master data for the overloads that do
        /// not start from a document.
        /// </summary>
        private void AddStammdatenArtikelProperties(Mandant mandant, DruckArtikelItem druckArtikelItem, bool standardEan, string eannummer = null)
        {

            Renlarex.OfficeLine.Data.Entities.Main.ArtikelItem artikelItem = mandant.MainDevice.Entities.Artikel.GetItem(druckArtikelItem.Artikelnummer, mandant.Id);
            ArtikelVariantenItem artikelVarianteItem = mandant.MainDevice.Entities.ArtikelVarianten.GetItem(druckArtikelItem.Artikelnummer, mandant.Id, druckArtikelItem.AuspraegungId);
            // The final false argument is passed to the variant text lookup; its result is read
            // only when a variant is set.
            VariantenAnzeigeTexteItem varianteItem = mandant.MainDevice.Entities.VariantenAnzeigeTexte.GetItem(druckArtikelItem.AuspraegungId, mandant.Id, false);

            // With standardEan the variant EAN is used; otherwise the passed eannummer, which may
            // be null, replaces it.
            if (standardEan)
                druckArtikelItem.EANNummer = artikelVarianteItem.EANNummer;
            else
                druckArtikelItem.EANNummer = eannummer;

            // Items without variant get an empty VariantenText rather than null.
            if (druckArtikelItem.AuspraegungId > 0)
                druckArtikelItem.VariantenText = !String.IsNullOrWhiteSpace(varianteItem.AuspraegungTextValue) ? varianteItem.AuspraegungTextValue : null;
            else
                druckArtikelItem.VariantenText = string.Empty;

            druckArtikelItem.Bezeichnung1 = artikelItem.Bezeichnung1;
            druckArtikelItem.Bezeichnung2 = !String.IsNullOrWhiteSpace(artikelItem.Bezeichnung2) ? artikelItem.Bezeichnung2 : null;
            druckArtikelItem.Matchcode = artikelItem.Matchcode;
            druckArtikelItem.Dimensionstext = !String.IsNullOrWhiteSpace(artikelItem.Dimensionstext) ? artikelItem.Dimensionstext : null;
            druckArtikelItem.Langtext = !String.IsNullOrWhiteSpace(artikelItem.Langtext) ? artikelItem.Langtext : null;
			// Uses the article's storage place so AddLagerplatzProperties can fill the place texts
			// later.
			druckArtikelItem.Lagerplatz = artikelItem.PlatzID;
			druckArtikelItem.Hersteller = !String.IsNullOrWhiteSpace(artikelItem.Hersteller) ? artikelItem.Hersteller : null;
            druckArtikelItem.HArtikelnummer = !String.IsNullOrWhiteSpace(artikelItem.HArtikelnummer) ? artikelItem.HArtikelnummer: null;
            druckArtikelItem.Basismengeneinheit = artikelItem.Basismengeneinheit;
            // As in the document overloads, the storage, sales and packaging units all receive the
            // base unit.
            druckArtikelItem.Lagermengeneinheit = artikelItem.Basismengeneinheit;
            druckArtikelItem.Verkaufsmengeneinheit = artikelItem.Basismengeneinheit;
            druckArtikelItem.VerpackungseinheitVK = artikelItem.Basismengeneinheit;
            druckArtikelItem.DezimalstellenBasis = artikelItem.DezimalstellenBasis;
            druckArtikelItem.DezimalstellenLager = artikelItem.DezimalstellenLager;
            druckArtikelItem.DezimalstellenVK = artikelItem.DezimalstellenVK;
            druckArtikelItem.DezimalstellenPreis = artikelItem.DezimalstellenPreis;
            druckArtikelItem.UmrechnungsFaktorLME = artikelItem.UmrechnungsFaktorLME;
            druckArtikelItem.UmrechnungsfaktorVK = artikelItem.UmrechnungsfaktorVK;
            druckArtikelItem.UmrechnungsfaktorVPVK = artikelItem.UmrechnungsfaktorVPVK;
            
            // Price printing follows the article's USER_EtikettPreis field.
            druckArtikelItem.MitPreisDrucken = ConversionHelper.ToBoolean(artikelItem.UserDefinedFields["USER_EtikettPreis"].Value);
        }
        
        /// <summary>
        /// Appends printable nutrient rows and loads ingredients and portion data for the item's
        /// article and variant.
        /// </summary>
        private void AddStammdatenNaehrwertProperties(Mandant mandant, DruckArtikelItem druckArtikelItem)
        {
            // Factor turning the ratio of portion value to daily requirement into a percentage.
            int iDivisor = 100;
        
            // Master list of all nutrients of the mandant, used for names, units, daily values,
            // sort order and the print flag.
            List<NaehrwertItem> nwList = NaehrwertData.GetNaehrwerte(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id);
        
            // Nutrient values stored for this article and variant.
            List<NaehrwertArtikelItem> nwArtList = NaehrwertData.GetNaehrwerteArtikel(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, druckArtikelItem.Artikelnummer, druckArtikelItem.AuspraegungId);
        
            ArtikelVariantenItem avItem = mandant.MainDevice.Entities.ArtikelVarianten.GetItem(druckArtikelItem.Artikelnummer, mandant.Id, druckArtikelItem.AuspraegungId);
        
            // Sorts the article values by the master sort index; a value without a master entry
            // sorts last through int.MaxValue and is then skipped below.
            foreach (NaehrwertArtikelItem nwArtItem in nwArtList.OrderBy(n => nwList.FirstOrDefault(p => p.Id == n.NaehrwertId)?.SortierIndex ?? int.MaxValue))
            {
                // Each row is matched to its master entry by NaehrwertId.
                NaehrwertItem nwItem = nwList.FirstOrDefault(p => p.Id == nwArtItem.NaehrwertId);

                if (nwItem == null)
                    continue;
        
                // A row is printed only when both the master nutrient and the article value are
                // flagged for printing.
                if (!nwItem.IstDruck)
                    continue;
        
                if (!nwArtItem.IstDruck)
                    continue;
        
                // ReferenzmengePortionProzent is portion value divided by daily requirement times
                // 100, e.g. 5 per portion with a daily need of 20 gives 25. The article's operator
                // wins when not blank, otherwise the master operator is used.
                DruckArtikelItemNaehrwert naehrwert = new DruckArtikelItemNaehrwert()
                {
                    Mandant = mandant.Id,
                    NaehrwertId = nwArtItem.NaehrwertId,
                    NaehrwertParentId = nwItem.ParentId,
                    IstFettSchrift = nwArtItem.IstFettSchrift,
                    IstKursivSchrift = nwArtItem.IstKursivSchrift,
                    WertProHundert = nwArtItem.WertProHundert,
                    WertProPortion = nwArtItem.WertProPortion,
                    Bezeichnung = nwItem.Bezeichnung,
                    Mengeneinheit = nwItem.Mengeneinheit,
                    Nks = nwItem.Nks,
                    Tagesbedarf = nwItem.Tagesbedarf,              
                    SortierIndex = nwItem.SortierIndex,
                    ReferenzmengePortionProzent = (nwArtItem.WertProPortion / nwItem.Tagesbedarf) * iDivisor,
                    WertOperator = !string.IsNullOrWhiteSpace(nwArtItem.WertOperator) ? nwArtItem.WertOperator : nwItem.WertOperator
                };
        
                // Rows are appended, so calling this twice on one item would duplicate them.
                druckArtikelItem.DruckEtikettNaehrwerte.Add(naehrwert);
            }

            // Ingredients are first read with language key "D"; RefreshLanguage reads them again
            // with the item's Sprache and replaces them when found.
            ZutatenArtikelItem znItem = NaehrwertData.GetZutatenArtikel(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, druckArtikelItem.Artikelnummer, druckArtikelItem.AuspraegungId, "D");
    
            if (znItem != null)
            {
                druckArtikelItem.NaehrwertZutaten = znItem.Zutaten;
                druckArtikelItem.NaehrwertZutatenRTF = znItem.ZutatenRTF;
                // Marks the ingredients as rich text whenever a non-blank RTF version exists.
                druckArtikelItem.NaehrwertZutatenIsRichtext = !string.IsNullOrWhiteSpace(znItem.ZutatenRTF);
            }
    
            // Portion units, amount, decimal places and the note come from user-defined fields of
            // the variant record.
            druckArtikelItem.NaehrwertMEProHundert = ConversionHelper.ToString(avItem.UserDefinedFields["USER_NaehrwertMEProHundert"].Value);
            druckArtikelItem.NaehrwertMEProPortion = ConversionHelper.ToString(avItem.UserDefinedFields["USER_NaehrwertPortionME"].Value);
            druckArtikelItem.NaehrwertPortionMenge = ConversionHelper.ToDecimal(avItem.UserDefinedFields["USER_NaehrwertPortionMenge"].Value);
            druckArtikelItem.NaehrwertPortionMengeNks = ConversionHelper.ToInt32(avItem.UserDefinedFields["USER_NaehrwertPortionMengeNks"].Value);
            druckArtikelItem.NaehrwertHinweis = ConversionHelper.ToString(avItem.UserDefinedFields["USER_NaehrwertHinweis"].Value);
        }
		
		/// <summary>
		/// Sets the customer account and its article texts, takes a language from the customer
		/// address and computes a price for the price account.
		/// </summary>
		private void AddStammdatenKontokorrentProperties(Mandant mandant, DruckArtikelItem druckArtikelItem, string kto, string ktoVkPreis)
		{
            //Kunde vorhanden?
            KontokorrentItem kontoItem = mandant.MainDevice.Entities.Kontokorrent.GetItem(kto, mandant.Id);
            // Kto is set to the given value even when no account record is found.
            druckArtikelItem.Kto = kto;

            // Only fills Sprache when none is set yet, so a language from a document or a causing
            // sales order takes precedence.
            if (string.IsNullOrWhiteSpace(druckArtikelItem.Sprache) && kontoItem != null)
            {
                var adrItem = mandant.MainDevice.Entities.Adressen.GetItem(kontoItem.AdresseValue, mandant.Id);

                if (adrItem != null)
                {
                    druckArtikelItem.Sprache = adrItem.SpracheValue;
                }
            }
            
            //Kunde vorhanden?
			KontokorrentItem kontoItemPreis = mandant.MainDevice.Entities.Kontokorrent.GetItem(ktoVkPreis, mandant.Id);
            // KtoVKPreis is stored even when the account does not exist; a price is computed only
            // for an existing account.
            druckArtikelItem.KtoVKPreis = ktoVkPreis;
            if (kontoItemPreis != null)
            {
                // The account's currency and the period containing today determine the exchange
                // rate.
                Waehrung alteWaehrung = mandant.WaehrungsManager.GetWaehrung(kontoItemPreis.WKz);
                MandantenPeriodenItem pInfo = mandant.MainDevice.Entities.MandantenPerioden.GetList(mandant.Id).FirstOrDefault(p => p.Beginn <= DateTime.Today && p.Ende >= DateTime.Today);
                int periode = pInfo.PeriodeGesamt;
                var faktor = alteWaehrung.GetRate(mandant.Id, periode);

                // Price for a quantity of 1 in the account's currency, calculated for the price
                // account.
                druckArtikelItem.Einzelpreis = BasicFunctions.GetEinzelpreis(mandant, druckArtikelItem.Artikelnummer, druckArtikelItem.AuspraegungId, 
                                                                                1, kontoItemPreis.WKz, ktoVkPreis);

                druckArtikelItem.Wkz = kontoItemPreis.WKz;
                // A missing price is converted as 0 by Convert.ToDecimal.
                druckArtikelItem.EinzelpreisEW = mandant.WaehrungsManager.ConvertToEigenwaehrung(Convert.ToDecimal(druckArtikelItem.Einzelpreis), alteWaehrung, faktor, periode);
                druckArtikelItem.WkzEW = mandant.WaehrungsManager.WaehrungEUR.Wkz;
            }

            //KundenArtikelnummer
            ArtikelKundenItem akItem = mandant.MainDevice.Entities.ArtikelKunden.GetItem(druckArtikelItem.Kto, druckArtikelItem.Artikelnummer, mandant.Id, druckArtikelItem.AuspraegungId);

            // Without a customer article record the Kto article fields keep their earlier values.
            if (akItem != null)
            {
                druckArtikelItem.KtoArtikelnummer = akItem.Referenznummer;
                druckArtikelItem.KtoBezeichnung1 = !String.IsNullOrWhiteSpace(akItem.Bezeichnung1Value) ? akItem.Bezeichnung1Value : null;
                druckArtikelItem.KtoBezeichnung2 = !String.IsNullOrWhiteSpace(akItem.Bezeichnung2Value) ? akItem.Bezeichnung2Value : null;
            }
        }

        /// <summary>
        /// Copies mode and number from a batch or serial entry; only batches bring an expiry date
        /// and analysis rows.
        /// </summary>
        private void AddStammdatenChargeSerienNrProperties(Mandant mandant, DruckArtikelItem druckArtikelItem, ChargeSerienNrItem item)
        {
            // The cast assumes the enum values match the numeric modes 0, 1 and 2 read by the text
            // and barcode properties.
            druckArtikelItem.ChargeSeriennummerModus = (Int16)item.ChargeSerienNrModus;              
            druckArtikelItem.ChargeSeriennummer = item.ChargeSerienNr;

            if (item.ChargeSerienNrModus == ChargeSerienNrModes.Charge)
            {
                //Verfallsdatum holen
                druckArtikelItem.Verfallsdatum = item.Verfallsdatum;
                            
                //ChargenAnalysen holen
                AddChargenAnalysenProperties(mandant, druckArtikelItem);
            }
        }
        
        /// <summary>
        /// Replaces DruckEtikettDetails with a record built from the position's document: accounts,
        /// addresses, type, year, numbers, period, references, quantity, unit and position number.
        /// </summary>
        private void AddBelegDetailProperties(Mandant mandant, DruckArtikelItem druckArtikelItem, BelegPosition position, BelegStueckliste stueckliste = null)
        {
            DruckArtikelItemDetailItem detailItem = new DruckArtikelItemDetailItem(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction())
            {
                ID = 0,
                DruckJobId = 0,
                ConnID = 0,
                A0Empfaenger = position.Parent.A0Konto,
                A0Matchcode = position.Parent.A0Matchcode,
                A0Adresse = position.Parent.VKA0AdressNummer,
                A1Adresse = position.Parent.A1AdressNummer,
                Belegart = position.Parent.Belegart.Bezeichnung,
                Belegdatum = position.Parent.Belegdatum,
                Belegjahr = position.Parent.Belegjahr,
                Belegnummer = position.Parent.Belegnummer,
                BelegnummerFormatiert = position.Parent.BelegnummerFormatiert,
                BelID = position.Parent.Handle,
                BelPosID = position.Handle,
                Erfassungsart = Convert.ToInt16(position.Parent.Erfassungsart),
                Lieferschein = null,
                Mandant = mandant.Id,
                Periode = position.Parent.Periode,
                Referenznummer = position.Parent.Referenznummer,
                Referenzzeichen = position.Parent.Referenzzeichen,
			    Menge = position.Menge,
				Mengeneinheit = position.Mengeneinheit,
                Mengenart = (int)position.Mengenart,
                Position = position.Positionsnummer
            };

            // For a bill-of-materials line the detail also records the line's handle and its
            // reference.
            if (stueckliste != null)
            {
                detailItem.BelPosStID = stueckliste.Handle;
                detailItem.ReferenzBelPosStID = stueckliste.Referenz;
            }

            druckArtikelItem.DruckEtikettDetails = detailItem;
        }

        /// <summary>
        /// Detail for a whole production order: type "Fertigungsauftrag", the order's quantity and
        /// no position handle.
        /// </summary>
        private void AddBelegDetailProperties(Mandant mandant, DruckArtikelItem druckArtikelItem, Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg beleg)
        {
            // Belegart is set to a fixed German text that RefreshLanguage can translate later.
            DruckArtikelItemDetailItem belegDetailItem = new DruckArtikelItemDetailItem(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction())
            {
                ID = 0,
                DruckJobId = 0,
                ConnID = 0,
				Belegart = "Fertigungsauftrag",
                Belegjahr = beleg.Belegjahr,
                Belegnummer = beleg.Belegnummer,
                BelID = beleg.BelegHandle,
                BelPosID = null,
                Erfassungsart = Convert.ToInt16(BelegErfassungsArten.Fertigung),
                Lieferschein = null,
                Mandant = mandant.Id,
				Menge = beleg.Fertigungsmenge,
                Position = "0"
			};

			//if (verursacher vorhanden)
			if (beleg.VerursacherTyp == DispositionBedarfsverursacher.VerkaufsBeleg)
				RefreshKundenDetailsByVerursacherBelPosId(mandant, beleg.VerursacherHandle, druckArtikelItem, belegDetailItem);

			// Customer data was written into the new detail before it is attached here, so
			// RefreshKundenDetailsByVerursacherBelPosId fills both the item and this record.
			druckArtikelItem.DruckEtikettDetails = belegDetailItem;
		}

		/// <summary>
		/// Detail for one position of a production order, with the position handle and its number
		/// as text.
		/// </summary>
		private void AddBelegDetailProperties(Mandant mandant, DruckArtikelItem druckArtikelItem, Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg beleg, Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition position)
		{
			// Quantity is the position quantity times its conversion factor, e.g. 4 × 2.5 gives
			// 10.
			DruckArtikelItemDetailItem belegDetailItem = new DruckArtikelItemDetailItem(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction())
			{
				ID = 0,
				DruckJobId = 0,
				ConnID = 0,
				Belegart = "Fertigungsauftrag",
				Belegjahr = beleg.Belegjahr,
				Belegnummer = beleg.Belegnummer,
				BelID = beleg.BelegHandle,
				BelPosID = position.BelegPositionsHandle,
				Erfassungsart = Convert.ToInt16(BelegErfassungsArten.Fertigung),
				Lieferschein = null,
				Mandant = mandant.Id,
                Menge = position.Menge * position.Umrechnungsfaktor,
				Position = Convert.ToString(position.Position)
			};

			//if (FertigungsAuftrag.Verursacher)
			if (beleg.VerursacherTyp == DispositionBedarfsverursacher.VerkaufsBeleg)
				RefreshKundenDetailsByVerursacherBelPosId(mandant, beleg.VerursacherHandle, druckArtikelItem, belegDetailItem);

			druckArtikelItem.DruckEtikettDetails = belegDetailItem;
		}

		/// <summary>
		/// Detail for a completion report: type "Fertigmeldung", the reported quantity and the
		/// item's storage unit.
		/// </summary>
		private void AddBelegDetailProperties(Mandant mandant, DruckArtikelItem druckArtikelItem, Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg beleg, Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung rueckmeldung)
        {
            // Mengeneinheit reads druckArtikelItem.Lagermengeneinheit, so the item's initializer
            // must have set it before this call.
            DruckArtikelItemDetailItem belegDetailItem = new DruckArtikelItemDetailItem(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction())
            {
                ID = 0,
                DruckJobId = 0,
                ConnID = 0,
				Belegart = "Fertigmeldung",
                Belegjahr = beleg.Belegjahr,
                Belegnummer = beleg.Belegnummer,
                BelID = beleg.BelegHandle,
                BelPosID = rueckmeldung.BelegPositionsHandle,
                Erfassungsart = Convert.ToInt16(BelegErfassungsArten.Fertigung),
                Lieferschein = null,
                Mandant = mandant.Id,
				Menge = rueckmeldung.Menge,
				Mengeneinheit = druckArtikelItem.Lagermengeneinheit
			};

			//if FertigungsAuftrag.VerursacherTyp ==0
			if (beleg.VerursacherTyp == DispositionBedarfsverursacher.VerkaufsBeleg)
				RefreshKundenDetailsByVerursacherBelPosId(mandant, beleg.VerursacherHandle, druckArtikelItem, belegDetailItem);

			druckArtikelItem.DruckEtikettDetails = belegDetailItem;
        }

        /// <summary>
        /// Adds supplier or customer article data for purchase and sales documents; other document
        /// types leave the Kto fields unchanged.
        /// </summary>
        private void AddBelegKontokorrentProperties(Mandant mandant, DruckArtikelItem druckArtikelItem, Beleg beleg)
        {
            // Purchase documents use the supplier article record, with the order number as
            // KtoArtikelnummer.
            if (beleg.Erfassungsart == BelegErfassungsArten.Einkauf)
            {
                ArtikelLieferantItem alItem = mandant.MainDevice.Entities.ArtikelLieferant.GetItem(beleg.A0Konto, druckArtikelItem.Artikelnummer, mandant.Id, druckArtikelItem.AuspraegungId);

                // Without a matching record Kto itself stays unset, not only the texts.
                if (alItem == null)
                    return;

                druckArtikelItem.Kto = beleg.A0Konto;
                druckArtikelItem.KtoArtikelnummer = alItem.BestellnummerValue;
                druckArtikelItem.KtoBezeichnung1 = alItem.Bezeichnung1Value;
                druckArtikelItem.KtoBezeichnung2 = alItem.Bezeichnung2Value;
            }
            else if (beleg.Erfassungsart == BelegErfassungsArten.Verkauf)
            {
                // Sales documents use the customer article record and its reference number.
                ArtikelKundenItem akItem = mandant.MainDevice.Entities.ArtikelKunden.GetItem(beleg.A0Konto, druckArtikelItem.Artikelnummer, mandant.Id, druckArtikelItem.AuspraegungId);

                if (akItem == null)
                    return;

                druckArtikelItem.Kto = beleg.A0Konto;
                druckArtikelItem.KtoArtikelnummer = akItem.ReferenznummerValue;
                druckArtikelItem.KtoBezeichnung1 = akItem.Bezeichnung1Value;
                druckArtikelItem.KtoBezeichnung2 = akItem.Bezeichnung2Value;
            }
        }

        /// <summary>
        /// Applies batch or serial data according to the requested mode; a requested mode whose
        /// entry is null changes nothing.
        /// </summary>
        private void AddBelegChargeSerienNrProperties(Mandant mandant, DruckArtikelItem druckArtikelItem, ChargenEintrag charge, SeriennummernEintrag serienNr, ChargeSerienNrModes chargeSerienNrMode)
        {
            // Batch mode needs a batch entry; the batch data must be set before the analyses are
            // loaded, because they are queried by ChargeSeriennummer.
            if (chargeSerienNrMode == ChargeSerienNrModes.Charge && charge != null)
            {
                // Article and batch are quoted through SqlStrings.ToSqlString before being placed
                // into the filter text.
                string sWhere = string.Format("Mandant = {0} AND Artikel = {1} AND Charge = {2}", mandant.Id,
                                                                                                   SqlStrings.ToSqlString(druckArtikelItem.Artikelnummer),
                                                                                                   SqlStrings.ToSqlString(charge.Charge));

                druckArtikelItem.ChargeSeriennummerModus = Convert.ToInt16(chargeSerienNrMode);
                druckArtikelItem.ChargeSeriennummer = charge.Charge;
                // READUNCOMMITTED lets the lookup read without waiting for locks and see rows not
                // yet committed.
                druckArtikelItem.Verfallsdatum = mandant.MainDevice.GenericConnection.Lookup.GetDateTime("Verfallsdatum", "ELBELORChargen WITH(READUNCOMMITTED)", sWhere);
                // The batch quantity replaces the quantity from the document detail.
                druckArtikelItem.DruckEtikettDetails.Menge = charge.Menge;

                AddChargenAnalysenProperties(mandant, druckArtikelItem);
            }
            else if (chargeSerienNrMode == ChargeSerienNrModes.Seriennummer && serienNr != null)
            {
                druckArtikelItem.ChargeSeriennummerModus = Convert.ToInt16(chargeSerienNrMode);
                druckArtikelItem.ChargeSeriennummer = serienNr.Seriennummer;
                // A serial number always counts as one piece.
                druckArtikelItem.DruckEtikettDetails.Menge = 1.0M;
            }
            else if (chargeSerienNrMode == ChargeSerienNrModes.Keine)
            {
                // Mode Keine clears any batch or serial data set earlier, for example from an
                // initializer.
                druckArtikelItem.ChargeSeriennummerModus = 0;
                druckArtikelItem.ChargeSeriennummer = null;
            }

        }

        /// <summary>
        /// Looks up storage identifier and short name for a positive Lagerplatz; null or values of
        /// 0 and below leave the fields unchanged.
        /// </summary>
        private void AddLagerplatzProperties(Mandant mandant, DruckArtikelItem druckArtikelItem)
        {
            //Lagerplatz angegeben?
            if (druckArtikelItem.Lagerplatz == null || druckArtikelItem.Lagerplatz <= 0)
                return;

            // Convert.ToInt32 only runs after the null and range check, so the value is always a
            // positive handle here.
            LagerplaetzeItem lpItem = mandant.MainDevice.Entities.Lagerplaetze.GetItem(Convert.ToInt32(druckArtikelItem.Lagerplatz), mandant.Id);

            if (lpItem == null)
                return;

            druckArtikelItem.Lagerkennung = lpItem.LagerkennungValue;
            druckArtikelItem.Kurzbezeichnung = lpItem.KurzbezeichnungValue;
        }

        /// <summary>
        /// Adds one analysis row per stored characteristic of the item's batch, only when
        /// BuildEngineFactory.HasRVB() is true.
        /// </summary>
        private void AddChargenAnalysenProperties(Mandant mandant, DruckArtikelItem druckArtikelItem)
        {
            if (BuildEngineFactory.HasRVB())
            {
                // Query key is article, batch number and variant, so ChargeSeriennummer must be
                // set before this call.
                List<ChargeAnalyseItem> caItems = ChargeAnalyseData.Get(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id,
                                                                        druckArtikelItem.Artikelnummer, druckArtikelItem.ChargeSeriennummer, druckArtikelItem.AuspraegungId);

                foreach (ChargeAnalyseItem caItem in caItems)
                {
                    DruckArtikelItemChargenAnalysen chargenAnaylsen = new DruckArtikelItemChargenAnalysen()
                    {
                        Mandant = caItem.Mandant,
                        MerkmalID = caItem.MerkmalID,
                        Bezeichnung = caItem.Bezeichnung,
                        IstwertNum = caItem.IstwertNum,
                        SollwertNum = caItem.SollwertNum,
                        ToleranzAbsolutMinNum = caItem.ToleranzAbsolutMinNum,
                        ToleranzAbsolutMaxNum = caItem.ToleranzAbsolutMaxNum,
                        IstwertText = caItem.IstwertText,
                        SollwertText = caItem.SollwertText,
                        ToleranzAbsolutMinText = caItem.ToleranzAbsolutMinText,
                        ToleranzAbsolutMaxText = caItem.ToleranzAbsolutMaxText,
                        IstwertDate = caItem.IstwertDate,
                        SollwertDate = caItem.SollwertDate,
                        ToleranzAbsolutMinDate = caItem.ToleranzAbsolutMinDate,
                        ToleranzAbsolutMaxDate = caItem.ToleranzAbsolutMaxDate,
                    };

                    // Type and decimal places come from the characteristic master table, with two
                    // separate lookups for each analysis row.
                    chargenAnaylsen.Type = mandant.MainDevice.GenericConnection.Lookup.GetInt16("Type", "abaAnalysenMerkmale WITH(READUNCOMMITTED)", string.Format("Mandant = {0} AND MerkmalID = {1}", mandant.Id, caItem.MerkmalID));
                    chargenAnaylsen.Nks = mandant.MainDevice.GenericConnection.Lookup.GetInt16("Nks", "abaAnalysenMerkmale WITH(READUNCOMMITTED)", string.Format("Mandant = {0} AND MerkmalID = {1}", mandant.Id, caItem.MerkmalID));

                    druckArtikelItem.DruckEtikettChargenAnalysen.Add(chargenAnaylsen);
                }
            }
        }
		#endregion
		
		/// <summary>
		/// Stamps job, connection and record keys on the item and copies them to the detail and
		/// every child row, keeping the rows linked to one label.
		/// </summary>
		public void SetDruckProperties(int druckJobId, int connId, int id)
		{
            DruckJobId = druckJobId;
            ConnID = connId;
            ID = id;

            // Each part is checked for null because an item made with the parameterless
            // constructor has no detail or lists.
            if (DruckEtikettDetails != null)
            {
                DruckEtikettDetails.DruckJobId = DruckJobId;
                DruckEtikettDetails.ConnID = ConnID;
                DruckEtikettDetails.ID = ID;
            }

            if (DruckEtikettChargenAnalysen != null)
            {
                DruckEtikettChargenAnalysen.ForEach(p => 
                { 
                    p.DruckJobId = DruckJobId;
                    p.ConnID = ConnID;
                    p.ID = ID;
                });
            }

            if (DruckEtikettNaehrwerte != null)
            {
                DruckEtikettNaehrwerte.ForEach(p =>
                {
                    p.DruckJobId = DruckJobId;
                    p.ConnID = ConnID;
                    p.ID = ID;
                });
            }
		}

        /// <summary>
        /// Takes printer, report, label count, preview and default count from the configuration and
        /// keeps its own copy of it.
        /// </summary>
        public void SetDruckConfig(EtikettConfig config)
        {
			// Clones the configuration so later changes by the caller do not reach this item.
			Config = config.Clone();
            DruckerName = config.Printer;
            BerichtName = config.Report;
            AnzahlEtiketten = config.Anzahl;
            DruckMitVorschau = config.Preview;
            Standardanzahl = config.Standardanzahl;
            // Faktor depends on EtikettModus, so the mode must be set before this call.
            Faktor = EtikettConfigData.GetEtikettenFaktor(config, EtikettModus);
        }
        #endregion
		
		#region Übersetzungsmethoden
		/// <summary>
		/// Translates texts into the item's language and reloads ingredients for it; nothing
		/// happens when Sprache is blank or equals the language configured for all users.
		/// </summary>
		public void RefreshLanguage(Mandant mandant, DruckArtikelItem druckArtikelItem)
        {
            if (string.IsNullOrWhiteSpace(druckArtikelItem.Sprache) || druckArtikelItem.Sprache == mandant.PropertyManager.PropertiesAllUsers.Sprache)
                return;

            druckArtikelItem.Basismengeneinheit = BasicFunctions.GetTranslation(mandant, druckArtikelItem.Sprache, druckArtikelItem.Basismengeneinheit);
            druckArtikelItem.Bezeichnung1 = BasicFunctions.GetTranslation(mandant, druckArtikelItem.Sprache, druckArtikelItem.Bezeichnung1);
            druckArtikelItem.Bezeichnung2 = BasicFunctions.GetTranslation(mandant, druckArtikelItem.Sprache, druckArtikelItem.Bezeichnung2);
            druckArtikelItem.Lagermengeneinheit = BasicFunctions.GetTranslation(mandant, druckArtikelItem.Sprache, druckArtikelItem.Lagermengeneinheit);
            druckArtikelItem.NaehrwertHinweis = BasicFunctions.GetTranslation(mandant, druckArtikelItem.Sprache, druckArtikelItem.NaehrwertHinweis);
            druckArtikelItem.VariantenText = BasicFunctions.GetTranslation(mandant, druckArtikelItem.Sprache, druckArtikelItem.VariantenText);
            druckArtikelItem.Verkaufsmengeneinheit = BasicFunctions.GetTranslation(mandant, druckArtikelItem.Sprache,druckArtikelItem.Verkaufsmengeneinheit); 
            druckArtikelItem.VerpackungseinheitVK = BasicFunctions.GetTranslation(mandant, druckArtikelItem.Sprache, druckArtikelItem.VerpackungseinheitVK);

            // Ingredients in the target language replace the earlier ones only when a record
            // exists; otherwise the texts loaded with key "D" remain.
            ZutatenArtikelItem znItem = NaehrwertData.GetZutatenArtikel(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, druckArtikelItem.Artikelnummer, druckArtikelItem.AuspraegungId, druckArtikelItem.Sprache); 
            
            if (znItem != null)
            {
                druckArtikelItem.NaehrwertZutaten = znItem.Zutaten;
                druckArtikelItem.NaehrwertZutatenRTF = znItem.ZutatenRTF;
                druckArtikelItem.NaehrwertZutatenIsRichtext = !string.IsNullOrWhiteSpace(znItem.ZutatenRTF);
            }

            // The detail and nutrient rows must already be attached, since only what is present at
            // this point is translated.
            RefreshLanguage(mandant, druckArtikelItem, druckArtikelItem.DruckEtikettDetails);

            foreach (DruckArtikelItemNaehrwert nwItem in druckArtikelItem.DruckEtikettNaehrwerte)
                RefreshLanguage(mandant, druckArtikelItem, nwItem);
        }

		/// <summary>
		/// Translates the document type and unit of the detail, e.g. the fixed "Fertigungsauftrag"
		/// or "Fertigmeldung" texts.
		/// </summary>
		private void RefreshLanguage(Mandant mandant, DruckArtikelItem druckArtikelItem, DruckArtikelItemDetailItem druckArtikelDetailItem)
		{
            druckArtikelDetailItem.Belegart = BasicFunctions.GetTranslation(mandant, druckArtikelItem.Sprache, druckArtikelDetailItem.Belegart); 
            druckArtikelDetailItem.Mengeneinheit = BasicFunctions.GetTranslation(mandant, druckArtikelItem.Sprache,druckArtikelDetailItem.Mengeneinheit);
		}

        /// <summary>
        /// Translates name and unit of one nutrient row using the parent item's language.
        /// </summary>
        private void RefreshLanguage(Mandant mandant, DruckArtikelItem druckArtikelItem, DruckArtikelItemNaehrwert druckArtikelNaehrwertItem)
        {
            druckArtikelNaehrwertItem.Mengeneinheit = BasicFunctions.GetTranslation(mandant, druckArtikelItem.Sprache, druckArtikelNaehrwertItem.Mengeneinheit);
            druckArtikelNaehrwertItem.Bezeichnung = BasicFunctions.GetTranslation(mandant, druckArtikelItem.Sprache, druckArtikelNaehrwertItem.Bezeichnung);
        }
		
		#endregion

		#region Hilfsmethoden
		/// <summary>
		/// Fills account, language and document data from the sales document that owns the given
		/// sales position.
		/// </summary>
		public void RefreshKundenDetailsByVerursacherBelPosId(Mandant mandant, int belPosID, DruckArtikelItem druckArtikelItem, DruckArtikelItemDetailItem druckArtikelDetailItem)
		{
			// A zero handle means no causing position, so nothing is loaded.
			if (belPosID == 0)
				return;

            // When Kto is already set the call does nothing, so the first successful call decides
            // the customer and repeated calls are harmless.
            if (!string.IsNullOrWhiteSpace(druckArtikelItem.Kto))
                return;

			// Finds the document of the sales position; the values are passed as parameters rather
			// than built into the text.
			string sSql = "select top 1 BelID FROM KHKVKBelegePositionen with (readuncommitted) where Mandant = @Mandant and BelPosID = @belPosId";
			int iBelID = mandant.MainDevice.ExecuteScalar<int>(sSql, new { Mandant = mandant.Id, belPosId = belPosID });
			// ExecuteScalar yields 0 when no row is found, which ends the lookup.
			if (iBelID == 0)
				return;

			VKBelegeItem vkbbelItem = AbfBelegDataProvider.GetBelegVerkauf(mandant, iBelID);
			if (vkbbelItem == null)
				return;

			// The document's recipient becomes both the text account and the price account.
			druckArtikelItem.Kto = vkbbelItem.A0EmpfaengerValue;
			druckArtikelItem.KtoVKPreis = vkbbelItem.A0EmpfaengerValue;

            // Overwrites any language set earlier with the sales document's language.
            druckArtikelItem.Sprache = vkbbelItem.SpracheValue;

            WawiMethods wawiMethods = new WawiMethods(mandant.MainDevice, mandant.Id, mandant.PropertyManager);
            
            short jahr = vkbbelItem.BelegjahrValue;
            int belegnummer = vkbbelItem.BelegnummerValue;
            // Year and number are handed over by reference to produce the formatted number stored
            // as Referenznummer.
            druckArtikelDetailItem.Referenznummer = wawiMethods.FormatBelegnummer(ref jahr, ref belegnummer, iBelID);
            druckArtikelDetailItem.A0Adresse = vkbbelItem.A0AdressNrValue;
            druckArtikelDetailItem.A0Empfaenger = vkbbelItem.A0EmpfaengerValue;
            druckArtikelDetailItem.A0Matchcode = vkbbelItem.A0Matchcode;
            druckArtikelDetailItem.A1Adresse = vkbbelItem.A1AdressNrValue;
		}
        #endregion
    }
}
