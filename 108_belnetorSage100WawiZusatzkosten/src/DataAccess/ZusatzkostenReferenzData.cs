/*
 * Finds the rows in the EK and VK tables named by ZusatzkostenItemData.GetTableName that reference
 * a given document or document line, and groups them by the document each row belongs to.
 * GetAbfData builds and runs the query for one table. Both public readers call it once per table
 * kind, EK then VK, and turn each row into a target reference with ReadZusatzkostenReferenzZiel.
 * ReadZusatzkostenReferenzen keeps one entry per target, while
 * ReadZusatzkostenReferenzErfassungCollection also hangs one capture item under its target for
 * each row, or for each split row read through ZusatzkostenReferenzSplitData.
 */
using System.Collections.Generic;
using System.Linq;

using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;

using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;


namespace belnetor.Sage100.Wawi.Zusatzkosten.DataAccess
{
    /// <summary>
    /// data for <see cref="ZusatzkostenReferenz"/>
    /// </summary>
    public static class ZusatzkostenReferenzData
    {
        #region Constants
        /// <summary>
        /// Rows whose ReferenzBelPosID is NULL or 0 count as pointing at the whole document, so
        /// line-level references are left out when the line ID is 0.
        /// </summary>
        private const string ClauseBel = "Mandant=@Mandant AND ReferenzTyp = @ReferenzTyp AND ReferenzBelID = @ReferenzBelID AND ISNULL(ReferenzBelPosID, 0) = 0";
        private const string ClauseBelPos = "Mandant=@Mandant AND ReferenzTyp = @ReferenzTyp AND ReferenzBelID = @ReferenzBelID AND ReferenzBelPosID = @ReferenzBelPosID";

        /// <summary>
        /// The archive variants add AenderungsNr, so only rows stored under one change number
        /// match.
        /// </summary>
        private const string ClauseArchivBel = "Mandant=@Mandant AND ReferenzTyp = @ReferenzTyp AND ReferenzBelID = @ReferenzBelID AND ISNULL(ReferenzBelPosID, 0) = 0 AND AenderungsNr=@AenderungsNr";
        private const string ClauseArchivBelPos = "Mandant=@Mandant AND ReferenzTyp = @ReferenzTyp AND ReferenzBelID = @ReferenzBelID AND ReferenzBelPosID = @ReferenzBelPosID AND AenderungsNr=@AenderungsNr";

        #endregion Constants

        #region Public methods
        /// <summary>
        /// Gibt eine Liste von Zusatzkosten-Referenzen der übergebenen Belegerfassung zurück
        /// </summary>
        /// <param name="man"></param>
        /// <param name="belId">Belegid</param>
        /// <param name="belegErfassungsart"></param>
        public static ZusatzkostenReferenzCollection ReadZusatzkostenReferenzen(Mandant man, int belId, Erfassungsart belegErfassungsart)
        {
            // Passing line ID 0 makes GetAbfData use the document-level clause.
            return ReadZusatzkostenReferenzen(man, belId, 0, belegErfassungsart);
        }

        /// <summary>
        /// Gibt eine Liste von Zusatzkosten-Referenzen der übergebenen Belegzeile zurück
        /// </summary>
        /// <param name="man"></param>
        /// <param name="belId">Belegid</param>
        /// <param name="belPosId">Zeilen-Id</param>
        /// <param name="belegErfassungsart"></param>
        public static ZusatzkostenReferenzCollection ReadZusatzkostenReferenzen(Mandant man, int belId, int belPosId, Erfassungsart belegErfassungsart)
        {
            ZusatzkostenReferenzCollection zusatzkostenReferenzen = new ZusatzkostenReferenzCollection();

            // 1. 1. Referenzen der Tabellen: abaZusatzkostenEK/VerkBelege und abaZusatzkosten-EK/VerkBelege verarbeiten.
            // 2. 2. Wenn noch nicht im Ausgabe-Set, dann hinzufügen. (alle Referenz-Felder)
            var tmpbelegErfassungsart = belegErfassungsart;
            // Pass 1 searches the EK table and pass 2 the VK table; the referenced document's kind
            // stays tmpbelegErfassungsart in both passes, so only the table searched changes.
            for (int x = 1; x <= 2; x++)
            {
                Erfassungsart tblErfassungsart = Erfassungsart.BelegErfassungEK;
                if (x == 2)
                    tblErfassungsart = Erfassungsart.BelegErfassungVK;
				// Always reads the standard table with change number 0, filtered on the client ID
				// taken from man.
				IList<BelegeZusatzkostenDataItem> zusatzkostenDataItems = GetAbfData(man, man.Id, belId, belPosId, 0, tmpbelegErfassungsart, tblErfassungsart,
					ZkEnum.SaveMode.Standard);

                //Zeilen nach Belegzeile-Id_Id sortieren
                zusatzkostenDataItems = zusatzkostenDataItems.OrderBy(p => p.BelID).ThenBy(p => p.ID).ToList();
                foreach (BelegeZusatzkostenDataItem zkDataItem in zusatzkostenDataItems)
                {
                    // Rows without a reference type, or with a missing or zero referenced document
                    // ID, give no target.
                    if (string.IsNullOrWhiteSpace(zkDataItem.ReferenzTyp) || !zkDataItem.ReferenzBelID.HasValue || zkDataItem.ReferenzBelID.Value == 0)
                        continue;

                    // The check uses the type, document ID and line ID of the target built from
                    // the row's document, so the reference checked here matches the item added.
                    var zr = new ZusatzkostenReferenz();
                    ReadZusatzkostenReferenzZiel(zr, zkDataItem, tblErfassungsart, belId, belPosId);
                    // Only the first row per target creates an entry, so the order sorted above
                    // decides which row fills each entry.
                    if (!zusatzkostenReferenzen.Contains(zr.ReferenzTyp, zr.ReferenzBelId, zr.ReferenzBelPosId))
                    {
                        zusatzkostenReferenzen.Add(zr);
                    }
                }
            }
            return zusatzkostenReferenzen;
        }

        /// <summary>
        /// Gibt eine Liste von Zusatzkosten-ErfassungsReferenzen der übergebenen Belegzeile zurück
        /// </summary>
        /// <param name="man"></param>
        /// <param name="belId">Belegid</param>
        /// <param name="belPosId">Zeilen-Id</param>
        /// <param name="belegErfassungsart"></param>
        public static ZusatzkostenReferenzErfassungCollection ReadZusatzkostenReferenzErfassungCollection(Mandant man, int belId, int belPosId, Erfassungsart belegErfassungsart)
        {
            ZusatzkostenReferenzErfassungCollection zusatzkostenReferenzen = new ZusatzkostenReferenzErfassungCollection();

            // 1. 1. Referenzen der Tabellen: abaZusatzkostenEK/VerkBelege und abaZusatzkosten-EK/VerkBelege verarbeiten.
            // 2. 2. Wenn noch nicht im Ausgabe-Set, dann hinzufügen. (alle Referenz-Felder)
            var tmpbelegErfassungsart = belegErfassungsart;
            for (int x = 1; x <= 2; x++)
            {
                Erfassungsart tblErfassungsart = Erfassungsart.BelegErfassungEK;
                if (x == 2)
                    tblErfassungsart = Erfassungsart.BelegErfassungVK;
				IList<BelegeZusatzkostenDataItem> zusatzkostenDataItems = GetAbfData(man, man.Id, belId, belPosId, 0, tmpbelegErfassungsart, tblErfassungsart,
					ZkEnum.SaveMode.Standard);
                // Split rows are read with the same table kind and filter, joined to their cost
                // rows, so each split belongs to one of the rows read just above.
                var zkDataItemsSplit = ZusatzkostenReferenzSplitData.GetAbfData(man, man.Id, belId, belPosId, 0, tmpbelegErfassungsart, tblErfassungsart,
                       ZkEnum.SaveMode.Standard);

                //Zeilen nach Belegzeile-Id_Id sortieren
                zusatzkostenDataItems = zusatzkostenDataItems.OrderBy(p => p.BelID).ThenBy(p => p.ID).ToList();
                // Sorting by SplitID last keeps the items of one cost row in split order.
                zkDataItemsSplit = zkDataItemsSplit.OrderBy(p => p.BelID).ThenBy(p => p.BelPosID).ThenBy(p => p.ID).ThenBy(p => p.SplitID).ToList();
                foreach (BelegeZusatzkostenDataItem zkDataItem in zusatzkostenDataItems)
                {
                    var zrZiel = new ZusatzkostenReferenz();
                    ReadZusatzkostenReferenzZiel(zrZiel, zkDataItem, tblErfassungsart, belId, belPosId);

                    // Existing Referenz or create a new one.
                    var zrNew = zusatzkostenReferenzen.FirstOrDefault(p => p.EqualsReferenz(zrZiel));
                    // Rows of the same document share one entry; the first row for a target
                    // creates it from a copy of its reference fields.
                    if (zrNew == null)
                    {
                        zrNew = new ZusatzkostenReferenzErfassungItem();
                        zrNew.SetReferenz(zrZiel);
                        zusatzkostenReferenzen.Add(zrNew);
                    }

                    var zkErfassung = new ZusatzkostenReferenzErfassungZkItem();
                    zkErfassung.CopyFrom(zkDataItem);
                    zkErfassung.ZusatzkostenReferenzZiel = zrZiel.Clone();
                    // A row with split rows becomes one item per split, each starting as a copy of
                    // the row and then overlaid with the split's values; a row without splits
                    // becomes a single item.
                    if (zkDataItemsSplit.Any(s => s.BelID == zkDataItem.BelID && s.ID == zkDataItem.ID && s.Mandant == zkDataItem.Mandant))
                    {
                        foreach (var split in zkDataItemsSplit.Where(s => s.BelID == zkDataItem.BelID && s.ID == zkDataItem.ID && s.Mandant == zkDataItem.Mandant))
                        {
                            // A non-zero ZkSplitId means the current item already holds an earlier
                            // split, so it is stored and a fresh copy of the row is started; the
                            // item left after the loop is stored below. For example, if each split
                            // sets a non-zero ZkSplitId, three splits give three items: the first
                            // fills the starting item, and the second and third each store the one
                            // before.
                            if (zkErfassung.ZkSplitId != 0)
                            {
                                zkErfassung.Dirty = false;
                                zrNew.Zusatzkosten.Add(zkErfassung);
                                zkErfassung = new ZusatzkostenReferenzErfassungZkItem();
                                zkErfassung.CopyFrom(zkDataItem);
                                zkErfassung.ZusatzkostenReferenzZiel = zrZiel.Clone();
                            }
                            zkErfassung.CopyFrom(split);
                        }
                    }
                    // The item holds only values just read, so it is marked as not dirty.
                    zkErfassung.Dirty = false;
                    zrNew.Zusatzkosten.Add(zkErfassung);
                }
            }
            return zusatzkostenReferenzen;
        }

        #endregion Public methods (3)

        #region Internal methods

        /// <summary>
        /// Copies the reference as stored on the row, meaning the document the cost points at;
        /// missing reference IDs become 0.
        /// </summary>
        internal static void ReadZusatzkostenReferenzQuelle(ZusatzkostenReferenz item, BelegeZusatzkostenDataItem dataItem)
        {
            item.Mandant = dataItem.Mandant;
            item.ReferenzTyp = dataItem.ReferenzTyp;
            item.ReferenzBelPosId = dataItem.ReferenzBelPosID.GetValueOrDefault();
            item.ReferenzBelId = dataItem.ReferenzBelID.GetValueOrDefault();
            item.ReferenzBelegnummer = dataItem.ReferenzBelegnummer;
            item.ReferenzText = dataItem.ReferenzText;
            item.ReferenzWirkung = dataItem.ReferenzWirkung;
        }

        /// <summary>
        /// Builds the reference to the row's own document rather than to the one it points at. The
        /// type comes from the table searched, not from the row, and the line ID is always 0, so
        /// all rows of one document map to the same target.
        /// </summary>
        internal static void ReadZusatzkostenReferenzZiel(ZusatzkostenReferenz item, BelegeZusatzkostenDataItem dataItem, Erfassungsart tblErfassungsart, int belId, int belPosId)
        {
            item.Mandant = dataItem.Mandant;

            if (tblErfassungsart == Erfassungsart.BelegErfassungEK)
                item.ReferenzTyp = "EK";
            else
                item.ReferenzTyp = "VK";
            item.ReferenzBelId = dataItem.BelID;
            item.ReferenzBelPosId = 0;
            // Takes the row's own Wirkung, whereas ReadZusatzkostenReferenzQuelle takes
            // ReferenzWirkung.
            item.ReferenzWirkung = dataItem.Wirkung;
        }

        #endregion Internal methods


        private static IList<BelegeZusatzkostenDataItem> GetAbfData(Mandant man, short mandantId, int belId, int belPosId, int aenderungsNummer, Erfassungsart belegErfassungsart, Erfassungsart tblErfassungsart, ZkEnum.SaveMode saveMode)
        {
            // The type filtered on is the kind of the referenced document, while tblErfassungsart
            // only picks which table is searched.
            var referenzTyp = belegErfassungsart == Erfassungsart.BelegErfassungEK ? "EK" : "VK";

            var abfdataname = ZusatzkostenItemData.GetTableName(tblErfassungsart, saveMode);

            string myselect = "SELECT * FROM " + abfdataname;

            object parameter;

            if (saveMode == ZkEnum.SaveMode.Archive)
            {
                // Line ID 0 selects the document-level clause; any other value matches that line
                // exactly.
                if (belPosId == 0)
                    myselect += " WHERE " + ClauseArchivBel;
                else
                    myselect += " WHERE " + ClauseArchivBelPos;
                parameter = new
                                {
                                    Mandant = mandantId,
                                    ReferenzTyp = referenzTyp,
                                    ReferenzBelId = belId,
                                    ReferenzBelPosId= belPosId,
                                    AenderungsNr = aenderungsNummer
                                };
            }
            else
            {
                if (belPosId == 0)
                    myselect += " WHERE " + ClauseBel;
                else
                    myselect += " WHERE " + ClauseBelPos;
                parameter = new
                                {
                                    Mandant = mandantId,
                                    ReferenzTyp = referenzTyp,
                                    ReferenzBelId = belId,
                                    ReferenzBelPosId = belPosId
                                };
            }

            // The result is copied into a list, so no matching rows gives an empty list.
            IList<BelegeZusatzkostenDataItem> zusatzkostenDataItems = new List<BelegeZusatzkostenDataItem>();
                zusatzkostenDataItems.AddRange(man.MainDevice.Query<BelegeZusatzkostenDataItem>(myselect, parameter));

            return zusatzkostenDataItems;
        }
    }
}
