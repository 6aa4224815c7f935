/*
 * Holds fixed string keys in nested structs, so callers name context menu actions and data
 * structure fields as qualified paths such as ContextMenus.EkVkBelegErfassung.DummyRoundTrip
 * instead of repeating literals.
 */
namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.RealTimeData.AppDesigner
{
public static class AppDesignerConstants
{
	public struct ContextMenus
	{
		public struct EkVkBelegErfassung
		{
			public const string DummyRoundTrip = "DummyRoundTrip";
			public const string KontoArtikelInfoPrepare = "KontoArtikelInfoPrepare";
			/// <summary>
			/// The stored value carries a prefix that the constant name lacks, so a search by
			/// string must use the value, not the name.
			/// </summary>
			public const string SetArtikelLieferantMengeneinheit = "abaSetArtikelLieferantMengeneinheit";
		}
		public struct ErfassungKontoArtikel
		{
			public struct ErfassungKtoArtikel
			{
				public const string PrepareErfassungsId = "PrepareErfassungsId";
				public const string Validate = "Validate";
				public const string ValidateFreigabe = "ValidateFreigabe";
				public const string UebersteuerndeDatensaetze = "UebersteuerndeDatensaetze";
				public const string UebersteuerteDatensaetze = "UebersteuerteDatensaetze";
			}
		}
	}
	public struct Datenstrukturen
	{
		public struct EkVkBelegErfassung
		{
			public const string AbaKontoArtikelErfassungsId = "AbaKontoArtikelErfassungsId";
			public const string AbaKontoArtikelIdText = "AbaKontoArtikelIdText";
		}
		public struct EkVkBelegPositionErfassung
		{
			/// <summary>
			/// Here too the value differs from the constant name, and both constants in this struct
			/// share the same prefix.
			/// </summary>
			public const string AbaArtikelLieferantMengeneinheit = "BelnetorArtikelLieferantMengeneinheit";
			public const string AbaArtikelLieferantMengeneinheitModus = "BelnetorArtikelLieferantMengeneinheitModus";
		}
	}
}
}
