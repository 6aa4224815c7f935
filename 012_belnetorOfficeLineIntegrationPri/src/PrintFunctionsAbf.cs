/*
 * Exports or prints a single Beleg for a mandant through PrintEngine, after New has supplied the
 * mandant and the Beleg. ExportToFile first checks whether the Beleg's Belegart and account call
 * for an export. It then reads the export settings rows for a Druckbeleg, fills placeholders in
 * file name and path, and makes sure the target folder exists. Each complete row is handed to
 * PrintEngine.Export. PrintBeleg sends the Beleg to a printer instead. The Druckbeleg stored by
 * ExportToFile is also what GetVariante uses to look up the report for the Beleg's Erfassungsart.
 */
using System;
using System.IO;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using System.Text;
using Renlarex.OfficeLine.Shared;
using Renlarex.Core.Tools;
using Renlarex.Shared.Core;
using belnetor.OfficeLine.Integration.Extensions;

namespace belnetor.OfficeLine.Integration.Print
{
    public class PrintFunctionsAbf
    {
        private Mandant _man;
        private Beleg _beleg;
        /// <summary>
        /// Created on first access through Errors.
        /// </summary>
        private Renlarex.OfficeLine.Shared.ApplicationStateInfo _errors;
        private string _exportPath, _filename, _fileformat;
        /// <summary>
        /// Set by ExportToFile and read by GetVariante; it stays 0 until the first export.
        /// </summary>
        private Int16 _druckbeleg;
        public Renlarex.OfficeLine.Shared.ApplicationStateInfo Errors
        {
            get
            {
                if (_errors == null)
                    _errors = new Renlarex.OfficeLine.Shared.ApplicationStateInfo();
                return _errors;
            }
        }

        /// <summary>
        /// New für die Klasse Print
        /// </summary>
        public void New(Mandant man, Beleg beleg)
        {
            // There are no null checks here; the export, print and lookup methods all dereference
            // both fields.
            _man = man;
            _beleg = beleg;
        }

        /// <summary>
        /// ExportToFile
        /// </summary>
        public bool ExportToFile(Int16 druckbeleg)
        {
            _druckbeleg = druckbeleg;
            // An empty report name is passed on to PrintEngine.Export.
            return ExportToFile("", druckbeleg);
        }

        /// <summary>
        /// ExportToFile
        /// </summary>
        public bool ExportToFile(string report, Int16 druckbeleg)
        {
            string traceNamespace = "belnetor.OfficeLine.Integration.Print.PrintFunctionsAbf.ExportToFile";

            bool result = false;

            // When the Belegart or account rules out an export, the method returns true, so a
            // skipped export counts as success.
            if (!validateExport())
            {
                return true;
            }
            _druckbeleg = druckbeleg;
            try
            {
                // The command is built for this mandant, Beleg and Druckbeleg, and the reader is
                // disposed when the using block ends.
                using (IGenericReader reader = BasicFunctions.ReadDruckGrundlagen(this._man, this._beleg, this._druckbeleg).ExecuteReader())
                {

                    // No settings rows means failure, unlike the disabled-export case above.
                    if (!reader.HasRows) return false;

                    // Each row is a separate export target. result is only assigned for rows that
                    // pass all three checks, so the return value reflects the last such row and
                    // stays false if none does.
                    while (reader.Read())
                    {
                        _filename = reader.GetString("Dateiname");
                        _exportPath = reader.GetString("ExportPfad");
                        _fileformat = reader.GetString("ExportDateiformat");
                        // IsNullOrWhiteSpace also covers the empty case. A name, path or format of
                        // only spaces skips the row with a log entry.
                        if (string.IsNullOrEmpty(_filename) | string.IsNullOrWhiteSpace(_filename))
                        {
                            Tools.TraceLog().Information(
                                string.Format("Es wurde kein Dateiname angegben. Der Beleg {0} kann nicht exportiert werden.", _filename),
                                traceNamespace);
                        }
                        else if (string.IsNullOrEmpty(_exportPath) | string.IsNullOrWhiteSpace(_exportPath))
                        {
                            Tools.TraceLog().Information(
                                string.Format("Es wurde kein Exportpfad angegben. Der Beleg {0} kann nicht exportiert werden.", _filename),
                                traceNamespace);
                        }
                        else if (string.IsNullOrEmpty(_fileformat) | string.IsNullOrWhiteSpace(_fileformat))
                        {
                            Tools.TraceLog().Information(
                                string.Format("Es wurde kein Dateiformat angegben. Der Beleg {0} kann nicht exportiert werden.", _filename),
                                traceNamespace);
                        }
                        else
                        {
                            // Placeholders are replaced only after the checks, so a template made
                            // only of a tag still passes them.
                            _filename = ReplacePlatzhalter(_filename);
                            _exportPath = ReplacePlatzhalter(_exportPath);

                            bool pathIsReachable = true;

                            // pathIsReachable starts true and is passed by ref, so it stays true
                            // unless GetUNCPath sets it otherwise.
                            var completePath = NetworkDirectoryHelper.GetUNCPath(_exportPath, ref pathIsReachable);

                            // Reachability only matters for network paths; a local path always
                            // goes on to the folder check.
                            if (NetworkDirectoryHelper.PathIsNetworkPath(completePath))
                            {
                                if (!pathIsReachable)
                                {
                                    Tools.TraceLog().Error(
                                        string.Format("Der Server mit dem Exportpfad ist nicht erreichbar. Der Beleg {0} kann nicht exportiert werden.", _filename),
                                        traceNamespace);
                                    result = false;
                                }
                                else
                                {
                                    result = true;
                                }
                            }
                            else
                            {
                                result = true;
                            }

                            if (result)
                            {
                                if (!Directory.Exists(completePath))
                                {
                                    Tools.TraceLog().Information(
                                        string.Format("Exportpfad {0} existiert nicht. Exportpfad-Ordner wird neu angelegt.", _exportPath),
                                        traceNamespace);
                                    // CreateDirectory also creates missing parent folders, and the
                                    // second Exists check catches a folder that is still absent.
                                    Directory.CreateDirectory(completePath);
                                    if (!Directory.Exists(completePath))
                                    {
                                        Tools.TraceLog().Error(
                                            string.Format("Exportpfad-Ordner {0} konnte nicht angelegt werden. Beleg {1} kann nicht exportiert werden.", _exportPath, _filename),
                                            traceNamespace);
                                        result = false;
                                    }
                                    else
                                    {
                                        Tools.TraceLog().Information(
                                            string.Format("Exportpfad-Ordner {0} wurde angelegt.", _exportPath),
                                            traceNamespace);
                                    }
                                }
                            }

                            if (result)
                            {
                                Tools.TraceLog().Verbose(
                                    string.Format("Initialisiere PrintEngine. Beginne mit Export.", _exportPath),
                                    traceNamespace);
                                // PrintEngine receives the placeholder-filled _exportPath, not the
                                // resolved completePath.
                                PrintEngine p = new PrintEngine(_man, _exportPath, _fileformat, _filename);
                                // The variant comes from GetVariante with the stored Druckbeleg,
                                // Erfassungsart is passed as a short, and the remaining flags are
                                // fixed.
                                p.Export(report, this._beleg.Handle, this._beleg.Sprache, this._beleg.Belegart.Bezeichnung,
                                     (short)_beleg.Erfassungsart, GetVariante(), false, false, false, 0, false, string.Empty, _filename, false);
                            }

                        }
                    }
                }

                return result;
            }
            catch (Exception ex)
            {
                // Any exception, including one from creating the folder or from the export itself,
                // is logged and turns into false.
                Tools.TraceLog().Error(string.Format(ex.Message));
                return false;
            }


        }

        private bool validateExport()
        {
            // Reads the Belegart user property USER_ExportModus as a short and casts it to
            // abaExportModus.
            switch ((abaEnum.abaExportModus)ConversionHelper.ToInt16(BelegartExt.UserProperties(this._beleg.Belegart, _man)["USER_ExportModus"].Value))
            {
                case abaEnum.abaExportModus.OhneExport:
                    return false;
                case abaEnum.abaExportModus.Immer:
                    return true;
                // Any value outside the named cases is handled like ExportKdAbhaengig: the
                // USER_PdfExport field of the Beleg's A0 account decides.
                default:
                case abaEnum.abaExportModus.ExportKdAbhaengig:
                    return ConversionHelper.ToBoolean(this._man.MainDevice.Entities.Kontokorrent.GetItem(this._beleg.A0Konto, _man.Id).UserDefinedFields["USER_PdfExport"].Value);
            }
        }

        /// <summary>
        /// PrintBeleg
        /// </summary>
        public bool PrintBeleg(string report, bool istKopie, bool istInfodruck, bool istArchivdruck, bool istSchlussrechnungInErfassung, string reportCaption, bool istAsync)
        {
            // Short form with no printer and an empty variant; reportCaption is passed in both
            // caption positions of PrintEngine.Print.
            return this.PrintBeleg(string.Empty, report, istKopie, istInfodruck, istArchivdruck, istSchlussrechnungInErfassung, "", reportCaption, istAsync);
        }

        /// <summary>
        /// PrintBeleg
        /// </summary>
        public bool PrintBeleg(string printer, string report, bool istKopie, bool istInfodruck, bool istArchivdruck, bool istSchlussrechnungInErfassung, string variante, string reportCaption, bool istAsync)
        {
            try
            {
                // Success only means Print returned without an exception; errors are logged and
                // give false.
                PrintEngine p = new PrintEngine(_man);
                p.Print(
                    printer, report, this._beleg.Handle,
                                    this._beleg.Sprache, reportCaption,
                                    (Int16)_beleg.Erfassungsart, variante,
                                    istKopie, istInfodruck, istArchivdruck, 0, istSchlussrechnungInErfassung, string.Empty, reportCaption, istAsync);
                return true;
            }
            catch (Exception ex)
            {
                Tools.TraceLog().Error(ex.Message);
                return false;
            }
        }

        /// <summary>
        /// ReplacePlatzhalter
        /// </summary>
        private string ReplacePlatzhalter(string Value)
        {
            /*
                Tags:
                {Mandant}                       Mandant
                {Belegjahr}                     Belegjahr
                {A0Empfaenger}                  Empfänger
                {BelegartVariante}              Belegart + "_" + Variante
                {Periode}                       Periode
                {Vorgang}                       Vorgang
                {Belegnummer}                   Belegnummer
                {A0Matchcode}                   Matchcode
                {Zeitstempel}                   Aktuelle Zeit

             */
            if (Value.Contains("{Mandant}")) Value = Value.Replace("{Mandant}", ConversionHelper.ToString(this._man.Id));
            // Tags are matched case-sensitively and every occurrence is replaced, so
            // 'RE_{Belegnummer}' with Belegnummer 1234 becomes 'RE_1234'.
            if (Value.Contains("{Belegjahr}")) Value = Value.Replace("{Belegjahr}", ConversionHelper.ToString(this._beleg.Belegjahr));
            if (Value.Contains("{A0Empfaenger}")) Value = Value.Replace("{A0Empfaenger}", ConversionHelper.ToString(this._beleg.A0Konto));
            // {BelegartVariante} is filled by GetVariante, which depends on the Druckbeleg set by
            // ExportToFile.
            if (Value.Contains("{BelegartVariante}")) Value = Value.Replace("{BelegartVariante}", ConversionHelper.ToString(GetVariante()));
            if (Value.Contains("{Periode}")) Value = Value.Replace("{Periode}", ConversionHelper.ToString(this._beleg.Periode));
            // {Vorgang} is filled with the Beleg's VorgangsHandle value.
            if (Value.Contains("{Vorgang}")) Value = Value.Replace("{Vorgang}", ConversionHelper.ToString(this._beleg.VorgangsHandle));
            if (Value.Contains("{Belegnummer}")) Value = Value.Replace("{Belegnummer}", ConversionHelper.ToString(this._beleg.Belegnummer));
            if (Value.Contains("{A0Matchcode}")) Value = Value.Replace("{A0Matchcode}", ConversionHelper.ToString(this._beleg.A0Matchcode));
            if (Value.Contains("{Zeitstempel}"))
            {
                // The HH pattern is the 24-hour clock, so 14:05:09 is written as 140509 in
                // yyyyMMddHHmmss and does not clash with 02:05:09.
                DateTime datum = new DateTime();
                // DateTime.Now is read once, so every {Zeitstempel} in one value gets the same
                // local time.
                datum = DateTime.Now;
                Value = Value.Replace("{Zeitstempel}", ConversionHelper.ToString(datum.ToString("yyyyMMddHHmmss")));
            }

            return Value;
        }

        /// <summary>
        /// Helferfunktion zum Abrufen der StandardVariante
        /// </summary>
        private string GetVariante()
        {
            string variante;

            // Erfassungsart 4000 looks up rows with Typ 4000, and every other value uses Typ 4100.
            // For example, Druckbeleg 3 on a 4100 Beleg gives the filter 'Druckbeleg = 3 AND Typ =
            // 4100'.
            if ((int)this._beleg.Erfassungsart == 4000)
                variante = this._man.MainDevice.GenericConnection.Lookup.GetString("Report", "ELBELORDruckbelege",
                        "Druckbeleg = " + _druckbeleg.ToString() + " AND Typ = " + 4000);
            else
                variante = this._man.MainDevice.GenericConnection.Lookup.GetString("Report", "ELBELORDruckbelege",
                        "Druckbeleg = " + _druckbeleg.ToString() + " AND Typ = " + 4100);

            // The value comes from the Report column of ELBELORDruckbelege.
            return variante;
        }
    }
}
