/*
 * Maps a PpsFaBelegePositionenAnalysenMerkmaleItem to and from a data container. ToDataContainer
 * creates an empty container and has FillDataContainer copy the base fields, the client infos from
 * the item's parameter bag, an encoded key, three IDs and nine descriptive fields of the attached
 * AnalysenMerkmal. FromDataContainer creates a new item for the mandant, and FillFromDataContainer
 * copies the base fields, the client infos and the IDs back onto it. Both fill methods log any
 * exception and rethrow it.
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
    public class PpsFaBelegPosAnalysenMerkmaleDataContainer : AnalysenMerkmaleBaseDataContainer
    {
        public PpsFaBelegPosAnalysenMerkmaleDataContainer()
        {
            // This constructor starts with an empty Analysenmerkmal set. The constructor that
            // wraps an existing DataContainer does not set one here.
            this.Analysenmerkmal = new DataContainerSet<AnalysenMerkmaleDataContainer>();
        }

        public PpsFaBelegPosAnalysenMerkmaleDataContainer(DataContainer dc) : base(dc) 
        {
        }

        #region Felder

        /// <summary>
        /// The ID fields are stored under their own names in the container: they are read with
        /// GetInt32 and written through the indexer.
        /// </summary>
        public Int32 ID
        {
            get { return this.GetInt32("ID"); }
            set { this["ID"] = value; }
        }

        public Int32 BelID
        {
            get { return this.GetInt32("BelID"); }
            set { this["BelID"] = value; }
        }

        public Int32 BelPosID
        {
            get { return this.GetInt32("BelPosID"); }
            set { this["BelPosID"] = value; }
        }

        #endregion

        
        #region DataContainer-Funktionen

        public static PpsFaBelegPosAnalysenMerkmaleDataContainer ToDataContainer(Mandant man, PpsFaBelegePositionenAnalysenMerkmaleItem bo)
        {
            var dc = new PpsFaBelegPosAnalysenMerkmaleDataContainer();

            dc.FillDataContainer(man, bo);

            return dc;
        }

        public void FillDataContainer(Mandant man, PpsFaBelegePositionenAnalysenMerkmaleItem bo)
        {
            try
            {
                // The base class fills its shared fields first, and this class adds its own on
                // top.
                base.FillDataContainer(man, bo);

                // The bag goes into a local because a property cannot be passed by ref.
                ParameterBag bag = bo.Bag;
                DataContainerHelper.ClientInfosToContainer(ref bag, this);

                // The key is built from the item's ID alone, so BelID and BelPosID play no part in
                // KeyValue.
                this.KeyValue = DataContainerHelper.EncodeKeys(bo.ID.ToString());

                this.ID = bo.ID;
                this.BelID = bo.BelID;
                this.BelPosID = bo.BelPosID;

                // Both branches fill the same nine Merkmal fields. When no characteristic is
                // attached, null takes the place of each value.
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
                // `throw;` rethrows the logged exception with its original stack trace, so callers
                // still get the failure.
                belnetor.Sage100.Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        public PpsFaBelegePositionenAnalysenMerkmaleItem FromDataContainer(Mandant man)
        {
            var bo = new PpsFaBelegePositionenAnalysenMerkmaleItem(man);

            this.FillFromDataContainer(man, bo);

            return bo;
        }

        public void FillFromDataContainer(Mandant man, PpsFaBelegePositionenAnalysenMerkmaleItem bo)
        {
            try
            {
                // Only the base fields, the client infos and the three IDs return to the item
                // here. The nine Merkmal fields filled by FillDataContainer are not copied back.
                base.FillFromDataContainer(man, bo);

                ParameterBag bag = bo.Bag;
                belnetor.Sage100.RealTimeData.Helper.DataContainerHelper.ContainerToClientInfos(ref bag, this);
                // The IDs are written only if at least one differs, so an item that already
                // matches is not touched. If the item holds (5, 7, 9) and the container holds (5,
                // 7, 10), all three are assigned.
                if ((bo.ID != this.ID) || (bo.BelID != this.BelID) || (bo.BelPosID != this.BelPosID))
                {
                    bo.ID = this.ID;
                    bo.BelID = this.BelID;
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
