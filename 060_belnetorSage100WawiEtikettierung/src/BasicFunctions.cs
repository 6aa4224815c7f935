/*
 * Collects client (Mandant) helpers for price and text lookups. They resolve which customer's
 * sales prices apply, compute a unit sales price through Preise.GetVKEinzelpreis, hand out
 * connection ids and translate texts. GetKundeVKPreis and GetEinzelpreis both read the address
 * user field USER_KundeVKPreis, reached through the account's address, and both fall back to
 * client property 250200303 when no customer is known. The only shared state is one Random
 * instance and its lock, both used by GetConnId.
 */
using belnetor.Sage100.Integration.Logging;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Basic;
using System;
using System.Security.Cryptography;

namespace belnetor.Sage100.Wawi.Etikettierung
{
    public static class BasicFunctions
    {
        /// <summary>
        /// Shared by every call of GetConnId and only touched inside ConnIdRandomLock, because a
        /// System.Random instance is not thread-safe.
        /// </summary>
        private static readonly Random ConnIdRandom = new Random();
        private static readonly object ConnIdRandomLock = new object();

        #region Lizenzprüfung

		public static bool Lizenzpruefung(Mandant mandant, short securityApp, object addIn, bool silentValidation, ApplicationStateInfo errors)
		{
            return false;
		}

		public static void Lizenzpruefung(Mandant mandant, short securityApp, ApplicationStateInfo errors)
		{      
        }

		#endregion Lizenzprüfung

		#region Kunde

		/// <summary>
		/// Returns the price customer stored for account kto, optionally storing ktoVkPreis first.
		/// The SELECT only checks that the account joins to an address of this client. With
		/// updateKto the UPDATE writes ktoVkPreis into that address and the method returns it;
		/// otherwise the stored field is returned. A blank result falls back to property 250200303
		/// and then to ktoVkPreis. For example, no stored value and an empty property with
		/// ktoVkPreis "10001" yields "10001".
		/// </summary>
		public static string GetKundeVKPreis(Mandant mandant, string kto, string ktoVkPreis, bool updateKto)
        {
            string ret = string.Empty;
            string sql = "UPDATE ELBELORAdressen SET ELBELORAdressen.USER_KundeVKPreis = " + SqlStrings.ToSqlString(ktoVkPreis)
                    + " FROM ELBELORAdressen INNER JOIN ELBELORKontokorrent ON ELBELORAdressen.Adresse = ELBELORKontokorrent.Adresse " +
                    " AND ELBELORAdressen.Mandant = ELBELORKontokorrent.Mandant" +
                    " WHERE ELBELORKontokorrent.Mandant = " + mandant.Id.ToString() + " AND Kto =" + SqlStrings.ToSqlString(kto);

            string querystring = "SELECT ELBELORAdressen.USER_KundeVKPreis FROM ELBELORAdressen INNER JOIN ELBELORKontokorrent ON ELBELORAdressen.Adresse = ELBELORKontokorrent.Adresse " +
                " AND ELBELORAdressen.Mandant = ELBELORKontokorrent.Mandant " +
                 "WHERE ELBELORKontokorrent.Mandant = " + mandant.Id.ToString() + " AND Kto =" + SqlStrings.ToSqlString(kto);
            using (IGenericReader genericReader = mandant.MainDevice.GenericConnection.ExecuteReader(querystring))
            {
                if (genericReader.HasRows)
                {
                    if (updateKto)
                    {
                        // With updateKto, a blank kto or ktoVkPreis ends the method here with an
                        // empty string, before any write and without the fallbacks below.
                        if (string.IsNullOrWhiteSpace(kto)) return string.Empty;
                        if (string.IsNullOrWhiteSpace(ktoVkPreis)) return string.Empty;
                        mandant.MainDevice.GenericConnection.ExecuteNonQuery(sql);
                        ret = ktoVkPreis;
                    }
                    else
                    {
                        // Without an update the value is read from the address.
                        ret = genericReader.GetString("USER_KundeVKPreis");
                    }
                }
            }

            // The fallbacks also run when the account was not found, so an unknown kto still
            // yields the property value or ktoVkPreis.
            if (string.IsNullOrWhiteSpace(ret))
                ret = ConversionHelper.ToString(mandant.PropertyManager.GetValue(250200303));
            if (string.IsNullOrWhiteSpace(ret))
                ret = ktoVkPreis;

            return ret;
        }
		#endregion Kunde

		/// <summary>
		/// Computes the unit sales price of an article variant for quantity menge at today's date.
		/// The customer defaults to property 250200303. Its address may name a different price
		/// customer in USER_KundeVKPreis, and that account must exist with KtoArt "D" so its
		/// Preiskennzeichen can be passed on. Zero is returned when no customer, account or price
		/// account is found; otherwise Preise.GetVKEinzelpreis fills the price through its ref
		/// argument.
		/// </summary>
		public static decimal GetEinzelpreis(Mandant mandant, string artikelnummer, int auspraegungId, decimal menge, string wkz, string kunde)
		{
			decimal einzelpreis = 0m;
			int ergebnisNummer = 0;
			bool ergebnisFlag = false;
			short ergebnisKennung = 0;
			try
			{
				if (string.IsNullOrEmpty(kunde))
				{
					kunde = ConversionHelper.ToString(mandant.PropertyManager.GetValue(250200303));
				}
				if (string.IsNullOrEmpty(kunde))
				{
					return decimal.Zero;
				}
				KontokorrentItem kontokorrent = mandant.MainDevice.Entities.Kontokorrent.GetItem(kunde, mandant.Id);
				if (kontokorrent == null)
				{
					return decimal.Zero;
				}
				AdressenItem adresse = mandant.MainDevice.Entities.Adressen.GetItem(kontokorrent.AdresseValue, mandant.Id);
				string preisKunde = ConversionHelper.ToString(adresse.UserDefinedFields["USER_KundeVKPreis"].Value);
				if (string.IsNullOrWhiteSpace(preisKunde))
				{
					// Without an entry, the customer's own account supplies the prices.
					preisKunde = kunde;
				}
				QueryParameterList parameter = new QueryParameterList();
				parameter.AddClauseParameter("Mandant", (object)mandant.Id);
				parameter.AddClauseParameter("Kto", (object)preisKunde);
				parameter.AddClauseParameter("KtoArt", (object)"D");
				KontokorrentItem preisKonto = mandant.MainDevice.Entities.Kontokorrent.GetItem(parameter);
				if (preisKonto == null)
				{
					return decimal.Zero;
				}
				bool preiskennzeichen = preisKonto.Preiskennzeichen;
				Preise.GetVKEinzelpreis(mandant, artikelnummer, auspraegungId, preisKunde, DateTime.Today, menge, ref einzelpreis, ref ergebnisNummer, ref wkz, preiskennzeichen, ref ergebnisFlag, ref ergebnisKennung);
				return einzelpreis;
			}
			catch (Exception ex)
			{
				throw ex;
			}
        }

		/// <summary>
		/// Keeps a given id; 0 is replaced by a random id from 1 to 998, drawn from one shared generator.
		/// </summary>
		public static int GetConnId(int connId = 0)
        {
            if (connId == 0)
                lock (ConnIdRandomLock)
                    return ConnIdRandom.Next(1, 999);
            else
                return connId;
        }

        /// <summary>
        /// Returns the translation of value into sprache, or value itself when the service returns
        /// a blank text. A null or blank value is returned without calling the service.
        /// </summary>
        public static string GetTranslation(Mandant mandant, string sprache, string value)
        {
            if (string.IsNullOrWhiteSpace(value)) return value;
            string translation =  mandant.TranslationService.GetTranslation(sprache, value, true);
            if (!string.IsNullOrWhiteSpace(translation))
                return translation;
            else
                return value;
        }
    }
}
