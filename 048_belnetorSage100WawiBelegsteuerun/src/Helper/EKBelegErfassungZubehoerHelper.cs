/*
 * Manages accessory groups on purchase documents of one Erfassungsart. An article position with
 * accessories gets a temporary origin handle and a zero quantity, and the positions sharing that
 * origin handle form one group. On save, the group's origin is rewritten to the new handle of the
 * position flagged ZubehoerAnlageaufnahme and copied into user fields. On load, those fields are
 * read back and RefreshZubehoer decides how the accessories are to be updated. Deletion takes two
 * calls: EKBelegSetDeleteZubehoerPositionen flags and counts positions, then
 * EKBelegDeleteZubehoerPositionen removes the flagged ones, while the proxy methods move the
 * counts and accessory fields between document objects and data containers.
 */
namespace belnetor.Sage100.Wawi.Belegsteuerung.Helper
{
    using Renlarex.OfficeLine.Data;
    using Renlarex.OfficeLine.Data.Entities.Main;
    using Renlarex.OfficeLine.Engine;
    using Renlarex.OfficeLine.Wawi.BelegEngine;
    using Renlarex.OfficeLine.Wawi.Tools;
    using Renlarex.OfficeLine.Wawi.ValidationEngine;
    using Renlarex.Shared.RealTimeData.Common;
    using Renlarex.Core.Tools;
    using Renlarex.Shared.RealTimeData.Common.Utilities;
    using Renlarex.Core.Data;
    using System.Reflection;

    /// <summary>
    /// Holds no state. Every public method except RefreshZubehoer returns at once for an
    /// Erfassungsart other than 4100.
    /// </summary>
    public static class EKBelegErfassungZubehoerHelper
    {
        /// <summary>
        /// Handles only article positions whose article variant can be found. It sets the storage
        /// place and copies the article's accessory assignment. For a position that has accessories
        /// but no origin handle yet, it also opens a new accessory group.
        /// </summary>
        public static void EKBelegPosSetArtikelZubehoer(Mandant man, BelegPosition position)
        {
            if (position.Erfassungsart != (Erfassungsart)4100) // belnetor21379 Bestell-, Wareneingangsbeleg
            { return; }

            if (position.Positionstyp != Positionstyp.Artikel)
            { return; }

            // The lookup uses the article number, the client id and the variant handle. A null
            // result, such as an unknown article or variant, leaves the position untouched.
            ArtikelVariantenItem item = man.MainDevice.Entities.ArtikelVarianten
                .GetItem(position.Artikelnummer, man.Id, position.AuspraegungsHandle);

            if (item is null)
            { return; }

            ZubehoerHelper.SetLagerplatz(man, position);
            position.VKZubehoerZuordnung = item.HatZubehoerValue;

            // A position that already carries an origin handle, for example one that was reloaded,
            // keeps it, so calling this method again does not start a second group.
            if (position.VKUrsprungsHandle == 0 & position.VKZubehoerZuordnung > 0)
            {
                // The document creates a new temporary origin handle through its non-public
                // method, and this position takes it over. Accessories added afterwards can then
                // share that value until the save replaces it with the position's new handle.
                VKNewTempUrsprungsHandle(position.Parent);
                position.VKUrsprungsHandle = position.Parent.VKUrsprungsHandleTemporaer;

                // Marks this position as the one that opens the group, unless some accessory flag
                // is already set. SaveZubehoerArtikelEinkauf and RefreshZubehoer both test this
                // bit.
                if (position.VKZubehoerKennung == ZubehoerKennung.NoZubehoer)
                { position.VKZubehoerKennung = ZubehoerKennung.ZubehoerAnlageaufnahme; }

                // The quantity is zeroed first, then the base quantity, the position and the whole
                // document are recalculated in that order, so the totals reflect the zero
                // quantity.
                position.Menge = decimal.Zero;
                position.RefreshBasismenge(true);
                position.Calculate();
                position.Parent.Calculate(false);
            }
        }

        /// <summary>
        /// Copies the accessory state of each position into its user fields. Only new article
        /// positions with a positive origin handle are touched (see SaveZubehoerArtikelEinkauf).
        /// </summary>
        public static void EKBelegSaveZubehoer(Mandant man, Beleg beleg)
        {
            if (beleg.Erfassungsart != (Erfassungsart)4100) // belnetor21379 Bestell-, Wareneingangsbeleg
            { return; }

            foreach (BelegPosition position in beleg.Positionen)
            {
                SaveZubehoerArtikelEinkauf(man, position);
            }
        }

        /// <summary>
        /// Does the reverse of EKBelegSaveZubehoer: it rebuilds the accessory state of every
        /// position from its user fields. Only after all positions are done does it set the
        /// document value ErwBelegZubehoerIgnoreRecalc to -1.
        /// </summary>
        public static void EKBelegLoadZubehoer(Mandant man, Beleg beleg)
        {
            if (beleg.Erfassungsart != (Erfassungsart)4100) // belnetor21379 Bestell-, Wareneingangsbeleg
            { return; }

            foreach (BelegPosition position in beleg.Positionen)
            {
                ReloadZubehoerArtikelEinkauf(man, position);
            }

            beleg.GarritixProperties.ShortValues["ErwBelegZubehoerIgnoreRecalc"] = -1;
        }

        /// <summary>
        /// Restores the accessory state of a single position, the same way EKBelegLoadZubehoer does
        /// for all positions.
        /// </summary>
        public static void EKBelegPositionLoadZubehoer(Mandant man, BelegPosition position)
        {
            if (position.Erfassungsart != (Erfassungsart)4100) // belnetor21379 Bestell-, Wareneingangsbeleg
            { return; }

            ReloadZubehoerArtikelEinkauf(man, position);
        }

        /// <summary>
        /// This is the first deletion step. It only flags positions and stores the counts on the
        /// document, and nothing is removed here. The counts reach the container through
        /// EKBelegProxyBelegToContainerZubehoer.
        /// </summary>
        public static void EKBelegSetDeleteZubehoerPositionen(Mandant man, Beleg beleg)
        {
            if (beleg.Erfassungsart != (Erfassungsart)4100) // belnetor21379 Bestell-, Wareneingangsbeleg
            { return; }

            SetZubehoerLoeschen(man, beleg);
            SetTextposLoeschen(man, beleg);
        }

        public static void EKBelegDeleteZubehoerPositionen(Mandant man, Beleg beleg)
        {
            if (beleg.Erfassungsart != (Erfassungsart)4100) // belnetor21379 Bestell-, Wareneingangsbeleg
            { return; }

            // The loop runs backwards so that removing the entry at an index does not shift
            // positions that have not been visited yet. A forward loop would skip the entry that
            // follows each removed one.
            for (int index = beleg.Positionen.Count - 1; index >= 0; index--)
            {
                if (beleg.Positionen[index].DataServiceTransfer.VKZubehoerLoeschen)
                { beleg.Positionen.Remove(index); }
            }
        }

        /// <summary>
        /// Each count is written under two field names. EKBelegProxyContainerToBelegZubehoer reads
        /// the prefixed field last, so its value wins when both fields are present.
        /// </summary>
        public static void EKBelegProxyBelegToContainerZubehoer(Mandant man, Beleg beleg, DataContainer dtoBeleg)
        {
            if (beleg.Erfassungsart != (Erfassungsart)4100) // belnetor21379 Bestell-, Wareneingangsbeleg
            { return; }

            dtoBeleg.Fill("AnzZubehoerLoeschen", beleg.DataServiceTransfer.AnzZubehoerLoeschen);
            dtoBeleg.Fill("AnzTextposLoeschen", beleg.DataServiceTransfer.AnzTextposLoeschen);

            // belnetor20220321 belnetor-spezifischen Feldname verwenden, damit Sage4Wawi Extension nicht Sage100 Feld befüllt.
            dtoBeleg.Fill("belnetorAnzZubehoerLoeschen", beleg.DataServiceTransfer.AnzZubehoerLoeschen);
            dtoBeleg.Fill("belnetorAnzTextposLoeschen", beleg.DataServiceTransfer.AnzTextposLoeschen);
        }

        public static void EKBelegProxyContainerToBelegZubehoer(Mandant man, Beleg beleg, DataContainer dtoBeleg)
        {
            if (beleg.Erfassungsart != (Erfassungsart)4100) // belnetor21379 Bestell-, Wareneingangsbeleg
            { return; }

            // Each field is optional. When a field is missing, the current count on the document
            // stays as it is.
            if (dtoBeleg.ContainsField("AnzZubehoerLoeschen"))
            { beleg.DataServiceTransfer.AnzZubehoerLoeschen = dtoBeleg["AnzZubehoerLoeschen"].ToInt32(); }

            if (dtoBeleg.ContainsField("AnzTextposLoeschen"))
            { beleg.DataServiceTransfer.AnzTextposLoeschen = dtoBeleg["AnzTextposLoeschen"].ToInt32(); }

            // belnetor20220321 belnetor-spezifischen Feldname verwenden, damit Sage4Wawi Extension nicht Sage100 Feld befüllt.
            if (dtoBeleg.ContainsField("belnetorAnzZubehoerLoeschen"))
            { beleg.DataServiceTransfer.AnzZubehoerLoeschen = dtoBeleg["belnetorAnzZubehoerLoeschen"].ToInt32(); }

            if (dtoBeleg.ContainsField("belnetorAnzTextposLoeschen"))
            { beleg.DataServiceTransfer.AnzTextposLoeschen = dtoBeleg["belnetorAnzTextposLoeschen"].ToInt32(); }
        }

        /// <summary>
        /// Sends one position's menu availability and accessory fields to the container.
        /// </summary>
        public static void EKBelegPosProxyBelegPosToContainerPosZubehoer(Mandant man, Beleg beleg, BelegPosition position, DataContainer dtoPosition)
        {
            if (beleg.Erfassungsart != (Erfassungsart)4100) // belnetor21379 Bestell-, Wareneingangsbeleg
            { return; }

            bool flag1 = false;
            bool flag2 = false;
            Belegerfassung validation = new Belegerfassung(ValidationRule.Full);
            // Under full validation, CanInsertPosition decides whether the accessory catalogue
            // menu may be offered for this position.
            bool canEdit = validation.CanInsertPosition(position);

            // MenuZubehoer is offered only for positions that do not open a group, and only if the
            // document is editable.
            if (!BitOperations.IsTrue((int)position.VKZubehoerKennung, (int)ZubehoerKennung.ZubehoerAnlageaufnahme))
            { flag1 = beleg.DataServiceTransfer.IstBearbeitbar; }

            // MenuZubehoerkatalog needs all of these: the group-opening bit,
            // VKAnzahlBelegeVorgangGG of 0, an editable document and an insertable position. For
            // example, a flagged position with count 0 in an editable document where insertion is
            // allowed gives true. The same position with count 1 gives false.
            if (
                position.VKZubehoerKennung != ZubehoerKennung.NoZubehoer
                && BitOperations.IsTrue((int)position.VKZubehoerKennung, (int)ZubehoerKennung.ZubehoerAnlageaufnahme)
                && beleg.VKAnzahlBelegeVorgangGG == 0
            )
            { flag2 = beleg.DataServiceTransfer.IstBearbeitbar & canEdit; }

            dtoPosition.Fill("MenuZubehoer", flag1);
            dtoPosition.Fill("MenuZubehoerkatalog", flag2);
            dtoPosition.Fill("VkUrsprungsHandle", position.VKUrsprungsHandle);
            dtoPosition.Fill("VKUrsprungsHandleLoad", position.VKUrsprungsHandleLoad);
            dtoPosition.Fill("VKZubehoerZuordnung", position.VKZubehoerZuordnung);
            dtoPosition.Fill("VKZubehoertextRtf", position.VKZubehoertextRtf);
            dtoPosition.Fill("VKZubehoertext", position.VKZubehoertext);
            dtoPosition.Fill("ZubehoerLoeschen", position.DataServiceTransfer.VKZubehoerLoeschen);
            dtoPosition.Fill("ZubehoerAktualisieren", (int)position.VKZubehoerAktualisieren);
            dtoPosition.Fill("VkZubehoerHandle", position.VKZubehoerHandle);
            dtoPosition.Fill("VkZubehoerKennung", (int)position.VKZubehoerKennung);
            // Sent as -1 or 0 rather than as a bool. EKBelegPosProxyContainerPosToBelegPosZubehoer
            // does not read this field back, nor the two menu flags.
            dtoPosition.Fill("VKIstZubehoerArtikel", ((int)position.VKZubehoerKennung & 16) == 16 ? -1 : 0); // NICHT IsTrue
            dtoPosition.Fill("VKZubehoerartikelZu", position.VKZubehoerartikelZu);
        }

        /// <summary>
        /// Applies each field only if the container carries it, so a partial container leaves the
        /// other values unchanged.
        /// </summary>
        public static void EKBelegPosProxyContainerPosToBelegPosZubehoer(Mandant man, Beleg beleg, BelegPosition position, DataContainer dtoPosition)
        {
            if (beleg.Erfassungsart != (Erfassungsart)4100) // belnetor21379 Bestell-, Wareneingangsbeleg
            { return; }

            if (dtoPosition.ContainsField("VkUrsprungsHandle"))
            { position.VKUrsprungsHandle = dtoPosition["VkUrsprungsHandle"].ToInt32(); }

            if (dtoPosition.ContainsField("VkUrsprungsHandleLoad"))
            { position.VKUrsprungsHandleLoad = dtoPosition["VkUrsprungsHandleLoad"].ToInt32(); }

            if (dtoPosition.ContainsField("VKZubehoerZuordnung"))
            { position.VKZubehoerZuordnung = dtoPosition["VKZubehoerZuordnung"].ToInt16(); }

            if (dtoPosition.ContainsField("VKZubehoertextRtf"))
            { position.VKZubehoertextRtf = dtoPosition["VKZubehoertextRtf"].ToString(false); }

            if (dtoPosition.ContainsField("VKZubehoertext"))
            { position.VKZubehoertext = dtoPosition["VKZubehoertext"].ToString(false); }

            // The HTML text is cleared on every call because no HTML field is read from the
            // container. A later save of a new position stores this empty value in
            // USER_ZubehoerTextHTML.
            position.VKZubehoertextHtml = string.Empty;

            if (dtoPosition.ContainsField("VkZubehoerHandle"))
            { position.VKZubehoerHandle = dtoPosition["VkZubehoerHandle"].ToInt32(); }

            if (dtoPosition.ContainsField("VkZubehoerKennung"))
            { position.VKZubehoerKennung = (ZubehoerKennung)dtoPosition["VkZubehoerKennung"].ToInt32(); }

            if (dtoPosition.ContainsField("ZubehoerLoeschen"))
            { position.DataServiceTransfer.VKZubehoerLoeschen = dtoPosition["ZubehoerLoeschen"].ToBoolean(); }

            if (dtoPosition.ContainsField("ZubehoerAktualisieren"))
            { position.VKZubehoerAktualisieren = (ZubehoerAktualisieren)dtoPosition["ZubehoerAktualisieren"].ToInt32(); }

            if (dtoPosition.ContainsField("VKZubehoerArtikelZu"))
            { position.VKZubehoerartikelZu = dtoPosition["VKZubehoerArtikelZu"].ToString(false); }
        }

        /// <summary>
        /// Gives every position that shares this position's temporary origin the new handle of this
        /// position. Example: members with origin 3 and an opener with HandleNew 120 all end up
        /// with origin 120. The opener matches its own origin too, and for it the database row is
        /// updated instead.
        /// </summary>
        private static void SetUrsprungsHandle(Mandant man, BelegPosition position)
        {
            foreach (BelegPosition pos in position.Parent.Positionen)
            {
                if (pos.VKUrsprungsHandle != position.VKUrsprungsHandle)
                { continue; }

                if (object.Equals(pos, position))
                {
                    UpdateUrsprungsHandle(man, pos.HandleNew, position.HandleNew);
                    continue;
                }

                pos.VKUrsprungsHandle = position.HandleNew;
            }
        }

        /// <summary>
        /// Sets USER_UrsprungsID on the row found by position id and client. The parameter types
        /// come from the runtime types of the values.
        /// </summary>
        private static void UpdateUrsprungsHandle(Mandant man, int positionsHandle, int ursprungsHandle)
        {
            string sql = "UPDATE KHKEKBelegepositionen SET USER_UrsprungsID=@ursprungsID WHERE BelPosId=@belPosID AND Mandant=@mandantID";
            IGenericCommand cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql, true);

            cmd.AppendInParameter("mandantID", man.Id.GetType(), man.Id);
            cmd.AppendInParameter("ursprungsID", ursprungsHandle.GetType(), ursprungsHandle);
            cmd.AppendInParameter("belPosID", positionsHandle.GetType(), positionsHandle);
            cmd.ExecuteNonQuery();
        }

        /// <summary>
        /// Calls the document's non-public instance method of that name through reflection, with no
        /// arguments. Callers read the result afterwards from VKUrsprungsHandleTemporaer.
        /// </summary>
        private static void VKNewTempUrsprungsHandle(Beleg beleg)
        {
            MethodInfo methodInfo = beleg.GetType()
                .GetMethod("VKNewTempUrsprungsHandle", BindingFlags.Instance | BindingFlags.NonPublic);

            methodInfo.Invoke(beleg, null);
        }

        /// <summary>
        /// Only positions whose stored USER_UrsprungsID is positive are restored. For zero or less,
        /// the position keeps its in-memory values and RefreshZubehoer is not called.
        /// </summary>
        private static void ReloadZubehoerArtikelEinkauf(Mandant man, BelegPosition position)
        {
            if (position.Erfassungsart != (Erfassungsart)4100) // belnetor21379 Bestell-, Wareneingangsbeleg
            { return; }

            if (position.Positionstyp != Positionstyp.Artikel)
            { return; }

            if (position.UserProperties["USER_UrsprungsID"].Value.ToInt32() <= 0)
            { return; }

            position.VKUrsprungsHandle = position.UserProperties["USER_UrsprungsID"].Value.ToInt32();
            position.VKZubehoerHandle = position.UserProperties["USER_ZubehoerID"].Value.ToInt32();
            position.VKZubehoerKennung = (ZubehoerKennung)position.UserProperties["USER_ZubehoerKennung"].Value.ToInt16();
            position.VKZubehoertext = position.UserProperties["USER_ZubehoerText"].Value.ToString();
            position.VKZubehoertextHtml = position.UserProperties["USER_ZubehoerTextHTML"].Value.ToString();
            position.VKZubehoertextRtf = position.UserProperties["USER_ZubehoerTextRTF"].Value.ToString();

            RefreshZubehoer(man, position);
        }

        /// <summary>
        /// Skips positions that already have a database handle, so the user fields are written only
        /// on the first save. Positions without a positive origin handle carry no accessory data
        /// and are skipped as well.
        /// </summary>
        private static void SaveZubehoerArtikelEinkauf(Mandant man, BelegPosition position)
        {
            if (position.Erfassungsart != (Erfassungsart)4100) // belnetor21379 Bestell-, Wareneingangsbeleg
            { return; }

            if (position.Positionstyp != Positionstyp.Artikel)
            { return; }

            if (position.Handle > 0)
            { return; }

            if (position.VKUrsprungsHandle <= 0)
            { return; }

            if (BitOperations.IsTrue((int)position.VKZubehoerKennung, (int)ZubehoerKennung.ZubehoerAnlageaufnahme))
            {
                // This must run before the opener's own origin is changed. It compares each member
                // against the opener's temporary origin, so changing the opener first would leave
                // every member unmatched.
                SetUrsprungsHandle(man, position);
                position.VKUrsprungsHandle = position.HandleNew;
            }

            position.UserProperties["USER_UrsprungsID"].Value = position.VKUrsprungsHandle;
            position.UserProperties["USER_ZubehoerID"].Value = position.VKZubehoerHandle;
            position.UserProperties["USER_ZubehoerKennung"].Value = position.VKZubehoerKennung.ToInt16();
            position.UserProperties["USER_ZubehoerText"].Value = position.VKZubehoertext;
            position.UserProperties["USER_ZubehoerTextHTML"].Value = position.VKZubehoertextHtml;
            position.UserProperties["USER_ZubehoerTextRTF"].Value = position.VKZubehoertextRtf;
        }

        /// <summary>
        /// Chooses the group to delete in one of two ways. If a deleted origin handle is recorded,
        /// it is used directly. Otherwise the origin comes from the first selected position that
        /// has accessories or opens a group and has a positive origin. Every unselected member of
        /// that group is then flagged. Example: a selected opener with origin 7 and two unselected
        /// accessories with origin 7 give AnzZubehoerLoeschen 2. If no group is found, the count is
        /// set to 0.
        /// </summary>
        private static Beleg SetZubehoerLoeschen(Mandant man, Beleg beleg)
        {
            int urspruengeHandle = 0;
            int anzahlZubehoerLoeschen = 0;

            if (beleg.DataServiceTransfer.VKUrsprungsHandleGeloescht > 0)
            {
                urspruengeHandle = beleg.DataServiceTransfer.VKUrsprungsHandleGeloescht;
            }
            else
            {
                foreach (BelegPosition position in beleg.Positionen)
                {
                    // Here the flags must equal ZubehoerAnlageaufnahme exactly, unlike the bit
                    // tests used elsewhere.
                    if (position.Bag.ShortValues["IsSelected"] == -1 // , ist markiert
                        && (position.VKZubehoerZuordnung > 0 || position.VKZubehoerKennung == ZubehoerKennung.ZubehoerAnlageaufnahme)
                        && position.VKUrsprungsHandle > 0)
                    {
                        urspruengeHandle = position.VKUrsprungsHandle;
                        break;
                    }
                }
            }

            if (urspruengeHandle > 0)
            {
                foreach (BelegPosition position in beleg.Positionen)
                {
                    // Selected positions are never flagged or counted here.
                    if (position.Bag.ShortValues["IsSelected"] == 0     // , ist nicht markiert
                        && position.VKUrsprungsHandle > 0 && position.VKUrsprungsHandle == urspruengeHandle)
                    {
                        position.DataServiceTransfer.VKZubehoerLoeschen = true;
                        anzahlZubehoerLoeschen += 1;
                    }
                }
            }

            beleg.DataServiceTransfer.AnzZubehoerLoeschen = anzahlZubehoerLoeschen;

            return beleg;
        }

        /// <summary>
        /// Uses the same two passes for text positions. The first selected position in a RAV
        /// document type that has a RahmenvertragsHandle and a process-position reference supplies
        /// that reference. Unselected text positions whose BezugZuPosition equals it are then
        /// flagged and counted, and the count is 0 when nothing matches.
        /// </summary>
        private static Beleg SetTextposLoeschen(Mandant man, Beleg beleg)
        {
            int vorgangsPositionsHandle = 0;
            int anzahlTextposLoeschen = 0;

            foreach (BelegPosition position in beleg.Positionen)
            {
                if (position.Bag.ShortValues["IsSelected"] == -1    // , ist markiert
                    && position.RahmenvertragsHandle != 0 && beleg.IstRavBelegart() // , ist RAV-Beleg
                    && position.VorgangspositionsHandle != 0) // der RAV-Pos positions-referenziert
                {
                    vorgangsPositionsHandle = position.VorgangspositionsHandle;
                    break;
                }
            }

            foreach (BelegPosition position in beleg.Positionen)
            {
                // Requiring a nonzero handle keeps text positions with BezugZuPosition 0 from
                // matching when the first pass found nothing.
                if (position.Bag.ShortValues["IsSelected"] == 0    // , ist nicht markiert
                    && position.Positionstyp == Positionstyp.Text // , ist Textposition
                    && position.BezugZuPosition == vorgangsPositionsHandle // der Textpos ist positions-referenziert
                    && vorgangsPositionsHandle != 0)
                {
                    position.DataServiceTransfer.TextposLoeschen = true;
                    anzahlTextposLoeschen += 1;
                }
            }

            beleg.DataServiceTransfer.AnzTextposLoeschen = anzahlTextposLoeschen;

            return beleg;
        }

        /// <summary>
        /// Sets only VKZubehoerAktualisieren. Non-article positions and positions that do not open
        /// a group get NoZubehoer. Unreferenced openers get AllDelete or AllDelete4Save. Referenced
        /// openers get NoZubehoer if they have follow-up positions or another row has the same
        /// VorPosID, and AllDelete4Save otherwise.
        /// </summary>
        public static void RefreshZubehoer(Mandant man, BelegPosition position)
        {
            #region --- soll aktualisieren:
            // ... nein, wenn gar nicht löschen
            if (!position.get_IstPositionstypWirkung(PositionstypWirkung.Artikel))
            { position.VKZubehoerAktualisieren = ZubehoerAktualisieren.NoZubehoer; }

            // ... nein, wenn Zubehör
            else if (!BitOperations.IsTrue((int)position.VKZubehoerKennung, (int)ZubehoerKennung.ZubehoerAnlageaufnahme))
            { position.VKZubehoerAktualisieren = ZubehoerAktualisieren.NoZubehoer; }

            // ... ja, wenn keine Position referenziert (also neu)
            else if (position.VorgangspositionsHandle == 0)
            {
                // --> merken, sonst wir VKZubehoerAktualisieren gesetzt, und es kann beim löschen einer Position nicht zwischen 'neue positionen' und 'keine update' unterschiden werden.
                if ((int)position.VKZubehoerAktualisieren == -1)
                {
                    // In a pre-sale document, a position with handle 0 gets AllDelete and a stored
                    // one gets AllDelete4Save. Outside pre-sale documents, this branch always
                    // chooses AllDelete.
                    if (position.Parent.IstVorverkaufsbeleg)
                    {
                        if (position.Handle == 0)

                        // --> wenn neu eingefügt, auf jeden Fall neu löschen
                        { position.VKZubehoerAktualisieren = ZubehoerAktualisieren.AllDelete; }
                        else
                        // wenn von einem Beleg übernommen, erst beim Speichern löschen
                        { position.VKZubehoerAktualisieren = ZubehoerAktualisieren.AllDelete4Save; }
                    }
                    else
                    {
                        // --> wenn neu eingefügt, auf jeden Fall neu löschen
                        position.VKZubehoerAktualisieren = ZubehoerAktualisieren.AllDelete;
                    }
                }
                else
                {
                    // Any current value other than -1 leads to AllDelete4Save.
                    position.VKZubehoerAktualisieren = ZubehoerAktualisieren.AllDelete4Save;
                }
            }
            else
            {
                // Wenn Position an Folgebelegpositionen referenziert ist:
                // Ist TK-3853-BelegÜbernehmen laufend?
                if (position.HatFolgeVorgangspos)
                { position.VKZubehoerAktualisieren = ZubehoerAktualisieren.NoZubehoer; }
                else
                {
                    // nach Belegübernahme
                    // Belegposition wird nach (Ur-Artikel-) Position neu erfasst?
                    // oder Vom Artikel wird nach (Ur-Artikel-) Position neu erfasst?
                    // oder nach (Ur-Artikel-) Position wird neuer Beleg mit Artikel erfasst (Position ohne Versorgung ist erzeugt)
                    string whereCondition = "VorPosID = "
                        + position.VorgangspositionsHandle.ToString() + " AND BelPosId <> "
                        + position.Handle.ToString() + " AND Mandant = " + man.Id.ToString();

                    // Looks for another row of the same client with the same VorPosID but a
                    // different BelPosId. Finding such a row means the source position is already
                    // followed elsewhere, so the accessories are left alone.
                    if (man.MainDevice.Lookup.RowExists("BelPosId", "KHKEKBelegePositionen", whereCondition))
                    { position.VKZubehoerAktualisieren = ZubehoerAktualisieren.NoZubehoer; }
                    else
                    { position.VKZubehoerAktualisieren = ZubehoerAktualisieren.AllDelete4Save; }
                }
            }
            #endregion // soll aktualisieren

        }
    }
}
