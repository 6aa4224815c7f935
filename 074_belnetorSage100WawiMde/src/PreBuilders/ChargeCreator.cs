/*
 * Assigns batch records to article positions of a prepared MDE document before it is built.
 * Process reads the mode from the document type's command string and walks every reference of each
 * batch-managed position. For each batch it fills blank fields from user fields, then gets an item
 * from ChargeData.Create through the current connection and transaction. The batch number and
 * expiry date are written back to the reference, and each distinct item is queued once in the
 * builder's ChargenToInsertIfNotExists dictionary.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.LagerEngine;

using belnetor.Sage100.Integration.BuildEngine;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Integration.Data;
using belnetor.Mde;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Mde.PreBuilders
{
    public class ChargeCreator : IPreBuilder
    {
        /// <summary>
        /// Parsed from the CreateChargeMode command parameter. None stops Process, and None is also
        /// used when the command lacks the parameter.
        /// </summary>
        public enum CreateChargeMode : short
        {
            None = -1,
            ChargeProMdePosition = 00,
            ChargeProArtikel = 01,
            ChargeProArtikelExternCharge = 02,
            ChargeProArtikelExternChargeProTag = 03,
        }

        public CreateChargeMode CreateModeCharge { get; set; }

        /// <summary>
        /// Read from the ChargennummerRegel command parameter on each Process run, once a mode
        /// other than None is set.
        /// </summary>
        public int ChargennummerRegel { get; set; } = 0;

        public void Process(MdeBuildBase mdeBuilder)
        {
            // A plain substring test on the command text decides whether the parameter is parsed
            // at all. Without it the mode is None and nothing below runs.
            if (!mdeBuilder.MdeBelegart.Command.Contains("CreateChargeMode"))
                CreateModeCharge = CreateChargeMode.None;
            else
                CreateModeCharge = (CreateChargeMode)ConversionHelper.ToInt16(Expression.GetParameter(mdeBuilder.MdeBelegart.Command, "CreateChargeMode"));

            if (CreateModeCharge == CreateChargeMode.None)
                return;

            ChargennummerRegel = ConversionHelper.ToInt32(Expression.GetParameter(mdeBuilder.MdeBelegart.Command, "ChargennummerRegel"));

            // Only flattened positions of type Artikel or type 3001 with Chargenpflicht above zero
            // are handled, and all of their references are processed in turn.
            foreach (MdeBelegPositionReferenz posRef in mdeBuilder.VorbereiteterBeleg.PositionenFlattern().Where(p => (p.PosType == MdePositionsType.Artikel || (int)p.PosType == 3001) && p.Chargenpflicht > 0).SelectMany(r => r.Referenzen))
            {
                // same charge number made by a component can be reused by the output item see test-case 1094
                if (posRef.Chargen.Any() == false && BuildEngineFactory.HasRVB())
                    posRef.AddCharge("<automatisch".ToLower(), posRef.MengeBasis);

                // Runs after the optional automatic batch above. A reference with no batches is
                // skipped entirely when HasRVB is false.
                foreach (MdeBelegPositionReferenzCh posRefCh in posRef.Chargen)
                {
                    // User fields must be applied before CreateCharge because the expiry date they
                    // may supply is passed into ChargeData.Create.
                    SetUserFieldsValues(posRef, posRefCh);

                    ChargeItem chargeItem = CreateCharge(mdeBuilder, posRef, posRefCh);

                    // A null item leaves the reference's batch values untouched and queues
                    // nothing.
                    if (chargeItem == null)
                        continue;

                    posRefCh.Charge = chargeItem.Charge;
                    // An invalid expiry date on the returned item is stored as null rather than
                    // copied.
                    posRefCh.Verfallsdatum = chargeItem.Verfallsdatum.IsValidDate() ? chargeItem.Verfallsdatum : null;

                    // The first item for a CollectionKey wins, and later references with the same
                    // key do not replace it. Items with a blank batch number are never queued.
                    if (!mdeBuilder.ChargenToInsertIfNotExists.ContainsKey(chargeItem.CollectionKey) && !string.IsNullOrWhiteSpace(chargeItem.Charge))
                        mdeBuilder.ChargenToInsertIfNotExists.Add(chargeItem.CollectionKey, chargeItem);
                }
            }
        }

        /// <summary>
        /// Throws with the position index and article number when the reference has no defined
        /// batch. Otherwise it trims the batch text and passes it with article number,
        /// AuspraegungID and expiry date to ChargeData.Create, using the main device's current
        /// connection and transaction.
        /// </summary>
        protected virtual ChargeItem CreateCharge(MdeBuildBase mdeBuilder, MdeBelegPositionReferenz posRef, MdeBelegPositionReferenzCh posRefCh)
        {
            if (!posRefCh.ChargeDefined)
                throw new OfficeLineException(string.Format(Properties.Resources.MsgMdePositionPrefix, posRef.Parent.PosIndex, string.Format(Properties.Resources.ErrChargeNotDefined, posRef.Parent.Artikelnummer)));

            var connection = mdeBuilder.Mandant.MainDevice.RealConnection();
            var transaction = mdeBuilder.Mandant.MainDevice.RealTransaction();

            short mandantId = mdeBuilder.Mandant.Id;

            ChargeItem chargeItem = belnetor.Shared.Data.ChargeData.Create(connection, transaction, mandantId, posRef.Parent.Artikelnummer, posRef.Parent.AuspraegungID, ConversionHelper.ToString(posRefCh.Charge).Trim(), posRefCh.Verfallsdatum);

            // Copies the item's user fields onto both the position and its parent position.
            UpdateUserFields(chargeItem, posRef.Parent);

            return chargeItem;
        }

        public static void UpdateUserFields(ChargeItem chargeItem, MdeBelegPosition mdeBelegPosition)
        {
            mdeBelegPosition.Parent.UserDefinedFields.Overwrite(chargeItem.UserDefinedFields, false);
            mdeBelegPosition.UserDefinedFields.Overwrite(chargeItem.UserDefinedFields, false);
        }

        /// <summary>
        /// Fills missing batch values from the position's user fields; a missing creation date falls
        /// back to the document date when no valid user value exists.
        /// </summary>
        public static void SetUserFieldsValues(MdeBelegPositionReferenz posRef, MdeBelegPositionReferenzCh posRefCh)
        {
            // The USER_ChargeExtern value is taken only when it is non-blank and the reference has
            // no external batch yet. Values already set on the reference are kept.
            if (posRef.Parent.UserDefinedFields.Contains("USER_ChargeExtern") && !string.IsNullOrWhiteSpace(ConversionHelper.ToString(posRef.Parent.UserDefinedFields["USER_ChargeExtern"].Value)) && string.IsNullOrWhiteSpace(posRefCh.ChargeExtern))
            {
                posRefCh.ChargeExtern = ConversionHelper.ToString(posRef.Parent.UserDefinedFields["USER_ChargeExtern"].Value);
            }
            if (posRef.Parent.UserDefinedFields.Contains("USER_Verfallsdatum") && ConversionHelper.ToDateTime(posRef.Parent.UserDefinedFields["USER_Verfallsdatum"].Value).IsValidDate() && !ConversionHelper.ToDateTime(posRefCh.Verfallsdatum).IsValidDate())
            {
                posRefCh.Verfallsdatum = ConversionHelper.ToDateTime(posRef.Parent.UserDefinedFields["USER_Verfallsdatum"].Value);
            }
            // When USER_ErstelltDatum is absent or invalid, the else branch uses the document date
            // instead. It does so only if the reference lacks a valid creation date and the
            // document date itself is valid.
            if (posRef.Parent.UserDefinedFields.Contains("USER_ErstelltDatum") && ConversionHelper.ToDateTime(posRef.Parent.UserDefinedFields["USER_ErstelltDatum"].Value).IsValidDate() && !ConversionHelper.ToDateTime(posRefCh.ErstelltDatum).IsValidDate())
            {
                posRefCh.ErstelltDatum = ConversionHelper.ToDateTime(posRef.Parent.UserDefinedFields["USER_ErstelltDatum"].Value);
            }
            else if (!ConversionHelper.ToDateTime(posRefCh.ErstelltDatum).IsValidDate() && ConversionHelper.ToDateTime(posRef.Parent.Parent.Belegdatum).IsValidDate())
                posRefCh.ErstelltDatum = posRef.Parent.Parent.Belegdatum.GetValueOrDefault();
        }

    }
}
