/*
 * Entry point that hands loading, saving and deleting of Zusatzkosten for a Beleg or BelegPosition
 * straight on to ZusatzkostenItemData. Only the two Load overloads check their argument: they
 * throw ArgumentNullException on a null beleg or pos before any data call.
 */
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;
using System;

namespace belnetor.Sage100.Wawi.Zusatzkosten.DataAccess;

public class ZusatzkostenData
{
	public static void DeleteZusatzkosten(Mandant man, int belId, Erfassungsart erfassungsart, ZkEnum.SaveMode saveMode, int aenderungsNummer)
	{
		// The forwarded call takes aenderungsNummer before erfassungsart, unlike this method's own
		// parameter order.
		ZusatzkostenItemData.DeleteZusatzkosten(man, belId, aenderungsNummer, erfassungsart, saveMode);
	}

	public static void SaveZusatzkosten(Mandant man, ZusatzkostenCollection zk, Beleg beleg, ZkEnum.SaveMode saveMode)
	{
		ZusatzkostenItemData.SaveZusatzkosten(man, zk, beleg, saveMode);
	}

	public static void LoadZusatzkosten(Mandant man, ZusatzkostenCollection zk, Beleg beleg, bool isTransform)
	{
		if (beleg == null) throw new ArgumentNullException(nameof(beleg));

		ZusatzkostenItemData.LoadZusatzkosten(man, zk, beleg, isTransform);
	}

	public static void LoadZusatzkosten(Mandant man, ZusatzkostenCollection zk, BelegPosition pos, bool isTransform)
	{
		if (pos == null) throw new ArgumentNullException(nameof(pos));

		ZusatzkostenItemData.LoadZusatzkosten(man, zk, pos, isTransform);
	}
}
