/*
 * Declares a short-backed enum of RmErfassungsTyp values and a static holder for one group
 * constant.
 */
using System.Data.SqlTypes;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Pps;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Integration.Pps
{
	/// <summary>
	/// Zero maps to NotDefined, so a default or unset value reads as NotDefined.
	/// </summary>
	public enum RmErfassungsTyp : short
	{
		NotDefined			  = 0,
		KorrekturBuchung = 1,
        Retrograd = 2,
        Auto = 3
    }

	public static class GruppenKennzeichen
	{
		public const int Standorte = 1250209601;
	}
}
