/*
 * Builds the flat row set for a tree view of one MDE document (MdeBeleg). GetData(RowSet) reads
 * RecordKey, SaveMode and the optional RootCaption and SelektionSubNodes from the custom
 * parameters, loads the document and its MdeBelegart, and passes them to the private GetData. Rows
 * form a tree through ID and ParentID: the root with ID "EMPTY", the document node, its field
 * nodes, the positions, each position's references, and the serial numbers, batches and pallets
 * below each reference, with sub-positions nested under a Stuecklistentyp node. Node texts come
 * from GetItemText overloads keyed by node name and position type, and most builders drop a node
 * whose text is blank. The mdeBelegart field has to be loaded before any position text is built.
 */
using belnetor.Mde;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Mde.Helpers;
using belnetor.Shared.Data;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.BusinessProcesses;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Core;
using System;
using System.Data.SqlClient;
using System.Linq;

namespace belnetor.Sage100.Wawi.Mde.RealTimeData.BusinessProcesses
{
    /// <summary>
    /// Tree view business process. Every row carries ID (equal to KeyValue), ParentID (the root has
    /// none), Text, RecordKey, NodeKeyType, NodeKey to NodeKey3, SaveMode and IstSelektierbar,
    /// where -1 marks a node as selectable and 0 as not.
    /// </summary>
    public class TreeStrukturansicht : BusinessProcessBase
    {
        /// <summary>
        /// Prefixes for the two parts of each node key that CreateNodeItemKey builds.
        /// </summary>
        private const string NODE_KEY_NAME = "ObjName";
        private const string NODE_KEY_ID = "ObjID";
        /// <summary>
        /// Belegart of the loaded document, set in GetData(RowSet). The Artikel text for
        /// HerkunftsLagerplatz reads its Bestandswirkung, so position texts depend on this field
        /// being loaded first.
        /// </summary>
        private MdeBelegart mdeBelegart { get; set; }
        #region Overrides of BusinessProcessBase
        /// <summary>
        /// Returns the process name as a fixed string.
        /// </summary>
        protected override string Name
        {
            get { return "TreeStrukturansicht"; }
        }

        /// <summary>
        /// Entry point. It checks the custom parameters, loads the document and hands off the tree
        /// building. Missing or incomplete parameters return the incoming rows unchanged. Any
        /// exception during loading or building is logged and yields an empty RowSet, so the caller
        /// gets no nodes instead of an error.
        /// </summary>
        protected override RowSet GetData(RowSet rows)
        {
            try
            {
                if (CustomParameters == null || CustomParameters.Count == 0)
                {
                    return rows;
                }

                // RecordKey and SaveMode are both required. Without either one, the input rows
                // come back as they were.
                if (!CustomParameters.Any(p => p.Name == "RecordKey"))
                {
                    return rows;
                }

                if (!CustomParameters.Any(p => p.Name == "SaveMode"))
                {
                    return rows;
                }

                // The RecordKey parameter can parse into several keys. Only the first is used, and
                // its SessionID, MachineID and MdeBelID identify the document.
                var recordKey = AppDesignerHelper.GetMdeBelegKeys(CustomParameters.TryGetItem("RecordKey")).FirstOrDefault();
                // SaveMode arrives as a number and goes through Int16 into TableMode for loading.
                // It is later written as a short into every row.
                var saveMode = (TableMode)ConversionHelper.ToInt16(CustomParameters.TryGetItem("SaveMode").Value);

                // Loads inside the main device's current connection and transaction. A null result
                // becomes an exception, which the catch below logs before it returns an empty set.
                var mdeBeleg = MdeBelegeData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, recordKey.SessionID, recordKey.MachineID,
                    recordKey.MdeBelID, saveMode);

                if (mdeBeleg == null)
                {
                    throw new OfficeLineException("MDE-Beleg laden fehlgeschlagen");
                }

                // This load must come before GetData(beleg, ...) runs, because the Artikel text
                // for HerkunftsLagerplatz reads mdeBelegart.
                mdeBelegart = MdeBelegartData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), mdeBeleg.MdeBelegkennzeichen,
                    true, "abaMdeBelegarten");

                var status = mdeBeleg.IstVerarbeitet ? "Status: verarbeitet" : "Status: nicht verarbeitet";
                // A missing or blank RootCaption falls back to "Beleg: ". That default, compared
                // case-insensitively, gets the document ID and status appended: MdeBelID 4711, not
                // yet processed, gives "Beleg: 4711; Status: nicht verarbeitet". Any other caption
                // is used as given, so the root row is always created on this path.
                var rootCaption = CustomParameters.TryGetItem("RootCaption")?.Value;
                if (rootCaption == null || string.IsNullOrWhiteSpace(rootCaption))
                {
                    rootCaption = "Beleg: ";
                }
                if (rootCaption.ToLower().Equals("Beleg: ".ToLower()))
                {
                    rootCaption += $"{mdeBeleg.MdeBelID}; {status}";
                }
                // SelektionSubNodes is optional. Its converted value decides whether child nodes
                // get IstSelektierbar -1.
                var selektionSubNodes = ConversionHelper.ToBoolean(CustomParameters.TryGetItem("SelektionSubNodes")?.Value);

                return GetData(mdeBeleg, rootCaption, (short)saveMode, selektionSubNodes);
            }
            catch (Exception e)
            {
                // Errors do not propagate. The exception is logged and an empty set replaces the
                // tree.
                TraceLog.LogException(e);
                return new RowSet();
            }
        }

        /// <summary>
        /// Builds the document part of the tree. The root row is added only when rootCaption is
        /// non-blank; it has ID "EMPTY" and no ParentID. The document node hangs below "EMPTY", and
        /// every field node hangs below the document node. The order of the Add calls is the order
        /// of sibling rows in the set.
        /// </summary>
        private RowSet GetData(MdeBeleg beleg, string rootCaption, short saveMode, bool selektionSubNodes)
        {
            var result = new RowSet();

            if (!string.IsNullOrWhiteSpace(rootCaption))
            {
                // The root carries the same document keys as the document node. It differs in
                // using CollectionKey as RecordKey and in always being selectable.
                var root = new Row()
                {
                    KeyValue = "EMPTY",
                    ["ID"] = "EMPTY",
                    ["Text"] = rootCaption,
                    ["RecordKey"] = beleg.CollectionKey.ToString(),
                    ["NodeKeyType"] = "MdeBeleg",
                    ["NodeKey"] = beleg.MdeBelID.ToString(),
                    ["NodeKey2"] = beleg.MachineID,
                    ["NodeKey3"] = beleg.SessionID.ToString(),
                    ["SaveMode"] = saveMode,
                    ["IstSelektierbar"] = -1
                };
                result.Add(root);
            }

            // The document node's key combines node name "MdeBeleg" with the document RowGuid,
            // e.g. "ObjName:=MdeBeleg;ObjID:=<RowGuid>". All field nodes share that RowGuid and
            // differ only by node name.
            var item = GetItem(beleg, "EMPTY", "MdeBeleg", saveMode, false);
            result.Add(item);
            var parentKeyMdeBeleg = item.KeyValue;

            // MachineID, IstVerarbeitet, MdeBelegart, Belegart and ZielbelegDrucken are always
            // added. The other field nodes appear only when their value is set: strings must be
            // non-blank, VorgangID and ReferenzBelID must not be 0, FaBelID must be above 0, and
            // IstSollBeleg must be true.
            result.Add(GetItem(beleg, parentKeyMdeBeleg, "MdeBeleg.MachineID", saveMode, false));
            if (beleg.IstSollBeleg == true)
            {
                result.Add(GetItem(beleg, parentKeyMdeBeleg, "MdeBeleg.IstSollbeleg", saveMode, false));
            }
            if (!string.IsNullOrWhiteSpace(beleg.Matchcode))
            {
                result.Add(GetItem(beleg, parentKeyMdeBeleg, "MdeBeleg.Matchcode", saveMode, false));
            }
            if (!string.IsNullOrWhiteSpace(beleg.Empfaenger))
            {
                result.Add(GetItem(beleg, parentKeyMdeBeleg, "MdeBeleg.Empfaenger", saveMode, false));
            }
            result.Add(GetItem(beleg, parentKeyMdeBeleg, "MdeBeleg.IstVerarbeitet", saveMode, false));
            result.Add(GetItem(beleg, parentKeyMdeBeleg, "MdeBeleg.MdeBelegart", saveMode, false));
            result.Add(GetItem(beleg, parentKeyMdeBeleg, "MdeBeleg.Belegart", saveMode, false));
            if (beleg.VorgangID != null && beleg.VorgangID != 0)
            {
                result.Add(GetItem(beleg, parentKeyMdeBeleg, "MdeBeleg.Vorgang", saveMode, false));
            }
            if (beleg.FaBelID != null && beleg.FaBelID > 0)
            {
                result.Add(GetItem(beleg, parentKeyMdeBeleg, "MdeBeleg.Fertigungsauftrag", saveMode, false));
            }
            if (!string.IsNullOrWhiteSpace(beleg.Bestellnummer))
            {
                result.Add(GetItem(beleg, parentKeyMdeBeleg, "MdeBeleg.Bestellnummer", saveMode, false));
            }
            if (!string.IsNullOrWhiteSpace(beleg.ReferenzTyp))
            {
                result.Add(GetItem(beleg, parentKeyMdeBeleg, "MdeBeleg.ReferenzTyp", saveMode, false));
            }
            if (!string.IsNullOrWhiteSpace(beleg.Referenznummer))
            {
                result.Add(GetItem(beleg, parentKeyMdeBeleg, "MdeBeleg.Referenznummer", saveMode, false));
            }
            if (beleg.ReferenzBelID != null && beleg.ReferenzBelID != 0)
            {
                result.Add(GetItem(beleg, parentKeyMdeBeleg, "MdeBeleg.ReferenzBelID", saveMode, false));
            }
            result.Add(GetItem(beleg, parentKeyMdeBeleg, "MdeBeleg.ZielbelegDrucken", saveMode, false));

            // The document's error and warning texts become their own nodes only when they are
            // non-blank.
            if (!string.IsNullOrWhiteSpace(beleg.MdeFehler))
            {
                result.Add(GetItem(beleg, parentKeyMdeBeleg, "MdeBeleg.Fehler", saveMode, false));
            }
            if (!string.IsNullOrWhiteSpace(beleg.MdeWarnungen))
            {
                result.Add(GetItem(beleg, parentKeyMdeBeleg, "MdeBeleg.Warnungen", saveMode, false));
            }

            // Positions follow the field nodes and hang directly below the document node.
            result.AddRange(GetDataPositionen(beleg, parentKeyMdeBeleg, saveMode, selektionSubNodes));

            return result;
        }


        /// <summary>
        /// Starts the position recursion with top-level positions only. A position whose
        /// MdeBelPosStID is set and non-zero is skipped here and is reached instead through its
        /// parent's SubPositionen. The document's CollectionKey becomes the RecordKey of every
        /// position row.
        /// </summary>
        private RowSet GetDataPositionen(MdeBeleg beleg, string parent, short saveMode, bool selektionSubNodes)
        {
            var result = new RowSet();

            beleg.Positionen.Where(b => b.MdeBelPosStID.GetValueOrDefault(0) == 0).ForEach(b =>
                result.AddRange(GetDataPositionen(b, parent, beleg.CollectionKey, saveMode, selektionSubNodes)));
            return result;
        }

        /// <summary>
        /// Builds one position and everything below it. Field nodes are tried in a fixed order, and
        /// each is kept only if the text method for the position's PosType returns a non-blank
        /// text. For example, a Palette position keeps Positionstyp and Lagerplatz but gets no
        /// Artikel or Menge nodes.
        /// </summary>
        private RowSet GetDataPositionen(MdeBelegPosition belegPosition, string parent, string recordKey, short saveMode, bool selektionSubNodes)
        {
            var result = new RowSet();

            // The text method returns an empty string for unhandled position types and for node
            // names it does not know. A position without a text is then left out.
            var item = GetItem(belegPosition, parent, "MdeBelegPosition", recordKey, saveMode, selektionSubNodes);
            if (item == null)
                return result;
            result.Add(item);
            // Every child below uses this position node's key as its ParentID.
            var parentKey = item.KeyValue;

            var item2 = GetItem(belegPosition, parentKey, "MdeBelegPosition.Artikel", recordKey, saveMode, selektionSubNodes);
            if (item2 != null)
            {
                result.Add(item2);
            }

            item2 = GetItem(belegPosition, parentKey, "MdeBelegPosition.Positionstyp", recordKey, saveMode, selektionSubNodes);
            if (item2 != null)
            {
                result.Add(item2);
            }

            item2 = GetItem(belegPosition, parentKey, "MdeBelegPosition.Lagerplatz", recordKey, saveMode, selektionSubNodes);
            if (item2 != null)
            {
                result.Add(item2);
            }

            item2 = GetItem(belegPosition, parentKey, "MdeBelegPosition.HerkunftsLagerplatz", recordKey, saveMode, selektionSubNodes);
            if (item2 != null)
            {
                result.Add(item2);
            }

            item2 = GetItem(belegPosition, parentKey, "MdeBelegPosition.AuspraegungID", recordKey, saveMode, selektionSubNodes);
            if (item2 != null)
            {
                result.Add(item2);
            }

            item2 = GetItem(belegPosition, parentKey, "MdeBelegPosition.Menge", recordKey, saveMode, selektionSubNodes);
            if (item2 != null)
            {
                result.Add(item2);
            }

            item2 = GetItem(belegPosition, parentKey, "MdeBelegPosition.MengeVerarbeitet", recordKey, saveMode, selektionSubNodes);
            if (item2 != null)
            {
                result.Add(item2);
            }

            // The position's references are placed after the quantity nodes and before the
            // Stuecklistentyp node.
            var refRowSet = GetDataPositionReferenzen(belegPosition, parentKey, recordKey, saveMode, selektionSubNodes);
            if (refRowSet.Any())
                result.AddRange(refRowSet);

            // The Stuecklistentyp node has a text only for Artikel positions, so sub-positions are
            // recursed into only there. They hang below this node and reuse the same RecordKey,
            // and the recursion repeats for each further level of SubPositionen.
            item = GetItem(belegPosition, parentKey, "MdeBelegPosition.Stuecklistentyp", recordKey, saveMode, selektionSubNodes);
            if (item != null)
            {
                var parentKeySt = item.KeyValue;
                result.Add(item);

                belegPosition.SubPositionen.ForEach(s =>
                    result.AddRange(GetDataPositionen(s, parentKeySt, recordKey, saveMode, selektionSubNodes)));

                // A position that is itself a Stückliste element (positive MdeBelPosStID) gets
                // MengeFaktor and StuecklistenID nodes. These hang below the position node, not
                // below the Stuecklistentyp node.
                if (belegPosition.MdeBelPosStID != null && belegPosition.MdeBelPosStID > 0)
                {
                    result.Add(GetItem(belegPosition, parentKey, "MdeBelegPosition.MengeFaktor", recordKey, saveMode, selektionSubNodes));
                    result.Add(GetItem(belegPosition, parentKey, "MdeBelegPosition.StuecklistenID", recordKey, saveMode, selektionSubNodes));
                }
            }

            // Fehler and Warnungen nodes are tried only when the texts are non-blank. Of the
            // position text methods, only the Artikel one produces these nodes.
            if (!string.IsNullOrWhiteSpace(belegPosition.MdeFehler))
            {
                item2 = GetItem(belegPosition, parentKey, "MdeBelegPosition.Fehler", recordKey, saveMode, selektionSubNodes);
                if (item2 != null)
                    result.Add(item2);
            }
            if (!string.IsNullOrWhiteSpace(belegPosition.MdeWarnungen))
            {
                item2 = GetItem(belegPosition, parentKey, "MdeBelegPosition.Warnungen", recordKey, saveMode, selektionSubNodes);
                if (item2 != null)
                    result.Add(item2);
            }

            return result;
        }

        /// <summary>
        /// Builds one subtree per reference of the position. Under each reference node come Menge,
        /// MengeVerarbeitet and VorPosID, then the optional detail nodes, the error and warning
        /// nodes, and finally serial numbers, batches and pallets, in that order.
        /// </summary>
        private RowSet GetDataPositionReferenzen(MdeBelegPosition mdeBelegPosition, string parent, string recordKey, short saveMode, bool selektionSubNodes)
        {
            var result = new RowSet();

            mdeBelegPosition.Referenzen.ForEach(r =>
            {
                // Texts for reference nodes take decimals, unit and position type from the owning
                // position (Parent).
                var item = GetItem(r, parent, "MdePositionReferenz", recordKey, saveMode);
                result.Add(item);
                var parentKeyRef = item.KeyValue;

                var item2 = GetItem(r, parentKeyRef, "MdePositionReferenz.Menge", recordKey, saveMode);
                if (item2 != null)
                {
                    result.Add(item2);
                }

                item2 = GetItem(r, parentKeyRef, "MdePositionReferenz.MengeVerarbeitet", recordKey, saveMode);
                if (item2 != null)
                {
                    result.Add(item2);
                }

                item2 = GetItem(r, parentKeyRef, "MdePositionReferenz.VorPosID", recordKey, saveMode);
                if (item2 != null)
                {
                    result.Add(item2);
                }

                // The five detail nodes are tried only if the reference has a ReferenzTyp, a
                // Referenznummer or a positive ReferenzBelID. Even then, each node drops out when
                // its own value is empty or zero.
                if (!string.IsNullOrWhiteSpace(r.ReferenzTyp) || !string.IsNullOrWhiteSpace(r.Referenznummer) || (r.ReferenzBelID != null && r.ReferenzBelID > 0))
                {
                    item2 = GetItem(r, parentKeyRef, "MdePositionReferenz.ReferenzTyp", recordKey, saveMode);
                    if (item2 != null)
                    {
                        result.Add(item2);
                    }
                    item2 = GetItem(r, parentKeyRef, "MdePositionReferenz.Referenznummer", recordKey, saveMode);
                    if (item2 != null)
                    {
                        result.Add(item2);
                    }
                    item2 = GetItem(r, parentKeyRef, "MdePositionReferenz.ReferenzBelID", recordKey, saveMode);
                    if (item2 != null)
                    {
                        result.Add(item2);
                    }
                    item2 = GetItem(r, parentKeyRef, "MdePositionReferenz.ReferenzBelPosID", recordKey, saveMode);
                    if (item2 != null)
                    {
                        result.Add(item2);
                    }
                    item2 = GetItem(r, parentKeyRef, "MdePositionReferenz.ReferenzBelPosStID", recordKey, saveMode);
                    if (item2 != null)
                    {
                        result.Add(item2);
                    }
                }

                if (!string.IsNullOrWhiteSpace(r.MdeFehler))
                {
                    result.Add(GetItem(r, parentKeyRef, "MdePositionReferenz.Fehler", recordKey, saveMode));
                }
                if (!string.IsNullOrWhiteSpace(r.MdeWarnungen))
                {
                    result.Add(GetItem(r, parentKeyRef, "MdePositionReferenz.Warnungen", recordKey, saveMode));
                }

                // Serial numbers, batches and pallets all hang directly below the reference node.
                var subResult1 = GetDataSeriennummern(r, parentKeyRef, recordKey, saveMode, selektionSubNodes);
                if (subResult1.Any())
                    result.AddRange(subResult1);

                var subResult2 = GetDataChargen(r, parentKeyRef, recordKey, saveMode, selektionSubNodes);
                result.AddRange(subResult2);

                var subResult3 = GetDataPaletten(r, parentKeyRef, recordKey, saveMode, selektionSubNodes);
                result.AddRange(subResult3);
            });
            return result;
        }

        /// <summary>
        /// Adds one node per pallet of the reference, but only when BasicFunctions.HasRVB() returns
        /// true; otherwise the set is empty. The owning position's PosType is passed on because it
        /// decides the text for a pallet without a Versandeinheit.
        /// </summary>
        private RowSet GetDataPaletten(MdeBelegPositionReferenz posRef, string parent, string recordKey, short saveMode, bool selektionSubNodes)
        {
            if (BasicFunctions.HasRVB() == false)
                return new RowSet();

            var result = new RowSet();

            posRef.Paletten.ForEach(b =>
            {
                var item = GetItem(b, posRef.Parent.PosType, parent, "MdePositionRefPal.Versandeinheit", recordKey, saveMode, selektionSubNodes);
                if (item != null)
                {
                    result.Add(item);
                }
            });
            return result;
        }

        /// <summary>
        /// Adds one node per batch of the reference. Batches with a blank Charge are left out.
        /// </summary>
        private RowSet GetDataChargen(MdeBelegPositionReferenz posRef, string parent, string recordKey, short saveMode, bool selektionSubNodes)
        {
            var result = new RowSet();

            posRef.Chargen.ForEach(b =>
            {
                var item = GetItem(b, parent, "MdeBelegPosition.Charge", recordKey, saveMode, selektionSubNodes);
                if (item != null)
                {
                    result.Add(item);
                }
            });
            return result;
        }

        /// <summary>
        /// Adds one node per serial number of the reference. Blank serial numbers are left out.
        /// </summary>
        private static RowSet GetDataSeriennummern(MdeBelegPositionReferenz posRef, string parent, string recordKey, short saveMode, bool selektionSubNodes)
        {
            var result = new RowSet();

            posRef.Serien.ForEach(s =>
            {
                var item = GetItem(s, parent, "MdeBelegPosition.Serienummer", recordKey, saveMode, selektionSubNodes);
                if (item != null)
                {
                    result.Add(item);
                }
            });
            return result;
        }

        /// <summary>
        /// Builds a batch node. Verfallsdatum and the external batch are first taken from the
        /// stored batch record, then replaced by the values on the MDE record when those are set or
        /// valid. The node keys name the article, the AuspraegungID and the batch; nodeName is used
        /// only for the key.
        /// </summary>
        private Row GetItem(MdeBelegPositionReferenzCh ch, string parentKey, string nodeName, string recordKey, short saveMode, bool selektionSubNodes)
        {
            if (string.IsNullOrWhiteSpace(ch.Charge))
                return null;

            string chargeExtern = null;
            DateTime? verfallsdatum = null;
            // ch.Parent.Parent supplies the article, AuspraegungID, base unit and decimals;
            // article, AuspraegungID and batch select the stored batch record.
            var charge = ChargeData.GetCharge(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id,
                ch.Parent.Parent.Artikelnummer, ch.Parent.Parent.AuspraegungID, ch.Charge);
            if (charge != null)
            {
                // The external batch comes from the user-defined field USER_ChargeExtern when the
                // stored batch has that field, and otherwise stays null.
                chargeExtern = charge.UserDefinedFields.Contains("USER_ChargeExtern") ? ConversionHelper.ToString(charge.UserDefinedFields["USER_ChargeExtern"].Value) : null;
                verfallsdatum = charge.Verfallsdatum.GetValueOrDefault();
            }

            // A non-blank ChargeExtern on the MDE record wins over the stored value. Likewise, a
            // valid Verfallsdatum on the record replaces the stored date.
            if (!string.IsNullOrWhiteSpace(ch.ChargeExtern))
            {
                chargeExtern = ch.ChargeExtern;
            }

            if (DateTimeHelper.IsValidDate(ConversionHelper.ToDateTime(ch.Verfallsdatum.GetValueOrDefault())))
            {
                verfallsdatum = ch.Verfallsdatum;
            }

            // The text is the quantity with its base unit, followed by the optional date and
            // external batch. Menge 12.5 with MengeBasisNKS 2 and unit kg gives "12.50 kg", with
            // separators from the current culture. With a date and external batch X1 it becomes
            // "12.50 kg; MHD: <short date>; ext. Charge: X1", and the node text is "Charge:
            // <batch> (12.50 kg; ...)".
            var text = $"{ch.Menge.GetValueOrDefault().ToString($"N{ch.Parent.Parent.MengeBasisNKS}")} {ch.Parent.Parent.MengeBasiseinheit}";
            if (DateTimeHelper.IsValidDate(verfallsdatum))
            {
                text += "; MHD: " + verfallsdatum.Value.ToShortDateString();
            }
            if (!string.IsNullOrWhiteSpace(chargeExtern))
            {
                text += "; ext. Charge: " + chargeExtern;
            }

            string itemText = GetItemText("Charge", ch.Charge, text);

            if (string.IsNullOrWhiteSpace(itemText))
                return null;

            // The key uses the batch record's RowGuid, so each batch entry becomes its own node.
            var key = CreateNodeItemKey(nodeName, ch.RowGuid.ToString());
            var row = new Row()
            {
                KeyValue = key,
                ["ID"] = key,
                ["ParentID"] = parentKey,
                ["Text"] = itemText,
                ["RecordKey"] = recordKey,
                ["NodeKeyType"] = "Charge",
                ["NodeKey"] = ch.Parent.Parent.Artikelnummer,
                ["NodeKey2"] = ch.Parent.Parent.AuspraegungID.ToString(),
                ["NodeKey3"] = ch.Charge,
                ["SaveMode"] = saveMode,
                ["IstSelektierbar"] = selektionSubNodes ? -1 : 0
            };
            return row;
        }

        /// <summary>
        /// Serial number node. Its text is "Serienummer: &lt;number&gt;" with no extra info, and
        /// its keys name the article, the AuspraegungID and the serial number.
        /// </summary>
        private static Row GetItem(MdeBelegPositionReferenzSn sn, string parentKey, string nodeName, string recordKey, short saveMode, bool selektionSubNodes)
        {
            if (string.IsNullOrWhiteSpace(sn.Seriennummer))
                return null;

            var itemText = GetItemText("Serienummer",
                sn.Seriennummer, string.Empty);

            if (string.IsNullOrWhiteSpace(itemText))
                return null;

            var key = CreateNodeItemKey(nodeName, sn.RowGuid.ToString());
            var row = new Row()
            {
                KeyValue = key,
                ["ID"] = key,
                ["ParentID"] = parentKey,
                ["Text"] = itemText,
                ["RecordKey"] = recordKey,
                ["NodeKeyType"] = "Seriennummer",
                ["NodeKey"] = sn.Parent.Parent.Artikelnummer,
                ["NodeKey2"] = sn.Parent.Parent.AuspraegungID.ToString(),
                ["NodeKey3"] = sn.Seriennummer,
                ["SaveMode"] = saveMode,
                ["IstSelektierbar"] = selektionSubNodes ? -1 : 0
            };
            return row;
        }

        /// <summary>
        /// Pallet node, kept only if the pallet text is non-blank. Its keys are Versandeinheit and
        /// Belegjahr, and NodeKey3 stays empty.
        /// </summary>
        private Row GetItem(MdeBelegPositionReferenzPal palette, MdePositionsType mdePositionsType, string parentKey, string nodeName, string recordKey, short saveMode, bool selektionSubNodes)
        {
            var itemText = GetItemText(nodeName, palette, mdePositionsType);

            if (string.IsNullOrWhiteSpace(itemText))
                return null;

            var key = CreateNodeItemKey(nodeName, palette.RowGuid.ToString());
            var row = new Row()
            {
                KeyValue = key,
                ["ID"] = key,
                ["ParentID"] = parentKey,
                ["Text"] = itemText,
                ["RecordKey"] = recordKey,
                ["NodeKeyType"] = "Palette",
                ["NodeKey"] = palette.Versandeinheit.ToString(),
                ["NodeKey2"] = palette.Belegjahr.ToString(),
                ["NodeKey3"] = string.Empty,
                ["SaveMode"] = saveMode,
                ["IstSelektierbar"] = selektionSubNodes ? -1 : 0
            };
            return row;
        }

        /// <summary>
        /// Reference node. It is never selectable and has empty node keys, whatever
        /// selektionSubNodes says, and it is dropped when its text is blank.
        /// </summary>
        private Row GetItem(MdeBelegPositionReferenz posRef, string parentKey, string nodeName, string recordKey, short saveMode)
        {
            var itemText = GetItemText(nodeName, posRef);

            if (string.IsNullOrWhiteSpace(itemText))
                return null;

            var key = CreateNodeItemKey(nodeName, posRef.RowGuid.ToString());
            var row = new Row()
            {
                KeyValue = key,
                ["ID"] = key,
                ["ParentID"] = parentKey,
                ["Text"] = itemText,
                ["RecordKey"] = recordKey,
                ["NodeKeyType"] = string.Empty,
                ["NodeKey"] = string.Empty,
                ["NodeKey2"] = string.Empty,
                ["NodeKey3"] = string.Empty,
                ["SaveMode"] = saveMode,
                ["IstSelektierbar"] = 0
            };
            return row;
        }

        /// <summary>
        /// Builds the document node or one of its field nodes. There is no text check here: GetData
        /// passes only node names that have a case, and every case returns a non-blank text.
        /// RecordKey holds the document RowGuid itself rather than a string.
        /// </summary>
        private static Row GetItem(MdeBeleg beleg, string parentKey, string nodeName, short saveMode, bool selektionSubNodes)
        {
            var key = CreateNodeItemKey(nodeName, beleg.RowGuid.ToString());
            var row = new Row()
            {
                KeyValue = key,
                ["ID"] = key,
                ["ParentID"] = parentKey,
                ["Text"] = GetItemText(nodeName, beleg),
                ["RecordKey"] = beleg.RowGuid,
                ["NodeKeyType"] = "MdeBeleg",
                ["NodeKey"] = beleg.MdeBelID.ToString(),
                ["NodeKey2"] = beleg.MachineID,
                ["NodeKey3"] = beleg.SessionID.ToString(),
                ["SaveMode"] = saveMode,
                ["IstSelektierbar"] = selektionSubNodes ? -1 : 0
            };
            return row;
        }

        /// <summary>
        /// Builds a position node or a position field node. Its text comes from the method for the
        /// position's PosType, and a blank text returns null so callers drop the node. NodeKeyType
        /// is always "Artikel", with article and AuspraegungID as keys. Only the
        /// MdeBelegPosition.Artikel node can be selectable, and only when selektionSubNodes is set.
        /// </summary>
        private Row GetItem(MdeBelegPosition mdeBelegPosition, string parentKey, string nodeName, string recordKey, short saveMode, bool selektionSubNodes)
        {
            var itemText = GetItemText(nodeName, mdeBelegPosition);
            if (string.IsNullOrWhiteSpace(itemText))
                return null;

            var key = CreateNodeItemKey(nodeName, mdeBelegPosition.RowGuid.ToString());
            var item = new Row()
            {
                KeyValue = key,
                ["ID"] = key,
                ["ParentID"] = parentKey,
                ["Text"] = itemText,
                ["RecordKey"] = recordKey,
                ["SaveMode"] = saveMode,
                ["NodeKeyType"] = "Artikel",
                ["NodeKey"] = mdeBelegPosition.Artikelnummer,
                ["NodeKey2"] = mdeBelegPosition.AuspraegungID.ToString(),
                ["NodeKey3"] = string.Empty,
                ["IstSelektierbar"] = selektionSubNodes && nodeName == "MdeBelegPosition.Artikel" ? -1 : 0
            };
            return item;
        }

        /// <summary>
        /// Maps each document node name to its text; unknown names give an empty string. Example:
        /// MdeBelID 4711 with Belegart X under node "MdeBeleg" gives "MDE-Beleg-ID: 4711 (X)".
        /// </summary>
        private static string GetItemText(string nodeName, MdeBeleg beleg)
        {
            switch (nodeName)
            {
                case "MdeBeleg":
                    return GetItemText("MDE-Beleg-ID", beleg.MdeBelID.ToString(), beleg.Belegart);
                case "MdeBeleg.MachineID":
                    return GetItemText("MDE-Gerät", beleg.MachineID, null);
                case "MdeBeleg.MdeBelegart":
                    return GetItemText("MDE-Belegart", beleg.MdeBelegart, beleg.MdeBelegkennzeichen);
                case "MdeBeleg.Belegart":
                    return GetItemText("Ziel-Belegart", beleg.Belegart, beleg.Belegkennzeichen);
                case "MdeBeleg.Empfaenger":
                    return GetItemText("Empfänger", beleg.Empfaenger, string.Empty);
                case "MdeBeleg.Matchcode":
                    return GetItemText("Matchcode", beleg.Matchcode, string.Empty);
                case "MdeBeleg.IstSollbeleg":
                    return GetItemText("Sollbeleg", beleg.IstSollBeleg ? "Ja" : "Nein", null);
                case "MdeBeleg.IstVerarbeitet":
                    return GetItemText("ist verarbeitet", beleg.IstVerarbeitet ? "Ja" : "Nein", null);
                case "MdeBeleg.Vorgang":
                    return GetItemText("Vorgang", beleg.VorgangID.ToString(), null);
                case "MdeBeleg.Fertigungsauftrag":
                    return GetItemText("Fertigungsauftrag", beleg.FaBelID.ToString(), null);
                case "MdeBeleg.Bestellnummer":
                    return GetItemText("Bestellnummer", beleg.Bestellnummer, null);
                case "MdeBeleg.ReferenzTyp":
                    return GetItemText("Referenz-Typ", beleg.ReferenzTyp, null);
                case "MdeBeleg.Referenznummer":
                    return GetItemText("Referenz-Nummer", beleg.Referenznummer, null);
                case "MdeBeleg.ReferenzBelID":
                    return GetItemText("Referenz-BelID", beleg.ReferenzBelID.ToString(), null);
                case "MdeBeleg.ZielbelegDrucken":
                    // ZielbelegDrucken shows Ja for any non-zero value and Nein for null or 0.
                    return GetItemText("Zielbeleg drucken", beleg.ZielbelegDrucken.GetValueOrDefault() != 0 ? "Ja" : "Nein", null);
                case "MdeBeleg.Fehler":
                    return GetItemText("Fehler", beleg.MdeFehler, null);
                case "MdeBeleg.Warnungen":
                    return GetItemText("Warnungen", beleg.MdeWarnungen, null);
                default:
                    return string.Empty;
            }
        }

        /// <summary>
        /// Shared text format "caption: value (additionalInfo)". The bracket part is dropped when
        /// additionalInfo is null or blank. Every caller passes a non-empty caption, so the result
        /// is never blank, and a null value just yields "caption: ". Example: ("MDE-Gerät", "M01",
        /// null) gives "MDE-Gerät: M01".
        /// </summary>
        private static string GetItemText(string caption, string value, string additionalInfo)
        {
            var result = caption + ": " + value;
            if (!string.IsNullOrWhiteSpace(additionalInfo))
            {
                result += " (" + additionalInfo + ")";
            }
            return result;
        }

        /// <summary>
        /// Texts for a reference and its fields. Quantity texts use the owning position's MengeNKS
        /// decimals and Mengeneinheit, and appear only for Artikel and OnlineProduktionStart
        /// positions. Every other case returns empty when its value is blank or zero, and the
        /// caller then drops the node.
        /// </summary>
        private string GetItemText(string nodeName, MdeBelegPositionReferenz posRef)
        {
            switch (nodeName)
            {
                case "MdePositionReferenz":
                    // The reference node shows ReferenzBelPosID with quantity and unit. For
                    // example, ReferenzBelPosID 7, Menge 3 and MengeNKS 2 give "Referenzpos.: 7
                    // (3.00 Stk)".
                    return GetItemText("Referenzpos.", posRef.ReferenzBelPosID.ToString(), 
                        posRef.Menge.GetValueOrDefault().ToString($"N{posRef.Parent.MengeNKS}") + " " + posRef.Parent.Mengeneinheit);

                case "MdePositionReferenz.Menge":
                    if (posRef.Parent.PosType == MdePositionsType.Artikel || posRef.Parent.PosType == MdePositionsType.OnlineProduktionStart)
                    {
                        return GetItemText("Menge", posRef.Menge.GetValueOrDefault().ToString($"N{posRef.Parent.MengeNKS}") + " " + posRef.Parent.Mengeneinheit, string.Empty);
                    }
                    return string.Empty;

                case "MdePositionReferenz.MengeVerarbeitet":
                    if (posRef.Parent.PosType == MdePositionsType.Artikel || posRef.Parent.PosType == MdePositionsType.OnlineProduktionStart)
                    {
                        return GetItemText("Menge verarb.", posRef.MengeVerarbeitet.GetValueOrDefault().ToString($"N{posRef.Parent.MengeNKS}") + " " +
                                                            posRef.Parent.Mengeneinheit, string.Empty);
                    }
                    return string.Empty;

                case "MdePositionReferenz.VorPosID":
                    if (posRef.VorPosID.GetValueOrDefault() != 0)
                    {
                        // Any reference type other than "EK" is treated as sales. A null
                        // ReferenzTyp counts as sales as well.
                        var erfArt = posRef.ReferenzTyp?.ToUpper() == "EK" ? Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf : Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Verkauf;
                        // Looks up the first process position for this VorPosID. If none is found,
                        // VorID is null and the text ends in "Vorgang: ". Example: VorPosID 123
                        // with VorID 45 gives "Vorgangsposition: 123 (Vorgang: 45)".
                        var vp = TelrirelVorgangData
                            .GetVorgangPositionsByVorPosId(Mandant, erfArt, posRef.VorPosID.GetValueOrDefault())
                            .FirstOrDefault();
                        var vorgangID = vp?.VorID;
                        return GetItemText("Vorgangsposition", posRef.VorPosID.ToString(), $"Vorgang: {vorgangID}");
                    }
                    return string.Empty;

                case "MdePositionReferenz.ReferenzTyp":
                    if (!string.IsNullOrWhiteSpace(posRef.ReferenzTyp))
                    {
                        return GetItemText("Referenz-Typ", posRef.ReferenzTyp.ToString(), string.Empty);
                    }
                    return string.Empty;

                case "MdePositionReferenz.Referenznummer":
                    if (!string.IsNullOrWhiteSpace(posRef.Referenznummer))
                    {
                        return GetItemText("Referenz-Nummer", posRef.Referenznummer, string.Empty);
                    }
                    return string.Empty;

                case "MdePositionReferenz.ReferenzBelID":
                    if (posRef.ReferenzBelID.GetValueOrDefault() != 0)
                    {
                        return GetItemText("Referenz-BelID", posRef.ReferenzBelID.ToString(), string.Empty);
                    }
                    return string.Empty;

                case "MdePositionReferenz.ReferenzBelPosID":
                    if (posRef.ReferenzBelPosID != 0)
                    {
                        // For ReferenzTyp "FA", the position number comes from BuildPpsData. Any
                        // other type uses BuildAbfData, with Einkauf for "EK" and Verkauf
                        // otherwise; both comparisons ignore case.
                        var posnr = posRef.ReferenzTyp?.ToUpper() == "FA" ? BuildPpsData.GetPositionsnummer(Mandant, posRef.ReferenzBelID.GetValueOrDefault(), posRef.ReferenzBelPosID) :
                                                                           BuildAbfData.GetPositionsnummer(Mandant, posRef.ReferenzBelID.GetValueOrDefault(), posRef.ReferenzBelPosID, posRef.ReferenzTyp?.ToUpper() == "EK" ? Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf : Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Verkauf);
                        return GetItemText("Referenz-BelPosID", posRef.ReferenzBelPosID.ToString(), "Pos.: " + posnr);
                    }
                    return string.Empty;

                case "MdePositionReferenz.ReferenzBelPosStID":
                    if (posRef.ReferenzBelPosStID != 0)
                    {
                        return GetItemText("Referenz-BelPosStID", posRef.ReferenzBelPosStID.ToString(), string.Empty);
                    }
                    return string.Empty;

                case "MdePositionReferenz.Fehler":
                    if (!string.IsNullOrWhiteSpace(posRef.MdeFehler))
                    {
                        return GetItemText("Fehler", posRef.MdeFehler, string.Empty);
                    }
                    return string.Empty;

                case "MdePositionReferenz.Warnungen":
                    if (!string.IsNullOrWhiteSpace(posRef.MdeWarnungen))
                    {
                        return GetItemText("Warnungen", posRef.MdeWarnungen, string.Empty);
                    }
                    return string.Empty;

                default:
                    return string.Empty;
            }
        }

        /// <summary>
        /// Dispatches by position type, and each type supports its own set of node names. Any type
        /// not listed, including NichtDefiniert, gives an empty text.
        /// </summary>
        private string GetItemText(string nodeName, MdeBelegPosition mdeBelegPosition)
        {
            switch (mdeBelegPosition.PosType)
            {
                case MdePositionsType.KommissionierungStart:
                    return GetItemTextPosTypeKommissionierungStart(nodeName, mdeBelegPosition);
                case MdePositionsType.KommissionierungEnde:
                    return GetItemTextPosTypeKommissionierungEnde(nodeName, mdeBelegPosition);

                case MdePositionsType.OnlineProduktionStart:
                    return GetItemTextPosTypeOnlineProduktionStart(nodeName, mdeBelegPosition);
                case MdePositionsType.OnlineProduktionEnde:
                    return GetItemTextPosTypeOnlineProduktionEnde(nodeName, mdeBelegPosition);

                case MdePositionsType.Palette:
                    return GetItemTextPosTypePalette(nodeName, mdeBelegPosition);
                case MdePositionsType.VerbundEnde:
                    return GetItemTextPosTypeVerbundEnde(nodeName, mdeBelegPosition);

                case MdePositionsType.InventurLeererLagerplatz:
                    return GetItemTextPosTypeInventurLeererLagerplatz(nodeName, mdeBelegPosition);

                case MdePositionsType.Artikel:
                    return GetItemTextPosTypeArtikel(nodeName, mdeBelegPosition);

                default:
                    return string.Empty;
            }
        }

        /// <summary>
        /// Pallet text. A set Versandeinheit shows the Belegjahr and the pallet's current storage
        /// place from abaPaletten. A zero Versandeinheit shows a placeholder only for
        /// KommissionierungEnde and VerbundEnde positions; for any other type the node is dropped.
        /// </summary>
        private string GetItemText(string nodeName, MdeBelegPositionReferenzPal palette, MdePositionsType mdePositionsType)
        {
            switch (nodeName)
            {
                case "MdePositionRefPal.Versandeinheit":
                    if (palette.Versandeinheit != 0)
                    {
                        // The query reads with readuncommitted, so the value can reflect
                        // uncommitted changes from other transactions.
                        const string query = @"select LagerplatzId from abaPaletten with (readuncommitted) where Mandant = @Mandant and Versandeinheit = @Versandeinheit and Belegjahr = @Belegjahr";
                        var lagerplatzid = Mandant.MainDevice.ExecuteScalar<int>(query, new
                        {
                            Mandant = Mandant.Id,
                            palette.Versandeinheit,
                            palette.Belegjahr
                        });
                        // The place's short name follows its ID, e.g. "Versandeinheit: 100
                        // (<Belegjahr>; akt. Lagerplatz: 5 (<Kurzbezeichnung>))".
                        var lagerplatzkurzbezeichnung = belnetor.Sage100.Integration.Lager.LagerData.LagerplatzToKurzbezeichnung(Mandant, lagerplatzid);
                        return GetItemText("Versandeinheit", palette.Versandeinheit.ToString(),
                            $"{ConversionHelper.ToString(palette.Belegjahr)}; akt. Lagerplatz: {lagerplatzid} ({lagerplatzkurzbezeichnung})");
                    }
                    if (mdePositionsType == MdePositionsType.KommissionierungEnde || mdePositionsType == MdePositionsType.VerbundEnde)
                    {
                        return GetItemText("Versandeinheit", "<neue VE-Nummer>", string.Empty);
                    }
                    return string.Empty;

                default:
                    return string.Empty;
            }
        }

        /// <summary>
        /// Artikel positions support every position node name that GetDataPositionen uses. Only
        /// AuspraegungID, HerkunftsLagerplatz and StuecklistenID can come back empty.
        /// </summary>
        private string GetItemTextPosTypeArtikel(string nodeName, MdeBelegPosition mdeBelegPosition)
        {
            switch (nodeName)
            {
                case "MdeBelegPosition":
                    // Example: PosIndex 3, article A100, Bezeichnung1 Bolt, Menge 10, MengeNKS 2
                    // and unit Stk give "Pos.: 3 (A100 Bolt (10.00 Stk))".
                    return GetItemText("Pos.", mdeBelegPosition.PosIndex.ToString(),
                        mdeBelegPosition.Artikelnummer + " " + mdeBelegPosition.Bezeichnung1 + " (" + mdeBelegPosition.Menge.GetValueOrDefault().ToString($"N{mdeBelegPosition.MengeNKS}") + " " + 
                        mdeBelegPosition.Mengeneinheit + ")");

                case "MdeBelegPosition.Positionstyp":
                    return GetItemText("Positionstyp", $"{(int)mdeBelegPosition.PosType}", GetTextFromPosType(mdeBelegPosition.PosType));

                case "MdeBelegPosition.Artikel":
                    return GetItemText("Artikel", mdeBelegPosition.Artikelnummer, mdeBelegPosition.Bezeichnung1);

                case "MdeBelegPosition.AuspraegungID":
                    // The variant text uses ArtikelVariantenTextType.Beide. A blank result drops
                    // the node, so a position without a variant text gets no Variante node.
                    var artVarText = Mandant.WawiMethods
                        .GetArtikelVariantenText(mdeBelegPosition.AuspraegungID, Renlarex.OfficeLine.Engine.ArtikelVariantenTextType.Beide, mdeBelegPosition.Artikelnummer);
                    if (string.IsNullOrWhiteSpace(artVarText))
                        return string.Empty;
                    return GetItemText("Variante", artVarText, null);

                case "MdeBelegPosition.Lagerplatz":
                    return GetItemText("Lagerplatz", mdeBelegPosition.LagerPlatzID.ToString(), belnetor.Sage100.Integration.Lager.LagerData.LagerplatzToKurzbezeichnung(Mandant, mdeBelegPosition.LagerPlatzID));

                case "MdeBelegPosition.HerkunftsLagerplatz":
                    // The source storage place is shown only when the document's Belegart has
                    // Bestandswirkung 0.
                    if (mdeBelegart.Bestandswirkung != 0)
                        return string.Empty;
                    return GetItemText("Herk.-Lagerplatz", mdeBelegPosition.HerkunftsLPKennung.ToString(), belnetor.Sage100.Integration.Lager.LagerData.LagerplatzToKurzbezeichnung(Mandant, mdeBelegPosition.HerkunftsLPKennung.GetValueOrDefault()));

                case "MdeBelegPosition.Menge":
                    return GetItemText("Menge", mdeBelegPosition.Menge.GetValueOrDefault().ToString($"N{mdeBelegPosition.MengeNKS}") + " " + mdeBelegPosition.Mengeneinheit, string.Empty);

                case "MdeBelegPosition.MengeVerarbeitet":
                    return GetItemText("Menge verarb.", mdeBelegPosition.MengeVerarbeitet.GetValueOrDefault().ToString($"N{mdeBelegPosition.MengeNKS}") + " " + mdeBelegPosition.Mengeneinheit, string.Empty);

                case "MdeBelegPosition.Stuecklistentyp":
                    // Shows the numeric StuecklistenTyp (0 when null), then its name with the
                    // count of sub-positions.
                    return GetItemText("Stücklistentyp", $"{(int)mdeBelegPosition.StuecklistenTyp.GetValueOrDefault()}",
                        GetTextFromStuecklistenTyp(mdeBelegPosition));

                case "MdeBelegPosition.MengeFaktor":
                    return GetItemText("Mengenfaktor", mdeBelegPosition.MengeFaktor.ToString(), string.Empty);

                case "MdeBelegPosition.StuecklistenID":
                    if (mdeBelegPosition.MdeBelPosStID.GetValueOrDefault() != 0)
                    {
                        return GetItemText("StücklistenID", mdeBelegPosition.MdeBelPosStID.ToString(), string.Empty);
                    }
                    return string.Empty;

                case "MdeBelegPosition.Fehler":
                    return GetItemText("Fehler", mdeBelegPosition.MdeFehler, string.Empty);

                case "MdeBelegPosition.Warnungen":
                    return GetItemText("Warnungen", mdeBelegPosition.MdeWarnungen, string.Empty);

                default:
                    return string.Empty;
            }
        }

        /// <summary>
        /// Palette positions show only the position, Positionstyp and Lagerplatz nodes.
        /// </summary>
        private string GetItemTextPosTypePalette(string nodeName, MdeBelegPosition mdeBelegPosition)
        {
            switch (nodeName)
            {
                case "MdeBelegPosition":
                    // Non-article positions show the numeric type and its name, e.g. "Pos.: 2
                    // (<type number> (Versandeinheit))" for a Palette position.
                    return GetItemText("Pos.", mdeBelegPosition.PosIndex.ToString(), 
                        $"{(int)mdeBelegPosition.PosType} ({GetTextFromPosType(mdeBelegPosition.PosType)})");

                case "MdeBelegPosition.Positionstyp":
                    return GetItemText("Positionstyp", $"{(int)mdeBelegPosition.PosType}", GetTextFromPosType(mdeBelegPosition.PosType));

                case "MdeBelegPosition.Lagerplatz":
                    return GetItemText("Lagerplatz", mdeBelegPosition.LagerPlatzID.ToString(), belnetor.Sage100.Integration.Lager.LagerData.LagerplatzToKurzbezeichnung(Mandant, mdeBelegPosition.LagerPlatzID));

                default:
                    return string.Empty;
            }
        }

        /// <summary>
        /// VerbundEnde positions show the same three nodes as Palette positions.
        /// </summary>
        private string GetItemTextPosTypeVerbundEnde(string nodeName, MdeBelegPosition mdeBelegPosition)
        {
            switch (nodeName)
            {
                case "MdeBelegPosition":
                    return GetItemText("Pos.", mdeBelegPosition.PosIndex.ToString(),
                        $"{(int)mdeBelegPosition.PosType} ({GetTextFromPosType(mdeBelegPosition.PosType)})");

                case "MdeBelegPosition.Positionstyp":
                    return GetItemText("Positionstyp", $"{(int)mdeBelegPosition.PosType}", GetTextFromPosType(mdeBelegPosition.PosType));

                case "MdeBelegPosition.Lagerplatz":
                    return GetItemText("Lagerplatz", mdeBelegPosition.LagerPlatzID.ToString(), belnetor.Sage100.Integration.Lager.LagerData.LagerplatzToKurzbezeichnung(Mandant, mdeBelegPosition.LagerPlatzID));

                default:
                    return string.Empty;
            }
        }

        /// <summary>
        /// KommissionierungStart positions show only the position and Positionstyp nodes. The
        /// method uses no instance state.
        /// </summary>
        private static string GetItemTextPosTypeKommissionierungStart(string nodeName, MdeBelegPosition mdeBelegPosition)
        {
            switch (nodeName)
            {
                case "MdeBelegPosition":
                    return GetItemText("Pos.", mdeBelegPosition.PosIndex.ToString(),
                        $"{(int)mdeBelegPosition.PosType} ({GetTextFromPosType(mdeBelegPosition.PosType)})");

                case "MdeBelegPosition.Positionstyp":
                    return GetItemText("Positionstyp", $"{(int)mdeBelegPosition.PosType}", GetTextFromPosType(mdeBelegPosition.PosType));

                default:
                    return string.Empty;
            }
        }

        /// <summary>
        /// KommissionierungEnde positions add a Lagerplatz node to the position and Positionstyp
        /// nodes.
        /// </summary>
        private string GetItemTextPosTypeKommissionierungEnde(string nodeName, MdeBelegPosition mdeBelegPosition)
        {
            switch (nodeName)
            {
                case "MdeBelegPosition":
                    return GetItemText("Pos.", mdeBelegPosition.PosIndex.ToString(),
                        $"{(int)mdeBelegPosition.PosType} ({GetTextFromPosType(mdeBelegPosition.PosType)})");

                case "MdeBelegPosition.Positionstyp":
                    return GetItemText("Positionstyp", $"{(int)mdeBelegPosition.PosType}", GetTextFromPosType(mdeBelegPosition.PosType));

                case "MdeBelegPosition.Lagerplatz":
                    return GetItemText("Lagerplatz", mdeBelegPosition.LagerPlatzID.ToString(), belnetor.Sage100.Integration.Lager.LagerData.LagerplatzToKurzbezeichnung(Mandant, mdeBelegPosition.LagerPlatzID));

                default:
                    return string.Empty;
            }
        }

        /// <summary>
        /// OnlineProduktionStart positions show the article and, when it has a text, the variant,
        /// but no quantity or storage place nodes. Their quantities appear on the reference nodes
        /// instead, which allow this type.
        /// </summary>
        private string GetItemTextPosTypeOnlineProduktionStart(string nodeName, MdeBelegPosition mdeBelegPosition)
        {
            switch (nodeName)
            {
                case "MdeBelegPosition":
                    return GetItemText("Pos.", mdeBelegPosition.PosIndex.ToString(),
                        $"{(int)mdeBelegPosition.PosType} ({GetTextFromPosType(mdeBelegPosition.PosType)})");

                case "MdeBelegPosition.Positionstyp":
                    return GetItemText("Positionstyp", $"{(int)mdeBelegPosition.PosType}", GetTextFromPosType(mdeBelegPosition.PosType));

                case "MdeBelegPosition.Artikel":
                    return GetItemText("Artikel", mdeBelegPosition.Artikelnummer, mdeBelegPosition.Bezeichnung1);

                case "MdeBelegPosition.AuspraegungID":
                    var artVarText = Mandant.WawiMethods.GetArtikelVariantenText(mdeBelegPosition.AuspraegungID,
                        Renlarex.OfficeLine.Engine.ArtikelVariantenTextType.Beide, mdeBelegPosition.Artikelnummer);
                    if (string.IsNullOrWhiteSpace(artVarText))
                        return string.Empty;
                    return GetItemText("Variante", artVarText, null);

                default:
                    return string.Empty;
            }
        }

        /// <summary>
        /// OnlineProduktionEnde positions show only the position and Positionstyp nodes.
        /// </summary>
        private static string GetItemTextPosTypeOnlineProduktionEnde(string nodeName, MdeBelegPosition mdeBelegPosition)
        {
            switch (nodeName)
            {
                case "MdeBelegPosition":
                    return GetItemText("Pos.", mdeBelegPosition.PosIndex.ToString(),
                        $"{(int)mdeBelegPosition.PosType} ({GetTextFromPosType(mdeBelegPosition.PosType)})");

                case "MdeBelegPosition.Positionstyp":
                    return GetItemText("Positionstyp", $"{(int)mdeBelegPosition.PosType}", GetTextFromPosType(mdeBelegPosition.PosType));

                default:
                    return string.Empty;
            }
        }

        /// <summary>
        /// InventurLeererLagerplatz positions show Lagerplatz and both quantities, besides the
        /// position and Positionstyp nodes.
        /// </summary>
        private string GetItemTextPosTypeInventurLeererLagerplatz(string nodeName, MdeBelegPosition mdeBelegPosition)
        {
            switch (nodeName)
            {
                case "MdeBelegPosition":
                    return GetItemText("Pos.", mdeBelegPosition.PosIndex.ToString(),
                        $"{(int)mdeBelegPosition.PosType} ({GetTextFromPosType(mdeBelegPosition.PosType)})");

                case "MdeBelegPosition.Positionstyp":
                    return GetItemText("Positionstyp", $"{(int)mdeBelegPosition.PosType}", GetTextFromPosType(mdeBelegPosition.PosType));

                case "MdeBelegPosition.Lagerplatz":
                    return GetItemText("Lagerplatz", mdeBelegPosition.LagerPlatzID.ToString(), belnetor.Sage100.Integration.Lager.LagerData.LagerplatzToKurzbezeichnung(Mandant, mdeBelegPosition.LagerPlatzID));

                case "MdeBelegPosition.Menge":
                    return GetItemText("Menge", mdeBelegPosition.Menge.GetValueOrDefault().ToString($"N{mdeBelegPosition.MengeNKS}") + " " +
                                                mdeBelegPosition.Mengeneinheit, string.Empty);

                case "MdeBelegPosition.MengeVerarbeitet":
                    return GetItemText("Menge verarb.", mdeBelegPosition.MengeVerarbeitet.GetValueOrDefault().ToString($"N{mdeBelegPosition.MengeNKS}") + " " +
                                                        mdeBelegPosition.Mengeneinheit, string.Empty);

                default:
                    return string.Empty;
            }
        }

        /// <summary>
        /// Names the Stückliste type with the number of SubPositionen. KeineStuecklistern without
        /// sub-positions gets the plain "&lt;keine Stückliste&gt;", and a null or unlisted type
        /// falls to the default text. Example: Produktionsstueckliste with 3 sub-positions gives
        /// "Produktionsstückliste: 3 Elemente".
        /// </summary>
        private static string GetTextFromStuecklistenTyp(MdeBelegPosition mdeBelegPosition)
        {
            switch (mdeBelegPosition.StuecklistenTyp)
            {
                case MdeStuecklistenTypen.KeineStuecklistern:
                    if (!mdeBelegPosition.SubPositionen.Any())
                        return "<keine Stückliste>";
                    return $"<keine Stückliste>: {mdeBelegPosition.SubPositionen.Count} Elemente";

                case MdeStuecklistenTypen.Produktionsstueckliste:
                    return $"Produktionsstückliste: {mdeBelegPosition.SubPositionen.Count} Elemente";

                case MdeStuecklistenTypen.Handelsstueckliste:
                    return $"Handelssückliste: {mdeBelegPosition.SubPositionen.Count} Elemente";

                case MdeStuecklistenTypen.PPSRessourcenliste:
                    return $"PPS-Ressourcenliste: {mdeBelegPosition.SubPositionen.Count} Elemente";

                default:
                    return $"unbekannter Stücklistentyp: {mdeBelegPosition.SubPositionen.Count} Elemente";
            }
        }

        /// <summary>
        /// Display name of a position type. Unlisted values get "&lt;Positionstyp nicht
        /// definiert&gt;", which has angle brackets unlike the text for NichtDefiniert.
        /// </summary>
        private static string GetTextFromPosType(MdePositionsType posType)
        {
            switch (posType)
            {
                case MdePositionsType.NichtDefiniert:
                    return "Positionstyp nicht definiert";
                case MdePositionsType.Artikel:
                    return "Artikel";
                case MdePositionsType.Palette:
                    return "Versandeinheit";
                case MdePositionsType.KommissionierungStart:
                    return "Kommissionierung Start";
                case MdePositionsType.KommissionierungEnde:
                    return "Kommissionierung Ende";
                case MdePositionsType.VerbundEnde:
                    return "Verbund Ende";
                case MdePositionsType.InventurLeererLagerplatz:
                    return "Inventur - Leerer Lagerplatz";
                case MdePositionsType.OnlineProduktionStart:
                    return "Online-Produktion Start";
                case MdePositionsType.OnlineProduktionEnde:
                    return "Online-Produktion Ende";
                default:
                    return "<Positionstyp nicht definiert>";
            }
        }
        #endregion

        #region Hilfsmethoden
        /// <summary>
        /// Builds a node key of the form "ObjName:=&lt;nodeName&gt;;ObjID:=&lt;nodeKey&gt;". All
        /// field nodes of a record share the record's RowGuid, so nodeName keeps their keys apart,
        /// e.g. "ObjName:=MdeBeleg.MachineID;ObjID:=&lt;RowGuid&gt;".
        /// </summary>
        private static string CreateNodeItemKey(string nodeName, string nodeKey)
        {
            var result = $"{NODE_KEY_NAME}:={nodeName};{NODE_KEY_ID}:={nodeKey}";
            return result;
        }
        #endregion

        #region Overrides of BusinessProcessBase
        /// <summary>
        /// Does nothing here; the document and its Belegart are loaded in GetData.
        /// </summary>
        protected override void Prepare()
        {
        }

        /// <summary>
        /// Performs no checks on the result.
        /// </summary>
        protected override void ValidateResult(BusinessProcessResult result)
        {
        }
        #endregion
    }
}
