/*
 * Caches reservations per Versandeinheit, Belegjahr, StId and disposition type, loading each
 * combination from the database only once. It also gathers reservations handed to it as changed:
 * stored ones go into a dictionary by ReservierungsId and not yet stored ones into a separate
 * list.
 */
using System;
using System.Collections.Generic;
using belnetor.Sage100.Integration.Reservierung.Data;
using belnetor.Sage100.Integration.Reservierung.Items;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;
using System.Linq;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders;

class ReservierungenCache
{
    /// <summary>
    /// Changed stored reservations keyed by ReservierungsId; a second add for the same ID is
    /// ignored.
    /// </summary>
    public Dictionary<int, Reservierung> ReservierungenChanged { get; private set; } = new Dictionary<int, Reservierung>();
    
    public ReservierungenList NewReservierungen { get; private set; } = new ReservierungenList();

    
    private readonly Dictionary<string, ReservierungenList> reservierungen = new Dictionary<string, ReservierungenList>();

    private string GetKey(long versandeinheit, short belegJahr, int stId, DispositionsTyp typ)
    {
        return $"{versandeinheit}:{belegJahr}:{stId}:{typ}";
    }

    public IEnumerable<Reservierung> Get(Mandant man, long versandeinheit, short belegJahr, int stId, string charge, DispositionsTyp typ)
    {
        string key = GetKey(versandeinheit, belegJahr, stId, typ);
        // The first request for a key loads every reservation for it. Later calls, with or without
        // a Charge filter, reuse that loaded list.
        if (!reservierungen.ContainsKey(GetKey(versandeinheit, belegJahr, stId, typ)))
        {
            reservierungen.Add(key, ReservierungData.GetVersandeinheitReservierungen(man, versandeinheit, belegJahr, stId, typ));

        }
        // The Charge filter compares lower-cased values; a blank charge returns all reservations
        // for the key.
        if (!string.IsNullOrWhiteSpace(charge))
            return reservierungen[key].Where(r => r.Charge.ToLower() == charge.ToLower());
        else
            return reservierungen[key];
    }

    public void AddChanged(Reservierung resv)
    {
        // ReservierungsId 0 marks a reservation not yet stored. It goes only into
        // NewReservierungen and never into ReservierungenChanged.
        if (resv.ReservierungsId == 0)
            NewReservierungen.Add(resv);

        if (resv.ReservierungsId == 0)
            return; // ist eine neue

        if (ReservierungenChanged.ContainsKey(resv.ReservierungsId))
            return;//schon drin

        ReservierungenChanged.Add(resv.ReservierungsId, resv);
    }

}
