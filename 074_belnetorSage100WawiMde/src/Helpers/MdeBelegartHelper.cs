using System;
using belnetor.Mde;
using belnetor.Sage100.Integration.Pps;
using Renlarex.Core.Tools;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Mde.Helpers
{
    /// <summary>
    /// Settings of an MDE document type that the builders read: the device setting 10025 ("Darf Menge 0 sein",
    /// abaEigenschaften, as the MdeNext app reads it), the command parameter NegatePositionen, the PPS completion config.
    /// </summary>
    public static class MdeBelegartHelper
    {
        private const int IstNullMengenErlaubt = 10025;

        public static bool IsNullMengeAllowed(Mandant man, string mdeBelegkennzeichen)
        {
            // the client's row before client 0, a row naming the document type before the row for all ('*')
            const string sql = "select Wert from abaEigenschaften where Eigenschaft = @id and Mandant in (@manId, 0) " +
                               "and (Bereich = '*' or Bereich like @bereich) order by Mandant desc, case when Bereich = '*' then 1 else 0 end";
            var wert = man.MainDevice.ExecuteScalar<string>(sql, new { id = IstNullMengenErlaubt, manId = man.Id, bereich = "%" + mdeBelegkennzeichen + "%" });
            return ConversionHelper.ToInt16(wert) != 0;
        }

        public static bool IsNegatePositionen(Mandant man, string mdeBelegkennzeichen)
        {
            var belegart = MdeBelegartData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), mdeBelegkennzeichen);
            return belegart != null && ConversionHelper.ToBoolean(Expression.GetParameter(belegart.Command, "NegatePositionen"));
        }

        /// <summary>
        /// Imports an MDE document type from the templates (abaMdeBelegartenTemplate) into abaMdeBelegarten (077's template
        /// import); a type that stands already is overwritten, a type without a template fails with ErrorInitBelegart.
        /// </summary>
        public static void ImportMdeBelegart(Mandant man, string mdeBelegkennzeichen)
        {
            var vorlage = MdeBelegartData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), mdeBelegkennzeichen, false, "abaMdeBelegartenTemplate");
            MdeBelegartData.Save(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), vorlage);
        }

        public static GesamtFmConfig GetGesamtFmConfig(Mandant man, MdeBelegart belegart, DateTime? belegdatum)
            => new GesamtFmConfig(man) { DatumGesamtfertigmeldung = belegdatum ?? DateTime.Today };
    }
}
