/*
 * Checks that enough stock is on hand, per storage location, for the article reports of a complete
 * completion report whose articles are flagged as shipping-unit articles. ValidateVersandeinheiten
 * builds and prepares a GesamtfertigmeldungHelper, then passes its article reports to
 * ValidateRueckmeldungen. That method looks up stock once per article, variant and location,
 * caches it, and takes each required quantity off the cached amount. Shortfalls go into Errors as
 * warnings or errors depending on CheckMode, and any exception ends validation with false.
 */
#region

using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Pps;
using belnetor.Sage100.Wawi.Pps.Helpers;
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.Core.Tools;

#endregion

namespace belnetor.Sage100.Wawi.Pps.RENROZO;

public class GesamtfertigmeldungValidator
{
    /// <summary>
    /// Created lazily by Errors, and nothing here resets it, so entries build up over repeated
    /// calls on the same instance.
    /// </summary>
    private ApplicationStateInfo _errors;
    private readonly Mandant _mandant;
    private readonly int _belId;

    /// <summary>
    /// Read once in the constructor from a mandant property: 0 turns the check off, 1 reports
    /// shortfalls as warnings, and any other value reports them as errors.
    /// </summary>
    public readonly short CheckMode;

    public ApplicationStateInfo Errors
    {
        get
        {
            if (_errors == null)
                _errors = new ApplicationStateInfo();

            return _errors;
        }
    }

    public GesamtfertigmeldungValidator(Mandant mandant, int belId)
    {
        _mandant = mandant;
        _belId = belId;

        CheckMode = _mandant.PropertyManager.GetValue(250207803).ToInt16();
    }

    public bool ValidateVersandeinheiten(bool mitUnterbaugruppen)
    {
        // Mode 0 returns true without preparing the helper or touching Errors.
        if (CheckMode == 0) return true;
        
        try
        {
            var helper = new GesamtfertigmeldungHelper(_mandant, _belId, mitUnterbaugruppen);
            helper.Prepare();

            // Only article reports with a Menge above 0 reach the stock check, so zero or negative
            // quantities are never checked.
            ValidateRueckmeldungen(helper.Gesamtfertigmeldung.Rueckmeldungen.Where(r => r.RueckmeldungTyp == (int)RueckmeldungTypType.Artikel && r.Menge > 0));
        }
        catch (Exception ex)
        {
            // Exceptions from preparation or checking are recorded rather than rethrown.
            Errors.AppendException(ex);
            return false;
        }

        return Errors.Count == 0;
    }

    private void ValidateRueckmeldungen(IEnumerable<Rueckmeldung> rueckmeldungen)
    {
        // Cache keyed by article number, variant handle and location handle, so stock is queried
        // only once per key.
        var bestaende = new Dictionary<string, MengePositionItemCollection>();

        foreach (var rmld in rueckmeldungen.Where(r => r.IstVersandeinheitenArtikel(_mandant)))
        {
            var lagerplaetze = GetLagerplaetze(rmld);
            if (lagerplaetze == null) continue;

            foreach (var lagerplatz in lagerplaetze)
            {
                // For example, article "A1", variant 0 and location 17 give the key "A1:0:17".
                var key = $"{rmld.Artikelnummer}:{rmld.AuspraegungsHandle}:{lagerplatz.PlatzHandle}";

                MengePositionItemCollection bestand = null;

                if (!bestaende.ContainsKey(key))
                {
                    // Bestand ermitteln
                    bestand = LagerbestandData.GetVersandeinheitenBestand(_mandant, rmld.ArtikelItem(_mandant), rmld.AuspraegungsHandle, new[] { lagerplatz.PlatzHandle }, null, false);

                    // Wenn der Bestand nicht verfügbar ist, wird eine 0er Position generiert
                    if (bestand == null || bestand.Count == 0)
                    {
                        // A zero-stock placeholder means any positive requirement on this location
                        // is reported as a shortfall.
                        bestand = new MengePositionItemCollection
                                  {
                                      new MengePositionItem { LagerPlatzId = lagerplatz.PlatzHandle, MengeBasis = 0 }
                                  };
                    }

                    bestaende.Add(key, bestand);
                }

                // Only the first cached position is reduced and then checked, so reports sharing a
                // key draw on the same amount. For example, stock 10 and two reports needing 6
                // each leave 4 and then -2, so only the second report is flagged.
                var availableStock = bestaende[key].FirstOrDefault();
                availableStock.Substract(new MengePositionItem { LagerPlatzId = lagerplatz.PlatzHandle, MengeBasis = lagerplatz.MengeBasis });

                // A remaining amount of exactly zero is not a shortfall.
                if (availableStock.MengeBasis < 0)
                {
                    var message = $"Ressource {rmld.Artikelnummer}:{rmld.AuspraegungsHandle}: Nicht genügend Menge (benötigt: {lagerplatz.MengeBasis}) auf Lager {lagerplatz.Kurzbezeichnung} vorhanden.";
                    if (CheckMode == 1)
                        Errors.AppendWarning(25020, message);
                    else
                        Errors.AppendError(25020, message);
                }
            }
        }
    }

    /// <summary>
    /// Returns the report's own location list if it has entries. Otherwise it builds a single
    /// position from LagerplatzHandle, or returns an empty list when that handle is 0, and the
    /// caller then does nothing for the report.
    /// </summary>
    private LagerPositionCollection GetLagerplaetze(Rueckmeldung rueckmeldung)
    {
        // Bereits ermittelt?
        var returnValue = rueckmeldung.Lagerplaetze;
        if (returnValue != null && returnValue.Any()) return returnValue;
        if (rueckmeldung.LagerplatzHandle == 0) return new LagerPositionCollection();

        //Liste erstellen
        returnValue =
        [
            new LagerPosition
            {
                PlatzHandle = rueckmeldung.LagerplatzHandle,
                Kurzbezeichnung = LagerData.LagerplatzToKurzbezeichnung(_mandant, rueckmeldung.LagerplatzHandle),
                MengeBasis = new MengenCalculator(rueckmeldung.ArtikelItem(_mandant)).GetMengeBasis(rueckmeldung.Menge, ArtikelMengenart.InMengeneinheit)
            }
        ];

        return returnValue;
    }
}
