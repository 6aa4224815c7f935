// The values of the company setting "feedback of sub-assemblies" (PpsRueckmeldungenUnterbaugruppen) that GesamtFm compares.
namespace belnetor.Sage100.Integration.Pps
{
	public partial class GesamtFmConfig
	{
		public static class PpsUnterbaugruppenFertigmeldung
		{
			public const short Keine = 0;
			public const short VariableMenge = 1;
			public const short ElbelorParameter = 2;
		}
	}
}
