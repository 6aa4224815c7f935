/*
 * Holds the string keys that the partial ArtikelstammVeMengenCalculateMacroProcess uses to read
 * its inputs and write its results, plus the texts that select which calculation it runs. Both
 * nested classes are private, so only that class sees them. Each constant's value is spelled
 * exactly like its name. A value must therefore never be changed on its own, or the key would no
 * longer match what the screen passes.
 */
namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.MacroProcess
{
    public partial class ArtikelstammVeMengenCalculateMacroProcess
    {
        /// <summary>
        /// Names of the macro's parameters: the fields of the article master screen that the macro
        /// reads and writes back (each one named as the screen hands it over).
        /// </summary>
        private static class Parameter
        {
            public const string Basismengeneinheit = "Basismengeneinheit";
            public const string DezimalstellenBasis = "DezimalstellenBasis";
            public const string DezimalstellenLager = "DezimalstellenLager";
            public const string DezimalstellenVK = "DezimalstellenVK";
            /// <summary>
            /// The only key with the ELBELORArtikel_USER_ prefix; the value keeps that prefix in
            /// full.
            /// </summary>
            public const string ELBELORArtikel_USER_UmrechnungVerbrauchereinheit = "ELBELORArtikel_USER_UmrechnungVerbrauchereinheit";
            public const string Lagermengeneinheit = "Lagermengeneinheit";
            public const string UmrechnungsFaktorLME = "UmrechnungsFaktorLME";
            public const string UmrechnungsfaktorVK = "UmrechnungsfaktorVK";
            public const string UmrechnungsfaktorVPVK = "UmrechnungsfaktorVPVK";
            public const string Verkaufsmengeneinheit = "Verkaufsmengeneinheit";
            public const string VerpackungseinheitVK = "VerpackungseinheitVK";
            /// <summary>
            /// The keys from here on start with an underscore, which is part of the value and must
            /// be kept.
            /// </summary>
            public const string _AnzahlJeLage = "_AnzahlJeLage";
            public const string _AnzahlLagen = "_AnzahlLagen";
            /// <summary>
            /// Gross and net weight each come as one plain key and four keys suffixed Basis, Lager,
            /// VK and VP.
            /// </summary>
            public const string _Bruttogewicht = "_Bruttogewicht";
            public const string _BruttogewichtBasis = "_BruttogewichtBasis";
            public const string _BruttogewichtLager = "_BruttogewichtLager";
            public const string _BruttogewichtVK = "_BruttogewichtVK";
            public const string _BruttogewichtVP = "_BruttogewichtVP";
            public const string _InputMengeHandel = "_InputMengeHandel";
            public const string _InputMengeVerbr = "_InputMengeVerbr";
            public const string _InputMengenartHandel = "_InputMengenartHandel";
            public const string _InputMengenartVerbr = "_InputMengenartVerbr";
            public const string _InputMengeneinheitHandel = "_InputMengeneinheitHandel";
            public const string _InputMengeneinheitVerbr = "_InputMengeneinheitVerbr";
            public const string _MengeBasisJeHandel = "_MengeBasisJeHandel";
            public const string _MengeBasisJeVE = "_MengeBasisJeVE";
            public const string _MengeBasisVerbr = "_MengeBasisVerbr";
            public const string _MengeVerbrJeHandel = "_MengeVerbrJeHandel";
            /// <summary>
            /// Carries one of the MethodNameMacroEvent texts below.
            /// </summary>
            public const string _Method = "_Method";
            public const string _Nettogewicht = "_Nettogewicht";
            public const string _NettogewichtBasis = "_NettogewichtBasis";
            public const string _NettogewichtLager = "_NettogewichtLager";
            public const string _NettogewichtVK = "_NettogewichtVK";
            public const string _NettogewichtVP = "_NettogewichtVP";
        }

        /// <summary>Values of the _Method parameter: which input of the screen changed.</summary>
        private static class MethodNameMacroEvent
        {
            /// <summary>
            /// As with the parameter names, each value equals its constant's name; a text spelled
            /// any other way matches none of these.
            /// </summary>
            public const string CalculateAfterMengeneinheitHandel = "CalculateAfterMengeneinheitHandel";
            public const string CalculateAfterMengeHandel = "CalculateAfterMengeHandel";
            public const string CalculateAfterMengeVerbraucherInHandel = "CalculateAfterMengeVerbraucherInHandel";
            public const string CalculateAfterMengeneinheitVerbraucher = "CalculateAfterMengeneinheitVerbraucher";
            public const string CalculateAfterMengeVerbraucher = "CalculateAfterMengeVerbraucher";
            /// <summary>
            /// These last two name no single changed input, unlike the CalculateAfter texts above
            /// them.
            /// </summary>
            public const string CalculatePackschema = "CalculatePackschema";
            public const string CalculateGewichte = "CalculateGewichte";
        }
    }
}
