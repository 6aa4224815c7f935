/*
 * Maps one Mandant's Disposition settings between stored MandantenItem rows and a
 * MandantenPropertyContainer. GetItem loads the rows through ManPropDisposition and copies each
 * known Eigenschaft into its typed container property. Update reloads the rows, writes the
 * container values back into Wert through PrepareUpdate and saves every row.
 * SetDisStandortMappingKonfiguriert saves only the StandortBeruecksichtigen row and then rewrites
 * the abaDisStandortMapping table for the Mandant to match that flag. Each public call loads the
 * rows afresh, so nothing is cached between calls.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Globalization;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.RealTimeData;
using belnetor.Sage100.Wawi.Disposition.RealTimeData.DataContainers;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData
{
    public class MandantenPropertyManager
    {
        /// <summary>
        /// Its Id scopes the loaded rows, the SQL statements and the Base64 key, and its MainDevice
        /// runs the direct SQL in SetDisStandortMappingKonfiguriert.
        /// </summary>
        private readonly Renlarex.OfficeLine.Engine.Mandant _mandant;
        /// <summary>
        /// Collects the exceptions raised in GetItem before they are rethrown; each manager
        /// instance starts with an empty collector.
        /// </summary>
        private readonly ApplicationStateInfo _errors;

        public MandantenPropertyManager(Mandant mandant)
        {
            _mandant = mandant;
            _errors = new ApplicationStateInfo();
        }

        /// <summary>
        /// Builds the container from the stored rows, setting the identification fields first and
        /// then filling one property per known Eigenschaft. If two rows share an Eigenschaft, the
        /// later row overwrites the earlier one.
        /// </summary>
        public MandantenPropertyContainer GetItem()
        {
            try
            {
                List<MandantenItem> items = ManPropDisposition.GetMandantenPropertyItems(_mandant);

                // KeyValue is the Mandant id text passed through Base64Encode, and UuidValue is a
                // new Guid, so it differs on every call. VersionStamp is the first row's
                // Timestamp, or Base64Encode of "0" when the row list is null. HinweisText is
                // "Geladen" only for a non-null list.
                MandantenPropertyContainer container = new MandantenPropertyContainer()
                {
                    Mandant = _mandant.Id,
                    KeyValue = _mandant.Id.ToString().Base64Encode(),
                    UuidValue = Guid.NewGuid().ToString(),
                    HinweisText = items == null ? "" : "Geladen",
                    VersionStamp = items == null ? string.Format("0").Base64Encode() : items.FirstOrDefault().Timestamp.ToString()
                };


                // Each row's Wert is text; the case decides whether it is read as a string, an
                // Int32 or a decimal, mirroring the formatting PrepareUpdate uses when writing.
                foreach (MandantenItem item in items)
                {
                    switch (item.Eigenschaft)
                    {
                        // Einstellungen kommen als Bitstring rüber... 
                        case (int)MandantPropertyEnum.Disposition.PlanermittlungAufBasis:
                            // Each property keeps the masked value, not 0 or 1. For a Wert of "21"
                            // (binary 10101), Absatzplanung gets 1, OffeneRV 0, OffeneAftraege 4,
                            // OffeneAftraegeAktion 0 and Fertigungsbedarf 16.
                            container.PlanermittlungAufBasisBitAbsatzplanung = item.Wert.ToInt32() & 0x01;
                            container.PlanermittlungAufBasisBitOffeneRV = item.Wert.ToInt32() & 0x02;
                            container.PlanermittlungAufBasisBitOffeneAftraege = item.Wert.ToInt32() & 0x04;
                            container.PlanermittlungAufBasisBitOffeneAftraegeAktion = item.Wert.ToInt32() & 0x08;
                            container.PlanermittlungAufBasisBitFertigungsbedarf = item.Wert.ToInt32() & 0x10;
                            break;
                        case (int)MandantPropertyEnum.Disposition.HistorischeAbgaenge:
                            // Text settings go through ConversionHelper.ToString, so every string
                            // property in this switch is converted from Wert the same way.
                            container.HistorischeAbgaenge = ConversionHelper.ToString(item.Wert);
                            break;
                        case (int)MandantPropertyEnum.Disposition.EKBelegKennzeichen:
                            container.EKBelegKennzeichen = ConversionHelper.ToString(item.Wert);
                            break;
                        case (int)MandantPropertyEnum.Disposition.VKBelegKennzeichen:
                            container.VKBelegKennzeichen = ConversionHelper.ToString(item.Wert);
                            break;
                        case (int)MandantPropertyEnum.Disposition.Anzeigemodus:
                            container.Anzeigemodus = ConversionHelper.ToString(item.Wert);
                            break;
                        case (int)MandantPropertyEnum.Disposition.MHDausschliessen:
                            container.MHDausschliessen = ConversionHelper.ToString(item.Wert);
                            break;
                        case (int)MandantPropertyEnum.Disposition.WBZRahmen:
                            // Integer settings are parsed with the ToInt32 extension on Wert;
                            // PrepareUpdate writes them back with plain ToString.
                            container.WBZRahmen = item.Wert.ToInt32();
                            break;
                        case (int)MandantPropertyEnum.Disposition.AutomatischeWbzAusWareneingang:
                            container.AutomatischeWbzAusWareneingang = item.Wert.ToInt32();
                            break;
                        case (int)MandantPropertyEnum.Disposition.Wiederbeschaffungszeit:
                            // The stored Wiederbeschaffungszeit row fills
                            // PPPSWiederbeschaffungszeit, and PrepareUpdate uses the same pairing,
                            // so a rename on either side must keep both switches aligned.
                            container.PPPSWiederbeschaffungszeit = item.Wert.ToInt32();
                            break;
                        case (int)MandantPropertyEnum.Disposition.Planungszyklus:
                            container.Planungszyklus = item.Wert.ToInt32();
                            break;
                        case (int)MandantPropertyEnum.Disposition.WarnzeitraumBlau:
                            container.WarnzeitraumBlau = item.Wert.ToInt32();
                            break;
                        case (int)MandantPropertyEnum.Disposition.SicherheitsbestandBeruecksichtigen:
                            container.SicherheitsbestandBeruecksichtigen = item.Wert.ToInt32();
                            break;
                        case (int)MandantPropertyEnum.Disposition.MindestbestandBeruecksichtigen:
                            container.MindestbestandBeruecksichtigen = item.Wert.ToInt32();
                            break;
                        case (int)MandantPropertyEnum.Disposition.Beschaffungszyklus:
                            container.Beschaffungszyklus  = item.Wert.ToInt32();
                            break;
                        case (int)MandantPropertyEnum.Disposition.InaktiveArtikel:
                            container.InaktiveArtikel = item.Wert.ToInt32();
                            break;
                        case (int)MandantPropertyEnum.Disposition.Statistikzeitraum:
                            container.Statistikzeitraum = item.Wert.ToInt32();
                            break;
                        case (int)MandantPropertyEnum.Disposition.StandardabweichungZeitraum:
                            container.StandardabweichungZeitraum = item.Wert.ToInt32();
                            break;
                        case (int)MandantPropertyEnum.Disposition.StandardabweichungDatenherkunft:
                            container.StandardabweichungDatenherkunft = ConversionHelper.ToString(item.Wert);
                            break;
                        case (int)MandantPropertyEnum.Disposition.AbcAnalyseArtikelA:
                            // The ABC thresholds and the growth factor are read with
                            // ToDecimal(true). PrepareUpdate stores them in en-US format, so the
                            // text in Wert uses a period as its decimal separator, for example
                            // 0.8.
                            container.AbcAnalyseArtikelA = item.Wert.ToDecimal(true);
                            break;
                        case (int)MandantPropertyEnum.Disposition.AbcAnalyseArtikelB:
                            container.AbcAnalyseArtikelB = item.Wert.ToDecimal(true);
                            break;
                        case (int)MandantPropertyEnum.Disposition.AbcAnalyseArtikelX:
                            container.AbcAnalyseArtikelX = item.Wert.ToDecimal(true);
                            break;
                        case (int)MandantPropertyEnum.Disposition.AbcAnalyseArtikelY:
                            container.AbcAnalyseArtikelY = item.Wert.ToDecimal(true);
                            break;
                        case (int)MandantPropertyEnum.Disposition.AbcAnalyseVkMitRessourcen:
                            container.AbcAnalyseVkMitRessourcen = item.Wert.ToInt32();
                            break;
                        case (int)MandantPropertyEnum.Disposition.PlanAusVkGewichtung:
                            container.PlanAusVkGewichtung = ConversionHelper.ToString(item.Wert);
                            break;
                        case (int)MandantPropertyEnum.Disposition.StandortBeruecksichtigen:
                            // SetDisStandortMappingKonfiguriert saves this setting and reads it
                            // back to decide how to rewrite abaDisStandortMapping.
                            container.StandortBeruecksichtigen = item.Wert.ToInt32();
                            break;
                       case (int)MandantPropertyEnum.Disposition.PlanAusVkTrend:
                            container.PlanAusVkTrend = item.Wert.ToInt32();
                            break;
                        case (int)MandantPropertyEnum.Disposition.PlanAusVkWachstumsFaktor:
                            container.PlanAusVkWachstumsFaktor = item.Wert.ToDecimal(true);
                            break;
                        case (int)MandantPropertyEnum.Disposition.PlanAusVkSaisonfaktorGlaetten:
                            container.PlanAusVkSaisonfaktorGlaetten = item.Wert.ToInt32();
                            break;
                        case (int)MandantPropertyEnum.Disposition.GrundartikelAnzeigen:
                            container.GrundartikelAnzeigen = item.Wert.ToInt32();
                            break;
                        case (int)MandantPropertyEnum.Disposition.SicherheitsbestandABCHerkunft:
                            container.SicherheitsbestandABCHerkunft = ConversionHelper.ToString(item.Wert);
                            break;
                        case (int)MandantPropertyEnum.Disposition.SaisonfaktorBezug:
                            container.SaisonfaktorBezug = ConversionHelper.ToString(item.Wert);
                            break;
                        case (int)MandantPropertyEnum.Disposition.SaisonfaktorZeitraum:
                            container.SaisonfaktorZeitraum = ConversionHelper.ToString(item.Wert);
                            break;
                        case (int)MandantPropertyEnum.Disposition.SaisonfaktorHerkunft:
                            container.SaisonfaktorHerkunft = ConversionHelper.ToString(item.Wert);
                            break;
                        case (int)MandantPropertyEnum.Disposition.PlanAusVkHerkunft:
                            container.PlanAusVkHerkunft = ConversionHelper.ToString(item.Wert);
                            break;
                        case (int)MandantPropertyEnum.Disposition.TerminierungsArt:
                            container.TerminierungsArt = item.Wert.ToInt32();
                            break;
                        case (int)MandantPropertyEnum.Disposition.AbcHerkunft:
                            container.AbcHerkunft = item.Wert.ToInt32(); 
                            break;
                        case (int)MandantPropertyEnum.Disposition.PrioritaetVerwenden:
                            container.PrioritaetVerwenden = item.Wert.ToInt32();
                            break;
                        case (int)MandantPropertyEnum.Disposition.Restlaufzeit:
                            container.Restlaufzeit = item.Wert.ToInt32();
                            break;
                        case (int)MandantPropertyEnum.Disposition.MaterialOhneFertigmeldung:
                            container.MaterialOhneFertigmeldung = item.Wert.ToInt32();
                            break;
                        case (int)MandantPropertyEnum.Disposition.HerkunftWiederbeschaffungszeit:
                            container.HerkunftWiederbeschaffungszeit = item.Wert.ToInt32();
                            break;
                        case (int)MandantPropertyEnum.Disposition.AnzahlTageAusfuehrungszeitLoeschen:
                            container.AnzahlTageAusfuehrungszeitLoeschen = item.Wert.ToInt32();
                            break;

                        // A setting without a case leaves the container unchanged, so a new
                        // setting needs a case here and a matching case in PrepareUpdate.
                        default:
                            break;
                    }
                }

                return container;
            }
            catch (Exception ex)
            {
                // The exception is recorded in _errors and then rethrown unchanged, so callers
                // still receive it.
                _errors.AppendException(ex);
                throw;
            }
        }

        /// <summary>
        /// Returns a container holding only its default property values, without reading any rows.
        /// </summary>
        public MandantenPropertyContainer GetTemplate()
        {
            MandantenPropertyContainer container = new MandantenPropertyContainer();
            return container;
        }

        /// <summary>
        /// Writes the container's values into the stored rows and returns the same container
        /// instance; no values are reread after saving.
        /// </summary>
        public MandantenPropertyContainer Update(MandantenPropertyContainer mandantenPropertyContainer)
        {
            try
            {
                UpdateMandantProperties(mandantenPropertyContainer);
            }
            catch (Exception)
            {
                throw;
            }

            return mandantenPropertyContainer;
        }

        /// <summary>
        /// Only rows that already exist are loaded and updated, and PrepareUpdate never creates a
        /// row for a setting that has none.
        /// </summary>
        private void UpdateMandantProperties(MandantenPropertyContainer mandantenPropertyContainer)
        {
            var items = ManPropDisposition.GetMandantenPropertyItems(_mandant);

            try
            {
                //Save
                PrepareUpdate(mandantenPropertyContainer, items);
                // Every loaded row is saved with SaveTo, including rows whose Eigenschaft
                // PrepareUpdate left unchanged.
                items.ForEach(m =>
                {
                    m.Save(Renlarex.OfficeLine.Data.Entities.EntitySaveOptions.SaveTo); // Update
                });
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// PrepareUpdate fills every loaded row from the container, but only the
        /// StandortBeruecksichtigen row is saved. The new values in the other rows stay in memory
        /// and are dropped when the method returns. The mapping table is then rewritten according
        /// to the saved flag.
        /// </summary>
        public MandantenPropertyContainer SetDisStandortMappingKonfiguriert(MandantenPropertyContainer mandantenPropertyContainer)
        {
            try
            {
                var items = ManPropDisposition.GetMandantenPropertyItems(_mandant);

                PrepareUpdate(mandantenPropertyContainer, items);

                // Picks the first row with the StandortBeruecksichtigen Eigenschaft; its WertValue
                // below decides which branch rewrites the mapping table.
                var itemStandortBeruecksichtigen = items.FirstOrDefault(m => m.Eigenschaft == (int)MandantPropertyEnum.Disposition.StandortBeruecksichtigen);
                itemStandortBeruecksichtigen.Save(Renlarex.OfficeLine.Data.Entities.EntitySaveOptions.SaveTo); // Update

                // When the mapping is switched off, the current DisStandort is first copied to
                // DisStandortKonfiguriert. After that
                // every row is set to 'ohne'. This order keeps the earlier configuration so it can
                // be restored later.
                if (!ConversionHelper.ToBoolean(itemStandortBeruecksichtigen.WertValue))
                {
                    // Rows already at 'ohne' are excluded. A repeated switch-off therefore matches
                    // no rows here, and the DisStandortKonfiguriert saved by the first switch-off
                    // stays intact.
                    string stmt = "update abaDisStandortMapping set DisStandortKonfiguriert = DisStandort where Mandant = @mandant and DisStandort <> 'ohne'";
                    // The statements bind @mandant from the anonymous object, so they change only
                    // this Mandant's rows.
                    Integration.Data.GenericDeviceDapper.Execute(_mandant.MainDevice, stmt, new { mandant = _mandant.Id});

                    stmt = "update abaDisStandortMapping set DisStandort = 'ohne' where Mandant = @mandant";
                    Integration.Data.GenericDeviceDapper.Execute(_mandant.MainDevice, stmt, new { mandant = _mandant.Id });
                }
                else
                {
                    // Switching on restores DisStandort from the saved DisStandortKonfiguriert on
                    // every row that has a saved value.
                    string stmt = "update abaDisStandortMapping set DisStandort = DisStandortKonfiguriert where Mandant = @mandant and DisStandortKonfiguriert is not null";
                    Integration.Data.GenericDeviceDapper.Execute(_mandant.MainDevice, stmt, new { mandant = _mandant.Id });

                    // This deletes exactly the rows the restore skipped. For example, a row with
                    // DisStandortKonfiguriert set gets its DisStandort back, while a row where it
                    // is null is removed.
                    stmt = "delete from abaDisStandortMapping where Mandant = @mandant and DisStandortKonfiguriert is null";
                    Integration.Data.GenericDeviceDapper.Execute(_mandant.MainDevice, stmt, new { mandant = _mandant.Id });
                }
                // The input container is returned as it was passed in; the saved row values are
                // not read back.
                return mandantenPropertyContainer;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Works as the inverse of GetItem's switch, copying each container property as text into
        /// the Wert of the row with the matching Eigenschaft. With no default branch, rows without
        /// a case keep their Wert. Nothing is saved here; the callers decide which rows to save.
        /// </summary>
        private void PrepareUpdate(MandantenPropertyContainer item, List<MandantenItem> mandantenItems)
        {
            //Wert-Setter
            mandantenItems.ForEach(m =>
            {
                switch (m.Eigenschaft)
                {
                    case (int)MandantPropertyEnum.Disposition.PlanermittlungAufBasis:
                        // The five bit properties are not written one by one: the combined
                        // PlanermittlungAufBasisBitsValue becomes the stored number that GetItem
                        // later splits with its masks.
                        m.Wert = ConversionHelper.ToString(item.PlanermittlungAufBasisBitsValue);
                        break;
                    case (int)MandantPropertyEnum.Disposition.HistorischeAbgaenge:
                        m.Wert = ConversionHelper.ToString(item.HistorischeAbgaenge);
                        break;
                    case (int)MandantPropertyEnum.Disposition.EKBelegKennzeichen:
                        m.Wert = ConversionHelper.ToString(item.EKBelegKennzeichen);
                        break;
                    case (int)MandantPropertyEnum.Disposition.VKBelegKennzeichen:
                        m.Wert = ConversionHelper.ToString(item.VKBelegKennzeichen);
                        break;
                    case (int)MandantPropertyEnum.Disposition.Anzeigemodus:
                        m.Wert = ConversionHelper.ToString(item.Anzeigemodus);
                        break;
                    case (int)MandantPropertyEnum.Disposition.MHDausschliessen:
                        m.Wert = ConversionHelper.ToString(item.MHDausschliessen);
                        break;
                    case (int)MandantPropertyEnum.Disposition.WBZRahmen:
                        // Integer properties are stored as their ToString text and read back with
                        // ToInt32 in GetItem.
                        m.Wert = item.WBZRahmen.ToString();
                        break;
                    case (int)MandantPropertyEnum.Disposition.AutomatischeWbzAusWareneingang:
                        m.Wert = item.AutomatischeWbzAusWareneingang.ToString();
                        break;
                    case (int)MandantPropertyEnum.Disposition.Wiederbeschaffungszeit:
                        m.Wert = item.PPPSWiederbeschaffungszeit.ToString();
                        break;
                    case (int)MandantPropertyEnum.Disposition.Planungszyklus:
                        m.Wert = item.Planungszyklus.ToString();
                        break;
                    case (int)MandantPropertyEnum.Disposition.WarnzeitraumBlau:
                        m.Wert = item.WarnzeitraumBlau.ToString();
                        break;
                    case (int)MandantPropertyEnum.Disposition.SicherheitsbestandBeruecksichtigen:
                        m.Wert = item.SicherheitsbestandBeruecksichtigen.ToString();
                        break;
                    case (int)MandantPropertyEnum.Disposition.MindestbestandBeruecksichtigen:
                        m.Wert = item.MindestbestandBeruecksichtigen.ToString();
                        break;
                    case (int)MandantPropertyEnum.Disposition.Beschaffungszyklus:
                        m.Wert = item.Beschaffungszyklus.ToString();
                        break;
                    case (int)MandantPropertyEnum.Disposition.InaktiveArtikel:
                        m.Wert = item.InaktiveArtikel.ToString();
                        break;
                    case (int)MandantPropertyEnum.Disposition.Statistikzeitraum:
                        m.Wert = item.Statistikzeitraum.ToString();
                        break;
                    case (int)MandantPropertyEnum.Disposition.StandardabweichungZeitraum:
                        m.Wert = item.StandardabweichungZeitraum.ToString();
                        break;
                    case (int)MandantPropertyEnum.Disposition.StandardabweichungDatenherkunft:
                        m.Wert = ConversionHelper.ToString(item.StandardabweichungDatenherkunft);
                        break;
                    case (int)MandantPropertyEnum.Disposition.AbcAnalyseArtikelA:
                        // Formatting with the en-US culture makes the decimal text independent of
                        // the thread's culture, so 0.75 is stored as "0.75" even where the current
                        // culture would write "0,75".
                        m.Wert = item.AbcAnalyseArtikelA.ToString(CultureInfo.CreateSpecificCulture("En-us"));
                        break;
                    case (int)MandantPropertyEnum.Disposition.AbcAnalyseArtikelB:
                        m.Wert = item.AbcAnalyseArtikelB.ToString(CultureInfo.CreateSpecificCulture("En-us"));
                        break;
                    case (int)MandantPropertyEnum.Disposition.AbcAnalyseArtikelX:
                        m.Wert = item.AbcAnalyseArtikelX.ToString(CultureInfo.CreateSpecificCulture("En-us"));
                        break;
                    case (int)MandantPropertyEnum.Disposition.AbcAnalyseArtikelY:
                        m.Wert = item.AbcAnalyseArtikelY.ToString(CultureInfo.CreateSpecificCulture("En-us"));
                        break;
                    case (int)MandantPropertyEnum.Disposition.AbcAnalyseVkMitRessourcen:
                        m.Wert = item.AbcAnalyseVkMitRessourcen.ToString();
                        break;
                    case (int)MandantPropertyEnum.Disposition.PlanAusVkGewichtung:
                        m.Wert = ConversionHelper.ToString(item.PlanAusVkGewichtung);
                        break;
                    case (int)MandantPropertyEnum.Disposition.StandortBeruecksichtigen:
                        // This is the value SetDisStandortMappingKonfiguriert saves and then reads
                        // through WertValue to pick its branch.
                        m.Wert = item.StandortBeruecksichtigen.ToString();
                        break;
                    case (int)MandantPropertyEnum.Disposition.PlanAusVkTrend:
                        m.Wert = item.PlanAusVkTrend.ToString();
                        break;
                    case (int)MandantPropertyEnum.Disposition.PlanAusVkWachstumsFaktor:
                        // The growth factor uses the same en-US format as the ABC thresholds, so
                        // GetItem's ToDecimal(true) reads the same text form for both.
                        m.Wert = item.PlanAusVkWachstumsFaktor.ToString(CultureInfo.CreateSpecificCulture("En-us"));
                        break;
                    case (int)MandantPropertyEnum.Disposition.PlanAusVkSaisonfaktorGlaetten:
                        m.Wert = item.PlanAusVkSaisonfaktorGlaetten.ToString();
                        break;
                    case (int)MandantPropertyEnum.Disposition.GrundartikelAnzeigen:
                        m.Wert = item.GrundartikelAnzeigen.ToString();
                        break;
                    case (int)MandantPropertyEnum.Disposition.SicherheitsbestandABCHerkunft:
                        m.Wert = ConversionHelper.ToString(item.SicherheitsbestandABCHerkunft);
                        break;
                    case (int)MandantPropertyEnum.Disposition.SaisonfaktorBezug:
                        m.Wert = ConversionHelper.ToString(item.SaisonfaktorBezug);
                        break;
                    case (int)MandantPropertyEnum.Disposition.SaisonfaktorZeitraum:
                        m.Wert = ConversionHelper.ToString(item.SaisonfaktorZeitraum);
                        break;
                    case (int)MandantPropertyEnum.Disposition.SaisonfaktorHerkunft:
                        m.Wert = ConversionHelper.ToString(item.SaisonfaktorHerkunft);
                        break;
                    case (int)MandantPropertyEnum.Disposition.PlanAusVkHerkunft:
                        m.Wert = ConversionHelper.ToString(item.PlanAusVkHerkunft);
                        break;
                    case (int)MandantPropertyEnum.Disposition.TerminierungsArt:
                        m.Wert = item.TerminierungsArt.ToString();
                        break;
                    case (int)MandantPropertyEnum.Disposition.AbcHerkunft:
                        m.Wert = item.AbcHerkunft.ToString();
                        break;
                    case (int)MandantPropertyEnum.Disposition.PrioritaetVerwenden:
                        m.Wert = item.PrioritaetVerwenden.ToString();
                        break;
                    case (int)MandantPropertyEnum.Disposition.Restlaufzeit:
                        m.Wert = item.Restlaufzeit.ToString();
                        break;
                    case (int)MandantPropertyEnum.Disposition.MaterialOhneFertigmeldung:
                        m.Wert = item.MaterialOhneFertigmeldung.ToString();
                        break;
                    case (int)MandantPropertyEnum.Disposition.HerkunftWiederbeschaffungszeit:
                        m.Wert = item.HerkunftWiederbeschaffungszeit.ToString();
                        break;
                    case (int)MandantPropertyEnum.Disposition.AnzahlTageAusfuehrungszeitLoeschen:
                        m.Wert = item.AnzahlTageAusfuehrungszeitLoeschen.ToString();
                        break;
                }
            });
        }
    }
}
