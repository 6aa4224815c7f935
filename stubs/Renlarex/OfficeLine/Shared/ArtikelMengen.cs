// Stand-in for the Renlarex host type Renlarex.OfficeLine.Shared.ArtikelMengen: conversion between an article's
// quantity units.

namespace Renlarex.OfficeLine.Shared
{
    public static class ArtikelMengen
    {
        /// <summary>To the base unit (isBasisMenge) the quantity is multiplied by the factor, otherwise divided; a
        /// factor of 0 leaves it as it is. Rounded to the decimals, rundungArt 1 up, 2 down.</summary>
        public static decimal Transform(decimal menge, decimal umrechnungFaktor, bool isBasisMenge, short nachkommastellen, short rundungArt)
        {
            if (umrechnungFaktor == 0) return menge;
            var mg = isBasisMenge ? menge * umrechnungFaktor : menge / umrechnungFaktor;
            return Mathematic.Round(mg, nachkommastellen, rundungArt);
        }
    }
}
