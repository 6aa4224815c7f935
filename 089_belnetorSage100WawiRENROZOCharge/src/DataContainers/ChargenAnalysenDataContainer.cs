/*
 * Maps one batch analysis item to a flat data container and back, on top of
 * AnalysenMerkmaleBaseDataContainer. Filling runs the base fill, copies client infos, keys the
 * container by the analysis ID alone and writes each field by name, including the attached
 * characteristic's settings as Merkmal fields. The reverse runs the base fill, restores client
 * infos and reads the fields back with nullable and date handling. AnalysenReferenz and
 * IstAusserToleranz are translated between item form and container form in both directions.
 */
using System;
using System.Collections.Generic;

using Renlarex.Core.Data;
using Renlarex.Core.Logging;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using belnetor.Sage100.RealTimeData.Helper;

using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataContainers;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using Renlarex.Core.Tools;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataContainers
{
    public class ChargenAnalysenDataContainer : AnalysenMerkmaleBaseDataContainer
    {
        public ChargenAnalysenDataContainer()
            : base()
        {

            // Analysenmerkmal is inherited from the base class and starts here as an empty set.
            this.Analysenmerkmal = new DataContainerSet<AnalysenMerkmaleDataContainer>();
        }

        /// <summary>
        /// Wraps an existing container without creating the Analysenmerkmal set itself.
        /// </summary>
        public ChargenAnalysenDataContainer(DataContainer dc) : base(dc) { }

        #region convert

        public static ChargenAnalysenDataContainer ToDataContainer(Mandant man, belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ChargenAnalysenItem bo)
        {
            ChargenAnalysenDataContainer dataContainer = new ChargenAnalysenDataContainer();
            dataContainer.FillDataContainer(man, bo);
            return dataContainer;
        }

        public void FillDataContainer(Mandant man, belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ChargenAnalysenItem bo)
        {
            try
            {
                // Base class fields are filled before this class's own key and fields.
                base.FillDataContainer(man, bo);

                ParameterBag bag = bo.Bag;
                DataContainerHelper.ClientInfosToContainer(ref bag, this);

                // Key Information
                KeyValue = DataContainerHelper.EncodeKeys(new string[] { bo.AnalysenId.ToString() });

                // The key holds only the analysis ID as text, so 42 gives ["42"]. The reverse
                // direction does not decode the key but reads AnalysenID from its field.
                Fill("AnalysenID", bo.AnalysenId);
                Fill("Artikelnummer", bo.Artikelnummer);
                Fill("AuspraegungID", bo.AuspraegungId);
                Fill("Charge", bo.Charge);
                Fill("abaArtikelCharge", bo.AbaArtikelCharge);
                Fill("Bezeichnung", bo.Bezeichnung);
                Fill("Testmethode", bo.Testmethode);
                Fill("Bemerkungen", bo.Bemerkungen);
                Fill("Bewertung", bo.Bewertung);
                Fill("WiederholungsID", bo.WiederholungsId);
                Fill("WiederholungsTyp", bo.WiederholungsTyp);
                Fill("WiederholungsNummer", bo.WiederholungsNummer);
                Fill("AnalysenReferenzBezeichnung", bo.AnalysenReferenzBezeichnung);
                Fill("UrsprungsAnalysenID", bo.UrsprungsAnalysenId);
                Fill("UrsprungsAnalysenText", bo.UrsprungsAnalysenText);
                Fill("ReferenceAnalysenID", bo.ReferenceAnalysenId);
                Fill("ProbenPalette",bo.ProbenPalette);
                Fill("ProbenQuelle", bo.ProbenQuelle);
                Fill("Bearbeiter", bo.Bearbeiter);
                Fill("Datum", bo.Datum);
                Fill("StatusBearbeiter", bo.StatusBearbeiter);
                Fill("StatusDatum", bo.StatusDatum);
                // The IstAusserToleranz branch further down writes this field again and decides
                // the stored form.
                Fill("IstAusserToleranz", bo.IstAusserToleranz);
                // The marker "EMPTY", in any letter case, is stored as null, while any other
                // reference is stored as is. On the way back, an empty or null reference becomes
                // "EMPTY" again, so "empty" ends up as "EMPTY" after a round trip.
                if (string.Equals(bo.AnalysenReferenz, "EMPTY", StringComparison.InvariantCultureIgnoreCase))
                    Fill("AnalysenReferenz", null);
                else
                    Fill("AnalysenReferenz", bo.AnalysenReferenz);
                // Stores the flag as the string "-1" for true and "0" for false, or null when it
                // has no value.
                if (!bo.IstAusserToleranz.HasValue)
                    Fill("IstAusserToleranz", null);
                else
                    Fill("IstAusserToleranz", bo.IstAusserToleranz.GetValueOrDefault().ToBoolean() ? "-1" : "0");

                // Without an attached characteristic, all nine Merkmal fields are still written,
                // each as null, rather than left out.
                if (bo.AnalysenMerkmal == null)
                {
                    Fill("MerkmalType", null);
                    Fill("MerkmalBezeichnung", null);
                    Fill("MerkmalGruppe", null);
                    Fill("MerkmalNks", null);
                    Fill("MerkmalNullable", null);
                    Fill("MerkmalComboboxMode", null);
                    Fill("MerkmalComboboxSource", null);
                    Fill("MerkmalMitProbenPalette", null);
                    Fill("MerkmalMitProbenQuelle", null);
                }
                else
                {
                    Fill("MerkmalType", bo.AnalysenMerkmal.Type);
                    Fill("MerkmalBezeichnung", bo.AnalysenMerkmal.Bezeichnung);
                    Fill("MerkmalGruppe", bo.AnalysenMerkmal.MerkmalGruppe);
                    Fill("MerkmalNks", bo.AnalysenMerkmal.Nks);
                    Fill("MerkmalNullable", bo.AnalysenMerkmal.Nullable);
                    Fill("MerkmalComboboxMode", bo.AnalysenMerkmal.ComboBoxMode);
                    Fill("MerkmalComboboxSource", bo.AnalysenMerkmal.ComboBoxSource);
                    Fill("MerkmalMitProbenPalette", bo.AnalysenMerkmal.MitProbenPalette);
                    Fill("MerkmalMitProbenQuelle", bo.AnalysenMerkmal.MitProbenQuelle);
                }


            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
        }
        #endregion

        #region convert back
        public belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ChargenAnalysenItem FromDataContainer(Mandant man)
        {
            belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ChargenAnalysenItem detailItem = new belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ChargenAnalysenItem(man);
            FillFromDataContainer(man, detailItem);
            return detailItem;
        }

        public void FillFromDataContainer(Mandant man, belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ChargenAnalysenItem bo)
        {
            try
            {
                // Base fields are read first. The Merkmal fields written by FillDataContainer are
                // not read back into the item.
                base.FillFromDataContainer(man, bo);

                ParameterBag bag = bo.Bag;
                DataContainerHelper.ContainerToClientInfos(ref bag, this);

                // AnalysenID is taken from its field, not from KeyValue.
                bo.AnalysenId = DataContainerTools.GetInt32(this, "AnalysenID");
                bo.Artikelnummer = this.GetValue<string>("Artikelnummer");
                bo.AuspraegungId = DataContainerTools.GetInt32(this, "AuspraegungID");
                bo.Charge = this.GetValue<string>("Charge");
                bo.AbaArtikelCharge = this.GetValue<string>("abaArtikelCharge");
                bo.Bezeichnung = this.GetValue<string>("Bezeichnung");
                bo.Testmethode = this.GetValue<string>("Testmethode");
                bo.Bemerkungen = this.GetValue<string>("Bemerkungen");
                bo.Bewertung = this.GetValue<Decimal?>("Bewertung");
                bo.WiederholungsId = DataContainerTools.GetNullableInt32(this, "WiederholungsID");
                bo.WiederholungsTyp = this.GetValue<string>("WiederholungsTyp");
                bo.WiederholungsNummer = DataContainerTools.GetNullableInt32(this, "WiederholungsNummer");
                // Any AnalysenReferenz field present in the container replaces this value again
                // below, so it remains only when the field is absent.
                bo.AnalysenReferenz = this.GetValue<string>("AnalysenReferenz");
                bo.AnalysenReferenzBezeichnung = this.GetValue<string>("AnalysenReferenzBezeichnung");
                bo.UrsprungsAnalysenId = DataContainerTools.GetNullableInt32(this, "UrsprungsAnalysenID");
                bo.UrsprungsAnalysenText = this.GetValue<string>("UrsprungsAnalysenText");
                bo.ReferenceAnalysenId = DataContainerTools.GetNullableInt32(this, "ReferenceAnalysenID");
                bo.ProbenPalette = this.GetValue<string>("ProbenPalette");
                bo.ProbenQuelle = this.GetValue<string>("ProbenQuelle");
                bo.Bearbeiter = this.GetValue<string>("Bearbeiter");
                // Empty date text gives null; any other value is converted with ToDateTime.
                if (String.IsNullOrEmpty(Conversion.ToString(this["Datum"], false)))
                    bo.Datum = null; 
                else
                    bo.Datum = this["Datum"].ToDateTime();
                bo.StatusBearbeiter = this.GetValue<string>("StatusBearbeiter");
                if (String.IsNullOrEmpty(Conversion.ToString(this["StatusDatum"], false)))
                    bo.StatusDatum = null; 
                else
                    bo.StatusDatum = this["StatusDatum"].ToDateTime();

                // Reverse of the "EMPTY" mapping in FillDataContainer; any other value is taken
                // over as text.
                if (ContainsField("AnalysenReferenz"))
                    if (String.IsNullOrEmpty(GetValue<string>("AnalysenReferenz")))
                        bo.AnalysenReferenz = "EMPTY";
                    else
                        bo.AnalysenReferenz = Conversion.ToString(this["AnalysenReferenz"], false);

                // The flag is only touched when the field exists, otherwise the item keeps what it
                // held before this step. Empty text clears it, and other values such as "-1" or
                // "0" go through ToDBBoolean.
                if (ContainsField("IstAusserToleranz"))
                {
                    if (String.IsNullOrEmpty(Conversion.ToString(this["IstAusserToleranz"], false)))
                        bo.IstAusserToleranz = null; 
                    else
                        bo.IstAusserToleranz = this["IstAusserToleranz"].ToDBBoolean();
                }

            }
            catch (Exception e)
            {
                // Logs and rethrows, keeping the original exception for the caller.
                TraceLog.LogException(e);
                throw;
            }
        }

        #endregion
    }
}
