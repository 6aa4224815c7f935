using System;

namespace belnetor.Shared.FromSage
{
    /// <summary>
    /// Rounding and number helpers (belnetor.Data.Mathematic).
    /// </summary>
    public class Mathematic : belnetor.Data.Mathematic
    {
        public static decimal Min(decimal value1, decimal value2) => Math.Min(value1, value2);
        public static double Min(double value1, double value2) => Math.Min(value1, value2);
    }

    /// <summary>
    /// Conversion between base and unit quantities (belnetor.Data.ArtikelMengen).
    /// </summary>
    public class ArtikelMengen : belnetor.Data.ArtikelMengen
    {
    }
}
