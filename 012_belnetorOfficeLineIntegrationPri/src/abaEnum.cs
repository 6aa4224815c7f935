/*
 * Declares two nested enumerations, one for print data-source modes and one for export modes. Each
 * has an alias member that shares another member's value.
 */
using System.Diagnostics.CodeAnalysis;

namespace belnetor.OfficeLine.Integration.Print
{
    public class abaEnum
    {
                #region Public Types

        [SuppressMessage ("StyleCop.CSharp.NamingRules", "SA1300:ElementMustBeginWithUpperCaseLetter", Justification = "Enumeration")]
        public enum DataSourceModus
        {
            TemporaereTabelle = 1,
            PrintDataSource = 2,
            // the name 140 writes its print rows under: the info print's temporary tables
            Infodruck = TemporaereTabelle
        }

        [SuppressMessage ("StyleCop.CSharp.NamingRules", "SA1300:ElementMustBeginWithUpperCaseLetter", Justification = "Enumeration")]
        public enum abaExportModus
        {
            OhneExport = 0,        
            Immer = 1,
            Kundenbezogen = 2,
            /// <summary>
            /// ExportKdAbhaengig has the value 2, like Kundenbezogen, so the two compare equal and
            /// converting the value to its name may yield either.
            /// </summary>
            ExportKdAbhaengig = Kundenbezogen
        }

        #endregion

    }

}
