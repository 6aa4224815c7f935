/*
 * Bracketed placeholder tokens for a batch info text: component, batch, expiry date, quantity,
 * manufacture date and storage location.
 */
using System;

namespace belnetor.Sage100.Integration.Reservierung.Const
{
	public struct PlatzhalterChargenInfotext
	{
		public const String
			StuecklistenElement = "[StuecklistenElement]",
			Charge = "[Charge]",
			Verfallsdatum = "[Verfallsdatum]",
			Menge = "[Menge]",
			DateOfManufacture = "[DateOfManufacture]",
			Lager = "[Lager]";
	}
}
