/*
 * Copies an article's analysis characteristic (keys, interval and mode settings, flags, details of
 * the linked characteristic) from an ArtikelAnalysenMerkmaleItem into a data container, and copies
 * it back. ToDataContainer and FromDataContainer are the entry points: each creates the target and
 * calls the matching Fill method. That method runs the base class copy first, then the ClientInfos
 * bag, then this class's own fields, then the Bewertungen and Wiederholungen child sets. Each
 * child entry is converted by its own container class, so both directions rebuild the child lists
 * from scratch.
 */
using System;
using Entities = belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities;
using RenrozoEntities = belnetor.RENROZO.ChargenAnalysen.Entities;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Shared;
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Engine;
using belnetor.RENROZO.Chargen;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataContainers
{
    #region ArtikelAnalysenMerkmaleDataContainer

    /// <summary>
    /// The record is identified by the triple Artikelnummer, AuspraegungID and MerkmalID. That
    /// triple goes into KeyValue and is also stored as three ordinary fields.
    /// </summary>
    public class ArtikelAnalysenMerkmaleDataContainer : AnalysenMerkmaleBaseDataContainer
    {
        #region Locale Variablen u. Konstanten

        /// <summary>
        /// Field names of the three key parts. The same constants are used to write the fields in
        /// FillDataContainer and to read them back in FillFromDataContainer.
        /// </summary>
        internal const string KeyField1 = "Artikelnummer";
        internal const string KeyField2 = "AuspraegungID";
        internal const string KeyField3 = "MerkmalID";

        #endregion

        #region Konstruktoren

        /// <summary>
        /// Creates empty child sets so that FillDataContainerChildren can get and Clear Bewertungen
        /// and Wiederholungen without a null check.
        /// </summary>
        public ArtikelAnalysenMerkmaleDataContainer()
        {
            // Children der DataContainer initialisieren                      --------------------------------------------
            Analysenmerkmal = new DataContainerSet<AnalysenMerkmaleDataContainer>();
            Bewertungen = new DataContainerSet<ArtikelAnalysenMerkmaleBewertungDataContainer>();
            Wiederholungen = new DataContainerSet<ArtikelAnalysenMerkmaleWiederholungDataContainer>();
        }

        /// <summary>
        /// Wraps an existing container and creates no child sets here, so the child getters return
        /// whatever the wrapped container already holds.
        /// </summary>
        public ArtikelAnalysenMerkmaleDataContainer(DataContainer dc)
            : base(dc)
        {
        }

        #endregion

        #region Properties

        #region Children

        /// <summary>
        /// Stored under the child name "Bewertungen". FillFromDataContainerChildren also looks up
        /// that literal name through GetChild, so both places must change together.
        /// </summary>
        public DataContainerSet<ArtikelAnalysenMerkmaleBewertungDataContainer> Bewertungen
        {
            get { return GetChild<DataContainerSet<ArtikelAnalysenMerkmaleBewertungDataContainer>>("Bewertungen"); }
            set { SetChild<DataContainerSet<ArtikelAnalysenMerkmaleBewertungDataContainer>>(value, "Bewertungen"); }
        }

        public DataContainerSet<ArtikelAnalysenMerkmaleWiederholungDataContainer> Wiederholungen
        {
            get { return GetChild<DataContainerSet<ArtikelAnalysenMerkmaleWiederholungDataContainer>>("Wiederholungen"); }
            set { SetChild<DataContainerSet<ArtikelAnalysenMerkmaleWiederholungDataContainer>>(value, "Wiederholungen"); }
        }

        #endregion

        #endregion
       
        #region Methoden

        /// <summary>
        /// Builds a new container through the default constructor, so the child sets exist before
        /// FillDataContainer clears and refills them.
        /// </summary>
        public static ArtikelAnalysenMerkmaleDataContainer ToDataContainer(Mandant man, Entities.ArtikelAnalysenMerkmaleItem bo)
        {
            ArtikelAnalysenMerkmaleDataContainer dc = new ArtikelAnalysenMerkmaleDataContainer();
            dc.FillDataContainer(man, bo);
            return dc;
        }

        /// <summary>
        /// Any exception from the steps below is logged and rethrown unchanged. The caller still
        /// sees the failure, with its original stack trace.
        /// </summary>
        public void FillDataContainer(Mandant man, Entities.ArtikelAnalysenMerkmaleItem bo)
        {
            try
            {
                base.FillDataContainer(man, bo);

                // Felder aus ClientInfos                                      --------------------------------------------
                ParameterBag bag = bo.Bag; // Lokale Variable um über ref zu übergeben
                // The ClientInfos bag is copied before the fields. Any field of the same name that
                // is filled afterwards therefore takes precedence.
                DataContainerHelper.ClientInfosToContainer(ref bag, this);

                // Schlüsselfelder                                             --------------------------------------------
                KeyValue = DataContainerHelper.EncodeKeys(bo.Artikelnummer == null ?
                    new string[] { string.Empty, "0", "0" } :
                    new string[] { bo.Artikelnummer, bo.AuspraegungID.ToString(), bo.MerkmalID.ToString() });

                // The KeyValue above falls back to the parts "", "0", "0" when Artikelnummer is
                // null. Otherwise it uses, for example, "A100", "3", "7" for article A100, variant
                // 3, characteristic 7. The three values are also written as plain fields, because
                // FillFromDataContainer reads the key from these fields and not from KeyValue.
                Fill(KeyField1, bo.Artikelnummer);
                Fill(KeyField2, bo.AuspraegungID);
                Fill(KeyField3, bo.MerkmalID);         

                // Allgemeine Felder                                           --------------------------------------------
                Fill("AnalyseIntervall", bo.AnalyseIntervall);
                Fill("AnalyseIntervallCounter", bo.AnalyseIntervallCounter);
                Fill("AnalyseIntervallModus", bo.AnalyseIntervallModus);
                Fill("PflichtwertModus", bo.PflichtwertModus);
                Fill("AnzeigeIndex", bo.AnzeigeIndex);
                Fill("Aktiv", bo.Aktiv);
                Fill("Vererbbar", bo.Vererbbar);
                Fill("MDE", bo.MDE);
                Fill("MitBelegdruck", bo.MitBelegdruck);
                Fill("ArtMerkmal", bo.ArtMerkmal);

                // Aus Analysenmerkmal                                         --------------------------------------------
                if (bo.AnalysenMerkmal == null)
                {
                    // With no linked characteristic, all seven Merkmal fields are still written as
                    // null. The container therefore always has the same set of fields.
                    Fill("MerkmalType", null);
                    Fill("MerkmalBezeichnung", null);
                    Fill("MerkmalGruppe", null);
                    Fill("MerkmalNks", null);
                    Fill("MerkmalNullable", null);
                    Fill("MerkmalComboboxMode", null);
                    Fill("MerkmalComboboxSource", null);
                }
                else
                {
                    // Requires AnalysenMerkmal to be an AnalyseMerkmalItem. For any other type the
                    // as-cast gives null and the property read throws, which the catch block logs
                    // and rethrows.
                    Fill("MerkmalType", (bo.AnalysenMerkmal as AnalyseMerkmalItem).Type);
                    Fill("MerkmalBezeichnung", (bo.AnalysenMerkmal as AnalyseMerkmalItem).Bezeichnung);
                    Fill("MerkmalGruppe", (bo.AnalysenMerkmal as AnalyseMerkmalItem).MerkmalGruppe);
                    Fill("MerkmalNks", (bo.AnalysenMerkmal as AnalyseMerkmalItem).Nks);
                    Fill("MerkmalNullable", (bo.AnalysenMerkmal as AnalyseMerkmalItem).Nullable);
                    Fill("MerkmalComboboxMode", (bo.AnalysenMerkmal as AnalyseMerkmalItem).ComboBoxMode);
                    Fill("MerkmalComboboxSource", (bo.AnalysenMerkmal as AnalyseMerkmalItem).ComboBoxSource);
                }

              // Children fuellen                                            --------------------------------------------
              FillDataContainerChildren(man, bo);
            }
            catch (Exception e)
            {
                // Logging here does not swallow the error. The bare throw keeps the original
                // exception and stack trace.
                TraceLog.LogException(e);
                throw;
            }
        }

        /// <summary>
        /// Rebuilds both child sets from the item. When an item list is null, the matching child
        /// set ends up empty instead of keeping old entries.
        /// </summary>
        private void FillDataContainerChildren(Mandant man, Entities.ArtikelAnalysenMerkmaleItem bo)
        {
            DataContainerSet children;


            // Bewertungen                                                     --------------------------------------------
            children = Bewertungen;
            // Clearing first means that filling the same container twice does not duplicate
            // entries.
            children.Clear();
            if (bo.Bewertungen != null)
            {

                foreach (Entities.ArtikelAnalysenMerkmaleBewertungItem item in bo.Bewertungen)
                {
                    children.Add(ArtikelAnalysenMerkmaleBewertungDataContainer.ToDataContainer(man, item));
                }
            }
            // Stores the refilled set again under its child name, using the non-generic SetChild.
            this.SetChild<DataContainerSet>(children, "Bewertungen");


            // Wiederholungen                                                  --------------------------------------------
            children = Wiederholungen;
            children.Clear();
            if (bo.Wiederholungen != null)
            {
                foreach (Entities.ArtikelAnalysenMerkmaleWiederholungItem item in bo.Wiederholungen)
                {
                    // Unlike Bewertungen, each Wiederholung is converted without the Mandant. The
                    // reverse direction does pass man.
                    children.Add(ArtikelAnalysenMerkmaleWiederholungDataContainer.ToDataContainer(item));
                }
            }
            this.SetChild<DataContainerSet>(children, "Wiederholungen");
        }




        /// <summary>
        /// The new item is created with the Mandant before any field is copied into it.
        /// </summary>
        public Entities.ArtikelAnalysenMerkmaleItem FromDataContainer(Mandant man)
        {
            Entities.ArtikelAnalysenMerkmaleItem bo = new Entities.ArtikelAnalysenMerkmaleItem(man);
            FillFromDataContainer(man, bo);
            return bo;
        }

        public void FillFromDataContainer(Mandant man, Entities.ArtikelAnalysenMerkmaleItem bo)
        {
            try
            {
                // The base class copy runs first, so the assignments below overwrite any field of
                // the same name that it set.
                base.FillFromDataContainer(man, bo);

                // Felder aus ClientInfos                                      --------------------------------------------
                ParameterBag bag = bo.Bag; // Lokale Variable um über ref zu übergeben
                DataContainerHelper.ContainerToClientInfos(ref bag, this);

                // Schlüsselfelder                                             --------------------------------------------
                bo.Mandant = DataContainerTools.GetInt16(this, "Mandant");
                // Mandant is read from a field that this class's FillDataContainer does not write.
                // The key parts are read from their plain fields, not decoded from KeyValue.
                bo.MerkmalID = DataContainerTools.GetInt32(this, KeyField3);
                bo.Artikelnummer = GetValue<string>(KeyField1);
                bo.AuspraegungID = DataContainerTools.GetInt32(this, KeyField2);

                // Allgemeine Felder                                           --------------------------------------------
                bo.AnalyseIntervall = DataContainerTools.GetNullableInt16(this, "AnalyseIntervall");
                bo.AnalyseIntervallCounter = DataContainerTools.GetNullableInt16(this, "AnalyseIntervallCounter");
                bo.AnalyseIntervallModus = DataContainerTools.GetNullableInt16(this, "AnalyseIntervallModus");
                bo.PflichtwertModus = DataContainerTools.GetNullableInt16(this, "PflichtwertModus");
                bo.AnzeigeIndex = DataContainerTools.GetNullableInt16(this, "AnzeigeIndex");
                // The seven Merkmal fields taken from the linked characteristic are not copied
                // back. Only this record's own keys, settings and flags return to the item.
                bo.Aktiv = GetValue<bool>("Aktiv");
                bo.Vererbbar = GetValue<bool>("Vererbbar");
                bo.MDE = GetValue<bool>("MDE");
                bo.MitBelegdruck = GetValue<bool>("MitBelegdruck");
                bo.ArtMerkmal = GetValue<string>("ArtMerkmal");

                // Children fuellen                                            --------------------------------------------
                FillFromDataContainerChildren(man, bo);
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
        }

        /// <summary>
        /// The item's lists are cleared before anything is checked, so bo.Bewertungen and
        /// bo.Wiederholungen must not be null. Each child container is turned into a new item
        /// through the static FromDataContainer of its class.
        /// </summary>
        private void FillFromDataContainerChildren(Mandant man, Entities.ArtikelAnalysenMerkmaleItem bo)
        {
            // Bewertungen                                                     --------------------------------------------
            bo.Bewertungen.Clear();
            if (this.Bewertungen != null)
            {
                // The set is read through GetChild and an as-cast. If the child under that name is
                // not a DataContainerSet, nothing is added and the list stays empty.
                DataContainerSet dcbewertungen = this.GetChild("Bewertungen") as DataContainerSet;
                if (dcbewertungen != null)
                {

                    foreach (ArtikelAnalysenMerkmaleBewertungDataContainer dcbewertung in dcbewertungen)
                    {
                        Entities.ArtikelAnalysenMerkmaleBewertungItem bewertung =
                            ArtikelAnalysenMerkmaleBewertungDataContainer.FromDataContainer(man, dcbewertung);

                        bo.Bewertungen.Add(bewertung);
                    }
                }
            }

            // Wiederholungen                                                  --------------------------------------------
            bo.Wiederholungen.Clear();
            // As with Bewertungen, the list is already cleared. A missing or mistyped child set
            // leaves bo.Wiederholungen empty.
            if (this.Wiederholungen != null)
            {
                DataContainerSet dcwiederholungen = this.GetChild("Wiederholungen") as DataContainerSet;
                if (dcwiederholungen != null)
                {

                    foreach (ArtikelAnalysenMerkmaleWiederholungDataContainer dcwiederholung in dcwiederholungen)
                    {
                        Entities.ArtikelAnalysenMerkmaleWiederholungItem wiederholung =
                            ArtikelAnalysenMerkmaleWiederholungDataContainer.FromDataContainer(man, dcwiederholung);
                        bo.Wiederholungen.Add(wiederholung);
                    }
                }
            }
        }
        #endregion
    }

    #endregion
}
