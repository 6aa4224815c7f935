using belnetor.Mde;
using belnetor.Sage100.Integration.Data;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.Mde.RealTimeData.Makros
{
    /// <summary>
    /// Ändert den Anzeigemodus von einem Benutzerdefinierten Feld in der MDE-Belegart
    /// </summary>
    public class MdeBelegartenUserFieldsAnzeigeModusAendern : MacroProcessBase
    {
        /// <summary>
        /// Gibt den Namen des Makros zurück
        /// </summary>
        protected override string Name { get => "MdeBelegartenUserFieldsAnzeigeModusAendern"; }

        /// <summary>
        /// Ändert den Anzeigemodus von einem Benutzerdefinierten Feld in der MDE-Belegart
        /// </summary>
        /// <param name="parameters">Parameter Liste</param>
        /// <param name="cancel">Der Prozess soll abgebrochen werden</param>
        /// <param name="cancelMessage">Fehlermeldung, welche angezeigt werden soll, insofern der Prozess abgebrochen wird</param>
        /// <returns>Rückgabe Parameter</returns>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            // All failures, including missing parameters, are turned into cancel = true with the
            // exception text instead of leaving the macro.
            try
            {
                // set start conditions
                cancel = false;
                // Both outputs are reset first, so a run that gets through cleanly never reports
                // an earlier cancel state.
                cancelMessage = string.Empty;

                // validate Kennzeichen
                if (!parameters.Any(p => p.Name == "Kennzeichen")) throw new ArgumentNullException("Kennzeichen");
                // Only the presence of the parameter is checked; a present but empty value is
                // converted and passed on as it is.
                string parameterKnz = ConversionHelper.ToString(parameters.TryGetItem("Kennzeichen").Value);

                // validate Class
                if (!parameters.Any(p => p.Name == "Class")) throw new ArgumentNullException("Class");
                string parameterClass = ConversionHelper.ToString(parameters.TryGetItem("Class").Value);

                // validate Field
                if (!parameters.Any(p => p.Name == "Field")) throw new ArgumentNullException("Field");
                string parameterField = ConversionHelper.ToString(parameters.TryGetItem("Field").Value);

                // validate _AnzeigeModusAlt
                if (!parameters.Any(p => p.Name == "_AnzeigeModusAlt")) throw new ArgumentNullException("_AnzeigeModusAlt");
                // The old and new modes are both converted to short; a value that does not convert
                // ends in the catch and cancels the process.
                short parameterAnzeigeModusAlt = ConversionHelper.ToInt16(parameters.TryGetItem("_AnzeigeModusAlt").Value);

                // validate _pAnzeigeModus
                if (!parameters.Any(p => p.Name == "_pAnzeigeModus")) throw new ArgumentNullException("_pAnzeigeModus");
                short parameterAnzeigeModus = ConversionHelper.ToInt16(parameters.TryGetItem("_pAnzeigeModus").Value);

                // check updated
                MdeBelegartUserFieldsItem userField = MdeBelegartUserFieldsData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, parameterKnz, parameterClass, parameterField, parameterAnzeigeModusAlt);
                if (userField is not null)
                {
                    // update
                    MdeBelegartUserFieldsData.UpdateAnzeigeModus(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), userField, parameterAnzeigeModus);

                    // inform UI
                    parameters.SetParameter("_Updated", -1);
                }

                // result
                return parameters;
            }
            catch (Exception ex)
            {
                // stop process
                cancel = true;
                // The parameters go back unchanged apart from anything already set before the
                // exception.
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        /// <summary>
        /// Daten Prepare
        /// </summary>
        protected override void Prepare()
        {
            // do nothing
        }
    }

    /// <summary>
    /// Ändert den Mengenvorschlag für die MDE-Belegart
    /// </summary>
    public class MdeBelegartenMengenvorschlagModeChange : MacroProcessBase
    {
        /// <summary>
        /// Gibt den Namen des Makros zurück
        /// </summary>
        protected override string Name { get => "MdeBelegartenMengenvorschlagModeChange"; }

        /// <summary>
        /// Ändert den Mengenvorschlag für die MDE-Belegart
        /// </summary>
        /// <param name="parameters">Parameter Liste</param>
        /// <param name="cancel">Der Prozess soll abgebrochen werden</param>
        /// <param name="cancelMessage">Fehlermeldung, welche angezeigt werden soll, insofern der Prozess abgebrochen wird</param>
        /// <returns>Rückgabe Parameter</returns>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            // Any failure below sets cancel and passes the exception text as the message.
            try
            {
                // set start conditions
                cancel = false;
                cancelMessage = string.Empty;

                // validate _pKennzeichen
                if (!parameters.Any(p => p.Name == "_pKennzeichen")) throw new ArgumentNullException("_pKennzeichen");
                // The parameter itself is kept rather than its Value, because its ValueList
                // supplies one entry per selected document type.
                NamedParameter paramPara = parameters.TryGetItem("_pKennzeichen");

                // validate _pMengenvorschlagModus
                if (!parameters.Any(p => p.Name == "_pMengenvorschlagModus")) throw new ArgumentNullException("_pMengenvorschlagModus");
                short parameterMengenvorschlagModus = ConversionHelper.ToInt16(parameters.TryGetItem("_pMengenvorschlagModus").Value);

                // build
                paramPara.ValueList.ForEach(v =>
                {
                    // Each entry in the value list is looked up one at a time. The first code that
                    // is not found throws, and the catch ends the macro, so codes earlier in the
                    // list have already been written in the open transaction and the later ones
                    // are skipped.
                    MdeBelegart mdeBelegart = MdeBelegartData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), v.Value.FormatUnQuoted(), false, "abaMdeBelegarten")
                        ?? throw new OfficeLineException("MDE-Belegart nicht gesetzt.");
                    // All selected document types get the same mode value; the value is read once,
                    // before the loop.
                    mdeBelegart.MengenVorschlagModus = parameterMengenvorschlagModus;
                    MdeBelegartData.UpdateMengenVorschlagModus(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), mdeBelegart);
                });

                // result
                return parameters;
            }
            catch (Exception ex)
            {
                // stop process
                cancel = true;
                // Updates already made in the loop are not undone here.
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        /// <summary>
        /// Daten Prepare
        /// </summary>
        protected override void Prepare()
        {
            // do nothing
        }
    }

    /// <summary>
    /// Ändert den FreigabeStatusZulaessig für die MDE-Belegart
    /// </summary>
    public class MdeBelegartenFreigabeStatusModeChange : MacroProcessBase
    {
        /// <summary>
        /// Gibt den Namen des Makros zurück
        /// </summary>
        protected override string Name { get => "MdeBelegartenFreigabeStatusModeChange"; }

        /// <summary>
        /// Ändert den FreigabeStatusZulaessig für die MDE-Belegart
        /// </summary>
        /// <param name="parameters">Parameter Liste</param>
        /// <param name="cancel">Der Prozess soll abgebrochen werden</param>
        /// <param name="cancelMessage">Fehlermeldung, welche angezeigt werden soll, insofern der Prozess abgebrochen wird</param>
        /// <returns>Rückgabe Parameter</returns>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            // Any failure below sets cancel and passes the exception text as the message.
            try
            {
                // set start conditions
                cancel = false;
                cancelMessage = string.Empty;

                // validate _pKennzeichen
                if (!parameters.Any(p => p.Name == "_pKennzeichen")) throw new ArgumentNullException("_pKennzeichen");
                // The whole parameter is kept for the same reason as in the quantity suggestion
                // macro: each entry of its ValueList is one document type to update.
                NamedParameter paramPara = parameters.TryGetItem("_pKennzeichen");

                // validate _pFreigabeStatusZulaessigModus
                if (!parameters.Any(p => p.Name == "_pFreigabeStatusZulaessigModus")) throw new ArgumentNullException("_pFreigabeStatusZulaessigModus");
                short parameterFreigabeStatusZulaessigModus = ConversionHelper.ToInt16(parameters.TryGetItem("_pFreigabeStatusZulaessigModus").Value);

                // build
                paramPara.ValueList.ForEach(v =>
                {
                    // The lookup runs per entry just as in the quantity suggestion macro. A
                    // missing code stops the loop at that point, and the earlier codes have
                    // already been updated.
                    MdeBelegart mdeBelegart = MdeBelegartData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), v.Value.FormatUnQuoted(), false, "abaMdeBelegarten")
                        ?? throw new OfficeLineException("MDE-Belegart ist nicht gesetzt.");
                    mdeBelegart.FreigabeStatusZulaessigModus = parameterFreigabeStatusZulaessigModus;
                    MdeBelegartData.UpdateFreigabeStatusZulaessig(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), mdeBelegart);
                });

                // result
                return parameters;
            }
            catch (Exception ex)
            {
                // stop process
                cancel = true;
                // Updates already made in the loop are not undone here.
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        /// <summary>
        /// Daten Prepare
        /// </summary>
        protected override void Prepare()
        {
            // do nothing
        }
    }

    /// <summary>
    /// Validiert die Belegarten Eingaben
    /// </summary>
    public class MdeBelegartenValidate : MacroProcessBase
    {
        /// <summary>
        /// Gibt den Namen des Makros zurück
        /// </summary>
        protected override string Name { get => "MdeBelegartenValidate"; }

        /// <summary>
        /// Validiert die Belegarten Eingaben
        /// </summary>
        /// <param name="parameters">Parameter-Liste</param>
        /// <param name="cancel">Der Prozess soll abgebrochen werden</param>
        /// <param name="cancelMessage">Fehlermeldung, welche angezeigt werden soll, insofern der Prozess abgebrochen wird</param>
        /// <returns>Rückgabe Parameter</returns>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            // Any failure below sets cancel and passes the exception text as the message.
            try
            {
                // set start conditions
                cancel = false;
                cancelMessage = string.Empty;

                // validate _MdeBelegarten
                if (!parameters.Any(p => p.Name == "_MdeBelegarten")) throw new ArgumentNullException("_MdeBelegarten");

                // get data
                List<string> mdeBelegarten = ConversionHelper.ToString(parameters.TryGetItem("_MdeBelegarten").Value)
                    .Replace(" ", "")
                    .Replace(";", ",")
                    .ToUpper()
                    .Split(',')
                    .ToList();

                // validate _MdeBelegartenAdd
                string mdeBelegartenAdd = parameters.Any(p => p.Name == "_MdeBelegartenAdd") ? ConversionHelper.ToString(parameters.TryGetItem("_MdeBelegartenAdd").Value) : "";
                // The extra code is optional; if it is missing, empty or only whitespace, the list
                // is checked unchanged.
                if (!string.IsNullOrWhiteSpace(mdeBelegartenAdd))
                {
                    // The entry is upper-cased before the duplicate check so it matches the
                    // already upper-cased list; an entry that is already present is not added a
                    // second time.
                    if (!mdeBelegarten.Contains(mdeBelegartenAdd.ToUpper()))
                    {
                        // The added code keeps its own spaces and separators, unlike the list
                        // above, which had spaces removed and ';' turned into ','.
                        mdeBelegarten.Add(mdeBelegartenAdd.ToUpper());
                    }
                }

                // check
                List<string> mdeBelegartenNotValid = MdeBelegartData.ValidateMdeBelegart(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), mdeBelegarten);
                // The input parameter is overwritten with only the codes the check rejects, joined
                // by ','. An empty result means every code passed, so the caller reads the same
                // name back as the list of invalid entries.
                parameters.SetParameter("_MdeBelegarten", string.Join(",", mdeBelegartenNotValid));

                // result
                return parameters;
            }
            catch (Exception ex)
            {
                // stop process
                cancel = true;
                // The invalid list is not written back when an exception occurs.
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        /// <summary>
        /// Daten Prepare
        /// </summary>
        protected override void Prepare()
        {
            // do nothing
        }
    }

    /// <summary>
    /// Löscht eine Beleg-Freigabe
    /// </summary>
    public class MdeBelegfreigabeDelete : MacroProcessBase
    {
        /// <summary>
        /// Gibt den Namen des Makros zurück
        /// </summary>
        protected override string Name { get => "MdeBelegfreigabeDelete"; }

        /// <summary>
        /// Löscht eine Beleg-Freigabe
        /// </summary>
        /// <param name="parameters">Parameter Liste</param>
        /// <param name="cancel">Der Prozess soll abgebrochen werden</param>
        /// <param name="cancelMessage">Fehlermeldung, welche angezeigt werden soll, insofern der Prozess abgebrochen wird</param>
        /// <returns>Rückgabe Parameter</returns>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            // Any failure below sets cancel and passes the exception text as the message.
            try
            {
                // set start conditions
                cancel = false;
                cancelMessage = string.Empty;

                // validate _BelIdSelected
                if (!parameters.Any(p => p.Name == "_BelIdSelected")) throw new ArgumentNullException("_BelIdSelected");

                // validate _Erfassungsart
                if (!parameters.Any(p => p.Name == "_Erfassungsart")) throw new ArgumentNullException("_Erfassungsart");

                // build data
                MdeFreigabeKey freigabeKey = new()
                {
                    BelIdList = parameters.TryGetItem("_BelIdSelected").Value,
                    Erfassungsart = ConversionHelper.ToInt16(parameters.TryGetItem("_Erfassungsart").Value),
                };
                // No semaphore is requested for this delete. The reference type is taken from the
                // capture type twice, once in each form the builder needs.
                Freigabe.MdeBuildFreigabeConfig buildConfig = new()
                {
                    CreateSemaphore = false,
                    ReferenzTyp = Freigabe.Helpers.FreigabeHelper.GetReferenzTyp(freigabeKey.Erfassungsart, false),
                    ReferenzTypShortValue = Freigabe.Helpers.FreigabeHelper.GetReferenzTyp(freigabeKey.Erfassungsart, true),
                };
                // The builder runs against the current client, and the delete below uses the key
                // built from the selected document ids.
                Freigabe.Builders.IMdeBuildFreigabe buildFreigabe = Freigabe.Builders.MdeBuildFreigabeFactory.CreateMdeBuildFreigabe(Mandant, buildConfig);

                // delete freigabe
                buildFreigabe.BelegFreigabeDelete(freigabeKey);
                // Errors from BelegFreigabeDelete do not throw, so they set cancel here and their
                // texts become cancelMessage. Any exception raised before or during
                // the delete goes to the catch instead and carries its message.
                cancel = buildFreigabe.Errors.Count > 0;
                if (cancel) cancelMessage = buildFreigabe.Errors.GetDescriptionSummary();

                // result
                return parameters;
            }
            catch (Exception ex)
            {
                // stop process
                cancel = true;
                // The exception message replaces the empty start value.
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        /// <summary>
        /// Daten Prepare
        /// </summary>
        protected override void Prepare()
        {
            // do nothing
        }
    }
}
