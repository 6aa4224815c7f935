/*
 * Assigns serial number records to article positions of a prepared MDE document before it is
 * built. Process reads the mode from the document type's command string and walks every reference
 * of each position with Nachweispflicht above zero. For each serial it fills blank fields from
 * user fields, then gets an item from SeriennummerData.Create through the current connection and
 * transaction. The serial number and expiry date are written back to the reference, and each
 * distinct item is queued once in the builder's SeriennummernToInsertIfNotExists dictionary.
 */
using System;
using System.Linq;
using System.Collections.Generic;

using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.LagerEngine;

using belnetor.Sage100.Integration.BuildEngine;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Shared.Data;
using belnetor.Sage100.Integration.Data;
using belnetor.Mde;

namespace belnetor.Sage100.Wawi.Mde.PreBuilders
{
    public class SeriennummerCreator : IPreBuilder
    {
        /// <summary>
        /// Parsed from the CreateSeriennummerMode command parameter. None stops Process, and None
        /// is also used when the command lacks the parameter.
        /// </summary>
        public enum CreateSeriennummerMode : short
        {
            None = -1,
            SeriennummerProMdePosition = 00,
            SeriennummerProArtikel = 01,
            SeriennummerProArtikelExternSeriennummer = 02,
            SeriennummerProArtikelExternSeriennummerProTag = 03,
        }

        public CreateSeriennummerMode CreateModeSeriennummer { get; set; }

        /// <summary>
        /// Read from the SeriennummernnummerRegel command parameter on each Process run, once a
        /// mode other than None is set.
        /// </summary>
        public int SeriennummernnummerRegel { get; set; } = 0; 

        public void Process(MdeBuildBase mdeBuilder)
        {
            // A plain substring test on the command text decides whether the parameter is parsed
            // at all. Without it the mode is None and nothing below runs.
            if (!mdeBuilder.MdeBelegart.Command.Contains("CreateSeriennummerMode"))
                CreateModeSeriennummer = CreateSeriennummerMode.None;
            else
                CreateModeSeriennummer = (CreateSeriennummerMode)ConversionHelper.ToInt16(Expression.GetParameter(mdeBuilder.MdeBelegart.Command, "CreateSeriennummerMode"));

            if (CreateModeSeriennummer == CreateSeriennummerMode.None)
                return;

            SeriennummernnummerRegel = ConversionHelper.ToInt32(Expression.GetParameter(mdeBuilder.MdeBelegart.Command, "SeriennummernnummerRegel"));

            // Only flattened positions of type Artikel or 3001 with Nachweispflicht above zero are
            // handled, and all of their references are processed in turn.
            foreach (MdeBelegPositionReferenz posRef in mdeBuilder.VorbereiteterBeleg.PositionenFlattern().Where(p => (p.PosType == MdePositionsType.Artikel || (int)p.PosType == 3001) && p.Nachweispflicht > 0).SelectMany(r => r.Referenzen))
            {
                if (!posRef.Serien.Any())
                { // same series number made by a component can be reused by the output item see test-case 1094
                    // if seriennummer is empty simulate seriennummer from Vorbereiteter Beleg
                    if (posRef.Serien.Any() == false && BuildEngineFactory.HasRVB())
                    {
                        // Adds one generated entry per unit of base quantity, numbered from 1. A
                        // MengeBasis of 3 adds three entries whose texts end in #1>, #2> and #3>;
                        // zero or less adds none.
                        for (int i = 1; i <= posRef.MengeBasis; i++)
                            posRef.AddSeriennummer(String.Format("{0}#{1}>", "<automatisch".ToLower(), i));
                    }
                }

                // A reference that still has no serials contributes nothing when HasRVB is false.
                foreach (MdeBelegPositionReferenzSn posRefSn in posRef.Serien)
                {
                    // Runs before creation because the expiry date it may fill is passed to
                    // SeriennummerData.Create.
                    SetUserFieldsValues(posRef, posRefSn);

                    SeriennummerItem seriennummerItem = CreateSeriennummer(mdeBuilder, posRef, posRefSn);

                    // A null item leaves the reference's serial values untouched and queues
                    // nothing.
                    if (seriennummerItem == null)
                        continue;

                    posRefSn.Seriennummer = seriennummerItem.Seriennummer;
                    // An invalid expiry date on the returned item is stored as null rather than
                    // copied.
                    posRefSn.Verfallsdatum = seriennummerItem.Verfallsdatum.IsValidDate() ? seriennummerItem.Verfallsdatum : null;

                    // The first item per CollectionKey is kept, and later references with the same
                    // key do not replace it. Items with a blank serial number are never queued.
                    if (!mdeBuilder.SeriennummernToInsertIfNotExists.ContainsKey(seriennummerItem.CollectionKey) && !string.IsNullOrWhiteSpace(seriennummerItem.Seriennummer))
                        mdeBuilder.SeriennummernToInsertIfNotExists.Add(seriennummerItem.CollectionKey, seriennummerItem); 
                }
            }
        }

        /// <summary>
        /// Throws with the position index and article number when the serial is not defined.
        /// Otherwise it passes the trimmed serial, article number, AuspraegungID, expiry date and
        /// the reference's Charge to SeriennummerData.Create. It then copies the item's user fields
        /// onto the position and its parent position.
        /// </summary>
        protected virtual SeriennummerItem CreateSeriennummer(MdeBuildBase mdeBuilder, MdeBelegPositionReferenz posRef, MdeBelegPositionReferenzSn posRefSn)
        {
            if (!posRefSn.SeriennummerDefined)
                throw new OfficeLineException(string.Format(Properties.Resources.MsgMdePositionPrefix, posRef.Parent.PosIndex, string.Format(Properties.Resources.ErrSeriennummerNotDefined, posRef.Parent.Artikelnummer)));

            var connection = mdeBuilder.Mandant.MainDevice.RealConnection();
            var transaction = mdeBuilder.Mandant.MainDevice.RealTransaction();

            short mandantId = mdeBuilder.Mandant.Id;

            SeriennummerItem seriennummerItem = belnetor.Shared.Data.SeriennummerData.Create(connection, transaction, mandantId, posRef.Parent.Artikelnummer, posRef.Parent.AuspraegungID, ConversionHelper.ToString(posRefSn.Seriennummer).Trim(), posRefSn.Verfallsdatum, posRefSn.Charge);
            
            UpdateUserFields(seriennummerItem, posRef.Parent);

            return seriennummerItem;
        }

        public static void UpdateUserFields(SeriennummerItem seriennummerItem, MdeBelegPosition mdeBelegPosition)
        {
            mdeBelegPosition.Parent.UserDefinedFields.Overwrite(seriennummerItem.UserDefinedFields, false);
            mdeBelegPosition.UserDefinedFields.Overwrite(seriennummerItem.UserDefinedFields, false);
        }

        /// <summary>
        /// Fills empty values on the serial reference from the position's user fields. Existing
        /// values are kept; a missing creation date falls back to the document date when no valid
        /// user value is available.
        /// </summary>
        public static void SetUserFieldsValues(MdeBelegPositionReferenz posRef, MdeBelegPositionReferenzSn posRefSn)
        {
            // USER_SerienNrExtern is copied only when it is non-blank and the reference has no
            // external serial yet.
            if (posRef.Parent.UserDefinedFields.Contains("USER_SerienNrExtern") && !string.IsNullOrWhiteSpace(ConversionHelper.ToString(posRef.Parent.UserDefinedFields["USER_SerienNrExtern"].Value)) && string.IsNullOrWhiteSpace(posRefSn.SerienNrExtern))
            {
                posRefSn.SerienNrExtern = ConversionHelper.ToString(posRef.Parent.UserDefinedFields["USER_SerienNrExtern"].Value);
            }
            if (posRef.Parent.UserDefinedFields.Contains("USER_Verfallsdatum") && ConversionHelper.ToDateTime(posRef.Parent.UserDefinedFields["USER_Verfallsdatum"].Value).IsValidDate() && !ConversionHelper.ToDateTime(posRefSn.Verfallsdatum).IsValidDate())
            {
                posRefSn.Verfallsdatum = ConversionHelper.ToDateTime(posRef.Parent.UserDefinedFields["USER_Verfallsdatum"].Value);
            }
            // When USER_ErstelltDatum is missing or invalid, the else branch uses the document
            // date's GetValueOrDefault value. It does so whenever the reference lacks a valid
            // creation date.
            if (posRef.Parent.UserDefinedFields.Contains("USER_ErstelltDatum") && ConversionHelper.ToDateTime(posRef.Parent.UserDefinedFields["USER_ErstelltDatum"].Value).IsValidDate() && !ConversionHelper.ToDateTime(posRefSn.ErstelltDatum).IsValidDate())
            {
                posRefSn.ErstelltDatum = ConversionHelper.ToDateTime(posRef.Parent.UserDefinedFields["USER_ErstelltDatum"].Value);
            }
            else if (!ConversionHelper.ToDateTime(posRefSn.ErstelltDatum).IsValidDate())
                posRefSn.ErstelltDatum = posRef.Parent.Parent.Belegdatum.GetValueOrDefault();
        }
    }
}
