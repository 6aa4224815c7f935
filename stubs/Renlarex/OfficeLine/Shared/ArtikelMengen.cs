// Stand-in for the Renlarex host type Renlarex.OfficeLine.Shared.ArtikelMengen: conversion between an article's
// quantity units.
using System;

namespace Renlarex.OfficeLine.Shared
{
    public static class ArtikelMengen
    {
        /// <summary>
        /// toBasis True: menge (in the unit) × faktor = base quantity; False: base quantity ÷ faktor = menge in the unit;
        /// a factor of 0 counts as 1. The result is rounded to nachkommastellen decimals; rundungsart is the host's
        /// rounding mode (0 = commercial, 1 up, 2 down).
        /// </summary>
        public static decimal Transform(decimal menge, decimal faktor, bool toBasis = false, short nachkommastellen = 28) => Transform(menge, faktor, toBasis, nachkommastellen, 0);

        public static decimal Transform(decimal menge, decimal faktor, bool toBasis, short nachkommastellen, short rundungsart)
        {
            if (faktor == 0) faktor = 1;
            var value = toBasis ? menge * faktor : menge / faktor;
            return Mathematic.Round(value, Math.Max((short)0, Math.Min(nachkommastellen, (short)28)), rundungsart);
        }

        /// <summary>
        /// The quantity <paramref name="menge"/> given in <paramref name="mengenArt"/> in all three units: trade unit = base ÷
        /// faktorHandel, packaging unit = trade unit ÷ faktorVerpackung (factors of 0 count as 1); each rounded to its decimals
        /// with <paramref name="rundungsart"/> (below 0: commercial).
        /// </summary>
        /// <summary>As below for a position's quantity kind: base, packaging, or else the trade unit.</summary>
        public static ArtikelMengenProEinheit Calculate(Renlarex.OfficeLine.Data.Entities.ArtikelMengenart mengenart, decimal menge, short nksBasis, decimal faktorHandel, short nksHandel,
                                                      decimal faktorVerpackung, short nksVerpackung, short rundungsart)
            => Calculate(mengenart == Renlarex.OfficeLine.Data.Entities.ArtikelMengenart.Basismengenart ? MengenArt.Basismenge
                         : mengenart == Renlarex.OfficeLine.Data.Entities.ArtikelMengenart.Verpackungsmengenart ? MengenArt.Verpackungsmenge : MengenArt.Handelsmenge,
                         menge, nksBasis, faktorHandel, nksHandel, faktorVerpackung, nksVerpackung, rundungsart);

        public static ArtikelMengenProEinheit Calculate(MengenArt mengenArt, decimal menge, short nksBasis, decimal faktorHandel, short nksHandel,
                                                      decimal faktorVerpackung, short nksVerpackung, short rundungsart)
        {
            if (faktorHandel == 0) faktorHandel = 1;
            if (faktorVerpackung == 0) faktorVerpackung = 1;
            var r = rundungsart < 0 ? (short)0 : rundungsart;
            var basis = mengenArt == MengenArt.Handelsmenge ? menge * faktorHandel
                      : mengenArt == MengenArt.Verpackungsmenge ? menge * faktorHandel * faktorVerpackung : menge;
            basis = Transform(basis, 1, true, nksBasis, r);
            return new ArtikelMengenProEinheit
            {
                MengeBasis = basis,
                MengeHandel = Transform(basis, faktorHandel, false, nksHandel, r),
                MengeVerpackung = Transform(basis, faktorHandel * faktorVerpackung, false, nksVerpackung, r)
            };
        }
    }
}
