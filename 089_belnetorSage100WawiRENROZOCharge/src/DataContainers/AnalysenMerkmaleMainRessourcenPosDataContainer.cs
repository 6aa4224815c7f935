/*
 * Converts an AnalysenMerkmaleMainRessourcenPosItem, a position with resource fields and a status,
 * into a keyed DataContainer with child characteristic containers, and back again. The static
 * ToDataContainer and the instance FromDataContainer are the entry points. Each calls a Fill
 * method that copies client infos and scalar fields through DataContainerHelper and then a private
 * method that rebuilds the children. The properties keep no state of their own beyond the bag;
 * each reads or writes a named field of the container. GetSelectedMerkmaleDataContainers returns
 * the child containers that are selected and not deleted.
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
    public class AnalysenMerkmaleMainRessourcenPosDataContainer : DataContainer
    {
        /// <summary>
        /// Container-side bag; the fill methods use the item's Bag instead.
        /// </summary>
        private ParameterBag _bag;

        /// <summary>
        /// Because the child set exists from construction, FillDataContainerChildren can clear it
        /// right away on containers made by ToDataContainer.
        /// </summary>
        public AnalysenMerkmaleMainRessourcenPosDataContainer() : base()
        {
            _bag = new ParameterBag();


            Analysenmerkmale = new DataContainerSet<PpsRessourcenPosAnalysenMerkmaleDataContainer>();

        }

        /// <summary>
        /// Creates neither a bag nor a child set; Bag creates its bag lazily when first read.
        /// </summary>
        public AnalysenMerkmaleMainRessourcenPosDataContainer(DataContainer dc) : base(dc)
        {
        }


        public ChargenAnalysenEnum.FormModesAnalysenmerkmale FormMode
        {
            // Stored as a number and narrowed from Int32 to Int16 before the enum cast, so a
            // stored 1 yields the enum member whose value is 1.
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

        public string Status
        {
            get { return GetValue<System.String>("Status"); }
            set { this["Status"] = value; }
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
        /// The field key is "RessourceAuspraegungID" with upper-case ID, unlike the property name.
        /// </summary>
        public int RessourceAuspraegungId
        {
            get { return (int)DataContainerTools.GetInt32(this, "RessourceAuspraegungID"); }
            set { this["RessourceAuspraegungID"] = value; }
        }
        public string RessourceAuspraegungText
        {
            get { return GetValue<System.String>("RessourceAuspraegungText"); }
            set { this["RessourceAuspraegungText"] = value; }
        }
        public string RessourceMatchcode
        {
            get { return GetValue<System.String>("RessourceMatchcode"); }
            set { this["RessourceMatchcode"] = value; }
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

        public string Auspraegungstyp
        {
            get { return GetValue<System.String>("Auspraegungstyp"); }
            set { this["Auspraegungstyp"] = value; }
        }


        /// <summary>
        /// Child characteristic containers under the key "Analysenmerkmale"; can be null if none
        /// was ever set.
        /// </summary>
        public DataContainerSet<PpsRessourcenPosAnalysenMerkmaleDataContainer> Analysenmerkmale
        {
            get { return GetChild<DataContainerSet<PpsRessourcenPosAnalysenMerkmaleDataContainer>>("Analysenmerkmale"); }
            set { SetChild(value, "Analysenmerkmale"); }
        }

        public ParameterBag Bag
        {
            // Lazily creates an empty bag when _bag is null, so a read never returns null.
            get { return _bag ?? (_bag = new ParameterBag()); }
            set { _bag = value; }
        }
        /// <summary>
        /// Builds a fresh container and fills the key, the scalar fields and the children from the
        /// item.
        /// </summary>
        public static AnalysenMerkmaleMainRessourcenPosDataContainer ToDataContainer(Mandant man, AnalysenMerkmaleMainRessourcenPosItem item)
        {
            var dataContainer = new AnalysenMerkmaleMainRessourcenPosDataContainer();
            dataContainer.FillDataContainer(man, item);
            return dataContainer;
        }

        public void FillDataContainer(Mandant man, AnalysenMerkmaleMainRessourcenPosItem bo)
        {
            try
            {
                // A property cannot be passed by ref, so the item's bag goes through a local
                // variable.
                var bag = bo.Bag;
                DataContainerHelper.ClientInfosToContainer(ref bag, this);
                DataContainerHelper.FillDataContainer(this, bo, TraceLog.Logger);
                // The key encodes only BelPosID as a string, so two items with the same BelPosID
                // get the same KeyValue.
                KeyValue = DataContainerHelper.EncodeKeys(bo.BelPosID.ToString());
                // VersionStamp comes from a newly allocated eight-byte array rather than from the
                // item.
                VersionStamp = ConverterTools.ByteArrayToString(new byte[8]).Base64Encode();

                // Runs after the scalar copy, so the child containers are added to a container
                // whose own fields are already set.
                FillDataContainerChildren(man, bo);




            }
            catch (Exception ex)
            {
                // The exception is logged and then rethrown unchanged, so no half-filled container
                // is returned to the caller.
                TraceLog.LogException(ex);
                throw;
            };

        }


        /// <summary>
        /// Clears the existing child set and adds one container per child item; when the item's
        /// list is null the set stays empty. The set is then stored again under the child key.
        /// </summary>
        private void FillDataContainerChildren(Mandant man, AnalysenMerkmaleMainRessourcenPosItem bo)
        {
            DataContainerSet conn_set = Analysenmerkmale;
            conn_set.Clear();

            if (bo.AnalysenMerkmale != null)
                foreach (var child_bo in bo.AnalysenMerkmale)
                {
                    conn_set.Add(PpsRessourcenPosAnalysenMerkmaleDataContainer.ToDataContainer(man, child_bo));
                }

            SetChild(conn_set, "Analysenmerkmale");
        }



        /// <summary>
        /// Creates a new item and fills it from this container's fields and children.
        /// </summary>
        public AnalysenMerkmaleMainRessourcenPosItem FromDataContainer(Mandant man)
        {
            var bo = new AnalysenMerkmaleMainRessourcenPosItem();
            FillFromDataContainer(man, bo);
            return bo;
        }

        public void FillFromDataContainer(Mandant man, AnalysenMerkmaleMainRessourcenPosItem bo)
        {
            try
            {
                var bag = bo.Bag;
                DataContainerHelper.ContainerToClientInfos(ref bag, this);
                // Fills the item's scalar fields from this container before its children are
                // converted.
                DataContainerHelper.FillBusinessObjectFromDataContainer(this, bo, TraceLog.Logger);

                FillFromDataContainerChildren(man, bo);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);

                throw;
            };

        }


        /// <summary>
        /// Empties the item's characteristic list before refilling it, so entries already on the
        /// item are dropped. Each child item is created with the given Mandant and filled from its
        /// own container.
        /// </summary>
        private void FillFromDataContainerChildren(Mandant man, AnalysenMerkmaleMainRessourcenPosItem bo)
        {
            var presentBOList = bo.AnalysenMerkmale;
            presentBOList.Clear();
            if (Analysenmerkmale != null)
                foreach (PpsRessourcenPosAnalysenMerkmaleDataContainer cdc in this.Analysenmerkmale)
                {
                    PpsRessourcenPosAnalysenMerkmaleItem childBO = new PpsRessourcenPosAnalysenMerkmaleItem(man);
                    cdc.FillFromDataContainer(man, childBO);
                    presentBOList.Add(childBO);

                }
        }

        /// <summary>
        /// A child qualifies only if IsSelected is present and true and IsDeleted is absent or
        /// false. With three children flagged (selected), (selected, deleted) and (no flags), only
        /// the first is returned. Returns an empty set rather than null when there are no children.
        /// </summary>
        public DataContainerSet<PpsRessourcenPosAnalysenMerkmaleDataContainer> GetSelectedMerkmaleDataContainers()
        {
            if (this.Analysenmerkmale != null)
            {

                var selectedMerkmale = Analysenmerkmale.Where(p => p.ContainsField("IsSelected") && Conversion.ToBoolean(p["IsSelected"]) &&
                   (!p.ContainsField("IsDeleted") || !Conversion.ToBoolean(p["IsDeleted"]))
                   );
                // A separate result set, so changing it leaves Analysenmerkmale as it is.
                DataContainerSet<PpsRessourcenPosAnalysenMerkmaleDataContainer> res = new DataContainerSet<PpsRessourcenPosAnalysenMerkmaleDataContainer>();
                selectedMerkmale.ForEach(m =>
                {
                    res.Add(m);
                });

                return res;
            }
            else return new DataContainerSet<PpsRessourcenPosAnalysenMerkmaleDataContainer>();
        }


    }
}
