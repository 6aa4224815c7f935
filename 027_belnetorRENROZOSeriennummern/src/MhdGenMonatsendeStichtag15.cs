/*
 * Rounds the default MHD to a month end with the 15th as cut-off, and returns null when the
 * default yields no date that passes IsSageValidDateTime.
 */
using belnetor.Shared;
using belnetor.Shared.Data;
using Dapper;

using System;
using System.Collections.Generic;
using System.Data;

namespace belnetor.RENROZO.Seriennummern
{
    public class MhdGenMonatsendeStichtag15 : IMhdGenerator
    {

        public DateTime? Generate(IDbConnection conn, IDbTransaction transaction, short manId, ArtikelItem artikel, SeriennummerItem seriennummerItem)
        {
            MhdGenDefault mhdGenerator = new MhdGenDefault();
            DateTime? mhd = mhdGenerator.Generate(conn, transaction, manId, artikel, seriennummerItem);
            if (!mhd.GetValueOrDefault().IsSageValidDateTime())
                return null;

            // bis zum 15.tes hinzug Monatsende
            if (mhd.GetValueOrDefault().Day < 15)
                return mhd.GetValueOrDefault().AddMonths(-1).GetLastDayOfMonth();
            else
                return mhd.GetValueOrDefault().GetLastDayOfMonth();
        }

    }
}
