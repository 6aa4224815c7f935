/*
 * Single-letter codes for insert, update and delete change-log entries.
 */
using System;

namespace belnetor.Sage100.Integration.Reservierung.Const
{
	public struct AenderungsprotokollKennzeichen
	{
		public const String
			Insert = "I",
			Update = "U",
			Delete = "D";
	}
}
