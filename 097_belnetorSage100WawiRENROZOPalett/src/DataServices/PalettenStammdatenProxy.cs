/*
 * Converts a pallet master record into a DataContainer for the server UI and back again.
 * PalettenStammToContainer first writes the header fields with the prefix "PAL_", plus user
 * fields, client infos, version stamp, keys and errors. It then adds looked-up display values and
 * child container sets: positions with nested charges and serial numbers, references, child
 * pallets, picking in and out, tracking, special releases and lock reasons. It finishes by setting
 * representation info. ContainerToPalettenStamm reads back only the header and the positions with
 * their charges and serial numbers, so field prefixes and child set names must stay identical in
 * both directions. All methods share the inherited Container, Keys, Errors and Mandant.
 */
using System;

using System.Data;
using System.Linq;
using System.Reflection;
using System.Collections.Generic;

using Renlarex.Core.Data;
using Renlarex.Core.Messaging;
using Renlarex.Core.Tools;
using Renlarex.Shared.Data;
using Renlarex.Shared.Core;
using Renlarex.Shared.Messaging;
using Renlarex.Shared.SData;
using Renlarex.Shared.Logging;
using Renlarex.Shared.SData.Syndication;

using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine;

using Renlarex.Shared.RealTimeData.Common.Utilities;

using belnetor.RENROZO.Paletten;
using belnetor.Shared.Data;
using belnetor.Sage100.RealTimeData;
using belnetor.Sage100.RealTimeData.DataServices;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Data;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten;

using HelperFunctions = belnetor.Sage100.RealTimeData.Helper.HelperFunctions;
using TraceLog = belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper.TraceLog;
using ArtikelData = belnetor.Shared.Data.ArtikelData;
using Tools = belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper.Tools;
using Renlarex.Shared.RealTimeData.Common;
using Mengenart = belnetor.Shared.FromSage.ArtikelMengenart;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataServices
{
    /// <summary>
    /// globaler DataProxy für Paletten
    /// </summary>
    public class PalettenStammdatenProxy : ProxyBase
    {
        #region public

        /// <summary>Flag f. Reinit der Positionsdaten</summary>
        public bool ReInitInsertedPos { get; set; }

        /// <summary>Konstruktor</summary>
        public PalettenStammdatenProxy() : base() { }

        /// <summary>Konstruktor mit vorhandenem Container</summary>
        /// <param name="container"></param>
        /// <param name="mandant"></param>
        public PalettenStammdatenProxy(DataContainer container, Mandant mandant) : base(container, mandant) { }

        /// <summary>constructor</summary>
        /// <param name="palettenstamm"></param>
        /// <param name="mandant"></param>
        public PalettenStammdatenProxy(PalettenStamm palettenstamm, Mandant mandant) : base(mandant)
        {
            // The base constructor runs first and sets Mandant. That matters because filling the
            // container already queries Mandant.MainDevice for storage place, article and variant
            // data.
            PalettenStammToContainer(palettenstamm);
        }

        /// <summary>constructor</summary>
        /// <param name="palettenstamm"></param>
        /// <param name="mandant"></param>
        /// <param name="disabledFieldList"></param>
        public PalettenStammdatenProxy(PalettenStamm palettenstamm, Mandant mandant, string disabledFieldList) : base(mandant, disabledFieldList)
        {
            // The disabled-field list goes to the base. PalettenStammToContainer later passes the
            // inherited DisabledFieldList to SetRepresentationInformation for the header
            // container.
            PalettenStammToContainer(palettenstamm);
        }

        /// <summary>Palettenstamm in den Container übertragen</summary>
        /// <param name="palettenstamm"></param>
        /// <returns></returns>
        public DataContainer PalettenStammToContainer(PalettenStamm palettenstamm)
        {
            // Any exception is logged and rethrown with a bare throw, which keeps the stack trace.
            // The container may already be partly filled when this happens.
            try
            {
                #region Objects To Container

                // -- Stammdaten

                Container["PAL_Versandeinheit"] = ConversionHelper.ToString(palettenstamm.Palette.Versandeinheit);
                // Belegjahr comes from the stamm itself, not from Palette. Together with
                // Versandeinheit it forms the header key set below.
                Container["PAL_Belegjahr"] = ConversionHelper.ToInt32(palettenstamm.Belegjahr);

                // Uses reflection to copy the PaletteItem properties into the container as "PAL_"
                // plus the property name. ContainerToPalettenStamm reads them back with the same
                // prefix.
                ObjectToContainer(palettenstamm.Palette, Container, "PAL_", HelperFunctions.GetProperties<PaletteItem>(palettenstamm.Palette));
                // User-defined fields use the prefix "abaPaletten_", which
                // ContainerToPalettenStamm must match when reading them back.
                UserFieldsToContainer(palettenstamm.Palette.UserDefinedFields, "abaPaletten_", Container);
                // Client parameters travel with the container; ContainerToClientInfos restores
                // them into Palette.Parameters.
                ClientInfosToContainer(palettenstamm.Palette.Parameters, Container);

                // The row timestamp is turned into a string and then Base64-encoded.
                // ContainerToPalettenStamm applies Base64Decode and then
                // ConvertTimestampStringToByteArray, so the two conversions must stay exact
                // inverses.
                Container.VersionStamp = Tools.ConvertTimestampByteArrayToString(palettenstamm.Palette.Timestamp).Base64Encode();
                // Header key order is Versandeinheit, then Belegjahr. Position, charge and serial
                // keys below start with the same two values and then add their own parts.
                Keys = new string[] { ConversionHelper.ToString(palettenstamm.Palette.Versandeinheit), ConversionHelper.ToString(palettenstamm.Belegjahr) };

                #endregion Objects To Container

                // AddRange appends, so any errors the proxy already holds stay in the list and are
                // written to the container together with the stamm's errors.
                Errors.AddRange(palettenstamm.Errors);
                DataServiceHelper.ErrorsAndWarningsToContainer(Errors, Container);

                #region Zus.-Informationen im Dataserver ermitteln

                //------Lagerplatzdaten
                LagerplaetzeItem lagerplatz = Mandant.MainDevice.Entities.Lagerplaetze.GetItem(palettenstamm.Palette.LagerplatzID.GetValueOrDefault(), Mandant.Id);
                // A null LagerplatzID becomes 0 through GetValueOrDefault. If no storage place is
                // found, both storage place fields are simply left out of the container.
                if (lagerplatz != null)
                {
                    // Short name and full name of the storage place are added as extra header
                    // fields for display.
                    Container["PAL_LagerplatzKurzbezeichnung"] = ConversionHelper.ToString(lagerplatz.KurzbezeichnungValue);
                    Container["PAL_Lagerplatzbezeichnung"] = ConversionHelper.ToString(lagerplatz.PlatzbezeichnungValue);
                }
                
                //------Ladungstraeger
                if (palettenstamm.Palette.Ladungstraeger!=null)
                {
                    // Only set when a load carrier object is attached; otherwise the field stays
                    // absent.
                    Container["PAL_Ladungstraeger"] = ConversionHelper.ToString(palettenstamm.Palette.Ladungstraeger.Ladungstraeger);
                }

                // Collects the names of all carriers of type Lagenlader. For example, two such
                // carriers "A" and "B" give "A;B;", with a trailing semicolon.
                if (palettenstamm.Palette.LadungstraegerCol.Any(p=>p.Typ==Ladungstraegertyp.Lagenlader))
                {
                    string lagentrenner = string.Empty;
                    palettenstamm.Palette.LadungstraegerCol.Where(p => p.Typ == Ladungstraegertyp.Lagenlader).
                        ForEach(p => lagentrenner += p.Ladungstraeger + ";");
                    Container["PAL_Lagentrenner"] = lagentrenner;
                }

                #endregion Zus.-Informationen im Dataserver ermitteln

                #region Untergeordnete Entities

                // Positions are built from the in-memory palette. Most of the following sets are
                // queried from the data layer by Versandeinheit and Belegjahr. Each call adds its
                // set under a fixed child name, even when that set is empty.
                PalettenPositionenToContainer(palettenstamm.Palette, Container);
                // Purchase and sales references use the same query and item type; only the
                // Erfassungsart and the field prefix differ.
                PalettenReferenzenEKToContainer(palettenstamm.Palette, Container);
                PalettenReferenzenVKToContainer(palettenstamm.Palette, Container);
                PalettenReferenzenLagerToContainer(palettenstamm.Palette, Container);
                PalettenReferenzenPpsToContainer(palettenstamm.Palette, Container);
                PalettenChildPalettenToContainer(palettenstamm.Palette, Container);
                PalettenKommissionierungInToContainer(palettenstamm.Palette, Container);
                PalettenKommissionierungOutToContainer(palettenstamm.Palette, Container);
                PalettenTrackingToContainer(palettenstamm.Palette, Container);
                PalettenSonderfreigabenToContainer(palettenstamm.Palette, Container);
                PalettenSperrgruendeToContainer(palettenstamm.Palette, Container);

                #endregion Untergeordnete Entities
                
                // Must run after every field and child set is written, because for a read-only
                // stamm it marks every name in Container.FieldNames read-only.
                SetRepresentationInformation(Container, palettenstamm, DisabledFieldList);            // -- Darstellungsoptionen festlegen

                // Returns the proxy's own Container instance, not a copy, so callers and the proxy
                // share the same object.
                return Container;
            }
            catch (Exception ex)
            {
                // Logs the exception and rethrows it unchanged to the caller.
                TraceLog.LogException(ex);
                throw;
            }
        }
        #endregion public

        #region private 

        #region Entities
        /// <summary>Load PalettenPosition to datacontainer </summary>
        /// <param name="palette"></param>
        /// <param name="dtoPal"></param>
        private void PalettenPositionenToContainer(PaletteItem palette, DataContainer dtoPal)
        {
            try
            {
                // The property list is read once and reused for every position instead of being
                // reflected per item.
                PropertyInfo[] propertysPalPos = HelperFunctions.GetProperties<PalettePosItem>(new PalettePosItem());
                DataContainerSet dtoPalPosSet = new DataContainerSet();
                DataContainer dtoPalPos = new DataContainer();

                #region Load PalettenPosition to datacontainer

                // With no positions, an empty "PalettenPos" set is still attached below, so the
                // client always finds the child collection.
                if (palette.Positionen.Count > 0)
                {
                    palette.Positionen.ForEach(p =>
                    {
                        dtoPalPos = new DataContainer();         // Wichtig, da bei Foreach immer der letzte Eintrag überschrieben wird.
                        ObjectToContainer(p, dtoPalPos, "PAL_POS_", propertysPalPos);
                        UserFieldsToContainer(p.UserDefinedFields, "abaPalettenPos_", dtoPalPos);  // Benutzerdefinierte Felder schreiben
                        ClientInfosToContainer(p.Parameters, dtoPalPos);
                        // Position key is Versandeinheit, Belegjahr and StID, encoded with
                        // DataServiceHelper.EncodeKeys. Charges and serial numbers append their
                        // own value to this key.
                        string[] keys = { ConversionHelper.ToString(p.Versandeinheit), ConversionHelper.ToString(p.Belegjahr), ConversionHelper.ToString(p.StID)};
                        dtoPalPos.KeyValue = DataServiceHelper.EncodeKeys(keys);
                        // Each position carries its own Base64-encoded timestamp.
                        // ContainerToPalettePositionen decodes it back into palPos.Timestamp.
                        dtoPalPos.VersionStamp = Tools.ConvertTimestampByteArrayToString(p.Timestamp).Base64Encode();

                        // --- Artikeldaten
                        var artikel = Mandant.MainDevice.Entities.Artikel.GetItem(p.Artikelnummer, Mandant.Id);
                        // If the article number matches no article, the two obligation flags are
                        // not written, and both detail grids are hidden further down.
                        if (artikel != null)
                        {
                            // The article's Chargenpflicht and Nachweispflicht values are stored
                            // as integers, the same conversion the hidden-grid checks below use.
                            dtoPalPos["PAL_POS_Chargenpflicht"] = ConversionHelper.ToInt32(artikel.ChargenpflichtValue);
                            dtoPalPos["PAL_POS_Nachweispflicht"] = ConversionHelper.ToInt32(artikel.NachweispflichtValue);
                        }

                        // --- Variantentext
                        var variante = p.AuspraegungID.HasValue ? Mandant.MainDevice.Entities.VariantenAnzeigeTexte.GetItem(p.AuspraegungID.Value, Mandant.Id) : null;
                        // Variant text is only looked up when AuspraegungID has a value, and only
                        // written when a display text exists.
                        if (variante != null)
                            dtoPalPos["PAL_POS_VarianteText"] = ConversionHelper.ToString(variante.AuspraegungTextValue);

                        // --- Nachkommastellen der Menge
                        short mengeNks = 0;
                        // Picks the decimal places that match the position's quantity type. For
                        // example, Lagereinheit with MengeLagerNKS 3 gives 3. A null MengeArt
                        // falls back to the enum's default value. Quantity types not listed here
                        // leave the value at 0.
                        switch (p.MengeArt.GetValueOrDefault())
                        {
                            case Mengenart.Bestandseinheit:
                            case Mengenart.Undefiniert:
                                mengeNks = p.MengeBasisNKS.GetValueOrDefault();
                                break;
                            case Mengenart.Lagereinheit:
                                mengeNks = p.MengeLagerNKS.GetValueOrDefault();
                                break;
                            case Mengenart.Packstueck:
                                mengeNks = p.MengeHandelseinheitNks;
                                break;
                            case Mengenart.Verbrauchereinheit:
                                mengeNks = p.MengeVerbrauchereinheitNks;
                                break;
                        }
                        // Must be written before the charges are loaded, because
                        // PalettenPosChargenToContainer reads PAL_POS_MengeNKS from this container
                        // to round charge quantities.
                        dtoPalPos["PAL_POS_MengeNKS"] = mengeNks;
                        // Every position gets the header's LagerplatzID, not a value of its own.
                        dtoPalPos["PAL_POS_LagerplatzID"] = palette.LagerplatzID;

                        // Charges, then serial numbers, attach their child sets to this position
                        // container and write summary texts into it.
                        PalettenPosChargenToContainer(p, dtoPalPos);
                        PalettenPosSeriennummerToContainer(p, dtoPalPos);

                        // --- Chargen/Seriennummern ausblenden, wenn der Artikel sie nicht führt
                        string hiddenGrids = string.Empty;
                        // Builds a comma-terminated list of grid names to hide. For example, an
                        // article with Chargenpflicht 1 and Nachweispflicht 0 gives
                        // "PalettenPosSeriennummern,". A missing article hides both grids.
                        if (artikel == null || ConversionHelper.ToInt32(artikel.ChargenpflichtValue) == 0) hiddenGrids += "PalettenPosChargen,";
                        if (artikel == null || ConversionHelper.ToInt32(artikel.NachweispflichtValue) == 0) hiddenGrids += "PalettenPosSeriennummern,";
                        // Uses the overload with an empty disabled list, so only the hidden grids
                        // are set on this position container.
                        SetRepresentationInformation(dtoPalPos, string.Empty, hiddenGrids);

                        // --- Set hinzufügen
                        dtoPalPosSet.Add(dtoPalPos);
                    });
                }
                #endregion Load PalettenPosition to datacontainer

                // Child set name "PalettenPos" is the same name ContainerToPalettePositionen reads
                // back.
                SetChildProperty("PalettenPos", dtoPalPosSet, dtoPal);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>Load PalettenPosChargen to datacontainer </summary>
        /// <param name="palPosition"></param>
        /// <param name="dtoPalPos"></param>
        private void PalettenPosChargenToContainer(PalettePosItem palPosition, DataContainer dtoPalPos)
        {


            // Reflected once per position and reused for each charge of that position.
            PropertyInfo[] propertysPalPosCharge = HelperFunctions.GetProperties<PalettePosChargeItem>(new PalettePosChargeItem());
            DataContainerSet dtoPalPosChargeSet = new DataContainerSet();
            DataContainer dtoPalPosCharge = new DataContainer();

            #region Load Chargendaten

            // Chargentext erstellen
            string chargenText = string.Empty;

            // With no charges, the summary text stays empty and an empty charge set is still
            // attached.
            if (palPosition.Chargen.Count>0)
            {
                palPosition.Chargen.ForEach(c =>
                {
                    // Appends "Charge (rounded quantity);" using the position's decimal places.
                    // For example, charge X1 with 12.3456 at 2 places gives "X1 (12.35);". The
                    // number is formatted with the current culture. A places value outside the
                    // range Math.Round accepts throws.
                    chargenText += string.Format("{0} ({1});", c.Charge, Math.Round(c.Menge, ConversionHelper.ToInt32(dtoPalPos["PAL_POS_MengeNKS"])));
                    dtoPalPosCharge = new DataContainer();                // Wichtig, da bei Foreach immer der letzte Eintrag überschrieben wird.
                    ObjectToContainer(c, dtoPalPosCharge, "PAL_POS_CH_", propertysPalPosCharge);
                    ClientInfosToContainer(c.Parameters, dtoPalPosCharge);
                    // Charge key extends the position key with the charge name, so two charges
                    // with the same name on one position get equal keys.
                    string[] keys = { ConversionHelper.ToString(c.Versandeinheit), ConversionHelper.ToString(c.Belegjahr), ConversionHelper.ToString(c.StID), c.Charge };
                    dtoPalPosCharge.KeyValue = DataServiceHelper.EncodeKeys(keys);
                    dtoPalPosCharge.VersionStamp = Tools.ConvertTimestampByteArrayToString(c.Timestamp).Base64Encode();

                    // spezielle, nicht automatisch gemappte Felder
                    dtoPalPosCharge["PAL_POS_MengeNKS"] = ConversionHelper.ToInt32(dtoPalPos["PAL_POS_MengeNKS"]);
                    // Expiry date is read from the charge's Parameters under this field name, not
                    // from a mapped property. ContainerToPalettePosChargen writes it back into
                    // Parameters.
                    dtoPalPosCharge["PAL_POS_CH_Verfallsdatum"] = ConversionHelper.ToDateTime(ParameterHelper.GetParameter<DateTime>(c.Parameters, "PAL_POS_CH_Verfallsdatum"));

                    // Set hinzufügen
                    dtoPalPosChargeSet.Add(dtoPalPosCharge);
                }); 
            }            
            // Semicolon-separated summary of all charges, stored on the position container for
            // display.
            dtoPalPos["PAL_POS_ChargenText"] = chargenText;     // Text der Chargen in Kopfentity
            #endregion Load Chargendaten
            
            // Nested set name "PalettenPosChargen" must match ContainerToPalettePosChargen.
            SetChildProperty("PalettenPosChargen", dtoPalPosChargeSet, dtoPalPos);
        }

        /// <summary>Load PalettenPosSeriennummer to datacontainer </summary>
        /// <param name="palPosition"></param>
        /// <param name="dtoPalPos"></param>
        private void PalettenPosSeriennummerToContainer(PalettePosItem palPosition, DataContainer dtoPalPos)
        {
            // Reflected once per position and reused for each serial number of that position.
            PropertyInfo[] propertysPalPosSerienNummer = HelperFunctions.GetProperties<PalettePosSerienNummerItem>(new PalettePosSerienNummerItem());
            DataContainerSet dtoPalPosSerienNummerSet = new DataContainerSet();
            DataContainer dtoPalPosSerienNummer = new DataContainer();

            #region Load PalettenPosSeriennummer
            // Seriennummerntext erstellen
            string serienNrText = string.Empty;

            // With no serial numbers, the summary stays empty and an empty set is still attached.
            if (palPosition.Seriennummern.Count > 0)
            {
                palPosition.Seriennummern.ForEach(s =>
                {
                    // Builds a summary such as "SN1;SN2;" for two serial numbers, with a trailing
                    // semicolon.
                    serienNrText += s.Seriennummer + ";";
                    dtoPalPosSerienNummer = new DataContainer();         // Wichtig, da bei Foreach immer der letzte Eintrag überschrieben wird.
                    ObjectToContainer(s, dtoPalPosSerienNummer, "PAL_POS_SN_", propertysPalPosSerienNummer);
                    ClientInfosToContainer(s.Parameters, dtoPalPosSerienNummer);
                    // Serial key extends the position key with the serial number itself.
                    string[] keys = { ConversionHelper.ToString(s.Versandeinheit), ConversionHelper.ToString(s.Belegjahr), ConversionHelper.ToString(s.StID), s.Seriennummer };
                    dtoPalPosSerienNummer.KeyValue = DataServiceHelper.EncodeKeys(keys);
                    // Each serial row keeps its own timestamp for the way back into the object.
                    dtoPalPosSerienNummer.VersionStamp = Tools.ConvertTimestampByteArrayToString(s.Timestamp).Base64Encode();

                    // --- Set hinzufügen
                    dtoPalPosSerienNummerSet.Add(dtoPalPosSerienNummer);
                });
            }
            // Summary of all serial numbers, stored on the position container for display.
            dtoPalPos["PAL_POS_SeriennummernText"] = serienNrText;     // Text der Seriennummern in Kopfentity
            #endregion Load PalettenPosSeriennummer

            // Nested set name "PalettenPosSeriennummern" must match
            // ContainerToPalettePosSeriennummern.
            SetChildProperty("PalettenPosSeriennummern", dtoPalPosSerienNummerSet, dtoPalPos);
        }

        /// <summary>Load PalettenReferenzenEK to datacontainer </summary>
        /// <param name="palette"></param>
        /// <param name="dtoPal"></param>
        private void PalettenReferenzenEKToContainer(PaletteItem palette, DataContainer dtoPal)
        {
            // Logs and rethrows, so a failed reference query stops the whole container build.
            try
            {
                // The same item type serves purchase and sales references; see
                // PalettenReferenzenVKToContainer.
                PropertyInfo[] propertysPalPosRef = HelperFunctions.GetProperties<VersandeinheitReferenzenEkVkItem>(new VersandeinheitReferenzenEkVkItem());
                DataContainerSet dtoPalPosRefSet = new DataContainerSet();
                DataContainer dtoPalPosRef = new DataContainer();

                #region Load PalettenPosReferenzen
                // Erfassungsart.Einkauf selects the purchase-side references of this
                // Versandeinheit and Belegjahr.
                var res = AbfBelegeData.GetVersandeinheitReferenzenEkVk(Mandant, Erfassungsart.Einkauf, palette.Versandeinheit, palette.Belegjahr);
                // An empty result still produces an empty child set below.
                if (res.Any())
                {
                    res.ForEach(r =>
                                  {
                                      dtoPalPosRef = new DataContainer();         // Wichtig, da bei Foreach immer der letzte Eintrag überschrieben wird.
                                      // Reference rows only get mapped fields under "PAL_REF_EK_".
                                      // Unlike positions, they get no KeyValue and no
                                      // VersionStamp.
                                      ObjectToContainer(r, dtoPalPosRef, "PAL_REF_EK_", propertysPalPosRef);
                                      dtoPalPosRefSet.Add(dtoPalPosRef);
                                  });
                }

                #endregion Load PalettenPosReferenzen

                // Attached under "PalettenReferenzenEK". Nothing in ContainerToPalettenStamm reads
                // this set back.
                SetChildProperty("PalettenReferenzenEK", dtoPalPosRefSet, dtoPal);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>Load PalettenReferenzenVK from stam to datacontainer </summary>
        /// <param name="palette"></param>
        /// <param name="dtoPal"></param>
        private void PalettenReferenzenVKToContainer(PaletteItem palette, DataContainer dtoPal)
        {
            try
            {
                // Same item type as the purchase references.
                PropertyInfo[] propertysPalPosRef = HelperFunctions.GetProperties<VersandeinheitReferenzenEkVkItem>(new VersandeinheitReferenzenEkVkItem());
                DataContainerSet dtoPalPosRefSet = new DataContainerSet();
                DataContainer dtoPalPosRef = new DataContainer();

                #region Load PalettenPosReferenzen VK
                // Same query as for purchase references, with Erfassungsart.Verkauf instead.
                var res = AbfBelegeData.GetVersandeinheitReferenzenEkVk(Mandant, Erfassungsart.Verkauf, palette.Versandeinheit, palette.Belegjahr);
                if (res.Any())
                {
                    res.ForEach(r =>
                    {
                        dtoPalPosRef = new DataContainer();         // Wichtig, da bei Foreach immer der letzte Eintrag überschrieben wird.
                        // Prefix "PAL_REF_VK_" keeps the sales fields apart from the purchase
                        // fields.
                        ObjectToContainer(r, dtoPalPosRef, "PAL_REF_VK_", propertysPalPosRef);
                        
                        dtoPalPosRefSet.Add(dtoPalPosRef);
                    });

                }
                #endregion Load PalettenPosReferenzen VK

                // Attached under "PalettenReferenzenVK", independent of the purchase set.
                SetChildProperty("PalettenReferenzenVK", dtoPalPosRefSet, dtoPal);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
            
        }

        /// <summary>load  PalettenReferenzenLager into datacontainer from stamdata </summary>
        /// <param name="palette"></param>
        /// <param name="dtoPal"></param>
        private void PalettenReferenzenLagerToContainer(PaletteItem palette, DataContainer dtoPal)
        {
            try
            {
                // Stock movement rows use their own item type, reflected once for all rows.
                PropertyInfo[] propertysPalPosRef = HelperFunctions.GetProperties<VersandeinheitLagerbewegungenItem>(new VersandeinheitLagerbewegungenItem());
                DataContainerSet dtoPalPosRefSet = new DataContainerSet();
                DataContainer dtoPalPosRef = new DataContainer();

                #region Load PalettenPosReferenzen

                // Stock movements are queried by Versandeinheit and Belegjahr of the palette.
                var res = PalettenDataLager.GetLagerbewegungen(Mandant, palette.Versandeinheit, palette.Belegjahr);
                if (res.Any())
                {
                    res.ForEach(r =>
                    {
                        dtoPalPosRef = new DataContainer();         // Wichtig, da bei Foreach immer der letzte Eintrag überschrieben wird.
                        // Mapped with "PAL_REF_LAGER_" only, without keys or version stamps.
                        ObjectToContainer(r, dtoPalPosRef, "PAL_REF_LAGER_", propertysPalPosRef);

                        dtoPalPosRefSet.Add(dtoPalPosRef);
                    }); 
                }

                #endregion Load PalettenPosReferenzen

                // Attached under "PalettenReferenzenLager", even when empty.
                SetChildProperty("PalettenReferenzenLager", dtoPalPosRefSet, dtoPal);
                
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>load  PalettenReferenzenPps into datacontainer from stamdata </summary>
        /// <param name="palette"></param>
        /// <param name="dtoPal"></param>
        private void PalettenReferenzenPpsToContainer(PaletteItem palette, DataContainer dtoPal)
        {
            try
            {
                // Production feedback rows use their own item type.
                PropertyInfo[] propertysPalPosRef = HelperFunctions.GetProperties<VersandeinheitRueckmeldungenItem>(new VersandeinheitRueckmeldungenItem());
                DataContainerSet dtoPalPosRefSet = new DataContainerSet();
                DataContainer dtoPalPosRef = new DataContainer();

                #region Load PalettenPosReferenzen

                // Feedback records for this Versandeinheit and Belegjahr.
                var res = PalettenDataPps.GetRueckmeldungen(Mandant, palette.Versandeinheit, palette.Belegjahr);
                if (res.Any())
                {
                    res.ForEach(r =>
                      {
                          dtoPalPosRef = new DataContainer();         // Wichtig, da bei Foreach immer der letzte Eintrag überschrieben wird.
                          // Mapped with "PAL_REF_PPS_" only, without keys or version stamps.
                          ObjectToContainer(r, dtoPalPosRef, "PAL_REF_PPS_", propertysPalPosRef);

                          dtoPalPosRefSet.Add(dtoPalPosRef);
                      }); 
                }
                #endregion Load PalettenPosReferenzen

                // Attached under "PalettenReferenzenPps", even when empty.
                SetChildProperty("PalettenReferenzenPps", dtoPalPosRefSet, dtoPal);
                
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>Load PalettenChildPaletten to datacontainer if stampdata exists </summary>
        /// <param name="palette"></param>
        /// <param name="dtoPal"></param>
        private void PalettenChildPalettenToContainer(PaletteItem palette, DataContainer dtoPal)
        {
            try
            {
                // Child pallet rows use their own item type.
                PropertyInfo[] propertysPalPosChild = HelperFunctions.GetProperties<VersandeinheitChildPalettenItem>(new VersandeinheitChildPalettenItem());
                DataContainerSet dtoPalPosChildSet = new DataContainerSet();
                DataContainer dtoPalPosChild = new DataContainer();

                #region Load PalettenPosChildPaletten to datacontainer

                // Child pallets are queried by the parent's Versandeinheit and Belegjahr.
                var res = PalettenData.GetVersandeinheitChildPaletten(Mandant, palette.Versandeinheit, palette.Belegjahr);
                if (res.Any())
                {
                    res.ForEach(p =>
                                  {
                                      dtoPalPosChild = new DataContainer();
                                      // Each child pallet row is mapped with "PAL_CHILD_" into a
                                      // fresh container.
                                      ObjectToContainer(p, dtoPalPosChild, "PAL_CHILD_", propertysPalPosChild);
                                      dtoPalPosChildSet.Add(dtoPalPosChild);
                                  }); 
                }

                #endregion Load PalettenPosChildPaletten to datacontainer

                // Attached under "PalettenChildPaletten"; an empty set when there are none.
                SetChildProperty("PalettenChildPaletten", dtoPalPosChildSet, dtoPal);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>Load PalettenKommissionierungIn from stam to datacontainer </summary>
        /// <param name="palette"></param>
        /// <param name="dtoPal"></param>
        private void PalettenKommissionierungInToContainer(PaletteItem palette, DataContainer dtoPal)
        {
            try
            {
                // One item type serves both picking directions; see
                // PalettenKommissionierungOutToContainer.
                PropertyInfo[] propertysPalPos = HelperFunctions.GetProperties<VersandeinheitKommissionierungInOutItem>(new VersandeinheitKommissionierungInOutItem());
                DataContainerSet dtoSet = new DataContainerSet();
                DataContainer dto = new DataContainer();

                #region Load FromStam to datacontainer

                // The boolean true selects the "In" direction; the Out method passes false.
                var res = KommissionierungData.GetVersandeinheitKommissionierungInOut(Mandant, true, palette.Versandeinheit, palette.Belegjahr);
                if (res.Any())
                {
                    res.ForEach(p =>
                                  {
                                      dto = new DataContainer();
                                      // Both directions use the prefix "PAL_KOMM_". Only the child
                                      // set name tells In and Out apart.
                                      ObjectToContainer(p, dto, "PAL_KOMM_", propertysPalPos);
                                      dtoSet.Add(dto);
                                  }); 
                }

                #endregion Load FromStam to datacontainer

                // Attached under "PalettenKommissionierungIn".
                SetChildProperty("PalettenKommissionierungIn", dtoSet, dtoPal);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>Load PalettenKommissionierungOut from stam to datacontainer </summary>
        /// <param name="palette"></param>
        /// <param name="dtoPal"></param>
        private void PalettenKommissionierungOutToContainer(PaletteItem palette, DataContainer dtoPal)
        {
            try
            {
                // Same item type as the In direction.
                PropertyInfo[] propertysPalPos = HelperFunctions.GetProperties<VersandeinheitKommissionierungInOutItem>(new VersandeinheitKommissionierungInOutItem());
                DataContainerSet dtoSet = new DataContainerSet();
                DataContainer dto = new DataContainer();

                #region Load FromStam to datacontainer

                // false selects the "Out" direction of the same query.
                var res = KommissionierungData.GetVersandeinheitKommissionierungInOut(Mandant, false, palette.Versandeinheit, palette.Belegjahr);
                if (res.Any())
                {
                    res.ForEach(p =>
                                  {
                                      dto = new DataContainer();
                                      // Same prefix as the In direction, stored in a separate set.
                                      ObjectToContainer(p, dto, "PAL_KOMM_", propertysPalPos);
                                      dtoSet.Add(dto);
                                  });
                }

                #endregion Load FromStam to datacontainer

                // Attached under "PalettenKommissionierungOut".
                SetChildProperty("PalettenKommissionierungOut", dtoSet, dtoPal);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>Load PalettenTrackingToContainer from stam to datacontainer </summary>
        /// <param name="palette"></param>
        /// <param name="dtoPal"></param>
        private void PalettenTrackingToContainer(PaletteItem palette, DataContainer dtoPal)
        {
            try
            {
                // Tracking rows use their own item type.
                PropertyInfo[] propertysPalPos = HelperFunctions.GetProperties<VersandeinheitTrackingItem>(new VersandeinheitTrackingItem());
                DataContainerSet dtoSet = new DataContainerSet();
                DataContainer dto = new DataContainer();

                #region Load PalettenTrackingToContainer from stam to datacontainer

                // Tracking rows for this Versandeinheit and Belegjahr.
                var res = PalettenTrackingData.GetVersandeinheitTracking(Mandant, palette.Versandeinheit, palette.Belegjahr);
                if (res.Any())
                {
                    res.ForEach(t =>
                    {
                        dto = new DataContainer();
                        // Each row is mapped with "PAL_TRACKING_" and then gets its decimal places
                        // added.
                        ObjectToContainer(t, dto, "PAL_TRACKING_", propertysPalPos);
                        dtoSet.Add(dto);

                        // Liefermenge in Kopf
                        short res2 = 2;
                        // Finds the palette position with the same Versandeinheit, Belegjahr and
                        // StID. Without a match, the decimal places stay at 2.
                        var pos = palette.Positionen.FirstOrDefault(p => p.Versandeinheit == t.Versandeinheit && p.Belegjahr == t.Belegjahr && p.StID == t.StID);
                        if (pos != null)
                        {
                            // Same choice by quantity type as for positions. For example,
                            // Packstueck with MengeHandelseinheitNks 0 gives 0. Types not listed
                            // keep 2 here, while positions fall back to 0.
                            switch (pos.MengeArt.GetValueOrDefault())
                            {
                                case Mengenart.Bestandseinheit:
                                case Mengenart.Undefiniert:
                                    res2 = pos.MengeBasisNKS.GetValueOrDefault();
                                    break;
                                case Mengenart.Lagereinheit:
                                    res2 = pos.MengeLagerNKS.GetValueOrDefault();
                                    break;
                                case Mengenart.Packstueck:
                                    res2 = pos.MengeHandelseinheitNks;
                                    break;
                                case Mengenart.Verbrauchereinheit:
                                    res2 = pos.MengeVerbrauchereinheitNks;
                                    break;
                            }  
                        }
                        // Set after the row is added to the set; the row is the same container
                        // instance, so the value still ends up in the set.
                        dto["PAL_TRACKING_MengeNKS"] = res2;
                    });

                }
                #endregion Load PalettenTrackingToContainer from stam to datacontainer

                // Attached under "PalettenTracking".
                SetChildProperty("PalettenTracking", dtoSet, dtoPal);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>Load PalettenSonderfreigabenToContainer from stam to datacontainer </summary>
        /// <param name="palette"></param>
        /// <param name="dtoPal"></param>
        private void PalettenSonderfreigabenToContainer(PaletteItem palette, DataContainer dtoPal)
        {
            try
            {
                // Special release rows use their own item type.
                PropertyInfo[] propertysPalPos = HelperFunctions.GetProperties<PaletteSonderFreigabeItem>(new PaletteSonderFreigabeItem());
                DataContainerSet dtoSet = new DataContainerSet();
                DataContainer dto = new DataContainer();

                #region Load PalettenSonderfreigabenToContainer from stam to datacontainer

                // Passes the connection and transaction taken from the client's main device
                // together with the client id and the palette keys.
                var res = PaletteSonderFreigabeData.GetAktiv(belnetor.Sage100.Integration.Data.GenericDeviceDapper.RealConnection(Mandant.MainDevice), belnetor.Sage100.Integration.Data.GenericDeviceDapper.RealTransaction(Mandant.MainDevice), Mandant.Id, palette.Versandeinheit, palette.Belegjahr);
                if (res.Any())
                {
                    res.ForEach(p =>
                    {
                        dto = new DataContainer();
                        // Mapped with "PAL_SONDERFREIGABEN_" only.
                        ObjectToContainer(p, dto, "PAL_SONDERFREIGABEN_", propertysPalPos);
                        dtoSet.Add(dto);

                    }); 
                }
                #endregion Load PalettenSonderfreigabenToContainer from stam to datacontainer

                // Attached under "PalettenSonderfreigaben".
                SetChildProperty("PalettenSonderfreigaben", dtoSet, dtoPal);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>Load PalettenSperrgruendeToContainer from stam to datacontainer </summary>
        /// <param name="palette"></param>
        /// <param name="dtoPal"></param>
        private void PalettenSperrgruendeToContainer(PaletteItem palette, DataContainer dtoPal)
        {
            try
            {
                // Lock reason rows use their own item type.
                PropertyInfo[] propertysPalPos = HelperFunctions.GetProperties<PaletteSperrgrundItem>(new PaletteSperrgrundItem());
                DataContainerSet dtoSet = new DataContainerSet();
                DataContainer dto = new DataContainer();

                #region Load PalettenSperrgruendeToContainer from stam to datacontainer

                // Uses the same connection and transaction source as the special releases query.
                var res = PaletteSperrgrundData.GetAktiv(belnetor.Sage100.Integration.Data.GenericDeviceDapper.RealConnection(Mandant.MainDevice), belnetor.Sage100.Integration.Data.GenericDeviceDapper.RealTransaction(Mandant.MainDevice), Mandant.Id, palette.Versandeinheit, palette.Belegjahr);
                if (res.Any())
                {
                    res.ForEach(p =>
                    {
                        dto = new DataContainer();
                        // Mapped with "PAL_SPERRGRUENDE_" only.
                        ObjectToContainer(p, dto, "PAL_SPERRGRUENDE_", propertysPalPos);
                        dtoSet.Add(dto);
                    });
                }
                #endregion Load PalettenSperrgruendeToContainer from stam to datacontainer

                // Attached under "PalettenSperrgruende".
                SetChildProperty("PalettenSperrgruende", dtoSet, dtoPal);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        #endregion Entities
        
        #region Darstellung in der Server-UI
        /// <summary>allgemeine Methode zur Darstellung im Server-UI </summary>
        /// <param name="dataContainer"></param>
        /// <param name="palettenstamm"></param>
        /// <param name="disabledFieldList"></param>
        /// <returns></returns>
        public static DataContainer SetRepresentationInformation(DataContainer dataContainer, PalettenStamm palettenstamm, string disabledFieldList)
        {
            string hiddenFields = string.Empty;

            // readonlyFields

            string readonlyFields = string.Empty;

            // For a read-only stamm, every field currently in the container is listed. For
            // example, fields A and B give "A,B," before trimming.
            if (palettenstamm.ReadOnly)
                dataContainer.FieldNames.ForEach(f =>
                                                     {
                                                         readonlyFields += f + ",";
                                                     });

            // Removes the trailing comma, so "A,B," becomes "A,B".
            if (!string.IsNullOrEmpty(readonlyFields))
                readonlyFields = readonlyFields.Substring(0, readonlyFields.Length - 1);

            // The builder collects disabled fields, read-only fields and tags before they are
            // applied to the container.
            RepresentationInformationBuilder repInfo = new RepresentationInformationBuilder();
            string repInfoTags = string.Empty;

            if (!string.IsNullOrEmpty(disabledFieldList))
                repInfo.AddDisabledFields(disabledFieldList);

            if (!string.IsNullOrEmpty(readonlyFields))
                repInfo.AddReadOnlyFields(readonlyFields);

            if (!string.IsNullOrEmpty(hiddenFields))
                repInfo.AddHiddenFields(hiddenFields);

            // Applies what is collected so far; the builder is applied again at the end after the
            // tags are added.
            dataContainer.SetRepresentationInformation(repInfo.BuildOnlyIfRequired());

            // -- allgemeine RepInfo

            RepresentationInformationTagsManager manager = new RepresentationInformationTagsManager();

            // Each flag is set only when the parameter exists and converts to true; a missing or
            // false parameter leaves the tag unset. The same pattern follows for SetDirtyFalse and
            // ClearOldMessages.
            if (palettenstamm.Palette.Parameters.ContainsKey("SetDirtyTrue"))
            {
                if (Conversion.ToBoolean(palettenstamm.Palette.Parameters["SetDirtyTrue"]))
                {
                    manager.HasTag_SetDirtyTrue = true;

                }
            }

            if (palettenstamm.Palette.Parameters.ContainsKey("SetDirtyFalse"))
            {
                if (Conversion.ToBoolean(palettenstamm.Palette.Parameters["SetDirtyFalse"]))
                {
                    manager.HasTag_SetDirtyFalse = true;
                }


            }

            if (palettenstamm.Palette.Parameters.ContainsKey("ClearOldMessages"))
            {
                if (Conversion.ToBoolean(palettenstamm.Palette.Parameters["ClearOldMessages"]))
                {
                    manager.HasTag_ClearOldMessages = true;
                }
            }

            // Sagt dem Client, dass bestimmte Kind-Collections im Grid sortiert werden sollen.
            if (palettenstamm.Palette.Parameters.ContainsKey("SortedGrids"))
            {
                // The parameter value is added as a single entry, converted to a string.
                manager.SortedGridFieldnames.Add(ConversionHelper.ToString(palettenstamm.Palette.Parameters["SortedGrids"]));
            }

            // An empty tag string means no tag was requested, and then no tags are added.
            repInfoTags = manager.BuildTags();

            if (!string.IsNullOrEmpty(repInfoTags))
                repInfo.AddTags(repInfoTags);

            // Applies the builder again, now including any tags from the palette parameters.
            dataContainer.SetRepresentationInformation(repInfo.BuildOnlyIfRequired());

            // Returns the same container passed in, so calls can be chained.
            return dataContainer;
        }

        /// <summary>overloaded Methode zur Darstellung im Server-UI </summary>
        /// <param name="dataContainer"></param>
        /// <param name="disabledFieldList"></param>
        /// <param name="invisibleFieldList"></param>
        /// <returns></returns>
        public static DataContainer SetRepresentationInformation(DataContainer dataContainer, string disabledFieldList, string invisibleFieldList)
        {
            //RepresentationInformation
            RepresentationInformationBuilder repInfo = new RepresentationInformationBuilder();

            //Felder, die deaktiviert sein sollen
            if (!string.IsNullOrEmpty(disabledFieldList))
                repInfo.AddDisabledFields(disabledFieldList);
            //Felder suchen die unsichtbar sein sollen
            if (!string.IsNullOrEmpty(invisibleFieldList))
                repInfo.AddHiddenFields(invisibleFieldList);

            // Applies only disabled and hidden fields; this overload sets no read-only fields and
            // no tags.
            dataContainer.SetRepresentationInformation(repInfo.BuildOnlyIfRequired());

            // Returns the same container instance it was given.
            return dataContainer;
        }

        #endregion Darstellung in der Server-UI

        #region Container to Stam

        /// <summary>Containerdaten in den Palettenstamm übertragen</summary>
        /// <param name="palettenStamm"></param>
        public void ContainerToPalettenStamm(PalettenStamm palettenStamm)
        {
            // Logs any failure and rethrows it; the stamm may be partly updated by then.
            try
            {
                // -- Stammdaten

                if (Container.ContainsField("PAL_Versandeinheit")) palettenStamm.Versandeinheit = Conversion.ToInt64(Container["PAL_Versandeinheit"]);
                // Both key fields are copied only when present. Versandeinheit goes through
                // Conversion.ToInt64 and Belegjahr through ConversionHelper.ToInt16, so missing
                // fields leave the stamm's values unchanged.
                if (Container.ContainsField("PAL_Belegjahr")) palettenStamm.Belegjahr = ConversionHelper.ToInt16(Container["PAL_Belegjahr"]);
                
                // Properties are reflected from the stamm's current Palette object, which then
                // receives the values.
                var properties = HelperFunctions.GetProperties<PaletteItem>(palettenStamm.Palette);
                // Reverse of the "PAL_" mapping done in PalettenStammToContainer.
                ContainerToObject(Container, properties, palettenStamm.Palette, "PAL_");

                // Prefix "abaPaletten_" must match the one used when writing the user fields.
                UserFieldsToObject(palettenStamm.Palette.UserDefinedFields, "abaPaletten_");
                // Restores the palette's client parameters from the container.
                ContainerToClientInfos(palettenStamm.Palette.Parameters, Container);

                //Timestamp
                palettenStamm.Palette.Timestamp = Tools.ConvertTimestampStringToByteArray(Container.VersionStamp.Base64Decode());

                //_ IstInBestand
                palettenStamm.Palette.IstInBestand = ConversionHelper.ToBoolean(Container["PAL_IstInBestand"]);

                // -- Entities
                ContainerToPalettePositionen(palettenStamm.Palette, palettenStamm.PaletteOri);

            }
            catch (Exception ex)
            {
                // Logs the exception and rethrows it unchanged.
                TraceLog.LogException(ex);
                throw;
            }
        }

        #region Entities

        /// <summary>Load PalettenPosition from Container to palette</summary>
        /// <param name="palette"></param>
        /// <param name="paletteOri"></param>
        private void ContainerToPalettePositionen(PaletteItem palette, PaletteItem paletteOri)
        {
            // Reads the set stored under "PalettenPos" by PalettenPositionenToContainer.
            var dtoSet = GetChildProperty("PalettenPos", Container);
            // With no position set, or an empty one, palette.Positionen is left exactly as it was.
            if (dtoSet == null || dtoSet.Count == 0) return;

            // Used only to reflect the property list; each row gets a new item further down.
            PalettePosItem palPos = new PalettePosItem();

            // User field definitions are loaded once by the item's class name and assigned to
            // every new position created in the loop.
            var userDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(belnetor.Sage100.Integration.Data.GenericDeviceDapper.RealConnection(Mandant.MainDevice), belnetor.Sage100.Integration.Data.GenericDeviceDapper.RealTransaction(Mandant.MainDevice), new PalettePosItem().UserDefinedFieldsClassName);
            PropertyInfo[] propertysPalPos = HelperFunctions.GetProperties<PalettePosItem>(palPos);
            PropertyInfo[] propertysPalPosCharge = HelperFunctions.GetProperties<PalettePosChargeItem>(new PalettePosChargeItem());
            PropertyInfo[] propertysPalPosSerienNummer = HelperFunctions.GetProperties<PalettePosSerienNummerItem>(new PalettePosSerienNummerItem());

            #region ContainerToPalettenPos

            // Rows marked Deleted are skipped entirely: they are not added, and nothing here
            // removes them from palette.Positionen.
            foreach (DataContainer d in dtoSet)
            {
                if (d.State != DataContainerState.Deleted)
                {
                    // The cast requires PAL_POS_Artikelnummer to hold a string or null; any other
                    // type throws.
                    var objArtikel = ArtikelData.Get(belnetor.Sage100.Integration.Data.GenericDeviceDapper.RealConnection(Mandant.MainDevice), belnetor.Sage100.Integration.Data.GenericDeviceDapper.RealTransaction(Mandant.MainDevice), Mandant.Id, (string)d["PAL_POS_Artikelnummer"], true);

                    // - Key-Werte auslesen.
                    int auspraegungId = ConversionHelper.ToInt32(d["PAL_POS_AuspraegungId"]);
                    int stid = ConversionHelper.ToInt32(d["PAL_POS_StID"]);
                    string id = ConversionHelper.ToString(d["PAL_POS_CollectionKey"]);

                    // Set User Defined Custom Fields to new Item
                    palPos = new PalettePosItem { UserDefinedFields = userDefinedFields };

                    // - Neues Objekt setzen.
                    ContainerToObject(d, propertysPalPos, palPos, "PAL_POS_");
                    // Position user fields are read from the row container d with the prefix
                    // "abaPalettenPos_".
                    UserFieldsToObject(palPos.UserDefinedFields, "abaPalettenPos_", d);
                    // Restores the position's client parameters from its row.
                    ContainerToClientInfos(palPos.Parameters, d);

                    // - Timestamp
                    palPos.Timestamp = Tools.ConvertTimestampStringToByteArray(d.VersionStamp.Base64Decode());

                    // - Folgende Eigenschaften zeigen auf Kollektions-Typen und werden NICHT OnDemand geladen.
                    propertysPalPos.FirstOrDefault(p => p.Name == "Chargen").SetValue(palPos, new PalettePosChargeItemCollection());
                    // Replaces the Chargen and Seriennummern collections with fresh empty ones
                    // through reflection, so only the rows in the container are filled in.
                    // PalettePosItem must have properties with exactly these names, or
                    // FirstOrDefault returns null and SetValue throws.
                    propertysPalPos.FirstOrDefault(p => p.Name == "Seriennummern").SetValue(palPos, new PalettePosSeriennummerItemCollection());

                    // Fills the fresh charge collection from the nested "PalettenPosChargen" set
                    // of this row.
                    ContainerToPalettePosChargen(palPos, d, propertysPalPosCharge);
                    // Fills the fresh serial collection from the nested "PalettenPosSeriennummern"
                    // set of this row.
                    ContainerToPalettePosSeriennummern(palPos, d, propertysPalPosSerienNummer);

                    // Links the new position to the palette it is added to.
                    palPos.ParentPalette = palette;

                    // Wichtig für O2B-Updates (sonst wird ein neuer Eintrag angelegt, der alte aber nur auf deleted gesetzt)
                    if (palette.Positionen.Any(p => p.CollectionKey == palPos.CollectionKey))
                        palette.Positionen.Remove(p => p.CollectionKey == palPos.CollectionKey);

                    // The replacement is added with Add, not placed in the old position's slot.
                    palette.Positionen.Add(palPos);
                }
            }
            #endregion ContainerToPalettenPos
        }

        /// <summary>Load PalettenPosChargen from Container to palette</summary>
        /// <param name="palPos"></param>
        /// <param name="dtoPalPos"></param>
        /// <param name="palPosChargePropertys"></param>
        private void ContainerToPalettePosChargen(PalettePosItem palPos, DataContainer dtoPalPos, PropertyInfo[] palPosChargePropertys)
        {
            // -- Collection (Chargenliste)
            var dtoSet = GetChildProperty("PalettenPosChargen", dtoPalPos);
            // Without nested charge rows, the collection stays empty after the reset in
            // ContainerToPalettePositionen.
            if (dtoSet == null || dtoSet.Count == 0) return;

            foreach (DataContainer d in dtoSet)
            {
                // Deleted charge rows are skipped, so they are missing from the rebuilt
                // collection.
                if (d.State != DataContainerState.Deleted)
                {
                    var palChg = new PalettePosChargeItem();
                    // Reverse of the "PAL_POS_CH_" mapping.
                    ContainerToObject(d, palPosChargePropertys, palChg, "PAL_POS_CH_");
                    // Restores the charge's client parameters before the expiry date is set into
                    // them.
                    ContainerToClientInfos(palChg.Parameters, d);

                    // - Timestamp
                    palChg.Timestamp = Tools.ConvertTimestampStringToByteArray(d.VersionStamp.Base64Decode());

                    // - Spezieller Werte.
                    ParameterHelper.SetParameter<DateTime>(palChg.Parameters, "PAL_POS_CH_Verfallsdatum", ConversionHelper.ToDateTime(d["PAL_POS_CH_Verfallsdatum"]));

                    // Added to the collection that was just reset, so each call rebuilds it from
                    // the container alone.
                    palPos.Chargen.Add(palChg);
                }

            }
        }

        /// <summary>Load PalettenPosSerienNummern from Container to palette</summary>
        /// <param name="palPos"></param>
        /// <param name="dtoPalPos"></param>
        /// <param name="palPosSerienNummerPropertys"></param>
        private void ContainerToPalettePosSeriennummern(PalettePosItem palPos, DataContainer dtoPalPos, PropertyInfo[] palPosSerienNummerPropertys)
        {
            // -- Collection (Seriennummernliste)
            var dtoSet = GetChildProperty("PalettenPosSeriennummern", dtoPalPos);
            // Without nested serial rows, the collection stays empty after the reset.
            if (dtoSet == null || dtoSet.Count == 0) return;

            foreach (DataContainer d in dtoSet)
            {
                // Deleted serial rows are skipped and so are missing from the rebuilt collection.
                if (d.State != DataContainerState.Deleted)
                {
                    var palSnr = new PalettePosSerienNummerItem();
                    // Reverse of the "PAL_POS_SN_" mapping.
                    ContainerToObject(d, palPosSerienNummerPropertys, palSnr, "PAL_POS_SN_");
                    ContainerToClientInfos(palSnr.Parameters, d);

                    // - Timestamp
                    palSnr.Timestamp = Tools.ConvertTimestampStringToByteArray(d.VersionStamp.Base64Decode());

                    // Added to the collection that was reset in ContainerToPalettePositionen.
                    palPos.Seriennummern.Add(palSnr);
                }

            }
        }
        #endregion Entities

        #endregion Container to Stam

        #endregion private 
    }
}
