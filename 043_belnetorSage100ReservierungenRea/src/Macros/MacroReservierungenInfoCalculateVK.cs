/*
 * Fills the _MyHinweis parameter with a hint text that ErfassungsHelper.GetHinweis produces for
 * the current Mandant. Execute requires _Artikelnummer, _Menge, _SumMengeReserviert, _MengeOffen,
 * _MyHinweis and _Mengenart. It strips any "::" suffix from the article number, converts the
 * quantities and the Mengenart, and adds the optional _MengeOffenVorPos. The input set is returned
 * with the new hint, and any exception is logged and cancels the macro.
 */
using System;
using System.Linq;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Reservierungen.RealTimeData.Helper;
using belnetor.Shared.FromSage;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;

namespace belnetor.Sage100.Reservierungen.RealTimeData.Macros
{
    class MacroReservierungenInfoCalculateVK : MacroProcessBase
    {
        protected override string Name { get { return "MacroReservierungenInfoCalculate"; } }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                if (!parameters.Any(p => p.Name == "_Artikelnummer"))
                    throw new ArgumentException("_Artikelnummer");

                if (!parameters.Any(p => p.Name == "_Menge"))
                    throw new ArgumentException("_Menge");

                if (!parameters.Any(p => p.Name == "_SumMengeReserviert"))
                    throw new ArgumentException("_SumMengeReserviert");

                if (!parameters.Any(p => p.Name == "_MengeOffen"))
                    throw new ArgumentException("_MengeOffen");

                if (!parameters.Any(p => p.Name == "_MyHinweis"))
                    throw new ArgumentException("_MyHinweis");

                if (!parameters.Any(p => p.Name == "_Mengenart"))
                    throw new ArgumentException("_Mengenart");

                // Everything from the first "::" onward is cut off, so "A100::3" becomes "A100"; a
                // number without "::" is passed on unchanged.
                var artNr = ConversionHelper.ToString(parameters.TryGetItem("_Artikelnummer").Value);

                // Wenn die Artikelnummer + fortlaufender KZ ist, dann das KZ entfernen.
                if (!string.IsNullOrEmpty(artNr) && artNr.Contains("::"))
                    artNr = artNr.Left(artNr.IndexOf("::"));

                var menge = ConversionHelper.ToDecimal(parameters.TryGetItem("_Menge").Value, true);
                var summeReserviert = ConversionHelper.ToDecimal(parameters.TryGetItem("_SumMengeReserviert").Value, true);
                // _Mengenart is read as a 16-bit value and cast straight to ArtikelMengenart, so
                // the helper receives whatever number was sent.
                var mengenArt = (ArtikelMengenart)ConversionHelper.ToInt16(parameters.TryGetItem("_Mengenart").Value);
                var mengeOffenVorPos = 0m;

                // _MengeOffenVorPos is optional; when it is absent, GetHinweis receives 0.
                if (parameters.Any(p => p.Name == "_MengeOffenVorPos"))
                    mengeOffenVorPos = ConversionHelper.ToDecimal(parameters.TryGetItem("_MengeOffenVorPos").Value, true);

                // GetHinweis does all the text building, so this macro only collects and converts
                // the inputs and writes the result back.
                parameters.TryGetItem("_MyHinweis").Value = ErfassungsHelper.GetHinweis(Mandant, artNr, menge, summeReserviert, mengenArt, mengeOffenVorPos);
                
                return parameters;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        protected override void Prepare()
        {
        }
    }
}
