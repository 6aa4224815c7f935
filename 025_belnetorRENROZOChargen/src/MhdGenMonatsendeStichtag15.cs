/*
 * Takes the default best-before date and snaps it to a month end. A day before the 15th moves to
 * the end of the previous month; otherwise it moves to the end of the same month. For example, 10
 * May gives 30 April and 20 May gives 31 May.
 */
using System;
using System.Collections.Generic;
using System.Data;
using belnetor.Shared;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Chargen
{
    public class MhdGenMonatsendeStichtag15 : IMhdGenerator
    {
        public DateTime? Generate(IDbConnection conn, IDbTransaction transaction, short manId, ArtikelItem artikelItem, ChargeItem chargeItem)
        {
            MhdGenDefault gen = new MhdGenDefault();
            var mhd = gen.Generate(conn, transaction, manId, artikelItem, chargeItem);

            // A null or invalid default result gives null.
            if (mhd.GetValueOrDefault().IsSageValidDateTime() == false) return null;

            if(mhd.GetValueOrDefault().Day < 15) return mhd.GetValueOrDefault().AddMonths(-1).GetLastDayOfMonth();
            return mhd.GetValueOrDefault().GetLastDayOfMonth();
        }
    }
}
