using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Integration.Telrirel
{
	/// <summary>
	/// Extension methods on Belegart that read its user-defined fields straight from the document
	/// type table.
	/// </summary>
	public static class BelegartExt
	{
		#region UserDefinedFields
		/// <summary>
		/// Returns the user-defined fields of this document type with their values loaded for its
		/// Kennzeichen.
		/// </summary>
		public static UserDefinedFieldCollection UserProperties(this Belegart belegart, Mandant man)
		{
			// Verwendung von BelegartenCache brachte keine Performance Verbesserung:
			// Performance-Messungen mit >>"UserDefinedFieldCollection udfc2 = BelegartenCache.GetUserDefinedFields(mandant, this);"
			// ergaben durchschnittlich keine Performance Verbesserung! Ob mit statischem "UserDefinedFieldManager" oder
			// mit Abfrage der Datenbank!? Fazit: >>"mandant.UserDefinedFieldManager.GetUserDefinedFields(className);"
			// macht intern wohl auch folgendes: "Record record = mandant.MainConnection.QueryOne(className, "nummer", nummer.ToString());
			// UserDefinedFieldCollection udfc = UserDefinedFieldCollection.Create(this.mandant, className);
			// udfc.LoadUserDefinedFields(this.mainDevice, record);""
			// => csReloNeu dauert zum Beispiel ca. 7500 ms (ohne richtige Belnr) aufwärts (mit richtige Belnr bis 45.000 ms)
			return UserDefinedFieldsHelper.GetUserDefinedFields(man, belegart);
		}

		#region UserDefinedFieldsHelper

		private class UserDefinedFieldsHelper
		{
			private static string GetClassName(Belegart belegart)
			{
				// Purchase document types use the EK class name, every other Erfassungsart falls
				// back to the sales class.
				return belegart.Erfassungsart == Erfassungsart.Einkauf ? "EKBelegart" : "VKBelegart";
			}

			/// <summary>
			/// Table name must match the class chosen in GetClassName, otherwise the selected
			/// columns do not exist.
			/// </summary>
			private static string GetTableName(Belegart belegart)
			{
				// Besonderheit in Belnetor-DB
				return belegart.Erfassungsart == Erfassungsart.Einkauf ? "KHKEKBelegarten" : "KHKVKBelegarten";
			}

			public static UserDefinedFieldCollection GetUserDefinedFields(Mandant man, Belegart belegart)
			{
				var className = GetClassName(belegart);
				// An empty collection would yield an empty column list and invalid SQL, so it is
				// returned as is.
				var udfc = man.UserDefinedFieldManager.GetUserDefinedFields(className);
				if (!udfc.Any())
					return udfc;
				// Alle Spaltennamen für select-Statement vorbereiten
				// Besonderheit Belnetor-DB: Spalten von UDF sind gemäss DB-Struktur immer lower-case!
				var strCols = string.Join(",", udfc.Select(x => x.Name.ToLower()));

				// Ausgangsquery vorbereiten
				var queryStmt = $"select {strCols} from {GetTableName(belegart)} where Kennzeichen = {SqlStrings.ToSqlString(belegart.Kennzeichen)}";

				// Jetzt in DB handeln
				using (var rdr = man.MainDevice.GenericConnection.ExecuteReader(queryStmt))
				{
					// If no row matches the Kennzeichen the fields keep their defaults; with
					// several rows the last one wins.
					while (rdr.Read())
					{
						// Ausgangsquery für die Spalten abarbeiten
						foreach (var udf in udfc)
							udf.Value = rdr.GetValue(udf.Name.ToLower());
					}
				}
				// The returned collection is the one from the field manager, now carrying the read
				// values.
				return udfc;
			}
		}
		#endregion
		#endregion
	}
}
