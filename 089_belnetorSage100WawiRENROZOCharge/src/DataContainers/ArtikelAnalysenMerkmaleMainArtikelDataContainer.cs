/*
 * Carries one article, identified by article number and variant ID, between its business item and
 * the generic data container. The article comes with the Analysenmerkmale,
 * SelectedMerkmalBewertungen and SelectedMerkmalWiederholungen child sets. ToDataContainer and
 * FillDataContainer copy the item's client infos and fields into the container, set key and
 * version stamp, then rebuild the three child sets from the item's lists. FromDataContainer and
 * FillFromDataContainer take the same path backwards and also derive two combined variant IDs from
 * the key. GetSelectedMerkmaleDataContainers filters the Analysenmerkmale set for entries marked
 * selected and not deleted.
 */
using belnetor.RENROZO.Chargen;
using System;
using System.Linq;

using Renlarex.Core.Data;
using Renlarex.Core.Logging;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using belnetor.Sage100.RealTimeData.Helper;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using Renlarex.Core.Tools;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataContainers
{
    /// <summary>
    /// Scalar values are stored in the container under string names equal to the property names,
    /// and the typed properties only read and write those entries.
    /// </summary>
    public class ArtikelAnalysenMerkmaleMainArtikelDataContainer : DataContainer
    {
        /// <summary>
        /// The bag is held outside the container's fields. The Bag getter recreates it when null,
        /// which matters for containers made by the copy constructor, because that constructor does
        /// not assign it.
        /// </summary>
        private ParameterBag _bag;

        /// <summary>
        /// Creates the three child sets empty up front, because FillDataContainerChildren fetches
        /// them through the getters and clears them before refilling.
        /// </summary>
        public ArtikelAnalysenMerkmaleMainArtikelDataContainer() : base()
        {
            _bag = new ParameterBag();

            this.Analysenmerkmale = new DataContainerSet<ArtikelAnalysenMerkmaleDataContainer>();
            this.SelectedMerkmalBewertungen = new DataContainerSet<ArtikelAnalysenMerkmaleBewertungDataContainer>();
            this.SelectedMerkmalWiederholungen = new DataContainerSet<ArtikelAnalysenMerkmaleWiederholungDataContainer>();
        }

        /// <summary>
        /// Wraps an existing container. It sets neither the bag nor the child sets itself, so their
        /// state depends on what the base constructor takes over from dc.
        /// </summary>
        public ArtikelAnalysenMerkmaleMainArtikelDataContainer(DataContainer dc) : base(dc) { }

        #region properties

        public ChargenAnalysenEnum.FormModesAnalysenmerkmale FormMode
        {
            // The mode is stored as an integer and cast back to the enum on every read.
            get { return (ChargenAnalysenEnum.FormModesAnalysenmerkmale)DataContainerTools.GetInt32(this, "FormMode"); }
            set { this["FormMode"] = value; }
        }

        public short Mandant
        {
            get { return DataContainerTools.GetInt16(this, "Mandant"); }
            set { this["Mandant"] = value; }
        }

        public string Artikelnummer
        {
            get { return GetValue<string>("Artikelnummer"); }
            set { this["Artikelnummer"] = value; }
        }

        public Int32 AuspraegungID
        {
            get { return DataContainerTools.GetInt32(this,"AuspraegungID"); }
            set { this["AuspraegungID"] = value; }
        }

        public string Matchcode
        {
            get { return GetValue<string>("Matchcode"); }
            set { this["Matchcode"] = value; }
        }

        public string Bezeichnung1
        {
            get { return GetValue<string>("Bezeichnung1"); }
            set { this["Bezeichnung1"] = value; }
        }

        public string Bezeichnung2
        {
            get { return GetValue<string>("Bezeichnung2"); }
            set { this["Bezeichnung2"] = value; }
        }

        public string ArtikelVariantenTextWithTitles
        {
            get { return GetValue<string>("ArtikelVariantenTextWithTitles"); }
            set { this["ArtikelVariantenTextWithTitles"] = value; }
        }

        public string ArtikelVariantenTextAnzeige
        {
            get { return GetValue<string>("ArtikelVariantenTextAnzeige"); }
            set { this["ArtikelVariantenTextAnzeige"] = value; }
        }

        public Int16 Chargenpflicht
        {
            get { return DataContainerTools.GetInt16(this, "Chargenpflicht"); }
            set { this["Chargenpflicht"] = value; }
        }
        
        /// <summary>
        /// Child sets are registered with SetChild and read with GetChild under their property
        /// name, so assigning a new set replaces the registered child.
        /// </summary>
        public DataContainerSet<ArtikelAnalysenMerkmaleDataContainer> Analysenmerkmale
        {
            get { return GetChild<DataContainerSet<ArtikelAnalysenMerkmaleDataContainer>>("Analysenmerkmale"); }
            set { SetChild<DataContainerSet<ArtikelAnalysenMerkmaleDataContainer>>(value, "Analysenmerkmale"); }
        }

        public DataContainerSet<ArtikelAnalysenMerkmaleBewertungDataContainer> SelectedMerkmalBewertungen
        {
            get { return GetChild<DataContainerSet<ArtikelAnalysenMerkmaleBewertungDataContainer>>("SelectedMerkmalBewertungen"); }
            set { SetChild<DataContainerSet<ArtikelAnalysenMerkmaleBewertungDataContainer>>(value, "SelectedMerkmalBewertungen"); }
        }

        public DataContainerSet<ArtikelAnalysenMerkmaleWiederholungDataContainer> SelectedMerkmalWiederholungen
        {
            get { return GetChild<DataContainerSet<ArtikelAnalysenMerkmaleWiederholungDataContainer>>("SelectedMerkmalWiederholungen"); }
            set { SetChild<DataContainerSet<ArtikelAnalysenMerkmaleWiederholungDataContainer>>(value, "SelectedMerkmalWiederholungen"); }
        }

        public ParameterBag Bag
        {
            get { return _bag ?? (_bag = new ParameterBag()); }
            set { _bag = value; }
        }
        #endregion

        #region convert

        /// <summary>
        /// Builds a fresh container, whose empty child sets are then cleared and refilled from the
        /// item.
        /// </summary>
        public static ArtikelAnalysenMerkmaleMainArtikelDataContainer ToDataContainer(Mandant man, belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleMainArtikelItem item)
        {
            ArtikelAnalysenMerkmaleMainArtikelDataContainer dataContainer = new ArtikelAnalysenMerkmaleMainArtikelDataContainer();
            dataContainer.FillDataContainer(man, item);
            return dataContainer;
        }

        public void FillDataContainer(Mandant man, belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleMainArtikelItem bo)
        {
            // The steps run in a fixed order: client infos, generic field copy, key, version
            // stamp, display text, children. The key has two parts, article number and variant ID
            // as text; for example "A100" with ID 5 gives ["A100","5"], and a null article number
            // gives an empty string and "0". The version stamp is built from a new eight-byte
            // array, not from the item, so it is the same for every item.
            try
            {
                ParameterBag bag = bo.Bag;
                DataContainerHelper.ClientInfosToContainer(ref bag, this);

                // Fill DataContainer
                DataContainerHelper.FillDataContainer<ArtikelAnalysenMerkmaleMainArtikelDataContainer, ILogger>(this, bo, TraceLog.Logger);

                // Key Information
                KeyValue = DataContainerHelper.EncodeKeys((bo.Artikelnummer == null) ? new string[] { String.Empty, "0" } : new string[] { bo.Artikelnummer, bo.AuspraegungID.ToString() });

                // VersionStamp
                VersionStamp = belnetor.Sage100.RealTimeData.Helper.ConverterTools.ByteArrayToString(new byte[8]).Base64Encode();

                // Must come after the generic fill, because it copies whatever that fill put into
                // ArtikelVariantenTextWithTitles.
                ArtikelVariantenTextAnzeige = ArtikelVariantenTextWithTitles;

                // Child-DataContainers füllen
                FillDataContainerChildren(man, bo);
            }
            catch (Exception e)
            {
                // Logs and rethrows with a bare throw, so callers still receive the original
                // exception and stack trace.
                TraceLog.LogException(e);
                throw;
            }
        }

        private void FillDataContainerChildren(Mandant man, belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleMainArtikelItem bo)
        {
            // All three child sets go through the same steps. Each set is fetched and cleared,
            // then gets one converted container per entry in the matching list of bo, and is
            // registered again. A null list on bo leaves the set empty instead of keeping earlier
            // entries.
            DataContainerSet childSet = Analysenmerkmale;
            childSet.Clear();

            if (bo.ArtikelAnalysenMerkmale != null)
                {
                    foreach (belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleItem artikelAnalysenMerkmaleItem in bo.ArtikelAnalysenMerkmale)
                    {
                        childSet.Add(ArtikelAnalysenMerkmaleDataContainer.ToDataContainer(man,artikelAnalysenMerkmaleItem));
                }
            }
            this.SetChild<DataContainerSet>(childSet, "Analysenmerkmale");

            childSet = SelectedMerkmalBewertungen;
            childSet.Clear();

            if (bo.SelectedMerkmalBewertungen != null)
            {
                foreach (belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleBewertungItem artikelAnalyseMerkmalBewertungItem in bo.SelectedMerkmalBewertungen)
                {
                    childSet.Add(ArtikelAnalysenMerkmaleBewertungDataContainer.ToDataContainer(man, artikelAnalyseMerkmalBewertungItem));
                }
            }
            this.SetChild<DataContainerSet>(childSet, "SelectedMerkmalBewertungen");

            childSet = SelectedMerkmalWiederholungen;
            childSet.Clear();

            if (bo.SelectedMerkmalWiederholungen != null)
            {
                foreach (belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleWiederholungItem artikelAnalyseMerkmalWiederholungItem in bo.SelectedMerkmalWiederholungen)
                {
                    // Wiederholung containers are converted without the Mandant, unlike the other
                    // two child types.
                    childSet.Add(ArtikelAnalysenMerkmaleWiederholungDataContainer.ToDataContainer(artikelAnalyseMerkmalWiederholungItem));
                }
            }
            this.SetChild<DataContainerSet>(childSet, "SelectedMerkmalWiederholungen");
        }
        #endregion

        #region convert back
        /// <summary>
        /// Unlike ChargenAnalysenItem, the main item is created without the Mandant; man is only
        /// passed on to the fill.
        /// </summary>
        public belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleMainArtikelItem FromDataContainer(Mandant man)
        {
            belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleMainArtikelItem artikelAnalysenMerkmaleMainArtikelItem = new belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleMainArtikelItem();
            FillFromDataContainer(man, artikelAnalysenMerkmaleMainArtikelItem);
            return artikelAnalysenMerkmaleMainArtikelItem;
        }

        public void FillFromDataContainer(Mandant man, belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleMainArtikelItem bo)
        {
            try
            {
                ParameterBag bag = bo.Bag;
                // Copies client infos from the container back into the item's bag, the reverse of
                // ClientInfosToContainer.
                DataContainerHelper.ContainerToClientInfos(ref bag, this);

                // Fill BusinessObject
                DataContainerHelper.FillBusinessObjectFromDataContainer<ArtikelAnalysenMerkmaleMainArtikelDataContainer, ILogger>(this, bo, TraceLog.Logger);

                // Decoding gives article number and variant ID as text, and both combined IDs use
                // the first two parts with different separators. For example, ["A100","5"] gives
                // "A100::5" and "A100#*#5". When decoding yields null, both IDs keep whatever the
                // generic fill left in them.
                string[] businessObjectKeys = DataContainerHelper.DecodeKeys(KeyValue);
                if (businessObjectKeys != null)
                {
                    bo.abaArtikelAuspraegungID = businessObjectKeys[0] + "::" + businessObjectKeys[1];
                    bo.OlArtikelAuspraegungID = businessObjectKeys[0] + "#*#" + businessObjectKeys[1];
                }

                FillFromDataContainerChildren(man, bo);
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
        }

        private void FillFromDataContainerChildren(Mandant man, belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleMainArtikelItem bo)
        {
            // The item's three lists are cleared and rebuilt from the container, so the lists must
            // already exist on bo. Entries no longer in the container therefore disappear from the
            // item too.
            bo.ArtikelAnalysenMerkmale.Clear();
            if (this.Analysenmerkmale != null)
            {
                foreach (ArtikelAnalysenMerkmaleDataContainer artikelAnalyseMerkmalDataContainer in this.Analysenmerkmale)
                {
                    // Characteristic items are created with the Mandant and filled in place, while
                    // the other two child types are built by static FromDataContainer converters.
                    belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleItem detailItem = new belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleItem(man);
                    artikelAnalyseMerkmalDataContainer.FillFromDataContainer(man, detailItem);

                    bo.ArtikelAnalysenMerkmale.Add(detailItem);
                }
            }

            bo.SelectedMerkmalBewertungen.Clear();
            if (this.SelectedMerkmalBewertungen != null)
            {
                // Reads the child again through the untyped GetChild. If it is not a
                // DataContainerSet, the cast yields null and no Bewertungen are added.
                DataContainerSet artikelAnalysenMerkmaleBewertungDataContainers = this.GetChild("SelectedMerkmalBewertungen") as DataContainerSet;
                if (artikelAnalysenMerkmaleBewertungDataContainers != null)
                {
                    foreach (ArtikelAnalysenMerkmaleBewertungDataContainer artikelAnalyseMerkmaleBewertungDataContainer in artikelAnalysenMerkmaleBewertungDataContainers)
                    {
                        belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleBewertungItem detailItem = ArtikelAnalysenMerkmaleBewertungDataContainer.FromDataContainer(man, artikelAnalyseMerkmaleBewertungDataContainer);
                        bo.SelectedMerkmalBewertungen.Add(detailItem);
                    }
                }
            }

            bo.SelectedMerkmalWiederholungen.Clear();
            if (this.SelectedMerkmalWiederholungen != null)
            {
                // Same untyped lookup as for the Bewertungen; a failed cast adds no
                // Wiederholungen.
                DataContainerSet artikelAnalysenMerkmaleWiederholungDataContainers = this.GetChild("SelectedMerkmalWiederholungen") as DataContainerSet;
                if (artikelAnalysenMerkmaleWiederholungDataContainers != null)
                {
                    foreach (ArtikelAnalysenMerkmaleWiederholungDataContainer artikelAnalyseMerkmaleWiederholungDataContainer in artikelAnalysenMerkmaleWiederholungDataContainers)
                    {
                        belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleWiederholungItem detailItem = ArtikelAnalysenMerkmaleWiederholungDataContainer.FromDataContainer(man, artikelAnalyseMerkmaleWiederholungDataContainer);
                        bo.SelectedMerkmalWiederholungen.Add(detailItem);
                    }
                }
            }
        }
        #endregion
        /// <summary>
        /// Returns a new set with, in their original order, the characteristic containers whose
        /// IsSelected field exists and is true and whose IsDeleted field is absent or false. For
        /// example, IsSelected true without IsDeleted is kept, IsSelected true with IsDeleted true
        /// is dropped, and an entry without IsSelected is dropped. A null Analysenmerkmale gives an
        /// empty set.
        /// </summary>
        public DataContainerSet<ArtikelAnalysenMerkmaleDataContainer> GetSelectedMerkmaleDataContainers()
        {
            if (this.Analysenmerkmale != null)
            {
                var matches = from p in this.Analysenmerkmale where  
                              p.ContainsField("IsSelected") &&
                              Conversion.ToBoolean(p["IsSelected"]) &&
                              (!p.ContainsField("IsDeleted") || !Conversion.ToBoolean(p["IsDeleted"]))
                              select p;
                DataContainerSet<ArtikelAnalysenMerkmaleDataContainer> res = new DataContainerSet<ArtikelAnalysenMerkmaleDataContainer>();
                // Each match is added to res here. The returned set is separate from
                // Analysenmerkmale, but it holds the same container objects.
                matches.ForEach(m => { res.Add(m); });
                return res;
            }
            return new DataContainerSet<ArtikelAnalysenMerkmaleDataContainer>();
        }
    }
}
