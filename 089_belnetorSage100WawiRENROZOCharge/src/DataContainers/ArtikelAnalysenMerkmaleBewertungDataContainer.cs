/*
 * Converts an article analysis-characteristic rating item to and from a generic data container,
 * carrying client infos, a key encoded from the ID, a Base64 version stamp and the scalar value
 * fields. The linked characteristic is flattened into Merkmal* fields and is also nested as a
 * child set that holds at most one AnalysenMerkmaleDataContainer. When that characteristic has a
 * type and a positive combobox mode, the matching value is also copied into a mode-specific
 * combobox field. On the way back, that field takes precedence over the plain value. Reading
 * rebuilds the child characteristic before the combobox step, because that step depends on it.
 */
using System;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Integration.Logging;
using belnetor.RENROZO.Chargen;
using belnetor.RENROZO.ChargenAnalysen;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataContainers
{
    public class ArtikelAnalysenMerkmaleBewertungDataContainer : DataContainer
    {
        internal const string KeyField1 = "ID";
        internal const string KeyField2 = "";
        internal const string KeyField3 = "";

        public ArtikelAnalysenMerkmaleBewertungDataContainer()
        {
            // Only this constructor creates the child set; the constructor taking a container
            // leaves Analysenmerkmal to whatever base(dc) provides.
            Analysenmerkmal = new DataContainerSet<AnalysenMerkmaleDataContainer>();
        }

        public ArtikelAnalysenMerkmaleBewertungDataContainer(DataContainer dc)
            : base(dc)
        { }


        public DataContainerSet<AnalysenMerkmaleDataContainer> Analysenmerkmal
        {
            get { return GetChild<DataContainerSet<AnalysenMerkmaleDataContainer>>("Analysenmerkmal"); }
            set { SetChild<DataContainerSet<AnalysenMerkmaleDataContainer>>(value, "Analysenmerkmal"); }
        }

        public static ArtikelAnalysenMerkmaleBewertungDataContainer ToDataContainer(Renlarex.OfficeLine.Engine.Mandant man, ArtikelAnalysenMerkmaleBewertungItem bo)
        {
            var dc = new ArtikelAnalysenMerkmaleBewertungDataContainer();
            dc.FillDataContainer(man, bo);
            return dc;
        }

        public void FillDataContainer(Renlarex.OfficeLine.Engine.Mandant man, ArtikelAnalysenMerkmaleBewertungItem bo)
        {
            try
            {
                var store = bo.Bag;
                DataContainerHelper.ClientInfosToContainer(ref store, this);
                // The key holds only the ID, and FillFromDataContainer reads it back as keys[0].
                KeyValue = DataContainerHelper.EncodeKeys(
                        bo.ID.ToString()
                        );
                // Timestamp bytes go through ByteArrayToString and then Base64Encode, and the read
                // side reverses this with Base64Decode and then StringToByteArray; a null
                // Timestamp leaves VersionStamp unset.
                if (bo.Timestamp != null) VersionStamp = ConverterTools.ByteArrayToString(bo.Timestamp).Base64Encode();
                Fill("Mandant", bo.Mandant);
                Fill(KeyField1, bo.ID);
                Fill("Artikelnummer", bo.Artikelnummer);
                Fill("AuspraegungID", bo.AuspraegungID);
                Fill("MerkmalID", bo.MerkmalID);
                Fill("Operator", bo.Operator);
                Fill("Bewertung", bo.Bewertung);
                Fill("WertNum", bo.WertNum);
                Fill("WertText", bo.WertText);
                Fill("WertDate", bo.WertDate);
                Fill("Wert", bo.Wert);
                // Without a linked characteristic the five Merkmal fields are still filled, with
                // null, so the container has the same fields either way.
                if (bo.AnalysenMerkmal == null)
                {
                    Fill("MerkmalType", null);
                    Fill("MerkmalBezeichnung", null);
                    Fill("MerkmalNks", null);
                    Fill("MerkmalComboboxMode", null);
                    Fill("MerkmalComboboxSource", null);
                }
                else
                {
                    Fill("MerkmalType", bo.AnalysenMerkmal.Type);
                    Fill("MerkmalBezeichnung", bo.AnalysenMerkmal.Bezeichnung);
                    Fill("MerkmalNks", bo.AnalysenMerkmal.Nks);
                    Fill("MerkmalComboboxMode", bo.AnalysenMerkmal.ComboBoxMode);
                    Fill("MerkmalComboboxSource", bo.AnalysenMerkmal.ComboBoxSource);
                }
                // The copy is made only when the characteristic exists, has a type and has a
                // combobox mode above zero. Mode Custom writes the _Cbo1 field, and any other
                // positive mode writes the _Cbo2 field.
                if (bo.AnalysenMerkmal?.Type != null && bo.AnalysenMerkmal.ComboBoxMode != null && bo.AnalysenMerkmal.ComboBoxMode > 0)
                {
                    // DateTime copies WertDate and String copies WertText; every other type falls
                    // to default and copies WertNum. For example, a String characteristic in mode
                    // Custom also puts WertText into "WertText_Cbo1".
                    switch (bo.AnalysenMerkmal.Type.Value)
                    {
                        case Shared.Data.UserDefinedFieldTypEnum.DateTime:
                            Fill((bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom ? "WertDate_Cbo1" : "WertDate_Cbo2"), bo.WertDate);
                            break;
                        case Shared.Data.UserDefinedFieldTypEnum.String:
                            Fill((bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom ? "WertText_Cbo1" : "WertText_Cbo2"), bo.WertText);
                            break;
                        default:
                            Fill((bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom ? "WertNum_Cbo1" : "WertNum_Cbo2"), bo.WertNum);
                            break;
                    }
                }
                FillDataContainerChildren(man,bo);
            }
            catch (Exception ex)
            {
                // The exception is logged and rethrown with throw, which keeps its original stack
                // trace.
                TraceLog.LogException(ex);
                throw;
            }
        }


        /// <summary>
        /// Rebuilds the child set on each fill. It is cleared first so repeated fills do not pile
        /// up entries, and it then gets at most one entry, the linked characteristic wrapped in an
        /// AnalysenMerkmaleItem with the Mandant, so that entry carries the Pflichtfeld field.
        /// </summary>
        private void FillDataContainerChildren(Renlarex.OfficeLine.Engine.Mandant man, ArtikelAnalysenMerkmaleBewertungItem bo)
        {
            DataContainerSet set = Analysenmerkmal;
            set.Clear();
            if (bo.AnalysenMerkmal != null)
            {
                set.Add(AnalysenMerkmaleDataContainer.ToDataContainer(new Wawi.RENROZO.Chargen.Entities.AnalysenMerkmaleItem(man, bo.AnalysenMerkmal)));
            }
            SetChild(set, "Analysenmerkmal");
        }


        /// <summary>
        /// Static counterpart of ToDataContainer that creates a fresh item and fills it from dc.
        /// </summary>
        public static ArtikelAnalysenMerkmaleBewertungItem FromDataContainer(Renlarex.OfficeLine.Engine.Mandant man, ArtikelAnalysenMerkmaleBewertungDataContainer dc)
        {
            var bo = new ArtikelAnalysenMerkmaleBewertungItem();
            dc.FillFromDataContainer(man, bo);
            return bo;
        }

        public void FillFromDataContainer(Renlarex.OfficeLine.Engine.Mandant man, ArtikelAnalysenMerkmaleBewertungItem bo)
        {
            try
            {
                var store = bo.Bag;
                DataContainerHelper.ContainerToClientInfos(ref store, this);
                // KeyValue must decode to at least one part, since keys[0] is read
                // unconditionally.
                var keys = DataContainerHelper.DecodeKeys(KeyValue);
                // The ID from the key is overwritten below by the ID field, so the field value
                // decides the result.
                bo.ID = Renlarex.Core.Tools.ConversionHelper.ToInt32(keys[0]);
                if (VersionStamp != null) bo.Timestamp = ConverterTools.StringToByteArray(VersionStamp.Base64Decode());
                // Mandant is read as Int16, the IDs as Int32 and Bewertung as a nullable decimal,
                // while the remaining values go through GetValue with their own types.
                bo.Mandant = DataContainerTools.GetInt16(this, "Mandant");
                bo.ID = DataContainerTools.GetInt32(this, KeyField1);
                bo.Artikelnummer = GetValue<string>("Artikelnummer");
                bo.AuspraegungID = DataContainerTools.GetInt32(this, "AuspraegungID");
                bo.MerkmalID = DataContainerTools.GetInt32(this, "MerkmalID");
                bo.Operator = GetValue<string>("Operator");
                bo.Bewertung = DataContainerTools.GetNullableDecimal(this, "Bewertung");
                bo.WertNum = GetValue<decimal?>("WertNum");
                bo.WertText = GetValue<string>("WertText");
                bo.WertDate = GetValue<DateTime?>("WertDate");
                bo.Wert = GetValue<string>("Wert");
                // Must run before the combobox step, because only this call sets
                // bo.AnalysenMerkmal, which that step checks.
                FillFromDataContainerChildren(man,bo);

                // Uses the same condition as the write side. If the mode-specific field exists,
                // its value replaces the plain value read above, and a field holding null clears
                // that value. If the field is absent, the plain value stays.
                if (
                    bo.AnalysenMerkmal?.Type != null && bo.AnalysenMerkmal.ComboBoxMode != null &&
                    bo.AnalysenMerkmal.ComboBoxMode > 0)
                {
                    object val;
                    switch (bo.AnalysenMerkmal.Type.Value)
                    {
                        case Shared.Data.UserDefinedFieldTypEnum.DateTime:
                            if (TryGetValue((bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom
                                    ? "WertDate_Cbo1"
                                    : "WertDate_Cbo2"), out val))
                            {
                                // Example: a DateTime characteristic in mode Custom with
                                // "WertDate_Cbo1" present sets WertDate from that field, ignoring
                                // the value read from "WertDate".
                                bo.WertDate = val != null ? Renlarex.Core.Tools.ConversionHelper.ToDateTime(val) : (DateTime?)null;
                            }

                            break;
                        case Shared.Data.UserDefinedFieldTypEnum.String:
                            if (TryGetValue((bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom
                                    ? "WertText_Cbo1"
                                    : "WertText_Cbo2"), out val))
                            {
                                bo.WertText = val != null ? Renlarex.Core.Tools.ConversionHelper.ToString(val) : null;
                            }
                            break;
                        default:
                            if (TryGetValue((bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom
                                    ? "WertNum_Cbo1"
                                    : "WertNum_Cbo2"), out val))
                            {
                                bo.WertNum = val != null ? Renlarex.Core.Tools.ConversionHelper.ToDecimal(val) : (decimal?)null;
                            }
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Resets AnalysenMerkmal to null and then takes only the first entry of the child set,
        /// ignoring any others; a missing or empty set leaves it null.
        /// </summary>
        private void FillFromDataContainerChildren(Renlarex.OfficeLine.Engine.Mandant man, ArtikelAnalysenMerkmaleBewertungItem bo)
        {
            bo.AnalysenMerkmal = null;
            if (Analysenmerkmal != null)
            {
                var set = GetChild("Analysenmerkmal") as DataContainerSet;
                if (set != null)
                {
                    foreach (AnalysenMerkmaleDataContainer dc in set)
                    {
                        var item = dc.FromDataContainer(man);
                        bo.AnalysenMerkmal = item;
                        break;
                    }
                }
            }
        }

    }
}
