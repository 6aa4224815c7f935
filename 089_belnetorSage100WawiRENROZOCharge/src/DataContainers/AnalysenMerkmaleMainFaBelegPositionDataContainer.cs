/*
 * Maps an AnalysenMerkmaleMainFaBelegPositionItem and its child characteristic items to a keyed
 * DataContainer and back. ToDataContainer creates the container, whose parameterless constructor
 * prepares an empty child set. FillDataContainer then copies client infos and scalar fields
 * through DataContainerHelper, sets the key from BelPosID and rebuilds the child set from the
 * item's list. FromDataContainer runs the reverse path: it clears the item's child list and fills
 * one new child item per child container. Each scalar property reads and writes a named field of
 * the container itself, so that field store is what both directions read and write.
 */
using belnetor.RENROZO.Chargen;
using System;
using System.Linq;
using Renlarex.Core.Data;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities;
using Renlarex.OfficeLine.Engine;
using Renlarex.Core.Extensions;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using Renlarex.Core.Logging;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.RealTimeData.Helper;


namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataContainers
{
    public class AnalysenMerkmaleMainFaBelegPositionDataContainer : DataContainer
    {
        /// <summary>
        /// Parameter bag owned by the container; it is separate from the item's own Bag, which the
        /// fill methods use.
        /// </summary>
        private ParameterBag _bag;

        /// <summary>
        /// The empty child set created here lets FillDataContainerChildren call Clear on it when
        /// the container comes from ToDataContainer.
        /// </summary>
        public AnalysenMerkmaleMainFaBelegPositionDataContainer() : base()
        {
            _bag = new ParameterBag();


            Analysenmerkmale = new DataContainerSet<PpsFaBelegPosAnalysenMerkmaleDataContainer>();

      
        }

        /// <summary>
        /// Leaves _bag null, which the Bag getter covers by creating one on first read; no empty
        /// child set is created here.
        /// </summary>
        public AnalysenMerkmaleMainFaBelegPositionDataContainer(DataContainer dc) : base(dc)
        {
        }


        public ChargenAnalysenEnum.FormModesAnalysenmerkmale FormMode
        {
            // The stored field is read as Int32, narrowed to Int16 and then cast to the enum, so a
            // stored 2 becomes the enum member with value 2; the setter stores the enum value
            // itself.
            get { return (ChargenAnalysenEnum.FormModesAnalysenmerkmale)(Int16)DataContainerTools.GetInt32(this, "FormMode"); }
            set { this["FormMode"] = value; }
        }
        public Int16 Mandant
        {
            get { return (Int16)DataContainerTools.GetInt16(this, "Mandant"); }
            set { this["Mandant"] = value; }
        }
        public string Artikelnummer
        {
            get { return GetValue<System.String>("Artikelnummer"); }
            set { this["Artikelnummer"] = value; }
        }
        public int AuspraegungID
        {
            get { return (int)DataContainerTools.GetInt32(this, "AuspraegungID"); }
            set { this["AuspraegungID"] = value; }
        }
        public string ArtikelAuspraegungText
        {
            get { return GetValue<System.String>("ArtikelAuspraegungText"); }
            set { this["ArtikelAuspraegungText"] = value; }
        }
        public string Matchcode
        {
            get { return GetValue<System.String>("Matchcode"); }
            set { this["Matchcode"] = value; }
        }
        public int BelID
        {
            get { return (int)DataContainerTools.GetInt32(this, "BelID"); }
            set { this["BelID"] = value; }
        }
        public bool Aktiv
        {
            get { return GetValue<System.Boolean>("Aktiv"); }
            set { this["Aktiv"] = value; }
        }
        public bool IstBeendet
        {
            get { return GetValue<System.Boolean>("IstBeendet"); }
            set { this["IstBeendet"] = value; }
        }
        public bool IstBegonnen
        {
            get { return GetValue<System.Boolean>("IstBegonnen"); }
            set { this["IstBegonnen"] = value; }
        }
        public bool IstEingelastet
        {
            get { return GetValue<System.Boolean>("IstEingelastet"); }
            set { this["IstEingelastet"] = value; }
        }
        public string Variante
        {
            get { return GetValue<System.String>("Variante"); }
            set { this["Variante"] = value; }
        }
        public int BelPosID
        {
            get { return (int)DataContainerTools.GetInt32(this, "BelPosID"); }
            set { this["BelPosID"] = value; }
        }
        public Int16 Chargenpflicht
        {
            get { return (Int16)DataContainerTools.GetInt16(this, "Chargenpflicht"); }
            set { this["Chargenpflicht"] = value; }
        }
        public string Materialteileart
        {
            get { return GetValue<System.String>("Materialteileart"); }
            set { this["Materialteileart"] = value; }
        }
        public Int16 Position
        {
            get { return (Int16)DataContainerTools.GetInt16(this, "Position"); }
            set { this["Position"] = value; }
        }
        /// <summary>
        /// The backing field key is spelled "PosAuspraegungID", which differs in case from the
        /// property name, so code that reads the field by key must use that spelling.
        /// </summary>
        public int PosAuspraegungId
        {
            get { return (int)DataContainerTools.GetInt32(this, "PosAuspraegungID"); }
            set { this["PosAuspraegungID"] = value; }
        }
        public string PosAuspraegungText
        {
            get { return GetValue<System.String>("PosAuspraegungText"); }
            set { this["PosAuspraegungText"] = value; }
        }
        public string PosMatchcode
        {
            get { return GetValue<System.String>("PosMatchcode"); }
            set { this["PosMatchcode"] = value; }
        }
        public string RessourceNummer
        {
            get { return GetValue<System.String>("RessourceNummer"); }
            set { this["RessourceNummer"] = value; }
        }
        public string RessourceTyp
        {
            get { return GetValue<System.String>("RessourceTyp"); }
            set { this["RessourceTyp"] = value; }
        }

        

        /// <summary>
        /// Child set kept under the key "Analysenmerkmale"; the getter returns whatever is
        /// registered there, so it can be null when nothing was set.
        /// </summary>
        public DataContainerSet<PpsFaBelegPosAnalysenMerkmaleDataContainer> Analysenmerkmale
        {
            get { return GetChild<DataContainerSet<PpsFaBelegPosAnalysenMerkmaleDataContainer>>("Analysenmerkmale"); }
            set { SetChild(value, "Analysenmerkmale"); }
        }

        public ParameterBag Bag
        {
            // Creates a bag on first read when none exists, so callers never get null, even after
            // the copy constructor or after setting null.
            get { return _bag ?? (_bag = new ParameterBag()); }
            set { _bag = value; }
        }
        /// <summary>
        /// Factory for the item-to-container direction; the returned container already holds the
        /// key, the scalar fields and one child container per child item.
        /// </summary>
        public static AnalysenMerkmaleMainFaBelegPositionDataContainer ToDataContainer(Mandant man, AnalysenMerkmaleMainFaBelegPositionItem item)
        {
            var dataContainer = new AnalysenMerkmaleMainFaBelegPositionDataContainer();
            dataContainer.FillDataContainer(man, item);
            return dataContainer;
        }

        public void FillDataContainer(Mandant man, AnalysenMerkmaleMainFaBelegPositionItem bo)
        {
            try
            {
                // The item's Bag is copied to a local because a property cannot be passed by ref.
                var bag = bo.Bag;
                DataContainerHelper.ClientInfosToContainer(ref bag, this);

                DataContainerHelper.FillDataContainer(this, bo, TraceLog.Logger);
                // The key carries only the position ID in string form, so BelPosID 4711 is passed
                // to EncodeKeys as "4711".
                KeyValue = DataContainerHelper.EncodeKeys(bo.BelPosID.ToString());
                // VersionStamp is derived from a newly allocated eight-byte array, not from any
                // value of the item.
                VersionStamp = ConverterTools.ByteArrayToString(new byte[8]).Base64Encode();

                // Children are built after the scalar fields and the key are set.
                FillDataContainerChildren(man, bo);




            }
            catch (Exception ex) {
                // Logs the failure and rethrows with throw; so the caller still sees the original
                // exception and stack trace.
                TraceLog.LogException(ex);
                throw;
            };
            
        }
     

        /// <summary>
        /// Rebuilds the child set from the item's list, keeping no earlier entries; a null item
        /// list leaves the set empty.
        /// </summary>
        private void FillDataContainerChildren(Mandant man, AnalysenMerkmaleMainFaBelegPositionItem bo)
        {
            DataContainerSet conn_set = Analysenmerkmale;
            conn_set.Clear();

            if (bo.AnalysenMerkmale != null)
                foreach (var child_bo in bo.AnalysenMerkmale)
                {
                    conn_set.Add(PpsFaBelegPosAnalysenMerkmaleDataContainer.ToDataContainer(man, child_bo));
                }

            // Registers the rebuilt set again under the child key "Analysenmerkmale".
            SetChild(conn_set, "Analysenmerkmale");
        }

        

        /// <summary>
        /// Reverse of ToDataContainer: creates an empty item and fills it from this container.
        /// </summary>
        public AnalysenMerkmaleMainFaBelegPositionItem FromDataContainer(Mandant man)
        {
            var bo = new AnalysenMerkmaleMainFaBelegPositionItem();
            FillFromDataContainer(man, bo);
            return bo;
        }

        public void FillFromDataContainer(Mandant man, AnalysenMerkmaleMainFaBelegPositionItem bo)
        {
            try
            {
                // Copied to a local for the by-ref call, as in FillDataContainer.
                var bag = bo.Bag;
                DataContainerHelper.ContainerToClientInfos(ref bag, this);
                DataContainerHelper.FillBusinessObjectFromDataContainer(this, bo, TraceLog.Logger);
                var keys = DataContainerHelper.DecodeKeys(KeyValue);
                if (keys != null)
                {
                    
                }

                // Children are converted after the item's scalar fields are filled.
                FillFromDataContainerChildren(man, bo);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
          
              throw;
            };
            
        }


        /// <summary>
        /// Replaces the item's characteristic list: it is cleared first, so a null child set leaves
        /// the item with an empty list. Each child item is constructed with the same Mandant before
        /// it is filled.
        /// </summary>
        private void FillFromDataContainerChildren(Mandant man, AnalysenMerkmaleMainFaBelegPositionItem bo)
        {
            var presentBOList = bo.AnalysenMerkmale;
            presentBOList.Clear();
            if (Analysenmerkmale != null)
                foreach (PpsFaBelegPosAnalysenMerkmaleDataContainer cdc in this.Analysenmerkmale)
                {
                    PpsFaBelegePositionenAnalysenMerkmaleItem childBO = new PpsFaBelegePositionenAnalysenMerkmaleItem(man);
                    cdc.FillFromDataContainer(man, childBO);
                    presentBOList.Add(childBO);

                }
        }
        /// <summary>
        /// Returns a new set holding only the children whose IsSelected field exists and is true
        /// and whose IsDeleted field is missing or false. For example, a child with IsSelected true
        /// and no IsDeleted is kept, one with IsSelected true and IsDeleted true is dropped, and
        /// one without IsSelected is dropped. A null child set yields an empty set.
        /// </summary>
        public DataContainerSet<PpsFaBelegPosAnalysenMerkmaleDataContainer> GetSelectedMerkmaleDataContainers()
        {
            if (this.Analysenmerkmale != null)
            {
                var selectedMerkmale = Analysenmerkmale.Where(p => p.ContainsField("IsSelected") && Conversion.ToBoolean(p["IsSelected"]) &&
                (!p.ContainsField("IsDeleted") || !Conversion.ToBoolean(p["IsDeleted"]))
                );
                // The result is a separate set, so adding or removing entries in it does not
                // change Analysenmerkmale.
                DataContainerSet<PpsFaBelegPosAnalysenMerkmaleDataContainer> res = new DataContainerSet<PpsFaBelegPosAnalysenMerkmaleDataContainer>();
                selectedMerkmale.ForEach(m =>
                {
                    res.Add(m);
                });

                return res;
            }
            else return new DataContainerSet<PpsFaBelegPosAnalysenMerkmaleDataContainer>();
        }


    }
}
