/*
 * Maps a PpsRessourcenPosAnalysenMerkmaleItem to and from a data container. ToDataContainer
 * creates an empty container and has FillDataContainer copy the base fields, the client infos from
 * the item's parameter bag, an encoded key, ID and BelPosID, and nine descriptive fields of the
 * attached AnalysenMerkmal. FromDataContainer creates a new item for the mandant, and
 * FillFromDataContainer copies the base fields, the client infos and both IDs back onto it. Both
 * fill methods log any exception and rethrow it.
 */
using System;
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.Chargen;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataContainers;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataContainers
{
    public class PpsRessourcenPosAnalysenMerkmaleDataContainer : AnalysenMerkmaleBaseDataContainer
    {
        public PpsRessourcenPosAnalysenMerkmaleDataContainer()
        {
            // This constructor starts with an empty Analysenmerkmal set. The constructor that
            // wraps an existing DataContainer does not set one here.
            this.Analysenmerkmal = new DataContainerSet<AnalysenMerkmaleDataContainer>();
        }

        public PpsRessourcenPosAnalysenMerkmaleDataContainer(DataContainer dc) : base(dc) 
        {
        }

        #region Felder

        /// <summary>
        /// The IDs are stored under their own names in the container: they are read with GetInt32
        /// and written through the indexer.
        /// </summary>
        public Int32 ID
        {
            get { return this.GetInt32("ID"); }
            set { this["ID"] = value; }
        }

        public Int32 BelPosID
        {
            get { return this.GetInt32("BelPosID"); }
            set { this["BelPosID"] = value; }
        }

        #endregion

        
        #region DataContainer-Funktionen

        public static PpsRessourcenPosAnalysenMerkmaleDataContainer ToDataContainer(Mandant man, PpsRessourcenPosAnalysenMerkmaleItem bo)
        {
            var dc = new PpsRessourcenPosAnalysenMerkmaleDataContainer();

            dc.FillDataContainer(man, bo);

            return dc;
        }

        public void FillDataContainer(Mandant man, PpsRessourcenPosAnalysenMerkmaleItem bo)
        {
            try
            {
                // The base class fills its shared fields first, and this class adds its own on
                // top.
                base.FillDataContainer(man, bo);

                // The bag goes into a local because a property cannot be passed by ref to the
                // helper.
                ParameterBag bag = bo.Bag;
                belnetor.Sage100.RealTimeData.Helper.DataContainerHelper.ClientInfosToContainer(ref bag, this);

                // The key comes from the item's ID alone, and BelPosID is not part of it.
                this.KeyValue = DataContainerHelper.EncodeKeys(bo.ID.ToString());

                this.ID = bo.ID;
                this.BelPosID = bo.BelPosID;

                // Both branches fill the same nine Merkmal fields, and a missing characteristic is
                // filled as null values.
                if (bo.AnalysenMerkmal == null)
                {
                    this.Fill(nameof(MerkmalType), null);
                    this.Fill(nameof(MerkmalBezeichnung), null);
                    this.Fill(nameof(MerkmalGruppe), null);
                    this.Fill(nameof(MerkmalNks), null);
                    this.Fill(nameof(MerkmalNullable), null);
                    this.Fill(nameof(MerkmalComboboxMode), null);
                    this.Fill(nameof(MerkmalComboboxSource), null);
                    this.Fill(nameof(MerkmalMitProbenPalette), null);
                    this.Fill(nameof(MerkmalMitProbenQuelle), null);
                }
                else
                {
                    this.Fill(nameof(MerkmalType), bo.AnalysenMerkmal.Type);
                    this.Fill(nameof(MerkmalBezeichnung), bo.AnalysenMerkmal.Bezeichnung);
                    this.Fill(nameof(MerkmalGruppe), bo.AnalysenMerkmal.MerkmalGruppe);
                    this.Fill(nameof(MerkmalNks), bo.AnalysenMerkmal.Nks);
                    this.Fill(nameof(MerkmalNullable), bo.AnalysenMerkmal.Nullable);
                    this.Fill(nameof(MerkmalComboboxMode), bo.AnalysenMerkmal.ComboBoxMode);
                    this.Fill(nameof(MerkmalComboboxSource), bo.AnalysenMerkmal.ComboBoxSource);
                    this.Fill(nameof(MerkmalMitProbenPalette), bo.AnalysenMerkmal.MitProbenPalette);
                    this.Fill(nameof(MerkmalMitProbenQuelle), bo.AnalysenMerkmal.MitProbenQuelle);
                }
            }
            catch (Exception ex)
            {
                // `throw;` keeps the original stack trace after logging, so the exception still
                // reaches the caller.
                belnetor.Sage100.Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        public PpsRessourcenPosAnalysenMerkmaleItem FromDataContainer(Mandant man)
        {
            var bo = new PpsRessourcenPosAnalysenMerkmaleItem(man);

            this.FillFromDataContainer(man, bo);

            return bo;
        }

        public void FillFromDataContainer(Mandant man, PpsRessourcenPosAnalysenMerkmaleItem bo)
        {
            try
            {
                // Besides the base fields and the client infos, only ID and BelPosID go back to
                // the item. The Merkmal fields are not copied back here.
                base.FillFromDataContainer(man, bo);

                ParameterBag bag = bo.Bag;
                belnetor.Sage100.RealTimeData.Helper.DataContainerHelper.ContainerToClientInfos(ref bag, this);
                // Both IDs are assigned only when either differs. For example, an item with (3, 8)
                // and a container with (4, 8) gets both set to the container's values.
                if ((bo.ID != this.ID) || (bo.BelPosID != this.BelPosID))
                {
                    bo.ID = this.ID;
                    bo.BelPosID = this.BelPosID;
                }
            }
            catch (Exception ex)
            {
                belnetor.Sage100.Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        #endregion
    }
}
