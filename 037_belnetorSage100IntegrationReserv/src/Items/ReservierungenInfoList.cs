/*
 * List of availability rows for choosing reservations. It supports deep cloning, filtering to rows
 * with something to reserve, sorting by any property named at runtime, and conversion to
 * Reservierung entities bound to one document position.
 */
using belnetor.Sage100.Integration.Telrirel;
using static belnetor.Sage100.Integration.Reservierung.Const.Enums;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace belnetor.Sage100.Integration.Reservierung.Items;

public class ReservierungenInfoList : List<ReservierungInfo>
{
    public ReservierungenInfoList Clone()
    {
        ReservierungenInfoList list = new ReservierungenInfoList();

        foreach (var info in this)
        {
            list.Add(info.Clone());
        }

        return list;
    }
    /// <summary>
    /// Appends clones to destination without clearing it, so existing entries remain.
    /// </summary>
    public void CopyValues(ReservierungenInfoList destination)
    {
        foreach (var info in this)
        {
            destination.Add(info.Clone());
        }
    }

    /// <summary>
    /// Keeps a row if it has reservable stock or a requested reservation, even if the other value
    /// is 0.
    /// </summary>
    public ReservierungenInfoList FilterReserved()
    {
        ReservierungenInfoList list = new ReservierungenInfoList();
        list.AddRange(this.Where(r => r.ReservableBestand != decimal.Zero || r.Reserve != decimal.Zero));
        return list;
    }
    /// <summary>
    /// Uses reflection on ReservierungInfo. An unknown name throws ArgumentException. The values
    /// must be comparable by the default comparer. OrderBy is stable, so equal keys keep their
    /// order, and the source list is not reordered.
    /// </summary>
    public ReservierungenInfoList Sort(string propName, bool desc)
    {
        PropertyInfo prop = typeof(ReservierungInfo).GetProperty(propName);
        if (prop == null) throw new ArgumentException("No such property '" + propName + "'");
        ReservierungenInfoList reslist = new ReservierungenInfoList();
        if (desc) reslist.AddRange(this.OrderByDescending(x => prop.GetValue(x, null)));
        else reslist.AddRange(this.OrderBy(x => prop.GetValue(x, null)));

        return reslist;
    }
    /// <summary>
    /// Returns null rather than an empty list when there are no rows.
    /// </summary>
    public ReservierungenList ToReservierungenList(Mandant mandant, BelegPosition belegPosition, ReservierungWirkung reservierungWirkung)
    {
        ReservierungenList list = null;

        if (Count > 0)
        {
            list = [];
            foreach (ReservierungInfo info in this)
            {
                // The Mandant constructor loads a user-defined field set for every row. BelPosStId
                // is fixed at 0. Reserve supplies the base quantity, and the position's quantity
                // calculator converts it to the stock quantity.
                var reservation = new Reservierung(mandant)
                {
                    ReservierungsId = info.ReservierungsId,
                    Type = (DispositionsTyp)info.PosType,
                    BelId = belegPosition.BelegHandle,
                    BelPosId = belegPosition.Handle,
                    BelPosStId = 0,
                    PlatzID = info.PlatzID,
                    VorPosId = belegPosition.VorgangspositionsHandle,
                    Artikelnummer = info.Artikelnummer,
                    AuspraegungId = info.AuspraegungId,
                    MengeLager = belegPosition.GetMengenCalculator().GetMenge(info.Reserve, Shared.FromSage.ArtikelMengenart.Lager),
                    MengeBasis = info.Reserve,
                    ReservierungWirkung = reservierungWirkung,
                    Charge = info.Charge,
                    Seriennummer = info.Seriennummer,
                    IstTemporaer = info.IstTemporaer,
                    ErfassungsKey = info.ErfassungsKey,
                    ErstelltDatum = DateTime.Now,
                    StatusDatum = DateTime.Now,
                    StatusBenutzer = mandant.Benutzer.Name,
                    Liefertermin = belegPosition.Liefertermin
                };
                list.Add(reservation);
            }
        }

        return list;
    }
}
