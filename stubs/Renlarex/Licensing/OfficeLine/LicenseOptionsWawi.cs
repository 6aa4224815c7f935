// Stand-in for the Renlarex host enum Renlarex.Licensing.OfficeLine.LicenseOptionsWawi: the ERP's own licensed modules.
namespace Renlarex.Licensing.OfficeLine
{
    public enum LicenseOptionsWawi
    {
        Pps = 1024,
        LimitiertVariantesEin = 2048,
        ERPAnbindung = 4096,
        Manufacturing2 = 8192,
        /// <summary>Framework contracts (OfficeLine Prof/Prem).</summary>
        Rahmenvertraege = 16384,
        OlRahmenvertrag = Rahmenvertraege,
        SB_RV = Rahmenvertraege,
        /// <summary>Article variants (names of 063).</summary>
        AuspraegungFunktionalitaet = 65536,
        /// <summary>Storage places (173).</summary>
        UseLagerplatzdaten = 131072,
        /// <summary>Storage options, storage-place kinds of an article, the withdrawal method (015).</summary>
        Lageroption = 262144,
        ArtikelLagerLagerungsort = 524288,
        Entnahmeverfahren = 1048576,
        /// <summary>Article variant module (019).</summary>
        VarianteModul = 2097152,
        /// <summary>Pallet module with storage places (019).</summary>
        AbaceutsPaletten = 4194304,
        /// <summary>Production variants and extended unit conversions (151).</summary>
        VarianteProduktion = 8388608,
        ErweiterteKonversionen = 16777216
    }
}
