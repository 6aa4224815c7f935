/*
 * Provides a PPS availability manager whose prepare and execute steps do nothing and whose stock
 * query returns one entry per call. The entry is built from the position's resource number and
 * variant, with available stock set to -1.
 */
using belnetor.Sage100.Wawi.Verfuegbarkeit.Bestand;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic
{
   public class PpsVerfuegbarkeitManagerDummy : PpsVerfuegbarkeitManagerBase
   {
      public PpsVerfuegbarkeitManagerDummy()
         : base()
      {
      }

      public PpsVerfuegbarkeitManagerDummy(Mandant man, Beleg beleg)
         : base(man, beleg)
      {
      }

      /// <summary>
      /// Both lifecycle overrides are empty, so no stock is reserved and no production order is
      /// changed.
      /// </summary>
      public override void PrepareVerfuegbarkeit(Mandant man, Beleg beleg)
      {
      }

      public override void ExecuteVerfuegbarkeit(Mandant man, Beleg beleg)
      {
      }

      public override ArtikelBestandCollection GetArtikelBestandCollection(Mandant man, Beleg beleg, BelegPosition belPos)
      {
         ArtikelBestandCollection collection = new ArtikelBestandCollection()
                                                  {
                                                     new Artikelbestand()
                                                        {
                                                           // The entry's article number comes from
                                                           // RessourceNummer, not Artikelnummer.
                                                           Artikelnummer = belPos.RessourceNummer,
                                                           AuspraegungId = belPos.AuspraegungsHandle,
                                                           AvailableBestand = -1
                                                        }
                                                  };
         return collection;
      }
   }
}
