/*
 * List of reservations. It offers per-item shallow clones that keep their ids, a combined quantity
 * item built from each reservation's item, and ResetMenge, which zeroes the base and stock
 * quantity of every entry in place.
 */
using belnetor.Shared;
using System.Collections.Generic;

namespace belnetor.Sage100.Integration.Reservierung.Items;

public class ReservierungenList : List<Reservierung>
{
    public ReservierungenList Clone()
    {
        ReservierungenList list = new ReservierungenList();
        foreach (var reservation in this)
        { 
            list.Add(reservation.Clone());
        }
        return list;
    }

    public MengePositionItem ToMengePositionItem()
    {
        MengePositionItem pos = new MengePositionItem();
        foreach (Reservierung r in this) pos.Add(r.ToMengePositionItem());

        return pos;
    }

    public void ResetMenge()
    {
        foreach (var item in this)
        {
            item.MengeBasis = 0;
            item.MengeLager = 0;
        }
    }
}
