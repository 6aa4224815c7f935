/*
 * Carries one batch (Charge) of an article variant, together with its list of batch analyses,
 * between a ChargenAnalysenMainChargeItem and a data container. Typed properties read and write
 * named container fields. FillDataContainer copies the ClientInfos, then all matching fields
 * through DataContainerHelper, then sets the key, a version stamp and the display text, then
 * converts each analysis. FillFromDataContainer reverses this: it copies fields, then overwrites
 * the key fields decoded from KeyValue, then rebuilds the analysis list.
 * GetSelectedMerkmaleDataContainers filters the analysis children by their IsSelected and
 * IsDeleted flags.
 */
using belnetor.RENROZO.Chargen;
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using belnetor.Sage100.RealTimeData.Helper;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataContainers
{

    #region ChargenAnalysenMainChargeDataContainer

    /// <summary>
    /// The key is the triple Artikelnummer, Charge, AuspraegungID, in that order inside KeyValue.
    /// </summary>
    public class ChargenAnalysenMainChargeDataContainer : DataContainer
    {
        #region Locale Variablen

        /// <summary>
        /// Backing field for Bag. It is kept outside the container fields, so it is not part of the
        /// field copy.
        /// </summary>
        private ParameterBag _bag;

        #endregion

        #region Konstruktoren

        /// <summary>
        /// Creates the Bag and an empty Analysen set, so FillDataContainerChildren can Clear the
        /// set straight away.
        /// </summary>
        public ChargenAnalysenMainChargeDataContainer()
        {
            Bag = new ParameterBag();
            Analysen = new DataContainerSet<ChargenAnalysenDataContainer>();
        }

        /// <summary>
        /// Wraps an existing container without creating Bag or Analysen. The Bag getter still
        /// creates a bag on first access.
        /// </summary>
        public ChargenAnalysenMainChargeDataContainer(DataContainer dc)
            : base((IDataContainerElement)dc)
        {
        }


        #endregion

        #region properties

        //#WICHTIG Für Properties die Felder der DataContainer beschreiben die in das Objekt übernommen werden sollen
        #region Fields

        public ChargenAnalysenEnum.FormModesAnalysenmerkmale FormMode
        {
            // The mode is stored as an integer field and cast to the enum. A value with no
            // matching enum member is returned as that raw number.
            get { return (ChargenAnalysenEnum.FormModesAnalysenmerkmale)DataContainerTools.GetInt32(this, "FormMode"); }
            set { this["FormMode"] = value; }
        }

        public Int16 Mandant
        {
            get { return DataContainerTools.GetInt16(this, "Mandant"); }
            set { this["Mandant"] = value; }
        }

        public string AbaArtikelCharge
        {
            get { return GetValue<string>("abaArtikelCharge"); }
            set { this["abaArtikelCharge"] = value; }
        }

        public string Artikelnummer
        {
            get { return GetValue<string>("Artikelnummer"); }
            set { this["Artikelnummer"] = value; }
        }

        public int AuspraegungID
        {
            get { return DataContainerTools.GetInt32(this, "AuspraegungID"); }
            set { this["AuspraegungID"] = value; }
        }

        public string Charge
        {
            get { return GetValue<string>("Charge"); }
            set { this["Charge"] = value; }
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

        public string Variante
        {
            get { return GetValue<string>("Variante"); }
            set { this["Variante"] = value; }
        }

        public string Artikelgruppe
        {
            get { return GetValue<string>("Artikelgruppe"); }
            set { this["Artikelgruppe"] = value; }
        }

        public string ArtikelVariantenText
        {
            get { return GetValue<string>("ArtikelVariantenText"); }
            set { this["ArtikelVariantenText"] = value; }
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

        public DateTime? Verfallsdatum
        {
            // The setter stores the DateTime? as given, while the getter reads the field as a
            // string and converts it back through Conversion.ToNullableDateTime.
            get { return Conversion.ToNullableDateTime(GetValue<string>("Verfallsdatum"), false); }
            set { this["Verfallsdatum"] = value; }
        }

        #endregion

        #region Childs

        public DataContainerSet<ChargenAnalysenDataContainer> Analysen
        {
            get { return GetChild<DataContainerSet<ChargenAnalysenDataContainer>>("Analysen"); }
            set { SetChild<DataContainerSet<ChargenAnalysenDataContainer>>(value, "Analysen"); }
        }

        #endregion

        #region Params/ClientInfos

        public ParameterBag Bag
        {
            // Lazily creates the bag on first read, so the getter never returns null unless null
            // was assigned and read in the same step.
            get { return _bag ?? (_bag = new ParameterBag()); }
            set { _bag = value; }
        }

        #endregion

        #endregion


        #region Methoden

        /// <summary>
        /// Uses the default constructor, so Analysen exists before FillDataContainer clears and
        /// refills it.
        /// </summary>
        public static ChargenAnalysenMainChargeDataContainer ToDataContainer(Mandant man, Entities.ChargenAnalysenMainChargeItem item)
        {
            ChargenAnalysenMainChargeDataContainer dc = new ChargenAnalysenMainChargeDataContainer();
            dc.FillDataContainer(man, item);
            return dc;
        }

        /// <summary>
        /// Sets KeyValue from the parts "", "", "0" when Charge is null. Otherwise it uses
        /// Artikelnummer, Charge and AuspraegungID, for example "A100", "L7", "3". VersionStamp
        /// comes from a new fixed 8-byte array, so it is the same for every container filled here,
        /// whatever the item holds. ArtikelVariantenTextAnzeige is then set to the text with
        /// titles.
        /// </summary>
        public void FillDataContainer(Mandant man, Entities.ChargenAnalysenMainChargeItem bo)
        {
            // Order matters here. The ClientInfos and the generic field copy come first, so that
            // the key, the stamp and the display text set afterwards overwrite any fields of the
            // same name. The display text is copied only after the generic fill has written
            // ArtikelVariantenTextWithTitles.
            try
            {
                // Felder aus ClientInfos                                      --------------------------------------------
                ParameterBag bag = bo.Bag; // Lokale Variable um über ref zu übergeben
                DataContainerHelper.ClientInfosToContainer(ref bag, this);

                // Fill Fields                                                 --------------------------------------------
                DataContainerHelper.FillDataContainer(this, bo, Integration.Logging.TraceLog.Logger);

                // Fill Key                                                    --------------------------------------------
                // Schlüsselfelder in base KeyValue füllen
                this.KeyValue = DataContainerHelper.EncodeKeys(bo.Charge == null ?
                    new string[] { string.Empty, string.Empty, "0" } :
                    new string[] { bo.Artikelnummer, bo.Charge, bo.AuspraegungID.ToString() });

                // VersionStamp Test                                           --------------------------------------------
                this.VersionStamp = StringExtensions.Base64Encode(ConverterTools.ByteArrayToString(new byte[8]));

                // temp                                                        --------------------------------------------
                // Anzeigemode der textuellen Wiedergabe der Variante einstellen
                // immer ganzer Text mit Property-Namen (abhängig von Description)
                ArtikelVariantenTextAnzeige = ArtikelVariantenTextWithTitles;

                // Children fuellen                                            --------------------------------------------
                FillDataContainerChildren(man, bo);
            }
            catch (Exception e)
            {
                // The exception is logged and rethrown unchanged, so callers still get the
                // original failure.
                Integration.Logging.TraceLog.LogException(e);
                throw;


            }
        }

        /// <summary>
        /// Rebuilds Analysen from the item. A null bo.Analysen leaves the set empty rather than
        /// keeping earlier entries.
        /// </summary>
        private void FillDataContainerChildren(Mandant man, Entities.ChargenAnalysenMainChargeItem bo)
        {
            DataContainerSet children;

            // Analysen                                                            --------------------------------------------
            children = this.Analysen;
            // Clearing prevents duplicate entries when the same container is filled more than
            // once.
            children.Clear();
            if (bo.Analysen != null)
            {
                foreach (Entities.ChargenAnalysenItem item in bo.Analysen)
                {
                    children.Add(ChargenAnalysenDataContainer.ToDataContainer(man, item));
                }
            }
            this.SetChild<DataContainerSet>(children, "Analysen");
        }

        /// <summary>
        /// Unlike the analysis items, the main item is created without the Mandant. man is only
        /// passed on to the children.
        /// </summary>
        public Entities.ChargenAnalysenMainChargeItem FromDataContainer(Mandant man)
        {
            Entities.ChargenAnalysenMainChargeItem bo = new Entities.ChargenAnalysenMainChargeItem();
            FillFromDataContainer(man, bo);
            return bo;
        }

        /// <summary>
        /// The generic field copy runs before the key decoding, so the four key-derived values
        /// below override whatever that copy wrote.
        /// </summary>
        public void FillFromDataContainer(Mandant man, Entities.ChargenAnalysenMainChargeItem bo)
        {
            try
            {
                // Felder aus ClientInfos                                      --------------------------------------------
                ParameterBag bag = bo.Bag; // Lokale Variable um über ref zu übergeben
                DataContainerHelper.ContainerToClientInfos(ref bag, this);

                // Felder aus DataContainer                                    --------------------------------------------
                DataContainerHelper.FillBusinessObjectFromDataContainer(this, bo, Integration.Logging.TraceLog.Logger);

                // Schlüsselfelder von base KeyValue zurück in Objektfelder    --------------------------------------------
                string[] fields = DataContainerHelper.DecodeKeys(this.KeyValue);
                // When KeyValue cannot be decoded, the key fields keep the values set by the
                // generic copy. Decoding assumes at least three parts.
                if (fields != null)
                {
                    // Built from parts 0, 2 and 1, so the variant comes before the batch. For
                    // example, "A100", "L7", "3" gives "A100::3::L7".
                    bo.abaArtikelCharge = fields[0] + "::" + fields[2] + "::" + fields[1];
                    bo.Artikelnummer = fields[0];
                    bo.Charge = fields[1];
                    // The variant ID is the third key part, converted from text to an integer.
                    bo.AuspraegungID = ConversionHelper.ToInt32(fields[2]);
                }

                // Children fuellen                                            --------------------------------------------
                FillFromDataContainerChildren(man, bo);
            }
            catch (Exception e)
            {
                Integration.Logging.TraceLog.LogException(e);
                throw;


            }
        }

        /// <summary>
        /// Each child container is converted into a new ChargenAnalysenItem created with the
        /// Mandant, filled through the child container's own FillFromDataContainer.
        /// </summary>
        private void FillFromDataContainerChildren(Mandant man, Entities.ChargenAnalysenMainChargeItem bo)
        {
            // Analysen                                                        --------------------------------------------
            IList<Entities.ChargenAnalysenItem> varmerkmale = bo.Analysen;         
            // Cleared before the null check on Analysen, so bo.Analysen must not be null.
            varmerkmale.Clear();
            if (this.Analysen != null)
            {
                foreach (var dcvarmerkmal in this.Analysen)
                {
                    Entities.ChargenAnalysenItem varmerkmal = new Entities.ChargenAnalysenItem(man);
                    dcvarmerkmal.FillFromDataContainer(man, varmerkmal);
                    varmerkmale.Add(varmerkmal);
                }
            }
        }     

        
        #region SPECIFIC Methods



        // Funktion um markierte Datencontainer für das Analysenmerkmal zurückzugeben
        public DataContainerSet<ChargenAnalysenDataContainer> GetSelectedMerkmaleDataContainers()
        {
            // With no Analysen set, an empty set is returned, never null.
            if (this.Analysen != null)
            {
                // An analysis counts as selected only if it has an IsSelected field that converts
                // to true. It must also either lack an IsDeleted field or have one that converts
                // to false, so deleted entries are never returned.
                var merkmaleMarked = this.Analysen.Where(p => p.ContainsField("IsSelected") && Conversion.ToBoolean(p["IsSelected"]) &&
                    (!p.ContainsField("IsDeleted") || !Conversion.ToBoolean(p["IsDeleted"])));
                DataContainerSet<ChargenAnalysenDataContainer> res = new DataContainerSet<ChargenAnalysenDataContainer>();

                merkmaleMarked.ForEach(m =>
                    {
                        res.Add(m);
                    });

                return res;
            }
            else
                return new DataContainerSet<ChargenAnalysenDataContainer>();
        }

        #endregion

        #endregion
    }

    #endregion
}
