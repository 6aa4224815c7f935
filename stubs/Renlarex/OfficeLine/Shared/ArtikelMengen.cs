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
        public static decimal Transform(decimal menge, decimal faktor, bool toBasis, short nachkommastellen, short rundungsart)
        {
            if (faktor == 0) faktor = 1;
            var value = toBasis ? menge * faktor : menge / faktor;
            return Mathematic.Round(value, Math.Max((short)0, Math.Min(nachkommastellen, (short)28)), rundungsart);
        }
    }
}
