/*
 * Finds, for a reservation, the matching position reference in its Soll Mde document and keeps the
 * loaded documents so changes made to them can be saved. The lookup takes two queries. The first
 * reads the reservation's Mde position to get the referenced document key. The second finds the
 * reference row in that Soll document matching the reservation's BelId and BelPosId. Documents are
 * loaded once per key, from the Blank table or else from History. Save writes every cached
 * document to the Blank table within the main device's transaction.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Mde;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Reservierung.Items;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders;

class SollBelegeHandler
{
    /// <summary>
    /// Loaded Soll documents keyed by Session:Machine:MdeBelID. Returned references belong to these
    /// instances, so changes made to them are written by Save.
    /// </summary>
    private Dictionary<string, MdeBeleg> MdeBelege { get; set; } = new Dictionary<string, MdeBeleg>();

    private string GetBelegKey(MdeBelegPositonReferenzKey key)
    {
        return $"{key.SessionID}:{key.MachineID}:{key.MdeBelID}";
    }

    /// <summary>
    /// Liefert ein MdeBelegPositionReferenz für den Artikel und die Menge aus dem Sollbeleg
    /// </summary>
    /// <returns>MdeBelegPositionReferenz oder null</returns>
    public MdeBelegPositionReferenz GetSollBelegPositionReferenzForReservierung(Mandant man, Reservierung reservierung)
    {
        // Reads the reservation's Mde position, matched by document, position, article and
        // Auspraegung, together with its document's reference columns. These are aliased to
        // MdeBelegKey properties.
        var sqlKeyForArtMenge = @"select b.ReferenzSessionId SessionId, b.ReferenzMachineId MachineId, b.ReferenzMdeBelId MdeBelId, b.MdeBelegkennzeichen " +
                        " from abaMdeBelegePositionen p with (readuncommitted) " +
                        " inner join abaMdeBelege b with (readuncommitted) " +
                        " on p.Mandant = b.Mandant and p.SessionID = b.SessionID and p.MachineID = b.MachineID and p.MdeBelID = b.MdeBelID " +
                        " where p.Mandant = @manId and p.MdeBelId = @MdeBelId and p.MdeBelPosID = @MdeBelPosId " +
                        " and p.Artikelnummer = @Artikelnummer and p.AuspraegungID = @AuspraegungId ";

        var parameter = new
        {
            manId = man.Id,
            reservierung.MdeBelId,
            reservierung.MdeBelPosId,
            reservierung.AuspraegungId,
            reservierung.Artikelnummer
        };

        var key = man.MainDevice.QueryFirstOrDefault<MdeBelegKey>(sqlKeyForArtMenge, parameter);
        if (key == null || key.MdeBelID == 0) return null; // kein Bezug auf Sollbeleg für die Pos. gefunden

        // Only rows from Soll documents (IstSollbeleg = -1) with the key from the first query
        // qualify. ReferenzTyp is VK for customer reservations and FA for every other type.
        var sqlKeyForRef = "select pr.SessionId, pr.MachineId, pr.MdeBelId, pr.MdeBelPosId, pr.ReferenzBelPosID, b.MdeBelegkennzeichen " +
                           " from abaMdeBelegePositionenReferenz pr with (readuncommitted) " +
                           " inner join abaMdeBelegePositionen p with (readuncommitted) " +
                           " on p.Mandant = pr.Mandant and p.SessionID = pr.SessionID and p.MachineID = pr.MachineID and p.MdeBelID = pr.MdeBelID " +
                           " and p.MdeBelPosId = pr.MdeBelPosId " +
                           " inner join abaMdeBelege b with (readuncommitted) " +
                           " on p.Mandant = b.Mandant and p.SessionID = b.SessionID and p.MachineID = b.MachineID and p.MdeBelID = b.MdeBelID " +
                           " where b.IstSollbeleg = -1 and pr.Mandant = @manId and pr.ReferenzBelID = @referenzBelId and pr.ReferenzBelPosId = @referenzBelPosId " +
                           " and pr.ReferenzTyp = '" + (reservierung.Type == DispositionsTyp.Kunde ? "VK" : "FA") + "' " +
                           " and pr.MdeBelId = @referenzSollbelegMdeBelId and pr.MachineID = @referenzSollbelegMachineId and pr.SessionID = @referenzSollbelegSessionId";
        
        var parameter2 = new
        {
            manId = man.Id,
            referenzBelId = reservierung.BelId,
            referenzBelPosId = reservierung.BelPosId,
            referenzSollbelegMachineId = key.MachineID,
            referenzSollbelegSessionId = key.SessionID,
            referenzSollbelegMdeBelId = key.MdeBelID

        };

        // Maps the first matching row, including MdeBelPosId and ReferenzBelPosID, onto the
        // extended key.
        var referenzKey = man.MainDevice.QueryFirstOrDefault<MdeBelegPositonReferenzKey>(sqlKeyForRef, parameter2);

        if (referenzKey == null) // kein Bezug auf Sollbeleg gefunden
            return null;

        string belegKey = GetBelegKey(referenzKey);
        MdeBeleg mdeBel;

        // A document already loaded is reused, so repeated lookups share one instance and its
        // pending changes.
        if (MdeBelege.ContainsKey(belegKey))
        {
            mdeBel = MdeBelege[belegKey];
        }
        else
        {
            // Tries the Blank table first and then History. A document found in neither is not
            // cached, so the next call queries again.
            mdeBel = MdeBelegeData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(),
                man.Id, referenzKey.SessionID, referenzKey.MachineID, referenzKey.MdeBelID, TableMode.Blank);

            if (mdeBel == null)
                mdeBel = MdeBelegeData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(),
                    man.Id, referenzKey.SessionID, referenzKey.MachineID, referenzKey.MdeBelID, TableMode.History);

            if (mdeBel != null)
                MdeBelege.Add(belegKey, mdeBel); // flatten laden wir nicht , nur ein Beleg
        }

        if (mdeBel == null)
            return null;

        // Searches the references of all flattened positions for both MdeBelPosID and
        // ReferenzBelPosID, and returns null if none match.
        var mdeBelRef = mdeBel.PositionenFlattern().SelectMany(p => p.Referenzen)
            .FirstOrDefault(p => p.MdeBelPosID == referenzKey.MdeBelPosId && p.ReferenzBelPosID == referenzKey.ReferenzBelPosID);

        return mdeBelRef;
    }

    /// <summary>
    /// Speichern von Soll-Belegen
    /// </summary>
    public void Save(Mandant man)
    {
        // Every cached document is saved to Blank, including ones that were read from History.
        foreach (var mdeBel in MdeBelege.Values)
        {
            MdeBelegeData.Save(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), mdeBel, TableMode.Blank);
        }
    }
}
