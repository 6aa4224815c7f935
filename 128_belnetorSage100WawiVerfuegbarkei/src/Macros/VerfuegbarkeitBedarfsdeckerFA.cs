/*
 * Macro that loads or saves four user preferences for the VerfuegbarkeitBedarfsdeckerFA form,
 * chosen by the _Method parameter. The get path reads each preference of the current user, using a
 * default when none is stored, and writes it into the parameters, adding any that are missing. The
 * set path reads the same four parameters and stores them as preferences. Both paths use the
 * Pps/Form/Verfuegbarkeit.VerfuegbarkeitBedarfsdeckerFA location, and the parameter Einlasten maps
 * to the preference key SofortEinlasten. Every path reports errors through cancel and
 * cancelMessage and returns the parameters it received.
 */
namespace belnetor.Sage100.Wawi.Verfuegbarkeit.RealTimeData.Macros
{
    #region Using directives

    using Renlarex.Core.Tools;
    using Renlarex.OfficeLine.ControlCenter.Shared;
    using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
    using Renlarex.Shared.RealTimeData.Common;
    using Renlarex.Shared.RealTimeData.Common.Enumerations;

    using System;
    using System.Linq;

    #endregion

    public class VerfuegbarkeitBedarfsdeckerFA : MacroProcessBase
    {
        protected override string Name
        {
            get
            {
                return "VerfuegbarkeitBedarfsdeckerFA";
            }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // A missing _Method makes this line throw, which the outer catch turns into a
                // cancel. Each handler has its own catch, so the outer one covers only this
                // dispatch.
                var method = parameters.TryGetItem("_Method").Value.ToStr();

                switch (method)
                {
                    case "VerfuegbarkeitBedarfsdeckerFASetPreferences":
                        return this.HandleSetPreferences(parameters, ref cancel, ref cancelMessage);
                    case "VerfuegbarkeitBedarfsdeckerFAGetPreferences":
                        return this.HandleGetPreferences(parameters, ref cancel, ref cancelMessage);
                    // Any other method name passes the parameters through unchanged and without a
                    // cancel.
                    default:
                        cancel = false;
                        cancelMessage = string.Empty;
                        return parameters;
                }
            }
            catch (Exception ex)
            {
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        protected override void Prepare()
        {
        }

        /// <summary>
        /// Defaults apply only when the user has no stored value: -1 for MitUnterbaugruppen,
        /// Einlasten and Kapazitaetsbelegung, and 0 for Losgroesse. Example: with nothing stored,
        /// the four parameters come back as -1, 0, -1 and -1. Each value is converted to Int16 and
        /// back to a string, so a stored value that does not convert to a short cancels the
        /// handler.
        /// </summary>
        private NamedParameters HandleGetPreferences(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // Takes the Mandant from the connection info of the macro context, and its
                // Benutzer supplies the user whose preferences are read.
                var mandant = OfficeLineConnectionInfo.GetConnectionInfo(this.Context).Mandant;

                var mitUnterbaugruppen = mandant.Benutzer.GetPreference("Pps", "Form", "Verfuegbarkeit.VerfuegbarkeitBedarfsdeckerFA", "MitUnterbaugruppen", "-1").ToInt16();
                var losgroesse = mandant.Benutzer.GetPreference("Pps", "Form", "Verfuegbarkeit.VerfuegbarkeitBedarfsdeckerFA", "Losgroesse", "0").ToInt16();
                var einlasten = mandant.Benutzer.GetPreference("Pps", "Form", "Verfuegbarkeit.VerfuegbarkeitBedarfsdeckerFA", "SofortEinlasten", "-1").ToInt16();
                var kapazitaetsbelegung = mandant.Benutzer.GetPreference("Pps", "Form", "Verfuegbarkeit.VerfuegbarkeitBedarfsdeckerFA", "Kapazitaetsbelegung", "-1").ToInt16();

                // Missing parameters are added first, so that the TryGetItem assignments below
                // find an item to write to.
                if (!parameters.Any(p => p.Name == "MitUnterbaugruppen"))
                {
                    parameters.Add(new NamedParameter("MitUnterbaugruppen", mitUnterbaugruppen.ToString(), DataTypeSimple.Integer));
                }

                if (!parameters.Any(p => p.Name == "Losgroesse"))
                {
                    parameters.Add(new NamedParameter("Losgroesse", losgroesse.ToString(), DataTypeSimple.Integer));
                }

                if (!parameters.Any(p => p.Name == "Einlasten"))
                {
                    parameters.Add(new NamedParameter("Einlasten", einlasten.ToString(), DataTypeSimple.Integer));
                }
                
                if (!parameters.Any(p => p.Name == "Kapazitaetsbelegung"))
                {
                    parameters.Add(new NamedParameter("Kapazitaetsbelegung", kapazitaetsbelegung.ToString(), DataTypeSimple.Integer));
                }

                // All four values are assigned again, so a parameter the caller already sent is
                // overwritten with the stored preference.
                parameters.TryGetItem("MitUnterbaugruppen").Value = mitUnterbaugruppen.ToString();
                parameters.TryGetItem("Losgroesse").Value = losgroesse.ToString();
                parameters.TryGetItem("Einlasten").Value = einlasten.ToString();
                parameters.TryGetItem("Kapazitaetsbelegung").Value = kapazitaetsbelegung.ToString();

                cancel = false;
                cancelMessage = string.Empty;
                return parameters;
            }
            catch (Exception ex)
            {
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        /// <summary>
        /// Expects all four parameters to be present and convertible to Int16. All values are read
        /// before the first SetPreference call, so a missing or invalid one cancels before anything
        /// is written. A failure between SetPreference calls leaves the earlier preferences stored.
        /// </summary>
        private NamedParameters HandleSetPreferences(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                var mandant = OfficeLineConnectionInfo.GetConnectionInfo(this.Context).Mandant;
                
                var mitUnterbaugruppen = parameters.TryGetItem("MitUnterbaugruppen").Value.ToInt16();
                var losgroesse = parameters.TryGetItem("Losgroesse").Value.ToInt16();
                var einlasten = parameters.TryGetItem("Einlasten").Value.ToInt16();
                var kapazitaetsbelegung = parameters.TryGetItem("Kapazitaetsbelegung").Value.ToInt16();

                mandant.Benutzer.SetPreference("Pps", "Form", "Verfuegbarkeit.VerfuegbarkeitBedarfsdeckerFA", "MitUnterbaugruppen", mitUnterbaugruppen.ToString());
                mandant.Benutzer.SetPreference("Pps", "Form", "Verfuegbarkeit.VerfuegbarkeitBedarfsdeckerFA", "Losgroesse", losgroesse.ToString());
                // The Einlasten parameter is saved under SofortEinlasten, the key that the get
                // path reads, so both sides must change together.
                mandant.Benutzer.SetPreference("Pps", "Form", "Verfuegbarkeit.VerfuegbarkeitBedarfsdeckerFA", "SofortEinlasten", einlasten.ToString());
                mandant.Benutzer.SetPreference("Pps", "Form", "Verfuegbarkeit.VerfuegbarkeitBedarfsdeckerFA", "Kapazitaetsbelegung", kapazitaetsbelegung.ToString());

                cancel = false;
                cancelMessage = string.Empty;
                return parameters;
            }
            catch (Exception ex)
            {
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }
    }
}
