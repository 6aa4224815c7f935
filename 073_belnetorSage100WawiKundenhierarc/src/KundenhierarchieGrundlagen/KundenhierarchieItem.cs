/*
 * Represents one node of a customer hierarchy whose levels are Int. Zentrale, Zentrale, Kontor,
 * Kundenbereich and Kunde, plus the unassigned level "[nicht zugeordnet]", and saves moves between
 * those levels. An item is built from a Row by column name and turned back into a Row with the
 * same fifteen column names, so a change to one direction has to be made in the other too.
 * MoveSelfAndDecendants reads the current Mandant and rewrites each dragged item's level, parent
 * and ancestor fields from the target. For each item it issues one UPDATE against ELBELORAdressen,
 * plus a second one for the target when the target was unassigned. It returns the changed items so
 * a caller can redisplay them.
 */
using System;
using System.Collections.Generic;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Data;
using Renlarex.Shared.RealTimeData.Common;
using belnetor.Sage100.Wawi.Kundenhierarchie.RealTimeData.KundenhierarchieGrundlagen;
using Renlarex.ApplicationServer.OfficeLine;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.Integration.Data;
using System.Data;

namespace belnetor.Sage100.Wawi.Kundenhierarchie.RealTimeData.KundenhierarchieGrundlagen
{
    /// <summary>
    /// Plain mutable data holder: the level is the text in Ebene, each ancestor level's customer
    /// number sits in its own property, and a matching Matchcode property sits beside each one.
    /// </summary>
    internal class KundenhierarchieItem
    {
        /// <summary>
        /// Leaves every property at its default, which is null for the strings and zero for
        /// Adressnummer.
        /// </summary>
        public KundenhierarchieItem() { }

        /// <summary>
        /// Copies each column by name. The columns intZentrale and intZentraleMatchcode start with
        /// a lower-case letter while their properties do not, and GetRow writes the same spellings,
        /// so a round trip keeps the values.
        /// </summary>
        public KundenhierarchieItem(Renlarex.Shared.RealTimeData.Common.Row row)

        {
            Adressnummer = row.GetValue<int>("Adressnummer");
            Ebene = row.GetValue<string>("Ebene");
            Kundennummer = row.GetValue<string>("Kundennummer");
            KundeMatchcode = row.GetValue<string>("KundeMatchcode");
            IntZentrale = row.GetValue<string>("intZentrale");
            Zentrale = row.GetValue<string>("Zentrale");
            Kontor = row.GetValue<string>("Kontor");
            Kundenbereich = row.GetValue<string>("Kundenbereich");
            Gruppe = row.GetValue<string>("Gruppe");
            KontorMatchcode = row.GetValue<string>("KontorMatchcode");
            KundenbereichMatchcode = row.GetValue<string>("KundenbereichMatchcode");
            ZentraleMatchcode = row.GetValue<string>("ZentraleMatchcode");
            IntZentraleMatchcode = row.GetValue<string>("intZentraleMatchcode");
            activeFlag = row.GetValue<string>("activeFlag");
            Parent = row.GetValue<string>("Parent");
        }
        /// <summary>
        /// Address key used in the WHERE Adresse = ... clauses, where together with the Mandant id
        /// it selects a single row of ELBELORAdressen.
        /// </summary>
        public int Adressnummer { get; set; }
        /// <summary>
        /// Level text that MoveSelfAndDecendants compares by exact string equality. A target whose
        /// text matches none of the known levels, including Kunde, falls into the branch that
        /// unassigns the dragged item.
        /// </summary>
        public string Ebene { get; set; }
        /// <summary>
        /// Own customer number. When an item becomes a level node it is copied into that level's
        /// property, for example a dragged Kontor gets Kontor = Kundennummer, and children store it
        /// as their Parent.
        /// </summary>
        public string Kundennummer { get; set; }
        public string KundeMatchcode { get; set; }
        public string IntZentrale { get; set; }
        public string Zentrale { get; set; }
        public string Kontor { get; set; }
        /// <summary>
        /// Saved in the USER_Kunde column, as the UPDATE statements below show, not in a column
        /// named Kundenbereich.
        /// </summary>
        public string Kundenbereich { get; set; }
        public string Gruppe { get; set; }
        public string KontorMatchcode { get; set; }
        public string KundenbereichMatchcode { get; set; }
        public string ZentraleMatchcode { get; set; }
        public string IntZentraleMatchcode { get; set; }
        /// <summary>
        /// Kundennummer of the node this item hangs under. It is set to an empty string when the
        /// item is unassigned.
        /// </summary>
        public string Parent { get; set; }
        /// <summary>
        /// Carried through the Row in both directions as text; nothing in this class interprets it.
        /// </summary>
        public string activeFlag { get; set; }

        //this function just returns an object seting up the data for the item
        public Renlarex.Shared.RealTimeData.Common.Row GetRow()
        {
            Renlarex.Shared.RealTimeData.Common.Row theRow = new Renlarex.Shared.RealTimeData.Common.Row();
            theRow.Fill("Adressnummer", Adressnummer);
            theRow.Fill("Ebene", Ebene);
            theRow.Fill("Kundennummer", Kundennummer);
            theRow.Fill("KundeMatchcode", KundeMatchcode);
            theRow.Fill("intZentrale", IntZentrale);
            theRow.Fill("Zentrale", Zentrale);
            theRow.Fill("Kontor", Kontor);
            theRow.Fill("Kundenbereich", Kundenbereich);
            theRow.Fill("Gruppe", Gruppe);
            theRow.Fill("KontorMatchcode", KontorMatchcode);
            theRow.Fill("KundenbereichMatchcode", KundenbereichMatchcode);
            theRow.Fill("ZentraleMatchcode", ZentraleMatchcode);
            theRow.Fill("intZentraleMatchcode", IntZentraleMatchcode);
            theRow.Fill("activeFlag", activeFlag);
            theRow.Fill("Parent", Parent);
            return theRow;
        }

        /// <summary>
        /// Moves each item in sourceItemList under targetItem and saves the new assignment to
        /// ELBELORAdressen for the current Mandant. It returns the dragged items with their
        /// recalculated fields. The item's new level is always one below the target's level. An
        /// empty list returns an empty list and writes nothing. Statements run one by one with no
        /// shared transaction, so a failure leaves earlier items saved.
        /// </summary>
        public static List<KundenhierarchieItem> MoveSelfAndDecendants(KundenhierarchieItem targetItem, List<KundenhierarchieItem> sourceItemList)
        {
            // Receives every dragged item after its fields are rewritten, in the order of
            // sourceItemList.
            List<KundenhierarchieItem> changedItems = new List<KundenhierarchieItem>();
            // The Mandant id goes into every WHERE clause, so only rows of the current Mandant are
            // changed, and its MainDevice runs the statements.
            var mandant = ServiceContext.Current.Mandant;
            // Declared outside the loop, so a value left by one iteration is still present in the
            // next unless a branch assigns it again.
            string sqlCommand = ""; 

            foreach (KundenhierarchieItem dragItem in sourceItemList)
            {
                // Set only when the target was unassigned. In that case the target's own row is
                // also written after the dragged item's statement.
                bool wasUnassigned = false;
                // Target at the top level: the dragged item becomes a Zentrale directly under it.
                if (targetItem.Ebene == "Int. Zentrale")
                {
                    // An unassigned item has no children yet, so only its own row is updated by
                    // Adresse, and its own Kundennummer is stored as its Zentrale.
                    if (dragItem.Ebene == "[nicht zugeordnet]")
                    {
                        sqlCommand = "UPDATE ELBELORAdressen set " +
                        "USER_intZentrale = " + SqlStrings.ToSqlString(targetItem.IntZentrale) + "," +
                        "USER_Zentrale = " + SqlStrings.ToSqlString(dragItem.Kundennummer) +
                        string.Format("WHERE Adresse = {0} AND Mandant = {1}", dragItem.Adressnummer, mandant.Id);
                    }
                    else
                    {
                        // Matching on USER_Zentrale updates the dragged Zentrale and every row
                        // below it in one statement. For example, moving Zentrale 100 under Int.
                        // Zentrale 5 sets USER_intZentrale to 5 on all rows whose USER_Zentrale is
                        // 100.
                        sqlCommand = "UPDATE ELBELORAdressen set " +
                           "USER_intZentrale = " + SqlStrings.ToSqlString(targetItem.IntZentrale) +
                           string.Format(" WHERE USER_Zentrale = {0} AND Mandant = {1}", SqlStrings.ToSqlString(dragItem.Kundennummer), mandant.Id);
                    }
                    // Mirrors the new assignment in memory: the target becomes Parent and supplies
                    // the Int. Zentrale, and the item becomes its own Zentrale.
                    dragItem.Ebene = "Zentrale";
                    dragItem.Parent = targetItem.Kundennummer;
                    dragItem.IntZentrale = targetItem.IntZentrale;
                    dragItem.Zentrale = dragItem.Kundennummer;
                    dragItem.IntZentraleMatchcode = targetItem.IntZentraleMatchcode;
                    dragItem.ZentraleMatchcode = dragItem.KundeMatchcode;
                }
                else if (targetItem.Ebene == "Zentrale")
                {
                    // Target is a Zentrale: the dragged item becomes a Kontor and inherits the
                    // target's Int. Zentrale and Zentrale.
                    if (dragItem.Ebene == "[nicht zugeordnet]")
                    {
                        sqlCommand = "UPDATE ELBELORAdressen set " +
                        "USER_intZentrale = " + SqlStrings.ToSqlString(targetItem.IntZentrale) + "," +
                        "USER_Zentrale = " + SqlStrings.ToSqlString(targetItem.Zentrale) + "," +
                        "USER_Kontor = " + SqlStrings.ToSqlString(dragItem.Kundennummer) +
                        string.Format("WHERE Adresse = {0} AND Mandant = {1}", dragItem.Adressnummer, mandant.Id);
                    }
                    else
                    {
                        // Matching on USER_Kontor moves the dragged Kontor together with all its
                        // descendants. Their USER_Kontor stays as it is, and only the two ancestor
                        // columns above it change.
                        sqlCommand = "UPDATE ELBELORAdressen set " +
                        "USER_intZentrale = " + SqlStrings.ToSqlString(targetItem.IntZentrale) + " ," +
                        "USER_Zentrale = " + SqlStrings.ToSqlString(targetItem.Zentrale) + " " +
                            string.Format(" WHERE USER_Kontor = {0} AND Mandant = {1}", SqlStrings.ToSqlString(dragItem.Kundennummer), mandant.Id);
                    }
                    dragItem.Ebene = "Kontor";
                    dragItem.Parent = targetItem.Kundennummer;
                    dragItem.IntZentrale = targetItem.IntZentrale;
                    dragItem.Zentrale = targetItem.Zentrale;
                    dragItem.Kontor = dragItem.Kundennummer;
                    dragItem.IntZentraleMatchcode = targetItem.IntZentraleMatchcode;
                    dragItem.ZentraleMatchcode = targetItem.ZentraleMatchcode;
                    dragItem.KontorMatchcode = dragItem.KundeMatchcode;
                }
                else if (targetItem.Ebene == "Kontor")
                {
                    // Target is a Kontor: the dragged item becomes a Kundenbereich, which is
                    // stored in USER_Kunde.
                    if (dragItem.Ebene == "[nicht zugeordnet]")
                    {
                        sqlCommand = "UPDATE ELBELORAdressen set " +
                        "USER_intZentrale = " + SqlStrings.ToSqlString(targetItem.IntZentrale) + "," +
                        "USER_Zentrale = " + SqlStrings.ToSqlString(targetItem.Zentrale) + "," +
                        "USER_Kontor = " + SqlStrings.ToSqlString(targetItem.Kontor) + "," +
                        "USER_Kunde = " + SqlStrings.ToSqlString(dragItem.Kundennummer) +
                        string.Format("WHERE Adresse = {0} AND Mandant = {1}", dragItem.Adressnummer, mandant.Id);
                    }
                    else
                    {
                        // Rows whose USER_Kunde equals the dragged Kundennummer, meaning the
                        // Kundenbereich and its customers, receive the target's three ancestor
                        // values.
                        sqlCommand = "UPDATE ELBELORAdressen set " +
                        "USER_intZentrale = " + SqlStrings.ToSqlString(targetItem.IntZentrale) + " ," +
                        "USER_Zentrale = " + SqlStrings.ToSqlString(targetItem.Zentrale) + " ," +
                        "USER_Kontor = " + SqlStrings.ToSqlString(targetItem.Kontor) +
                            string.Format(" WHERE USER_Kunde = {0} AND Mandant = {1}", SqlStrings.ToSqlString(dragItem.Kundennummer), mandant.Id);
                    }
                    dragItem.Ebene = "Kundenbereich";
                    dragItem.Parent = targetItem.Kundennummer;
                    dragItem.IntZentrale = targetItem.IntZentrale;
                    dragItem.Zentrale = targetItem.Zentrale;
                    dragItem.Kontor = targetItem.Kontor;
                    dragItem.Kundenbereich = dragItem.Kundennummer;
                    dragItem.IntZentraleMatchcode = targetItem.IntZentraleMatchcode;
                    dragItem.ZentraleMatchcode = targetItem.ZentraleMatchcode;
                    dragItem.KontorMatchcode = targetItem.KontorMatchcode;
                    dragItem.KundenbereichMatchcode = dragItem.KundeMatchcode;
                }
                else if (targetItem.Ebene == "Kundenbereich")
                {
                    // Target is a Kundenbereich: the dragged item becomes a leaf Kunde, so only
                    // its own row is updated. That statement is built from the in-memory fields,
                    // which is why they are assigned before it here, unlike in the branches above.
                    dragItem.Ebene = "Kunde";
                    dragItem.Parent = targetItem.Kundennummer;
                    dragItem.IntZentrale = targetItem.IntZentrale;
                    dragItem.Zentrale = targetItem.Zentrale;
                    dragItem.Kontor = targetItem.Kontor;
                    dragItem.Kundenbereich = targetItem.Kundenbereich;
                    dragItem.IntZentraleMatchcode = targetItem.IntZentraleMatchcode;
                    dragItem.ZentraleMatchcode = targetItem.ZentraleMatchcode;
                    dragItem.KontorMatchcode = targetItem.KontorMatchcode;
                    dragItem.KundenbereichMatchcode = targetItem.KundeMatchcode;
                    /// Update Drag item in albelle
                    sqlCommand = "UPDATE ELBELORAdressen set " +
                    "USER_intZentrale = " + SqlStrings.ToSqlString(dragItem.IntZentrale) + "," +
                    "USER_Zentrale = " + SqlStrings.ToSqlString(dragItem.Zentrale) + "," +
                    "USER_Kontor = " + SqlStrings.ToSqlString(dragItem.Kontor) + "," +
                    "USER_Kunde = " + SqlStrings.ToSqlString(dragItem.Kundenbereich) + " " +
                    string.Format("WHERE Adresse = {0} AND Mandant = {1}", dragItem.Adressnummer, mandant.Id);
                }
                else if (targetItem.Ebene == "[nicht zugeordnet]")
                {
                    // Dropping onto an unassigned item promotes the target to the level one above
                    // the dragged item. Because of that, the target is rewritten and saved as
                    // well.
                    wasUnassigned = true;
                    // Example: dragging unassigned customer 200 onto unassigned 300 makes 300 a
                    // Kundenbereich and 200 a Kunde with USER_Kunde = 300. The second statement
                    // then stores 300 as USER_Kunde on 300's own row.
                    if (dragItem.Ebene == "[nicht zugeordnet]" || dragItem.Ebene == "Kunde")
                    {
                        dragItem.Ebene = "Kunde";
                        dragItem.Parent = targetItem.Kundennummer;
                        dragItem.IntZentrale = "";
                        dragItem.Zentrale = "";
                        dragItem.Kontor = "";
                        dragItem.Kundenbereich = targetItem.Kundennummer;
                        dragItem.KundenbereichMatchcode = targetItem.KundeMatchcode;
                        // The target is changed in place, so later items in the same list see
                        // targetItem.Ebene as Kundenbereich. They take the Kundenbereich branch
                        // with wasUnassigned false.
                        targetItem.Ebene = "Kundenbereich";
                        targetItem.IntZentrale = "";
                        targetItem.Zentrale = "";
                        targetItem.Kontor = "";
                        targetItem.Parent = "";
                        targetItem.Kundenbereich = targetItem.Kundennummer;
                        targetItem.KundenbereichMatchcode = targetItem.KundeMatchcode;
                        /// Update Drag item in albelle
                        sqlCommand = "UPDATE ELBELORAdressen set " +
                        "USER_intZentrale = " + SqlStrings.ToSqlString(dragItem.IntZentrale) + "," +
                        "USER_Zentrale = " + SqlStrings.ToSqlString(dragItem.Zentrale) + "," +
                        "USER_Kontor = " + SqlStrings.ToSqlString(dragItem.Kontor) + "," +
                        "USER_Kunde = " + SqlStrings.ToSqlString(dragItem.Kundenbereich) + " " +
                        string.Format("WHERE Adresse = {0} AND Mandant = {1}", dragItem.Adressnummer, mandant.Id);
                    }
                    else if (dragItem.Ebene == "Kundenbereich")
                    {
                        // The target becomes a Kontor with no ancestors. The dragged Kundenbereich
                        // keeps its customers, which are matched by USER_Kunde and receive the
                        // target as USER_Kontor along with empty upper levels.
                        targetItem.Ebene = "Kontor";
                        targetItem.IntZentrale = "";
                        targetItem.Zentrale = "";
                        targetItem.Kontor = targetItem.Kundennummer;
                        targetItem.KontorMatchcode = targetItem.KundeMatchcode;
                        targetItem.Kundenbereich = "";
                        dragItem.Ebene = "Kundenbereich";
                        dragItem.Parent = targetItem.Kundennummer;
                        dragItem.IntZentrale = targetItem.IntZentrale;
                        dragItem.Zentrale = targetItem.Zentrale;
                        dragItem.Kontor = targetItem.Kontor;
                        dragItem.Kundenbereich = dragItem.Kundennummer;
                        dragItem.IntZentraleMatchcode = targetItem.IntZentraleMatchcode;
                        dragItem.ZentraleMatchcode = targetItem.ZentraleMatchcode;
                        dragItem.KontorMatchcode = targetItem.KontorMatchcode;
                        dragItem.KundenbereichMatchcode = dragItem.KundeMatchcode;
                        sqlCommand = "UPDATE ELBELORAdressen set " +
                        "USER_intZentrale = " + SqlStrings.ToSqlString(targetItem.IntZentrale) + " ," +
                        "USER_Zentrale = " + SqlStrings.ToSqlString(targetItem.Zentrale) + " ," +
                        "USER_Kontor = " + SqlStrings.ToSqlString(targetItem.Kontor) +
                            string.Format(" WHERE USER_Kunde = {0} AND Mandant = {1}", SqlStrings.ToSqlString(dragItem.Kundenbereich), mandant.Id);
                    }
                    else if (dragItem.Ebene == "Kontor")
                    {
                        // Same pattern one level up: the target becomes a Zentrale, and the
                        // dragged Kontor's subtree, matched by USER_Kontor, receives it as
                        // USER_Zentrale.
                        targetItem.Ebene = "Zentrale";
                        targetItem.IntZentrale = "";
                        targetItem.Zentrale = targetItem.Kundennummer;
                        targetItem.ZentraleMatchcode = targetItem.KundeMatchcode;
                        dragItem.Ebene = "Kontor";
                        dragItem.Parent = targetItem.Kundennummer;
                        dragItem.IntZentrale = targetItem.IntZentrale;
                        dragItem.Zentrale = targetItem.Zentrale;
                        dragItem.Kontor = dragItem.Kundennummer;
                        dragItem.IntZentraleMatchcode = targetItem.IntZentraleMatchcode;
                        dragItem.ZentraleMatchcode = targetItem.ZentraleMatchcode;
                        dragItem.KontorMatchcode = dragItem.KundeMatchcode;
                        sqlCommand = "UPDATE ELBELORAdressen set " +
                        "USER_intZentrale = " + SqlStrings.ToSqlString(targetItem.IntZentrale) + " ," +
                        "USER_Zentrale = " + SqlStrings.ToSqlString(targetItem.Zentrale) + " " +
                            string.Format(" WHERE USER_Kontor = {0} AND Mandant = {1}", SqlStrings.ToSqlString(dragItem.Kontor), mandant.Id);
                    }
                    else if (dragItem.Ebene == "Zentrale")
                    {
                        // The target becomes an Int. Zentrale, and every row whose USER_Zentrale
                        // equals the dragged Zentrale receives it as USER_intZentrale.
                        targetItem.Ebene = "Int. Zentrale";
                        targetItem.IntZentrale = targetItem.Kundennummer;
                        targetItem.IntZentraleMatchcode = targetItem.KundeMatchcode;
                        dragItem.Ebene = "Zentrale";
                        dragItem.Parent = targetItem.Kundennummer;
                        dragItem.IntZentrale = targetItem.IntZentrale;
                        dragItem.Zentrale = dragItem.Kundennummer;
                        dragItem.IntZentraleMatchcode = targetItem.IntZentraleMatchcode;
                        dragItem.ZentraleMatchcode = dragItem.KundeMatchcode;
                        sqlCommand = "UPDATE ELBELORAdressen set " +
                        "USER_intZentrale = " + SqlStrings.ToSqlString(targetItem.IntZentrale) +
                            string.Format(" WHERE USER_Zentrale = {0} AND Mandant = {1}", SqlStrings.ToSqlString(dragItem.Zentrale), mandant.Id);
                    }
                }
                else
                {
                    //check against current ebene first since we don't have the current adress vorher
                    sqlCommand = string.Format("UPDATE ELBELORAdressen set USER_intZentrale = null, USER_Zentrale = null, USER_Kontor = null, USER_Kunde = null WHERE Mandant = {0} AND ", mandant.Id);
                    // This branch runs when the target is a Kunde or has an unrecognised level.
                    // The WHERE part follows the dragged item's old level, so a whole subtree is
                    // detached at once: dragging out Kontor 400 nulls all four columns on every
                    // row whose USER_Kontor is 400.
                    if (dragItem.Ebene == "Int. Zentrale")
                    {
                        sqlCommand += "USER_intZentrale = " + SqlStrings.ToSqlString(dragItem.IntZentrale);
                    }
                    else if (dragItem.Ebene == "Zentrale")
                    {
                        sqlCommand += "USER_Zentrale = " + SqlStrings.ToSqlString(dragItem.Zentrale);
                    }
                    else if (dragItem.Ebene == "Kontor")
                    {
                        sqlCommand += "USER_Kontor = " + SqlStrings.ToSqlString(dragItem.Kontor);
                    }
                    else if (dragItem.Ebene == "Kundenbereich")
                    {
                        sqlCommand += "USER_Kunde = " + SqlStrings.ToSqlString(dragItem.Kundenbereich);
                    }
                    else if (dragItem.Ebene == "Kunde")
                    {
                        // A Kunde has no descendants, so only its own row is matched, through the
                        // @adresse parameter that is supplied when the statement is executed.
                        sqlCommand += "Adresse = @adresse";
                    }
                    else if (dragItem.Ebene == "[nicht zugeordnet]")
                    {
                        // The item is already unassigned, and the empty command makes the
                        // execution step skip the database.
                        sqlCommand = "";
                    }
                    // Only the level, the parent and the four ancestor numbers are cleared here;
                    // the Matchcode properties keep their old values.
                    dragItem.Ebene = "[nicht zugeordnet]";
                    dragItem.Parent = "";
                    dragItem.IntZentrale = "";
                    dragItem.Zentrale = "";
                    dragItem.Kontor = "";
                    dragItem.Kundenbereich = "";
                }
                //display changed item in presenter
                changedItems.Add(dragItem);
                // The item was added to changedItems before this step, but because a failure is
                // rethrown, the list is not returned from that call.
                try
                {
                    if (!sqlCommand.IsEmpty())
                    {
                        // The anonymous object binds @adresse; of all the statements built above,
                        // only the Kunde detach statement refers to it.
                        mandant.MainDevice.Execute(sqlCommand, new { adresse = dragItem.Adressnummer });
                    }
                    // Runs after the dragged item's statement and writes the target's row from the
                    // target's rewritten in-memory fields.
                    if (wasUnassigned)
                    {
                        var sql = "UPDATE ELBELORAdressen set " +
                            "USER_intZentrale = " + SqlStrings.ToSqlString(targetItem.IntZentrale) + ", " +
                            "USER_Zentrale = " + SqlStrings.ToSqlString(targetItem.Zentrale) + ", " +
                            "USER_Kontor = " + SqlStrings.ToSqlString(targetItem.Kontor) + ", " +
                            "USER_Kunde = " + SqlStrings.ToSqlString(targetItem.Kundenbereich) + " " +
                        string.Format("WHERE Adresse = {0} AND Mandant = {1}", targetItem.Adressnummer, mandant.Id);
                        mandant.MainDevice.Execute(sql);
                    }
                }
                catch (Exception)
                {
                    // Rethrows the exception unchanged. Statements already executed for earlier
                    // items stay in the database, and so does the dragged item's statement when
                    // the target's statement is the one that fails.
                    throw;
                }
            }
            // Holds the same instances that were passed in, now modified. The target may also have
            // been modified, but it is not part of this list.
            return changedItems;
        }
    }
}
