/*
 * Converts an article analysis-characteristic repetition item to and from a data container. The
 * key is built from Artikelnummer, AuspraegungID, MerkmalID and WiederholungsTyp, encoded in that
 * order into KeyValue. The same four values are also filled as separate fields, along with Mandant
 * and the version stamp. Reading decodes the four key parts first and then overwrites them from
 * the fields of the same names, so the fields decide the result. There are no child containers.
 */
using System;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Integration.Logging;
using belnetor.RENROZO.ChargenAnalysen;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataContainers
{
    public class ArtikelAnalysenMerkmaleWiederholungDataContainer : DataContainer
    {
        /// <summary>
        /// These names serve both as field names and as the order of the key parts.
        /// </summary>
        internal const string KeyField1 = "Artikelnummer";
        internal const string KeyField2 = "AuspraegungID";
        internal const string KeyField3 = "MerkmalID";
        internal const string KeyField4 = "WiederholungsTyp";

        public ArtikelAnalysenMerkmaleWiederholungDataContainer()
        { }

        public ArtikelAnalysenMerkmaleWiederholungDataContainer(DataContainer dc)
            : base(dc)
        { }


        public static ArtikelAnalysenMerkmaleWiederholungDataContainer ToDataContainer(ArtikelAnalysenMerkmaleWiederholungItem bo)
        {
            var dc = new ArtikelAnalysenMerkmaleWiederholungDataContainer();
            dc.FillDataContainer(bo);
            return dc;
        }

        public void FillDataContainer(belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleWiederholungItem bo)
        {
            try
            {
                var store = bo.Bag;
                DataContainerHelper.ClientInfosToContainer(ref store, this);
                // If Artikelnummer or WiederholungsTyp is null, the whole key falls back to empty,
                // "0", "0", empty. For example, AuspraegungID 5 and MerkmalID 7 with a null
                // WiederholungsTyp still encode as "0" and "0".
                KeyValue = DataContainerHelper.EncodeKeys(bo.Artikelnummer != null && bo.WiederholungsTyp != null
                    ? new[]
                    {
                        bo.Artikelnummer,
                        bo.AuspraegungID.ToString(),
                        bo.MerkmalID.ToString(),
                        Renlarex.Core.Tools.ConversionHelper.ToString(bo.WiederholungsTyp)
                    }
                    : new[] { string.Empty, "0", "0", string.Empty });
                if (bo.Timestamp != null) VersionStamp = ConverterTools.ByteArrayToString(bo.Timestamp).Base64Encode();
                Fill("Mandant", bo.Mandant);
                // The key values are also stored as plain fields, so they keep their real values
                // even when the key fell back.
                Fill(KeyField1, bo.Artikelnummer);
                Fill(KeyField2, bo.AuspraegungID);
                Fill(KeyField3, bo.MerkmalID);
                Fill(KeyField4, bo.WiederholungsTyp);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }


        public static ArtikelAnalysenMerkmaleWiederholungItem FromDataContainer(Renlarex.OfficeLine.Engine.Mandant man, ArtikelAnalysenMerkmaleWiederholungDataContainer dc)
        {
            var bo = new ArtikelAnalysenMerkmaleWiederholungItem();
            dc.FillFromDataContainer(man, bo);
            return bo;
        }

        public void FillFromDataContainer(Renlarex.OfficeLine.Engine.Mandant man, ArtikelAnalysenMerkmaleWiederholungItem bo)
        {
            try
            {
                var store = bo.Bag;
                DataContainerHelper.ContainerToClientInfos(ref store, this);
                // The decoded key must have at least four parts, read in the order they were
                // encoded.
                var keys = DataContainerHelper.DecodeKeys(KeyValue);
                bo.Artikelnummer = Renlarex.Core.Tools.ConversionHelper.ToString(keys[0]);
                bo.AuspraegungID = Renlarex.Core.Tools.ConversionHelper.ToInt32(keys[1]);
                bo.MerkmalID = Renlarex.Core.Tools.ConversionHelper.ToInt32(keys[2]);
                bo.WiederholungsTyp = Renlarex.Core.Tools.ConversionHelper.ToString(keys[3]);
                if (VersionStamp != null) bo.Timestamp = ConverterTools.StringToByteArray(VersionStamp.Base64Decode());
                bo.Mandant = DataContainerTools.GetInt16(this, "Mandant");
                // These field reads overwrite the values taken from the key, so after a fallback
                // key the real values still come back from the fields.
                bo.Artikelnummer = GetValue<string>(KeyField1);
                bo.AuspraegungID = DataContainerTools.GetInt32(this, KeyField2);
                bo.MerkmalID = DataContainerTools.GetInt32(this, KeyField3);
                bo.WiederholungsTyp = GetValue<string>(KeyField4);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }
    }
}
