/*
 * Builds a stock timeline for one article, Auspraegung and location taken from drilldown parent
 * keys 1, 2 and 4. GetData emits a start row whose Bestand comes from the article statistics. It
 * then walks the dispobestand dates in Termin order, and for each date the matching dispoVerlauf
 * entries in BelegHandle order. Each entry receives an id, a parent id and a running Bestand
 * before FillRow turns it into a row. FillRow adds columns that depend on Erfassungsart, plus
 * user-defined fields of the linked document wherever RowStructure has a column named for them.
 */
using belnetor.Disposition;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Pps;
using Renlarex.Core.ExtendedProperties;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Shared.RealTimeData.BusinessProcesses;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Core;
using Renlarex.Shared.RealTimeData.Core.Provider;
using System.Collections.Generic;
using System.Linq;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.Core.Data;
using System.Collections;
using belnetor.Disposition.Dispoverlauf;
using System.Runtime.CompilerServices;
using Renlarex.Core.UI;
using Renlarex.OfficeLine.Shared.ClientActions;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.BusinessProcess
{
    public class DisDispoverlauf : BusinessProcessBase
    {
        #region Properties

        protected override string Name { get { return "DisDispoverlauf"; } }

        #endregion Properties

        #region Methods

        protected override RowSet GetData(RowSet rows)
        {
            // Without a drilldown or a non-blank first parent key there is nothing to show, and
            // the incoming rows are returned as they are.
            if (Drilldown == null)
                return rows;

            if (string.IsNullOrWhiteSpace(Drilldown.Keys.ParentKey1.Value))
                return rows;

            var artikelnummer = Drilldown.Keys.ParentKey1.Value;
            var auspraegungId = ConversionHelper.ToInt32(Drilldown.Keys.ParentKey2.Value);                  
            var standort = Drilldown.Keys.ParentKey4.Value;
            var mitPps = ConversionHelper.ToBoolean(CustomParameters.TryGetItem("MitPps").Value);

            DispoverlaufItem startBestand = DispoverlaufData.GetStartBestand(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, artikelnummer, auspraegungId, standort);

            IEnumerable<DispoverlaufItem> dispobestand = DispoverlaufData.GetDispobestand(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, artikelnummer, auspraegungId, standort, 0, mitPps);           
            List<DispoverlaufItem> dispoVerlauf = DispoverlaufData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, artikelnummer, auspraegungId,standort, mitPps).ToList();

            DisArtikelStatistik disStat = DisArtikelStatistikData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, artikelnummer, auspraegungId,standort);

            // The start row's Bestand is replaced by the statistics value, and that value seeds
            // the running total below.
            startBestand.Bestand = ConversionHelper.ToDecimal(disStat.Bestand);
            rows.Add(FillRow(startBestand));

            decimal bestand = startBestand.Bestand;

            // Ids are handed out in one sequence across dates and entries; a first date with two
            // entries takes id 1, its entries 2 and 3, and the date item then ends with Id 3.
            int id = 0;

            foreach (DispoverlaufItem dispobestandItem in dispobestand.OrderBy(p => p.Termin))
            {
                id++;
                // Entries match a date only on exactly equal Termin, so entries whose Termin has
                // no dispobestand item are never emitted.
                foreach (DispoverlaufItem disItem in dispoVerlauf.Where(p => p.Termin == dispobestandItem.Termin)
                                                                 .OrderBy(p => p.BelegHandle))
                {
                    id++;
                    // ParentId takes the date item's Id before it is reassigned further down, so
                    // for the first date it is still the value loaded from the data layer.
                    disItem.ParentId = dispobestandItem.Id;
                    disItem.Id = id;
                    if (disItem.Erfassungsart == 4100)
                        disItem.Einkauf = disItem.Menge.Value;

                    if (disItem.Erfassungsart == 4000)
                        disItem.Verkauf = disItem.Menge.Value;

                    if (disItem.Erfassungsart == 7)
                    {
                        disItem.Produktion = disItem.Menge.Value;
                        // Only entries with Erfassungsart 7 look up their production order by
                        // BelegHandle; when none is found, the Fertigungsartikel and FA date
                        // fields stay unset.
                        PpsFaBelegeItem faBelegItem = FertigungsAuftragProvider.GetFaBelegItem(Mandant, disItem.BelegHandle);
                        if (faBelegItem != null)
                        {
                            disItem.Fertigungsartikel = faBelegItem.Artikelnummer;
                            disItem.FertigungsartikelMatchcode = faBelegItem.Matchcode;
                            if (faBelegItem.IstEinlastungTermin.HasValue) disItem.FAEingelastetAm = faBelegItem.IstEinlastungTerminValue;
                            if (faBelegItem.GeaendertAm.HasValue) disItem.FAGeaendertAm = faBelegItem.GeaendertAmValue;
                        }
                    }

                    // Menge is added as stored, so a negative quantity lowers the total; starting
                    // at 100, Menge -20 then 50 gives Bestand 80 then 130.
                    bestand += disItem.Menge.Value;
                    disItem.Bestand = bestand;                    
                    rows.Add(FillRow(disItem));
                }
                // The date item keeps the total after its last entry; it is updated here but is
                // not itself added to rows.
                dispobestandItem.Bestand = bestand;
                dispobestandItem.Id = id;
            }

            return rows;
        }


        protected override void Prepare()
        {
        }

        protected override void ValidateResult(BusinessProcessResult result)
        {
        }

        private void AddFaBelegDisItem(List<DispoverlaufItem> dispoVerlauf, DispoverlaufItem disItem, int belIDLoad ,int belID, int ebene)
        {
           
            FaBelegManager faBelM = new FaBelegManager();
            Beleg faBeleg = faBelM.GetFaBeleg(Mandant, belIDLoad, true);

            if (belIDLoad == belID) return;


            foreach (Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition faBPos in faBeleg.Positionen.Where(p => p.BelegHandleNachfolgerIntern > 0))
            {
                AddFaBelegDisItem(dispoVerlauf, disItem, faBPos.BelegHandleNachfolgerIntern, belID, ebene+1);
            }

            var disItemFaPos = new DispoverlaufItem();            
            disItemFaPos = disItem.Clone();
            disItemFaPos.BelegHandle = belIDLoad;
            disItemFaPos.Belegnummer = belIDLoad;
            disItemFaPos.Ebene = ebene;
            if (belID != belIDLoad) dispoVerlauf.Add(disItemFaPos);
        }

        /// <summary>
        /// Writes the columns shared by all entries, adds Einkauf, Verkauf or Produktion only for
        /// Erfassungsart 4100, 4000 or 7, and adds document columns for 4000 and 4100 and
        /// Fertigungsauftrag and Ebene for 7.
        /// </summary>
        private Row FillRow(DispoverlaufItem disItem)
        {
            var row = new Row();
            row.Fill("Id", disItem.Id);
            row.Fill("ParentId", disItem.ParentId);

            if (disItem.Erfassungsart == 4100)
                row.Fill("Einkauf", disItem.Einkauf);

            if (disItem.Erfassungsart == 4000)
                row.Fill("Verkauf", disItem.Verkauf);

            if (disItem.Erfassungsart == 7)
                row.Fill("Produktion", disItem.Produktion);

            row.Fill("Bestand", disItem.Bestand);

            row.Fill("Artikelnummer", disItem.Artikelnummer);
            row.Fill("AuspraegungId", disItem.AuspraegungID);
            row.Fill("Standort", disItem.Standort);
            row.Fill("Erfassungsart", disItem.Erfassungsart);
            row.Fill("DispoType", disItem.DispoType);
            row.Fill("Termin", disItem.Termin);
            row.Fill("Woche", disItem.Woche);
            row.Fill("Jahr", disItem.Jahr);
            row.Fill("BelegHandle", disItem.BelegHandle);

            if (disItem.Erfassungsart == 4000 || disItem.Erfassungsart == 4100)
            {
                row.Fill("Belegkennzeichen", disItem.Belegkennzeichen);
                row.Fill("Belegnummer", disItem.Belegnummer);
                row.Fill("VorID", disItem.VorID);
                row.Fill("VorPosID", disItem.VorPosID);
                row.Fill("Kto", disItem.Kto);
                row.Fill("KtoMatchcode", disItem.KtoMatchcode);
            }
            else
            {
                if (disItem.Erfassungsart == 7)
                {
                    // Fertigungsauftrag reuses BelegHandle, so both columns hold the same value
                    // for these entries.
                    row.Fill("Fertigungsauftrag", disItem.BelegHandle);
                    row.Fill("Ebene", disItem.Ebene);
                }
            }

            row.Fill("Basismengeneinheit", disItem.Basismengeneinheit);
            row.Fill("DezimalstellenBasis", disItem.DezimalstellenBasis);
            row.Fill("Menge", disItem.Menge);

            row.Fill("SortIndex", disItem.SortIndex);

            row.Fill("Fertigungsartikel", disItem.Fertigungsartikel);
            row.Fill("FertigungsartikelMatchcode", disItem.FertigungsartikelMatchcode);
            row.Fill("FAEingelastetAm", disItem.FAEingelastetAm);
            row.Fill("FAGeaendertAm", disItem.FAGeaendertAm);


            FillUserFields(row, disItem);

            return row;
        }

        /// <summary>
        /// The Erfassungsart chooses the entity to load by BelegHandle and the table prefix for
        /// column names; any other Erfassungsart adds no user fields.
        /// </summary>
        private void FillUserFields(Row row, DispoverlaufItem disItem)
        {
            if (disItem.Erfassungsart == 4000)
            {
                var viewtype = Mandant.MainDevice.Entities.VKBelege.GetItem(disItem.BelegHandle, Mandant.Id);
                FillUserFields(row, viewtype.UserDefinedFields, "KHKVKBelege");
            }
            else
            {
                if (disItem.Erfassungsart == 4100)
                {
                    var viewtype = Mandant.MainDevice.Entities.EKBelege.GetItem(Mandant.Id, disItem.BelegHandle);
                    FillUserFields(row, viewtype.UserDefinedFields, "KHKEKBelege");
                }
                else
                {
                    if (disItem.Erfassungsart == 7)
                    {
                        var viewtype = Mandant.MainDevice.Entities.PpsFaBelege.GetItem(disItem.BelegHandle, Mandant.Id);
                        FillUserFields(row, viewtype.UserDefinedFields, "ELBELORPpsFaBelege");
                    }
                }
            }
        }

        /// <summary>
        /// Each field maps to the column name table + "_" + field name, so a field Farbe on
        /// KHKVKBelege fills KHKVKBelege_Farbe. Fields that have no such column in RowStructure are
        /// skipped.
        /// </summary>
        private void FillUserFields(Row row, Renlarex.OfficeLine.Data.Entities.UserDefinedFieldValueCollection userDefinedFields, string table)
        {
            foreach (Renlarex.OfficeLine.Data.Entities.UserDefinedFieldValue userDefinedField in userDefinedFields)
            {
                string userfieldname = table + "_" + userDefinedField.Name;
                if (RowStructure.Any(p => p.Name == userfieldname))
                {
                    row.Fill(userfieldname, userDefinedField.Value);
                }
            }
        }

        #endregion Methods
    }
}
