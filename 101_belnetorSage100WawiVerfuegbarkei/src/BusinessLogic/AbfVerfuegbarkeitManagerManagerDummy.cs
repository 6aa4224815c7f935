/*
 * Acts as an availability manager that prepares and executes nothing. For every line it reports
 * the largest SqlMoney value as available stock, so the line counts as available without any real
 * stock being read.
 */
using System.Data.SqlTypes;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Bestand;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using static belnetor.Sage100.Wawi.Verfuegbarkeit.Enums;
using Beleg = Renlarex.OfficeLine.Wawi.BelegEngine.Beleg;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic
{
	public class AbfVerfuegbarkeitManagerManagerDummy : AbfVerfuegbarkeitManagerBase
	{
		public AbfVerfuegbarkeitManagerManagerDummy()
		{
		}

		public AbfVerfuegbarkeitManagerManagerDummy(Mandant man, Beleg beleg, BelegCheckMode belegCheckMode)
			: base(man, beleg, belegCheckMode)
		{
		}

		public override void PrepareVerfuegbarkeit(Mandant man, Beleg beleg)
		{
		}

		public override void ExecuteVerfuegbarkeit(Mandant man, Beleg beleg)
		{
		}

		/// <summary>
		/// Returns one entry for the line's article and characteristic handle. Any quantity that
		/// fits in a money value is not larger than this stock.
		/// </summary>
		public override ArtikelBestandCollection GetArtikelBestand(Mandant man, BelegPosition belPos)
		{
			var bestand = new ArtikelBestandCollection
						  {
							  new Artikelbestand
							  {
								  Artikelnummer = belPos.Artikelnummer,
								  AuspraegungId = belPos.AuspraegungsHandle,
								  AvailableBestand = (decimal)SqlMoney.MaxValue
							  }
						  };
			return bestand;
		}
	}
}
